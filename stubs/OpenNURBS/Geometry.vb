' Stand-in for the CAD host's SDK (RMA.OpenNURBS): boxes, planes, lines, circles, spheres,
' transforms and the other plain geometry types, with real geometry.
Imports System.Globalization

Namespace OpenNURBS

    Public Class IOn
        Public Enum object_type
            unknown_object_type = 0
            point_object = 1
            pointset_object = 2
            curve_object = 4
            surface_object = 8
            brep_object = 16
            mesh_object = 32
            annotation_object = 512
        End Enum
        ''' <summary>
        ''' Only two of the SDK's continuity values exist here.
        ''' </summary>
        Public Enum continuity
            C0_continuous = 1
            C1_continuous = 2
        End Enum
        Public Enum object_color_source
            color_from_layer = 0
            color_from_object = 1
        End Enum
    End Class

    ''' <summary>
    ''' Base of everything the document can hold. Describe is the stand-in host's own line for List.
    ''' </summary>
    Public Class OnGeometry
        Public Overridable Function BoundingBox() As OnBoundingBox
            Return New OnBoundingBox()
        End Function
        Public Overridable Function ObjectType() As IOn.object_type
            Return IOn.object_type.unknown_object_type
        End Function
        Public Overridable Function Describe() As String
            Return ObjectType().ToString()
        End Function
        Friend Shared Function Fmt(ByVal d As Double) As String
            Return d.ToString("0.####", CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class IOnPoint
        Inherits OnGeometry
        Public point As On3dPoint
        Public Overrides Function BoundingBox() As OnBoundingBox
            Return New OnBoundingBox(point, point)
        End Function
        Public Overrides Function ObjectType() As IOn.object_type
            Return IOn.object_type.point_object
        End Function
        Public Overrides Function Describe() As String
            Return "point " & point.ToString()
        End Function
    End Class

    Public Class OnPoint
        Inherits IOnPoint
        Public Sub New(ByVal p As IOn3dPoint)
            point = New On3dPoint(p)
        End Sub
    End Class

    Public Class IOnPointCloud
        Inherits OnGeometry
        Public m_P As New On3dPointArray()
        Public Function PointCount() As Integer
            Return m_P.Count
        End Function
        Public Overrides Function BoundingBox() As OnBoundingBox
            Return m_P.BoundingBox()
        End Function
        Public Overrides Function ObjectType() As IOn.object_type
            Return IOn.object_type.pointset_object
        End Function
        Public Overrides Function Describe() As String
            Return "pointcloud points=" & PointCount()
        End Function
    End Class

    Public Class OnPointCloud
        Inherits IOnPointCloud
        Public Sub New(ByVal pts As On3dPointArray)
            For Each p As On3dPoint In pts : m_P.Append(p) : Next
        End Sub
    End Class

    Public Class IOnBoundingBox
        Public m_min As New On3dPoint(1, 1, 1)
        Public m_max As New On3dPoint(-1, -1, -1)
    End Class

    Public Class OnBoundingBox
        Inherits IOnBoundingBox

        Public Sub New()
        End Sub
        Public Sub New(ByVal other As OnBoundingBox)
            m_min = New On3dPoint(other.m_min) : m_max = New On3dPoint(other.m_max)
        End Sub
        Public Sub New(ByVal min As On3dPoint, ByVal max As On3dPoint)
            m_min = New On3dPoint(min) : m_max = New On3dPoint(max)
        End Sub

        Friend Shared Function Of3d(ByVal pts As IEnumerable(Of On3dPoint)) As OnBoundingBox
            Dim box As New OnBoundingBox()
            Dim first As Boolean = True
            For Each p As On3dPoint In pts
                If first Then
                    box.m_min.Set(p.x, p.y, p.z) : box.m_max.Set(p.x, p.y, p.z) : first = False
                Else
                    box.m_min.Set(Math.Min(box.m_min.x, p.x), Math.Min(box.m_min.y, p.y), Math.Min(box.m_min.z, p.z))
                    box.m_max.Set(Math.Max(box.m_max.x, p.x), Math.Max(box.m_max.y, p.y), Math.Max(box.m_max.z, p.z))
                End If
            Next
            Return box
        End Function

        Public ReadOnly Property Diagonal() As On3dVector
            Get
                Return m_max - m_min
            End Get
        End Property
        Public ReadOnly Property Center() As On3dPoint
            Get
                Return New On3dPoint(0.5 * (m_min.x + m_max.x), 0.5 * (m_min.y + m_max.y), 0.5 * (m_min.z + m_max.z))
            End Get
        End Property
        ''' <summary>
        ''' Appends the 8 corners; corner i has x from bit 4, y from bit 2 and z from bit 1.
        ''' </summary>
        Public Function GetCorners(ByVal corners As On3dPointArray) As Boolean
            For i As Integer = 0 To 7
                corners.Append(New On3dPoint(If((i And 4) = 0, m_min.x, m_max.x), If((i And 2) = 0, m_min.y, m_max.y), If((i And 1) = 0, m_min.z, m_max.z)))
            Next
            Return True
        End Function
        ''' <summary>
        ''' Total area of the six sides.
        ''' </summary>
        Public ReadOnly Property Area() As Double
            Get
                Dim d As On3dVector = Diagonal
                Return 2.0 * (Math.Abs(d.x * d.y) + Math.Abs(d.y * d.z) + Math.Abs(d.z * d.x))
            End Get
        End Property
        Public ReadOnly Property Volume() As Double
            Get
                Dim d As On3dVector = Diagonal
                Return Math.Abs(d.x * d.y * d.z)
            End Get
        End Property
        Public Function Transform(ByVal xf As OnXform) As Boolean
            Dim corners As New On3dPointArray()
            GetCorners(corners)
            corners.Transform(xf)
            Dim box As OnBoundingBox = corners.BoundingBox()
            m_min.Set(box.m_min.x, box.m_min.y, box.m_min.z)
            m_max.Set(box.m_max.x, box.m_max.y, box.m_max.z)
            Return True
        End Function
    End Class

    Public Class OnInterval
        Protected m_t0, m_t1 As Double
        Public Sub New(ByVal t0 As Double, ByVal t1 As Double)
            m_t0 = t0 : m_t1 = t1
        End Sub
        Public ReadOnly Property Min() As Double
            Get
                Return Math.Min(m_t0, m_t1)
            End Get
        End Property
        Public ReadOnly Property Max() As Double
            Get
                Return Math.Max(m_t0, m_t1)
            End Get
        End Property
    End Class

    Public Class OnPlane
        Public origin As New On3dPoint(0, 0, 0)
        Public xaxis As New On3dVector(1, 0, 0)
        Public yaxis As New On3dVector(0, 1, 0)
        Public zaxis As New On3dVector(0, 0, 1)

        Public Sub New()
        End Sub
        Public Sub New(ByVal other As OnPlane)
            origin = New On3dPoint(other.origin)
            xaxis = New On3dVector(other.xaxis) : yaxis = New On3dVector(other.yaxis) : zaxis = New On3dVector(other.zaxis)
        End Sub
        ''' <summary>
        ''' Plane through origin with the given normal; x is any unit vector perpendicular to it.
        ''' </summary>
        Public Sub New(ByVal nOrigin As On3dPoint, ByVal normal As On3dVector)
            origin = New On3dPoint(nOrigin)
            zaxis = New On3dVector(normal) : zaxis.Unitize()
            If Math.Abs(zaxis.x) < 0.9 Then xaxis = OnUtil.ON_CrossProduct(New On3dVector(1, 0, 0), zaxis) Else xaxis = OnUtil.ON_CrossProduct(New On3dVector(0, 1, 0), zaxis)
            xaxis.Unitize()
            yaxis = OnUtil.ON_CrossProduct(zaxis, xaxis)
        End Sub
        Public Sub New(ByVal nOrigin As On3dPoint, ByVal xDir As On3dVector, ByVal yDir As On3dVector)
            SetFrame(nOrigin, xDir, yDir)
        End Sub
        Public Sub New(ByVal nOrigin As On3dPoint, ByVal xPoint As On3dPoint, ByVal yPoint As On3dPoint)
            CreateFromPoints(nOrigin, xPoint, yPoint)
        End Sub

        Public Shared ReadOnly Property World_xy() As OnPlane
            Get
                Return New OnPlane()
            End Get
        End Property

        Public Function CreateFromPoints(ByVal nOrigin As On3dPoint, ByVal xPoint As On3dPoint, ByVal yPoint As On3dPoint) As Boolean
            Return SetFrame(nOrigin, xPoint - nOrigin, yPoint - nOrigin)
        End Function
        Private Function SetFrame(ByVal nOrigin As On3dPoint, ByVal xDir As On3dVector, ByVal yDir As On3dVector) As Boolean
            origin = New On3dPoint(nOrigin)
            xaxis = New On3dVector(xDir) : xaxis.Unitize()
            Dim d As Double = OnUtil.ON_DotProduct(yDir, xaxis)
            yaxis = New On3dVector(yDir.x - d * xaxis.x, yDir.y - d * xaxis.y, yDir.z - d * xaxis.z)
            Dim ok As Boolean = yaxis.Unitize()
            zaxis = OnUtil.ON_CrossProduct(xaxis, yaxis)
            Return ok
        End Function

        Public Function ClosestPointTo(ByVal p As IOn3dPoint, ByRef s As Double, ByRef t As Double) As Boolean
            Dim v As On3dVector = p - origin
            s = OnUtil.ON_DotProduct(v, xaxis)
            t = OnUtil.ON_DotProduct(v, yaxis)
            Return True
        End Function
        Public Function ClosestPointTo(ByVal p As IOn3dPoint) As On3dPoint
            Dim s, t As Double
            ClosestPointTo(p, s, t)
            Return PointAt(s, t)
        End Function
        ''' <summary>
        ''' Signed: positive on the side the z axis points to.
        ''' </summary>
        Public Function DistanceTo(ByVal p As IOn3dPoint) As Double
            Return OnUtil.ON_DotProduct(p - origin, zaxis)
        End Function
        Public Function PointAt(ByVal s As Double, ByVal t As Double) As On3dPoint
            Return PointAt(s, t, 0.0)
        End Function
        Public Function PointAt(ByVal s As Double, ByVal t As Double, ByVal c As Double) As On3dPoint
            Return New On3dPoint(origin.x + s * xaxis.x + t * yaxis.x + c * zaxis.x, _
                                 origin.y + s * xaxis.y + t * yaxis.y + c * zaxis.y, _
                                 origin.z + s * xaxis.z + t * yaxis.z + c * zaxis.z)
        End Function
    End Class

    Public Class OnLine
        Public from As On3dPoint
        Public [to] As On3dPoint

        Public Sub New(ByVal nFrom As IOn3dPoint, ByVal nTo As IOn3dPoint)
            from = New On3dPoint(nFrom) : [to] = New On3dPoint(nTo)
        End Sub
        Public ReadOnly Property Length() As Double
            Get
                Return from.DistanceTo([to])
            End Get
        End Property
        Public Function PointAt(ByVal t As Double) As On3dPoint
            Return New On3dPoint(from.x + t * ([to].x - from.x), from.y + t * ([to].y - from.y), from.z + t * ([to].z - from.z))
        End Function
        ''' <summary>
        ''' Closest point on the infinite line.
        ''' </summary>
        Public Function ClosestPointTo(ByVal p As IOn3dPoint) As On3dPoint
            Dim d As On3dVector = [to] - from
            Dim l2 As Double = OnUtil.ON_DotProduct(d, d)
            If l2 = 0.0 Then Return New On3dPoint(from)
            Return PointAt(OnUtil.ON_DotProduct(p - from, d) / l2)
        End Function
        Public Function DistanceTo(ByVal p As IOn3dPoint) As Double
            Return ClosestPointTo(p).DistanceTo(p)
        End Function
    End Class

    Public Class OnCircle
        Public plane As OnPlane
        Public radius As Double

        Public Sub New(ByVal nCenter As On3dPoint, ByVal nRadius As Double)
            plane = New OnPlane() : plane.origin = New On3dPoint(nCenter)
            radius = nRadius
        End Sub
        ''' <summary>
        ''' The circle through three points; for collinear points, the circle on the two farthest
        ''' apart as diameter.
        ''' </summary>
        Public Sub New(ByVal p1 As On3dPoint, ByVal p2 As On3dPoint, ByVal p3 As On3dPoint)
            Dim a As On3dVector = p1 - p3, b As On3dVector = p2 - p3
            Dim axb As On3dVector = OnUtil.ON_CrossProduct(a, b)
            Dim n2 As Double = OnUtil.ON_DotProduct(axb, axb)
            Dim scale As Double = Math.Max(OnUtil.ON_DotProduct(a, a), OnUtil.ON_DotProduct(b, b))
            ' Collinear or coincident points give the circle on the farthest pair as diameter,
            ' while the SDK's three-point circle fails on them.
            If n2 <= 1.0E-24 * scale * scale Then
                Dim pairs()() As On3dPoint = {New On3dPoint() {p1, p2}, New On3dPoint() {p1, p3}, New On3dPoint() {p2, p3}}
                Dim best() As On3dPoint = pairs(0)
                For Each pr() As On3dPoint In pairs
                    If pr(0).DistanceTo(pr(1)) > best(0).DistanceTo(best(1)) Then best = pr
                Next
                plane = New OnPlane() : plane.origin = New On3dPoint(0.5 * (best(0).x + best(1).x), 0.5 * (best(0).y + best(1).y), 0.5 * (best(0).z + best(1).z))
                radius = 0.5 * best(0).DistanceTo(best(1))
                Return
            End If
            Dim u As On3dVector = b * OnUtil.ON_DotProduct(a, a)
            Dim w As On3dVector = a * OnUtil.ON_DotProduct(b, b)
            Dim c As On3dVector = OnUtil.ON_CrossProduct(New On3dVector(u.x - w.x, u.y - w.y, u.z - w.z), axb) * (0.5 / n2)
            plane = New OnPlane(p3 + c, axb)
            plane.origin = p3 + c
            radius = plane.origin.DistanceTo(p1)
        End Sub

        Public ReadOnly Property Center() As On3dPoint
            Get
                Return plane.origin
            End Get
        End Property
        Public Function PointAt(ByVal t As Double) As On3dPoint
            Return plane.PointAt(radius * Math.Cos(t), radius * Math.Sin(t))
        End Function
    End Class

    Public Class OnSphere
        Public plane As New OnPlane()
        Public radius As Double = 1.0

        Public Sub New()
        End Sub
        Public Sub New(ByVal nCenter As On3dPoint, ByVal nRadius As Double)
            plane.origin = New On3dPoint(nCenter)
            radius = nRadius
        End Sub

        Public Function Center() As On3dPoint
            Return plane.origin
        End Function
        ''' <summary>
        ''' u is the longitude from the plane's x axis, v the latitude in [-pi/2, pi/2].
        ''' </summary>
        Public Function ClosestPointTo(ByVal p As On3dPoint, ByRef u As Double, ByRef v As Double) As Boolean
            Dim d As On3dVector = p - plane.origin
            Dim x As Double = OnUtil.ON_DotProduct(d, plane.xaxis)
            Dim y As Double = OnUtil.ON_DotProduct(d, plane.yaxis)
            Dim z As Double = OnUtil.ON_DotProduct(d, plane.zaxis)
            u = Math.Atan2(y, x) : If u < 0 Then u += 2 * Math.PI
            v = Math.Atan2(z, Math.Sqrt(x * x + y * y))
            Return True
        End Function
        Public Function NormalAt(ByVal u As Double, ByVal v As Double) As On3dVector
            Dim c As Double = Math.Cos(v)
            Dim p As On3dPoint = plane.PointAt(c * Math.Cos(u), c * Math.Sin(u), Math.Sin(v))
            Return p - plane.origin
        End Function
        Public Function PointAt(ByVal u As Double, ByVal v As Double) As On3dPoint
            Return plane.origin + NormalAt(u, v) * radius
        End Function
        Public ReadOnly Property SouthPole() As On3dPoint
            Get
                Return plane.origin - plane.zaxis * radius
            End Get
        End Property
        Public Function BoundingBox() As OnBoundingBox
            Return New OnBoundingBox(plane.origin - New On3dVector(radius, radius, radius), plane.origin + New On3dVector(radius, radius, radius))
        End Function
        Public ReadOnly Property RevSurfaceForm() As OnRevSurface
            Get
                Return New OnRevSurface(Me)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' 4x4 transform acting on points as columns.
    ''' </summary>
    Public Class OnXform
        Public m_xform(3, 3) As Double

        Public Sub New()
            For i As Integer = 0 To 3 : m_xform(i, i) = 1.0 : Next
        End Sub
        Public Sub Scale(ByVal fixedPoint As On3dPoint, ByVal factor As Double)
            Identity()
            For i As Integer = 0 To 2 : m_xform(i, i) = factor : Next
            m_xform(0, 3) = (1 - factor) * fixedPoint.x
            m_xform(1, 3) = (1 - factor) * fixedPoint.y
            m_xform(2, 3) = (1 - factor) * fixedPoint.z
        End Sub
        Public Sub Scale(ByVal factors As On3dVector)
            Identity()
            m_xform(0, 0) = factors.x : m_xform(1, 1) = factors.y : m_xform(2, 2) = factors.z
        End Sub
        ''' <summary>
        ''' Maps coordinates in plane0's frame to coordinates in plane1's frame.
        ''' </summary>
        Public Function ChangeBasis(ByVal plane0 As OnPlane, ByVal plane1 As OnPlane) As Boolean
            Dim a0() As On3dVector = {plane0.xaxis, plane0.yaxis, plane0.zaxis}
            Dim a1() As On3dVector = {plane1.xaxis, plane1.yaxis, plane1.zaxis}
            Dim d As On3dVector = plane0.origin - plane1.origin
            Identity()
            For r As Integer = 0 To 2
                For c As Integer = 0 To 2 : m_xform(r, c) = OnUtil.ON_DotProduct(a1(r), a0(c)) : Next
                m_xform(r, 3) = OnUtil.ON_DotProduct(a1(r), d)
            Next
            Return True
        End Function
        Private Sub Identity()
            Array.Clear(m_xform, 0, 16)
            For i As Integer = 0 To 3 : m_xform(i, i) = 1.0 : Next
        End Sub
        Friend Function Apply(ByVal p As IOn3dPoint) As On3dPoint
            Dim w As Double = m_xform(3, 0) * p.x + m_xform(3, 1) * p.y + m_xform(3, 2) * p.z + m_xform(3, 3)
            If w = 0.0 Then w = 1.0
            Return New On3dPoint((m_xform(0, 0) * p.x + m_xform(0, 1) * p.y + m_xform(0, 2) * p.z + m_xform(0, 3)) / w, _
                                 (m_xform(1, 0) * p.x + m_xform(1, 1) * p.y + m_xform(1, 2) * p.z + m_xform(1, 3)) / w, _
                                 (m_xform(2, 0) * p.x + m_xform(2, 1) * p.y + m_xform(2, 2) * p.z + m_xform(2, 3)) / w)
        End Function
    End Class

    Public NotInheritable Class OnUtil
        Private Sub New()
        End Sub
        Public Shared Function ON_CrossProduct(ByVal a As On3dVector, ByVal b As On3dVector) As On3dVector
            Return New On3dVector(a.y * b.z - a.z * b.y, a.z * b.x - a.x * b.z, a.x * b.y - a.y * b.x)
        End Function
        Public Shared Function ON_DotProduct(ByVal a As On3dVector, ByVal b As On3dVector) As Double
            Return a.x * b.x + a.y * b.y + a.z * b.z
        End Function
        ''' <summary>
        ''' t is the line parameter of the crossing (0 at from, 1 at to); False when parallel.
        ''' </summary>
        Public Shared Function ON_Intersect(ByVal line As OnLine, ByVal plane As OnPlane, ByRef t As Double) As Boolean
            Dim d0 As Double = plane.DistanceTo(line.from)
            Dim d1 As Double = plane.DistanceTo(line.to)
            If d0 = d1 Then Return False
            t = d0 / (d0 - d1)
            Return True
        End Function
        ''' <summary>
        ''' Closed box from 8 corners: the bottom 4 counter-clockwise seen from +z, then the 4 above.
        ''' </summary>
        Public Shared Function ON_BrepBox(ByVal corners() As On3dPoint) As OnBrep
            Dim faces()() As Integer = {New Integer() {0, 3, 2, 1}, New Integer() {4, 5, 6, 7}, New Integer() {0, 1, 5, 4}, _
                                        New Integer() {1, 2, 6, 5}, New Integer() {2, 3, 7, 6}, New Integer() {3, 0, 4, 7}}
            Dim brep As New OnBrep()
            For Each f() As Integer In faces
                brep.AddPlanarFace(New On3dPoint() {corners(f(0)), corners(f(1)), corners(f(2)), corners(f(3))})
            Next
            brep.JoinEdges(0.0)
            Return brep
        End Function
    End Class

    Public Class OnGroup
        Public m_group_name As String = ""
        Public Sub SetGroupName(ByVal name As String)
            m_group_name = name
        End Sub
    End Class

    Public Class OnTextDot
        Inherits OnGeometry
        Public m_point As New On3dPoint(0, 0, 0)
        Public m_text As String = ""
        Public Sub SetPoint(ByVal p As On3dPoint)
            m_point = New On3dPoint(p)
        End Sub
        Public Sub SetTextString(ByVal text As String)
            m_text = text
        End Sub
        Public Overrides Function BoundingBox() As OnBoundingBox
            Return New OnBoundingBox(m_point, m_point)
        End Function
        Public Overrides Function ObjectType() As IOn.object_type
            Return IOn.object_type.annotation_object
        End Function
        Public Overrides Function Describe() As String
            Return String.Format("textdot ""{0}"" at {1}", m_text, m_point)
        End Function
    End Class

    Public Class IOnTexture
        Public Enum MODE
            no_texture_mode = 0
            modulate_texture = 1
            decal_texture = 2
        End Enum
        Public Enum TYPE
            no_texture_type = 0
            bitmap_texture = 1
        End Enum
    End Class

    Public Class OnTexture
        Inherits IOnTexture
        Public m_filename As String
        Public m_mode As MODE
        Public m_type As TYPE
    End Class

    Public Class On3dmConstructionPlane
        Public m_plane As OnPlane
        Public m_grid_spacing As Double
        Public m_grid_thick_frequency As Integer
        Public m_bDepthBuffer As Boolean
        Public m_grid_line_count As Integer
    End Class

    ''' <summary>
    ''' Holds the area only, where the SDK's mass properties also carry centroid and moments.
    ''' </summary>
    Public Class OnMassProperties
        Public m_area As Double
        Public Function Area() As Double
            Return m_area
        End Function
    End Class

End Namespace
