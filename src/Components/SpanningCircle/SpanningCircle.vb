Imports PointConstruct.Components.ConvexHull
Imports RMA.OpenNURBS
Imports RMA.Rhino

Namespace Components.SpanningCircle
''' <summary>
''' Smallest circle around the vertex positions in the XY plane. It is computed once, in the
''' constructor, so setting VertexServer later does not change Center or Radius.
''' </summary>
Public Class SpanningCircle

    Protected m_VertexServer As VertexServer
    Protected m_Radius As Double
    Protected m_Center As On3dPoint

#Region "Constructors+Initialisers"

    ''' <summary>
    ''' bRoughSolution picks the single-pass growing circle instead of the hull-based iteration.
    ''' </summary>
    Public Sub New(ByVal vServer As VertexServer, Optional ByVal bRoughSolution As Boolean = False)
        m_VertexServer = vServer
        If bRoughSolution = True Then
            ComputeBoundingCircle_Rough()
        Else
            ComputeBoundingCircle_Accurate()
        End If
    End Sub

#End Region

#Region "Properties"

    Public Property VertexServer() As VertexServer
        Get
            Return m_VertexServer
        End Get
        Set(ByVal value As VertexServer)
            m_VertexServer = value
        End Set
    End Property

    ReadOnly Property Radius() As Double
        Get
            Return m_Radius
        End Get
    End Property

    ReadOnly Property Center() As On3dPoint
        Get
            Return m_Center
        End Get
    End Property

    ''' <summary>
    ''' Builds a new circle from Center and Radius on every read.
    ''' </summary>
    ReadOnly Property Circle() As OnCircle
        Get
            Return New OnCircle(Center, Radius)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Handles up to three vertices directly and returns True. With zero vertices the result is a
    ''' 0.0001 radius circle at the origin, and one vertex gets that same radius around the vertex.
    ''' </summary>
    Protected Function ObviousSolution() As Boolean

        m_Radius = 0.0001
        m_Center = New On3dPoint(0, 0, 0)

        Select Case VertexServer.Count

            Case 0

                Return True

            Case 1

                m_Center = New On3dPoint(VertexServer(0).UVWPoint)
                Return True

            Case 2

                Dim vTmp As On3dVector = VertexServer(1).UVWPoint - VertexServer(0).UVWPoint
                vTmp *= 0.5
                m_Center = VertexServer(0).UVWPoint + vTmp
                m_Radius = vTmp.Length
                Return True

            Case 3

                Dim tmpCircle As OnCircle = CreateCircle(VertexServer(0).UVWPoint, VertexServer(1).UVWPoint, VertexServer(2).UVWPoint)
                m_Center = New On3dPoint(tmpCircle.Center)
                m_Radius = tmpCircle.radius
                Return True

            Case Else
                Return False

        End Select

    End Function

    Public Sub ComputeBoundingCircle_Rough()

        If ObviousSolution() = True Then
            Return
        End If

        ' The rough start circle has the first and last vertex as its diameter, with z set to 0.
        ' The loop then covers every vertex in between, in a single pass.
        m_Center = New On3dPoint(0.5 * (VertexServer.FirstItem.U + VertexServer.LastItem.U), 0.5 * (VertexServer.FirstItem.V + VertexServer.LastItem.V), 0.0)
        m_Radius = m_Center.DistanceTo(New On3dPoint(VertexServer.FirstItem.U, VertexServer.FirstItem.V, 0.0))

        For i As Integer = 1 To VertexServer.Count - 2
            ExtendBCircle(i)
        Next

    End Sub

    ''' <summary>
    ''' Grows the circle so it still contains the old one and reaches vertex i. Example: center
    ''' (0,0) with r=1 and point (3,0) gives center (1,0) with r=2, spanning x from -1 to 3.
    ''' </summary>
    Protected Sub ExtendBCircle(ByVal i As Integer)

        Dim iPt As New On3dPoint(VertexServer(i).U, VertexServer(i).V, 0.0)
        Dim iDistance As Double = iPt.DistanceTo(m_Center)

        If iDistance > m_Radius Then

            ' The z components are ignored, so the circle lies in the XY plane.
            Dim iVector As New On3dVector(m_Center.x - iPt.x, m_Center.y - iPt.y, 0)
            iVector.x = (iDistance + m_Radius) * (iVector.x / iDistance)
            iVector.y = (iDistance + m_Radius) * (iVector.y / iDistance)
            m_Center.Set(iPt.x + 0.5 * iVector.x, iPt.y + 0.5 * iVector.y, 0)
            m_Radius = m_Center.DistanceTo(iPt)

        End If

    End Sub

    ''' <summary>
    ''' Works only on the convex hull, flattened to z=0, and swaps defining points until the
    ''' furthest hull point is inside the circle.
    ''' </summary>
    Public Sub ComputeBoundingCircle_Accurate()

        Dim ci, cj, ck As Integer
        Dim iBBox As OnBoundingBox

        If ObviousSolution() = True Then
            Return
        End If

        ' Convex Hull
        Dim iHull As New PointConstruct.Components.ConvexHull.ConvexHull(m_VertexServer)

        Dim iPts As On3dPointArray = iHull.Hull
        ' A (1,1,0) scale flattens the hull so distances ignore z.
        Dim iTransform As New RMA.OpenNURBS.OnXform : iTransform.Scale(New RMA.OpenNURBS.On3dVector(1, 1, 0))
        iPts.Transform(iTransform)

        ' Initial circle passes through two points bounding the diameter of the circle containing the convex hull
        iBBox = iPts.BoundingBox()

        ' The starting circle has the bounding box diagonal as its diameter.
        Dim oCircle As RMA.OpenNURBS.OnCircle = CreateCircle(iBBox.m_min, iBBox.m_max)

        ' Find the point closest to the circle
        ci = FindClosestPoint(iPts, oCircle)

        ' Find p as the point furthest from a
        cj = FindFurthestPoint(iPts, iPts(ci))

        ' And find the furthest point to the line through a and b...
        Dim ck_t As Integer = Integer.MinValue
        ck = Integer.MinValue

        ' Start with an initial circle through the two points
        oCircle = CreateCircle(iPts(ci), iPts(cj))
        ' Furthest hull point from the midpoint of ci and cj.
        ck = FindFurthestPoint(iPts, oCircle)

        ' Check special case where c lies on the circle with ab as diameter
        If ck = ci Or ck = cj Then
            ' Keeps the two-point circle and skips the three-point one.
            GoTo Exit_
        End If

        ' Set up the circle through a, b and c and find the furthest point
        oCircle = CreateCircle(iPts(ci), iPts(cj), iPts(ck))
        ' The loop ends when the furthest point is one of the three defining points or lies inside
        ' the circle. Each pass grows the circle, so no triple comes back.
        Do
            ck_t = FindFurthestPoint(iPts, oCircle)
            If ck_t = ci Or ck_t = cj Or ck_t = ck Then
                Exit Do
            End If

            ' Is the furthest point inside the circle identified by a, b and c?
            If iPts(ck_t).DistanceTo(oCircle.Center) <= oCircle.radius Then
                Exit Do
            End If

            ' If not then drop the defining point that leaves the smallest circle still holding it
            Dim iTriples As Integer()() = {New Integer() {cj, ck, ci}, New Integer() {ci, ck, cj}, New Integer() {ci, cj, ck}}
            Dim iBest As OnCircle = Nothing
            For Each t As Integer() In iTriples
                Dim tCircle As OnCircle = CreateCircle(iPts(t(0)), iPts(t(1)), iPts(ck_t))
                If iPts(t(2)).DistanceTo(tCircle.Center) <= tCircle.radius * (1 + 0.000000001) AndAlso (iBest Is Nothing OrElse tCircle.radius < iBest.radius) Then
                    iBest = tCircle : ci = t(0) : cj = t(1)
                End If
            Next
            ck = ck_t : oCircle = iBest

        Loop While True

Exit_:
        m_Center = New On3dPoint(oCircle.Center)
        m_Radius = oCircle.radius

    End Sub

    ''' <summary>
    ''' Measures distance to the circle line rather than to the center. Returns -1 for an empty
    ''' array.
    ''' </summary>
    Protected Function FindClosestPoint(ByVal pts As On3dPointArray, ByVal iCircle As OnCircle) As Integer

        Dim iDistance As Double
        Dim dMin As Double = Double.MaxValue
        Dim iResult As Integer = -1

        For i As Integer = 0 To pts.Count - 1
            iDistance = Math.Abs(pts(i).DistanceTo(iCircle.Center) - iCircle.radius)
            If iDistance < dMin Then
                dMin = iDistance
                iResult = i
            End If
        Next

        Return iResult

    End Function

    ''' <summary>
    ''' Returns -1 for an empty array, and ties keep the lowest index.
    ''' </summary>
    Protected Function FindFurthestPoint(ByVal pts As On3dPointArray, ByVal iCircle As OnCircle) As Integer

        Dim iDistance As Double
        Dim dMax As Double = Double.MinValue
        Dim iResult As Integer = -1

        For i As Integer = 0 To pts.Count - 1
            iDistance = pts(i).DistanceTo(iCircle.Center)
            If iDistance > dMax Then
                dMax = iDistance
                iResult = i
            End If
        Next

        Return iResult

    End Function

    Protected Function FindFurthestPoint(ByVal pts As On3dPointArray, ByVal sample As On3dPoint) As Integer

        Dim iDistance As Double
        Dim dMax As Double = Double.MinValue
        Dim iResult As Integer = -1

        For i As Integer = 0 To pts.Count - 1
            iDistance = pts(i).DistanceTo(sample)
            If iDistance > dMax Then
                dMax = iDistance
                iResult = i
            End If
        Next

        Return iResult

    End Function

    Protected Function CreateCircle(ByVal A As On3dPoint, ByVal B As On3dPoint) As OnCircle

        ' Uses the midpoint as center and half the distance as radius, keeping z.
        Return New OnCircle(New On3dPoint(0.5 * (A.x + B.x), 0.5 * (A.y + B.y), 0.5 * (A.z + B.z)), 0.5 * A.DistanceTo(B))

    End Function

    ''' <summary>
    ''' The smallest circle around three points: the longest side as diameter when the triangle is
    ''' right, obtuse or collinear, else the circle through all three.
    ''' </summary>
    Protected Function CreateCircle(ByVal A As On3dPoint, ByVal B As On3dPoint, ByVal C As On3dPoint) As OnCircle

        Dim iPts As On3dPoint() = {A, B, C}
        For i As Integer = 0 To 2
            Dim iCircle As OnCircle = CreateCircle(iPts(i), iPts((i + 1) Mod 3))
            If iPts((i + 2) Mod 3).DistanceTo(iCircle.Center) <= iCircle.radius Then Return iCircle
        Next
        Return New OnCircle(A, B, C)

    End Function

    ''' <summary>
    ''' Adds c to the active document in red with the given name, with colour taken from the object.
    ''' </summary>
    Protected Sub AddCircle(ByVal c As OnCircle, ByVal name As String)

        Dim iAttributes As New MRhinoObjectAttributes()
        iAttributes.Default()

        iAttributes.m_color = New OnColor(255, 0, 0)
        iAttributes.SetColorSource(IOn.object_color_source.color_from_object)
        iAttributes.m_name = name

        RhUtil.RhinoApp().ActiveDoc().AddCurveObject(c, iAttributes)

    End Sub

End Class
End Namespace
