' Stand-in for the CAD host's SDK (RMA.OpenNURBS): curves. Polylines, polyline curves, circles
' and NURBS curves are evaluated for real; arc length, arc-length parameters and C1 breaks are
' computed from the curve itself.
Namespace OpenNURBS

    ''' <summary>
    ''' Sampling decides the curve numbers here. The SDK's GetLength integrates to a tolerance, but
    ''' this stub sums straight chords between about 4096 sample parameters per curve (one chord per
    ''' segment for polylines), so the lengths of curved shapes come out slightly short.
    ''' </summary>
    Public MustInherit Class IOnCurve
        Inherits OnGeometry

        Public MustOverride Function Domain() As OnInterval
        Public MustOverride Function PointAt(ByVal t As Double) As On3dPoint

        Public Overrides Function ObjectType() As IOn.object_type
            Return IOn.object_type.curve_object
        End Function
        Public Overrides Function BoundingBox() As OnBoundingBox
            Dim pts As New On3dPointArray()
            For Each t As Double In Samples() : pts.Append(PointAt(t)) : Next
            Return pts.BoundingBox()
        End Function
        Public ReadOnly Property PointAtEnd() As On3dPoint
            Get
                Return PointAt(Domain().Max)
            End Get
        End Property
        Public Overridable ReadOnly Property IsClosed() As Boolean
            Get
                Return PointAt(Domain().Min).DistanceTo(PointAtEnd) < 0.000000001
            End Get
        End Property

        ''' <summary>
        ''' Parameters that split the curve into pieces the sampling treats as smooth.
        ''' </summary>
        Protected Overridable Function Breaks() As List(Of Double)
            Return New List(Of Double)(New Double() {Domain().Min, Domain().Max})
        End Function
        ''' <summary>
        ''' How many straight pieces stand for one smooth piece when lengths are measured.
        ''' </summary>
        Protected Overridable Function PiecesPerBreak(ByVal breakCount As Integer) As Integer
            Return Math.Max(1, 4096 \ Math.Max(1, breakCount - 1))
        End Function
        Private Function Samples() As List(Of Double)
            Dim ts As New List(Of Double)
            Dim b As List(Of Double) = Breaks()
            Dim perPiece As Integer = PiecesPerBreak(b.Count)
            For i As Integer = 0 To b.Count - 2
                For k As Integer = 0 To perPiece - 1
                    ts.Add(b(i) + (b(i + 1) - b(i)) * k / perPiece)
                Next
            Next
            ts.Add(b(b.Count - 1))
            Return ts
        End Function

        Public Function GetLength(ByRef length As Double) As Boolean
            Dim ts As List(Of Double) = Samples()
            length = 0.0
            For i As Integer = 1 To ts.Count - 1 : length += PointAt(ts(i - 1)).DistanceTo(PointAt(ts(i))) : Next
            Return True
        End Function

        ''' <summary>
        ''' For each fraction s of the arc length (0 to 1) the parameter t where it is reached.
        ''' </summary>
        Public Function GetNormalizedArcLengthPoints(ByVal s() As Double, ByRef t() As Double) As Boolean
            If s Is Nothing Then Return False
            Dim ts As List(Of Double) = Samples()
            Dim cum(ts.Count - 1) As Double
            For i As Integer = 1 To ts.Count - 1 : cum(i) = cum(i - 1) + PointAt(ts(i - 1)).DistanceTo(PointAt(ts(i))) : Next
            Dim total As Double = cum(ts.Count - 1)
            If total <= 0.0 Then Return False
            ReDim t(s.Length - 1)
            Dim j As Integer = 1
            For k As Integer = 0 To s.Length - 1
                Dim target As Double = Math.Max(0.0, Math.Min(1.0, s(k))) * total
                j = 1
                While j < ts.Count - 1 AndAlso cum(j) < target : j += 1 : End While
                Dim seg As Double = cum(j) - cum(j - 1)
                Dim f As Double = If(seg > 0, (target - cum(j - 1)) / seg, 0.0)
                t(k) = ts(j - 1) + f * (ts(j) - ts(j - 1))
            Next
            Return True
        End Function

        ''' <summary>
        ''' The next tangent break strictly between t0 and t1. Only parameters in Breaks are
        ''' candidates; one whose left and right tangents differ in direction is a break.
        ''' </summary>
        Public Function GetNextDiscontinuity(ByVal c As IOn.continuity, ByVal t0 As Double, ByVal t1 As Double, ByRef t As Double) As Boolean
            ' The continuity argument c is ignored. Only a turn in tangent direction at a Breaks
            ' parameter counts, so a change in speed along the same direction is not reported,
            ' though the SDK's C1 check would report it.
            Dim d As OnInterval = Domain()
            Dim h As Double = (d.Max - d.Min) * 0.000001
            For Each p As Double In Breaks()
                If p <= t0 + h OrElse p >= t1 - h Then Continue For
                Dim left As On3dVector = PointAt(p) - PointAt(p - h)
                Dim right As On3dVector = PointAt(p + h) - PointAt(p)
                left.Unitize() : right.Unitize()
                If OnUtil.ON_DotProduct(left, right) < 0.99999 Then
                    t = p
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Curves here that don't override this, the line and circle curves among them, return 0
        ''' and leave nurbs unchanged, whereas the SDK's line and arc curves do give a NURBS form.
        ''' </summary>
        Public Overridable Function GetNurbForm(ByVal nurbs As OnNurbsCurve) As Integer
            Return 0
        End Function
        Public Overridable Function IsPolyline(ByVal pline As OnPolyline) As Integer
            Return 0
        End Function
        ''' <summary>
        ''' Only the polyline curve overrides this here, so line, circle and NURBS curves return
        ''' False and stay as they are, unlike the SDK, which reverses them.
        ''' </summary>
        Public Overridable Function Reverse() As Boolean
            Return False
        End Function
        Public ReadOnly Property DuplicateCurve() As OnCurve
            Get
                ' MemberwiseClone copies references only, so the copy shares its point list or
                ' arrays with the original, and Reverse on a duplicated polyline curve reverses
                ' both. The SDK's duplicate is a separate copy.
                Return DirectCast(MemberwiseClone(), OnCurve)
            End Get
        End Property

        Public Overrides Function Describe() As String
            Dim len As Double : GetLength(len)
            Return String.Format("{0} length={1}{2}", CurveDescription(), Fmt(len), If(IsClosed, " closed", ""))
        End Function
        Protected MustOverride Function CurveDescription() As String
    End Class

    Public MustInherit Class OnCurve
        Inherits IOnCurve
    End Class

    Public Class OnPolyline
        Inherits On3dPointArray

        Public Sub New()
        End Sub
        Public Sub New(ByVal other As On3dPointArray)
            For Each p As On3dPoint In other : Append(p) : Next
        End Sub

        Public ReadOnly Property First() As On3dPoint
            Get
                Return m_List(0)
            End Get
        End Property
        Public Function Length() As Double
            Dim l As Double = 0.0
            For i As Integer = 1 To m_List.Count - 1 : l += m_List(i - 1).DistanceTo(m_List(i)) : Next
            Return l
        End Function
        ''' <summary>
        ''' Drops every point closer than tol to the point kept before it.
        ''' </summary>
        Public Function Clean(ByVal tol As Double) As Integer
            Dim removed As Integer = 0
            Dim i As Integer = 1
            While i < m_List.Count
                If m_List(i).DistanceTo(m_List(i - 1)) <= tol Then
                    m_List.RemoveAt(i) : removed += 1
                Else
                    i += 1
                End If
            End While
            Return removed
        End Function
    End Class

    ''' <summary>
    ''' A polyline parameterised by its point index: 0 at the first point, Count - 1 at the last.
    ''' </summary>
    Public Class OnPolylineCurve
        Inherits OnCurve
        Public m_pline As OnPolyline

        Public Sub New(ByVal pline As OnPolyline)
            m_pline = New OnPolyline(pline)
        End Sub

        Public Overrides Function Domain() As OnInterval
            Return New OnInterval(0, Math.Max(0, m_pline.Count - 1))
        End Function
        Public Overrides Function PointAt(ByVal t As Double) As On3dPoint
            Dim n As Integer = m_pline.Count
            If n = 1 Then Return New On3dPoint(m_pline(0))
            Dim i As Integer = CInt(Math.Floor(t))
            i = Math.Max(0, Math.Min(n - 2, i))
            Return New OnLine(m_pline(i), m_pline(i + 1)).PointAt(t - i)
        End Function
        Protected Overrides Function Breaks() As List(Of Double)
            Dim b As New List(Of Double)
            For i As Integer = 0 To m_pline.Count - 1 : b.Add(i) : Next
            Return b
        End Function
        Protected Overrides Function PiecesPerBreak(ByVal breakCount As Integer) As Integer
            Return 1
        End Function
        Public Overrides Function GetNurbForm(ByVal nurbs As OnNurbsCurve) As Integer
            Dim knots(m_pline.Count - 1) As Double
            For i As Integer = 0 To m_pline.Count - 1 : knots(i) = i : Next
            nurbs.SetData(2, m_pline.ToArray(), knots)
            Return 1
        End Function
        Public Overrides Function IsPolyline(ByVal pline As OnPolyline) As Integer
            If pline IsNot Nothing Then
                pline.SetCount(0)
                For Each p As On3dPoint In m_pline : pline.Append(p) : Next
            End If
            Return m_pline.Count
        End Function
        Public Overrides Function Reverse() As Boolean
            m_pline.ReverseOrder()
            Return True
        End Function
        ''' <summary>
        ''' Area enclosed by the closed polyline, measured in the plane with the given normal.
        ''' </summary>
        Public Function AreaMassProperties(ByVal base As On3dPoint, ByVal normal As On3dVector, ByVal mp As OnMassProperties, ByVal bArea As Boolean, ByVal bFirstMoments As Boolean, ByVal bSecondMoments As Boolean, ByVal bProductMoments As Boolean, ByVal relTol As Double, ByVal absTol As Double) As Boolean
            ' Only m_area is set. The moment flags and both tolerances are ignored, and no
            ' centroid or moments are computed, unlike the SDK.
            Dim n As New On3dVector(normal) : n.Unitize()
            Dim sum As New On3dVector(0, 0, 0)
            For i As Integer = 0 To m_pline.Count - 2
                Dim c As On3dVector = OnUtil.ON_CrossProduct(m_pline(i) - base, m_pline(i + 1) - base)
                sum.x += c.x : sum.y += c.y : sum.z += c.z
            Next
            mp.m_area = Math.Abs(0.5 * OnUtil.ON_DotProduct(sum, n))
            Return True
        End Function
        Protected Overrides Function CurveDescription() As String
            Dim pts As New List(Of String)
            For Each p As On3dPoint In m_pline : pts.Add("(" & p.ToString() & ")") : Next
            Return String.Format("polyline points={0}{1}", m_pline.Count, If(m_pline.Count <= 12, " " & String.Join(" ", pts.ToArray()), ""))
        End Function
    End Class

    Public Class OnLineCurve
        Inherits OnCurve
        Public m_line As OnLine
        Public Sub New(ByVal line As OnLine)
            m_line = New OnLine(line.from, line.to)
        End Sub
        Public Overrides Function Domain() As OnInterval
            Return New OnInterval(0, 1)
        End Function
        Public Overrides Function PointAt(ByVal t As Double) As On3dPoint
            Return m_line.PointAt(t)
        End Function
        Public Overrides Function IsPolyline(ByVal pline As OnPolyline) As Integer
            If pline IsNot Nothing Then
                pline.SetCount(0)
                pline.Append(m_line.from) : pline.Append(m_line.to)
            End If
            Return 2
        End Function
        Protected Overrides Function CurveDescription() As String
            Return String.Format("line from ({0}) to ({1})", m_line.from, m_line.to)
        End Function
    End Class

    ''' <summary>
    ''' A full circle, parameterised by angle from 0 to 2 pi.
    ''' </summary>
    Public Class OnArcCurve
        Inherits OnCurve
        Public m_circle As OnCircle
        Public Sub New(ByVal circle As OnCircle)
            m_circle = circle
        End Sub
        Public Overrides Function Domain() As OnInterval
            ' The domain is always the full turn, unlike the SDK's arc curve, which also holds
            ' partial arcs with their own angle interval.
            Return New OnInterval(0, 2 * Math.PI)
        End Function
        Public Overrides Function PointAt(ByVal t As Double) As On3dPoint
            Return m_circle.PointAt(t)
        End Function
        Protected Overrides Function CurveDescription() As String
            Return String.Format("circle center=({0}) radius={1}", m_circle.Center, Fmt(m_circle.radius))
        End Function
    End Class

    ''' <summary>
    ''' Non-rational NURBS curve with the host's knot convention: Count + Order - 2 knots.
    ''' </summary>
    Public Class OnNurbsCurve
        Inherits OnCurve
        Protected m_order As Integer
        Protected m_cv() As On3dPoint
        Protected m_knot() As Double

        Public Sub New()
        End Sub

        Friend Sub SetData(ByVal order As Integer, ByVal cvs() As On3dPoint, ByVal knots() As Double)
            m_order = order
            ReDim m_cv(cvs.Length - 1)
            For i As Integer = 0 To cvs.Length - 1 : m_cv(i) = New On3dPoint(cvs(i)) : Next
            m_knot = CType(knots.Clone(), Double())
        End Sub

        ''' <summary>
        ''' Clamped uniform knots with spacing 1; False when there are fewer points than the order.
        ''' </summary>
        Public Function CreateClampedUniformNurbs(ByVal dimension As Integer, ByVal order As Integer, ByVal cvs() As On3dPoint) As Boolean
            ' The dimension argument is ignored here and in the periodic version, so the curve is
            ' always 3D and non-rational.
            If cvs Is Nothing OrElse order < 2 OrElse cvs.Length < order Then Return False
            Dim n As Integer = cvs.Length
            Dim knots(n + order - 3) As Double
            For i As Integer = 0 To knots.Length - 1 : knots(i) = Math.Max(0, Math.Min(n - order + 1, i - (order - 2))) : Next
            SetData(order, cvs, knots)
            Return True
        End Function
        ''' <summary>
        ''' Closed periodic curve on the points: the first Order - 1 points are repeated at the end.
        ''' </summary>
        Public Function CreatePeriodicUniformNurbs(ByVal dimension As Integer, ByVal order As Integer, ByVal cvs() As IOn3dPoint) As Boolean
            If cvs Is Nothing OrElse order < 2 OrElse cvs.Length < order Then Return False
            Dim n As Integer = cvs.Length
            Dim pts(n + order - 2) As On3dPoint
            For i As Integer = 0 To pts.Length - 1 : pts(i) = New On3dPoint(cvs(i Mod n)) : Next
            Dim knots(pts.Length + order - 3) As Double
            For i As Integer = 0 To knots.Length - 1 : knots(i) = i - (order - 2) : Next
            SetData(order, pts, knots)
            Return True
        End Function

        Public ReadOnly Property KnotCount() As Integer
            Get
                Return m_knot.Length
            End Get
        End Property
        Public Function Knot(ByVal i As Integer) As Double
            Return m_knot(i)
        End Function

        Public Overrides Function Domain() As OnInterval
            Return New OnInterval(m_knot(m_order - 2), m_knot(m_cv.Length - 1))
        End Function
        ''' <summary>
        ''' de Boor's algorithm on the knots with one more copy of the first and last knot.
        ''' </summary>
        Public Overrides Function PointAt(ByVal t As Double) As On3dPoint
            Dim p As Integer = m_order - 1
            Dim n As Integer = m_cv.Length
            Dim U(n + p) As Double
            U(0) = m_knot(0) : U(n + p) = m_knot(m_knot.Length - 1)
            For i As Integer = 0 To m_knot.Length - 1 : U(i + 1) = m_knot(i) : Next
            Dim span As Integer = p
            While span < n - 1 AndAlso U(span + 1) <= t : span += 1 : End While
            Dim d(p) As On3dPoint
            For i As Integer = 0 To p : d(i) = New On3dPoint(m_cv(span - p + i)) : Next
            For r As Integer = 1 To p
                For i As Integer = p To r Step -1
                    Dim den As Double = U(i + 1 + span - r) - U(span - p + i)
                    Dim a As Double = If(den = 0.0, 0.0, (t - U(span - p + i)) / den)
                    d(i) = New On3dPoint((1 - a) * d(i - 1).x + a * d(i).x, (1 - a) * d(i - 1).y + a * d(i).y, (1 - a) * d(i - 1).z + a * d(i).z)
                Next
            Next
            Return d(p)
        End Function
        Protected Overrides Function Breaks() As List(Of Double)
            Dim b As New List(Of Double)
            Dim dom As OnInterval = Domain()
            For Each k As Double In m_knot
                If k >= dom.Min AndAlso k <= dom.Max AndAlso (b.Count = 0 OrElse b(b.Count - 1) <> k) Then b.Add(k)
            Next
            Return b
        End Function
        Public Overrides Function GetNurbForm(ByVal nurbs As OnNurbsCurve) As Integer
            nurbs.SetData(m_order, m_cv, m_knot)
            Return 1
        End Function
        Protected Overrides Function CurveDescription() As String
            Return String.Format("nurbs degree={0} points={1}", m_order - 1, m_cv.Length)
        End Function
    End Class

End Namespace
