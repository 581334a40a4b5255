' Stand-in for the CAD host's SDK (RMA.OpenNURBS): plane and sphere surfaces, and boundary
' representations made of planar polygon faces, with the edge and trim topology that tells
' shared edges from naked ones.
Namespace OpenNURBS

    Public MustInherit Class IOnSurface
        Inherits OnGeometry
        Public MustOverride Function PointAt(ByVal u As Double, ByVal v As Double) As On3dPoint
        Public MustOverride Function NormalAt(ByVal u As Double, ByVal v As Double) As On3dVector
        Public MustOverride Function GetClosestPoint(ByVal p As On3dPoint, ByRef u As Double, ByRef v As Double) As Boolean
        Public ReadOnly Property DuplicateSurface() As OnSurface
            Get
                ' MemberwiseClone makes a shallow copy, so the duplicate shares every reference
                ' field, such as the extent and domain arrays, with the original; openNURBS's
                ' DuplicateSurface returns an independent copy.
                Return DirectCast(MemberwiseClone(), OnSurface)
            End Get
        End Property
        Public Overrides Function ObjectType() As IOn.object_type
            Return IOn.object_type.surface_object
        End Function
    End Class

    Public MustInherit Class OnSurface
        Inherits IOnSurface
        Public MustOverride Function GetSurfaceSize(ByRef width As Double, ByRef height As Double) As Boolean
        Public MustOverride Function SetDomain(ByVal dir As Integer, ByVal t0 As Double, ByVal t1 As Double) As Boolean
    End Class

    ''' <summary>
    ''' The rectangle of a plane between the extents; the domain maps linearly onto the extents.
    ''' </summary>
    Public Class OnPlaneSurface
        Inherits OnSurface
        Public m_plane As OnPlane
        Public m_extents() As OnInterval = {New OnInterval(-50, 50), New OnInterval(-50, 50)}
        Public m_domain() As OnInterval = {New OnInterval(-50, 50), New OnInterval(-50, 50)}

        Public Sub New(ByVal plane As OnPlane)
            m_plane = New OnPlane(plane)
        End Sub
        ''' <summary>
        ''' The host's own: the world-XY-parallel rectangle between two corners.
        ''' </summary>
        Public Sub New(ByVal a As On3dPoint, ByVal b As On3dPoint)
            m_plane = New OnPlane() : m_plane.origin = New On3dPoint(0, 0, a.z)
            m_extents = New OnInterval() {New OnInterval(a.x, b.x), New OnInterval(a.y, b.y)}
            m_domain = New OnInterval() {New OnInterval(a.x, b.x), New OnInterval(a.y, b.y)}
        End Sub

        Private Shared Function Map(ByVal t As Double, ByVal source As OnInterval, ByVal target As OnInterval) As Double
            If source.Max = source.Min Then Return target.Min
            Return target.Min + (t - source.Min) / (source.Max - source.Min) * (target.Max - target.Min)
        End Function
        Public Overrides Function PointAt(ByVal u As Double, ByVal v As Double) As On3dPoint
            Return m_plane.PointAt(Map(u, m_domain(0), m_extents(0)), Map(v, m_domain(1), m_extents(1)))
        End Function
        Public Overrides Function NormalAt(ByVal u As Double, ByVal v As Double) As On3dVector
            Return New On3dVector(m_plane.zaxis)
        End Function
        ''' <summary>
        ''' The closest point of the rectangle: the plane coordinates clamped to the extents.
        ''' </summary>
        Public Overrides Function GetClosestPoint(ByVal p As On3dPoint, ByRef u As Double, ByRef v As Double) As Boolean
            Dim s, t As Double
            m_plane.ClosestPointTo(p, s, t)
            s = Math.Max(m_extents(0).Min, Math.Min(m_extents(0).Max, s))
            t = Math.Max(m_extents(1).Min, Math.Min(m_extents(1).Max, t))
            u = Map(s, m_extents(0), m_domain(0))
            v = Map(t, m_extents(1), m_domain(1))
            Return True
        End Function
        Public Overrides Function GetSurfaceSize(ByRef width As Double, ByRef height As Double) As Boolean
            width = m_extents(0).Max - m_extents(0).Min
            height = m_extents(1).Max - m_extents(1).Min
            Return True
        End Function
        Public Overrides Function SetDomain(ByVal dir As Integer, ByVal t0 As Double, ByVal t1 As Double) As Boolean
            m_domain = CType(m_domain.Clone(), OnInterval())
            m_domain(dir) = New OnInterval(t0, t1)
            Return True
        End Function
        Public Overrides Function BoundingBox() As OnBoundingBox
            Dim pts As New On3dPointArray()
            For Each s As Double In New Double() {m_extents(0).Min, m_extents(0).Max}
                For Each t As Double In New Double() {m_extents(1).Min, m_extents(1).Max} : pts.Append(m_plane.PointAt(s, t)) : Next
            Next
            Return pts.BoundingBox()
        End Function
        Public Overrides Function Describe() As String
            Dim w, h As Double : GetSurfaceSize(w, h)
            Return String.Format("planesurface origin=({0}) size={1}x{2}", PointAt(m_domain(0).Min, m_domain(1).Min), Fmt(w), Fmt(h))
        End Function
    End Class

    ''' <summary>
    ''' The surface form of a sphere, in the sphere's longitude and latitude.
    ''' </summary>
    Public Class OnRevSurface
        Inherits OnSurface
        Public m_sphere As OnSphere
        Public Sub New(ByVal sphere As OnSphere)
            m_sphere = sphere
        End Sub
        Public Overrides Function PointAt(ByVal u As Double, ByVal v As Double) As On3dPoint
            Return m_sphere.PointAt(u, v)
        End Function
        Public Overrides Function NormalAt(ByVal u As Double, ByVal v As Double) As On3dVector
            Return m_sphere.NormalAt(u, v)
        End Function
        Public Overrides Function GetClosestPoint(ByVal p As On3dPoint, ByRef u As Double, ByRef v As Double) As Boolean
            Return m_sphere.ClosestPointTo(p, u, v)
        End Function
        Public Overrides Function GetSurfaceSize(ByRef width As Double, ByRef height As Double) As Boolean
            width = 2 * Math.PI * m_sphere.radius : height = Math.PI * m_sphere.radius
            Return True
        End Function
        Public Overrides Function SetDomain(ByVal dir As Integer, ByVal t0 As Double, ByVal t1 As Double) As Boolean
            ' Always refuses and leaves the domain as it is; an openNURBS revolution surface
            ' accepts a new increasing interval for either direction.
            Return False
        End Function
        Public Overrides Function BoundingBox() As OnBoundingBox
            Return m_sphere.BoundingBox()
        End Function
        Public ReadOnly Property BrepForm() As OnBrep
            Get
                ' The brep holds only the surface and has no faces, edges or trims, so its
                ' Describe reports faces=0 edges=0; the brep form of a sphere in openNURBS has a
                ' face with its edges and trims.
                Dim brep As New OnBrep()
                brep.m_Surface = Me
                Return brep
            End Get
        End Property
        Public Overrides Function Describe() As String
            Return String.Format("sphere center=({0}) radius={1}", m_sphere.Center(), Fmt(m_sphere.radius))
        End Function
    End Class

    Public Class OnBrepFace
        Public m_bRev As Boolean
        Public m_Loop As New List(Of On3dPoint)
    End Class

    Public Class OnBrepTrim
        Public m_bRev3d As Boolean
        Public m_Face As OnBrepFace
        Public ReadOnly Property Face() As OnBrepFace
            Get
                Return m_Face
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A straight edge; m_ti lists the trims that use it, so one trim means a naked edge.
    ''' </summary>
    Public Class OnBrepEdge
        Inherits OnLineCurve
        Public m_ti As New List(Of Integer)
        Public m_c3i As Integer
        Public Sub New(ByVal a As On3dPoint, ByVal b As On3dPoint, ByVal c3i As Integer)
            MyBase.New(New OnLine(a, b))
            m_c3i = c3i
        End Sub
        Public Overrides Function Reverse() As Boolean
            m_line = New OnLine(m_line.to, m_line.from)
            Return True
        End Function
    End Class

    Public Class IOnBrep
        Inherits OnGeometry
        Public m_F As New List(Of OnBrepFace)
        Public m_E As New List(Of OnBrepEdge)
        Public m_T As New List(Of OnBrepTrim)
        Friend m_Surface As OnSurface
    End Class

    Public Class OnBrep
        Inherits IOnBrep

        Friend Sub AddPlanarFace(ByVal corners As IEnumerable(Of On3dPoint))
            Dim f As New OnBrepFace()
            For Each p As On3dPoint In corners : f.m_Loop.Add(New On3dPoint(p)) : Next
            m_F.Add(f)
        End Sub

        ''' <summary>
        ''' Rebuilds edges and trims: each side of each face loop is one trim, and sides that
        ''' coincide within tol share one edge.
        ''' </summary>
        Friend Sub JoinEdges(ByVal tol As Double)
            m_E.Clear() : m_T.Clear()
            For Each f As OnBrepFace In m_F
                For k As Integer = 0 To f.m_Loop.Count - 1
                    Dim a As On3dPoint = f.m_Loop(k), b As On3dPoint = f.m_Loop((k + 1) Mod f.m_Loop.Count)
                    Dim trim As New OnBrepTrim() : trim.m_Face = f
                    Dim ei As Integer = m_E.FindIndex(Function(e) (e.m_line.from.DistanceTo(a) <= tol AndAlso e.m_line.to.DistanceTo(b) <= tol) OrElse _
                                                                   (e.m_line.from.DistanceTo(b) <= tol AndAlso e.m_line.to.DistanceTo(a) <= tol))
                    If ei < 0 Then
                        m_E.Add(New OnBrepEdge(a, b, m_E.Count)) : ei = m_E.Count - 1
                    Else
                        trim.m_bRev3d = m_E(ei).m_line.from.DistanceTo(a) > tol
                    End If
                    m_E(ei).m_ti.Add(m_T.Count)
                    m_T.Add(trim)
                Next
            Next
        End Sub

        Public Overrides Function BoundingBox() As OnBoundingBox
            If m_Surface IsNot Nothing Then Return m_Surface.BoundingBox()
            Dim pts As New List(Of On3dPoint)
            For Each f As OnBrepFace In m_F : pts.AddRange(f.m_Loop) : Next
            Return OnBoundingBox.Of3d(pts)
        End Function
        Public Overrides Function ObjectType() As IOn.object_type
            Return IOn.object_type.brep_object
        End Function
        Public Overrides Function Describe() As String
            Dim naked As Integer = m_E.FindAll(Function(e) e.m_ti.Count = 1).Count
            Dim box As OnBoundingBox = BoundingBox()
            Return String.Format("brep faces={0} edges={1} naked={2} box=({3})-({4})", m_F.Count, m_E.Count, naked, box.m_min, box.m_max)
        End Function
    End Class

End Namespace
