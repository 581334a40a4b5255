' Holds one planar facet of a Voronoi cell as an ordered ring of network vertices and lets it be
' cut, tested, saved and converted. Points enter through the constructors, Add or ReadFrom3dvFile.
' SliceCell splices crossing vertices flagged as new into the ring, then removes the corners on
' the plane's negative side. FaceSegments, Boundary, Mesh and BRepFace all read the ring as closed
' from the last vertex back to the first, and FacetPlane takes its first three vertices.
Imports PointConstruct.RhLib.Collections
Imports System.IO
Imports RMA.OpenNURBS
Imports RMA.Rhino.RhUtil

Namespace Components.Voronoi

Public Class VoronoiBubbleFacet
    Inherits SmartArray(Of VoronoiCell.VoronoiNetworkVertex)
    Implements IComparable

    Public Sub New()
    End Sub

    Public Sub New(ByVal pts As On3dPointArray)
        Dim i As Integer
        For i = 0 To pts.Count - 1
            Me.Add(pts(i))
        Next
    End Sub

    Public Sub New(ByVal pts As On3dPoint())
        Dim i As Integer
        For i = 0 To pts.GetUpperBound(0)
            Me.Add(pts(i))
        Next
    End Sub

#Region "geometry"

    Overloads Sub Add(ByVal iPt As On3dPoint)
        ' False marks an ordinary corner, unlike the crossings SliceCell inserts with True and
        ' later finds through IsNew.
        MyBase.Add(New VoronoiCell.VoronoiNetworkVertex(iPt, False))
    End Sub

    Overloads Sub Add(ByVal iPt As On3dPoint, ByVal at As Integer)
        MyBase.Add(New VoronoiCell.VoronoiNetworkVertex(iPt, False), at)
    End Sub

    Public ReadOnly Property FacetPlane() As OnPlane
        Get
            Return New OnPlane(Me(0), Me(1), Me(2))
        End Get
    End Property

#End Region

#Region "import/export"

    ''' <summary>
    ''' The layout is an Int32 count, then x, y and z doubles for each vertex. ReadFrom3dvFile reads
    ''' the same layout, so both must change together.
    ''' </summary>
    Public Function WriteTo3dvFile(ByVal iWriter As BinaryWriter) As Boolean
        iWriter.Write(Me.Count)
        Dim i As Integer
        For i = 0 To Me.Count - 1
            iWriter.Write(Me(i).x)
            iWriter.Write(Me(i).y)
            iWriter.Write(Me(i).z)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Appends to any vertices already held. A read failure, such as a truncated stream, returns
    ''' False and keeps the vertices read before it.
    ''' </summary>
    Public Function ReadFrom3dvFile(ByVal iReader As BinaryReader) As Boolean
        Try
            Dim nCount As Integer = iReader.ReadInt32
            Dim i As Integer

            For i = 0 To nCount - 1
                Dim x, y, z As Double
                x = iReader.ReadDouble
                y = iReader.ReadDouble
                z = iReader.ReadDouble
                Me.Add(New On3dPoint(x, y, z))
            Next
            Return True
        Catch e As Exception
            Return False
        End Try
    End Function

#End Region

#Region "intersection"

    Public Enum PlaneIntersection
        Undetermined = -1
        Above = 0
        Below = 1
        Intersect = 2
    End Enum

    ''' <summary>
    ''' Vertices within 0.00001 of the plane are ignored, and the first vertex off it fixes Above or
    ''' Below. A later vertex on the other side returns Intersect at once, so distances 0.5,
    ''' 0.000001 and -0.2 give Above, then no change, then Intersect.
    ''' </summary>
    Public Function PlaneFacetIntersectionType(ByVal plane As OnPlane) As PlaneIntersection

        Dim distance As Double
        Dim Output As PlaneIntersection = PlaneIntersection.Undetermined

        Dim tolerance As Double = 0.00001

        Dim i As Integer

        For i = 0 To Me.Count - 1
            distance = plane.DistanceTo(Me(i))
            If Math.Abs(distance) > tolerance Then
                If distance > 0 Then
                    If Output = PlaneIntersection.Below Then
                        Return PlaneIntersection.Intersect
                    Else
                        Output = PlaneIntersection.Above
                    End If
                Else
                    If Output = PlaneIntersection.Above Then
                        Return PlaneIntersection.Intersect
                    Else
                        Output = PlaneIntersection.Below
                    End If
                End If
            End If
        Next

        ' An empty facet, or one lying within tolerance of the plane, counts as Above.
        If Output = PlaneIntersection.Undetermined Then Return PlaneIntersection.Above

        Return Output
    End Function

    ''' <summary>
    ''' Four vertices give segments 0-1, 1-2, 2-3 and the closing 3-0.
    ''' </summary>
    Public ReadOnly Property FaceSegments() As OnLine()
        Get
            Dim out(Me.Count - 1) As OnLine
            Dim i As Integer
            For i = 0 To Me.Count - 2
                out(i) = New OnLine(Me(i), Me(i + 1))
            Next
            out(Me.Count - 1) = New OnLine(Me.LastItem, Me.FirstItem)
            Return out
        End Get
    End Property

    ''' <summary>
    ''' Cuts the facet in place, keeping the part on the plane's positive side, and returns the cut
    ''' segment. It returns Nothing when the plane misses or only touches the facet, or when no
    ''' original vertex lies on the positive side.
    ''' </summary>
    Public Function SliceCell(ByVal cPlane As OnPlane) As OnLine

        Dim Intersectionpoints As New On3dPointArray

        Dim i As Integer = -1
        Dim sl As OnLine
        Dim ip As Double

        Do
            i += 1
            If i = Me.Count Then Exit Do
            Dim a As Integer = (i + 1) Mod Me.Count
            sl = New OnLine(Me(i), Me(a))

            If OnUtil.ON_Intersect(sl, cPlane, ip) Then
                ' Excluding ip = 0 records a crossing that lies exactly at a shared vertex only
                ' once, as the end of the previous edge.
                If ip > 0 AndAlso ip <= 1 Then

                    Me.Insert(New VoronoiCell.VoronoiNetworkVertex(sl.PointAt(ip), True), i + 1)

                    Intersectionpoints.Append(sl.PointAt(ip))

                    If Intersectionpoints.Count = 2 Then Exit Do
                    ' Together with the loop's own increment, this steps over the inserted
                    ' crossing and the second half of the split edge, so the walk resumes at the
                    ' original next vertex.
                    i += 1

                End If
            End If
        Loop

        If Intersectionpoints.Count = 0 Then Return Nothing
        If Intersectionpoints.Count = 1 Then
            ' the plane only touches the facet: drop the vertex inserted for that crossing
            For i = 0 To Me.Count - 1
                If Me(i).IsNew Then Me(i) = Nothing
            Next
            Me.RemoveNulls()
            Return Nothing
        End If

        Dim initial As Integer = -1

        For i = 0 To Me.Count - 1
            If Not Me(i).IsNew Then
                If cPlane.DistanceTo(Me(i)) > 0 Then
                    initial = i
                    Exit For
                End If
            End If
        Next

        If initial = -1 Then Return Nothing

        ' start on a kept vertex and toggle at each crossing; old vertices passed while keeping is
        ' False lie on the negative side and are removed
        Dim keeping As Boolean = True

        Dim j As Integer = initial

        ' For ring A P B C Q D with A positive, P turns keeping off, B and C are removed, Q turns
        ' keeping back on, and D and A stay, leaving A P Q D. Clearing IsNew lets later slices
        ' treat these crossings as ordinary corners.
        For i = 0 To Me.Count - 1
            j += 1
            j = j Mod (Me.Count)

            If Me(j).IsNew Then
                Me(j).IsNew = False
                keeping = Not keeping

            Else
                If keeping = False Then
                    Me(j) = Nothing
                End If
            End If

        Next

        Me.RemoveNulls()

        Return New OnLine(Intersectionpoints(0), Intersectionpoints(1))
    End Function

    ''' <summary>
    ''' Fan-triangulates from vertex 0 into Count - 2 triangles, three for a pentagon, which covers
    ''' the facet when it is convex.
    ''' </summary>
    Public Function Mesh(ByVal site As IOn3dPoint) As OnMesh
        Dim output As New OnMesh(Me.Count - 2, Me.Count, True, False)

        Dim i As Integer

        output.m_F.SetCount(output.m_F.Capacity)
        output.m_V.SetCount(output.m_V.Capacity)

        For i = 0 To Me.Count - 1
            output.SetVertex(i, Me(i))
        Next

        For i = 0 To Me.Count - 3
            output.SetTriangle(i, 0, i + 1, i + 2)
        Next

        output.ComputeFaceNormals()
        output.ComputeVertexNormals()


        Dim p As OnPlane = Me.FacetPlane
        Dim cp As On3dPoint = p.ClosestPointTo(site)
        Dim v As New On3dVector(output.m_FN(0).x, output.m_FN(0).y, output.m_FN(0).z)

        ' If stepping along the first face normal from the site's projection moves toward the
        ' site, flipping makes the normals point away from it.
        If site.DistanceTo(cp + v) < site.DistanceTo(cp - v) Then
            output.Flip()
        End If

        Return output
    End Function

    Public Function Boundary() As OnPolyline

        Dim p As New OnPolyline

        For Each vertex As VoronoiCell.VoronoiNetworkVertex In Me
            p.Append(New On3dPoint(vertex))
        Next

        p.Append(New On3dPoint(Me.FirstItem))
        Return p
    End Function

    Public Function BRepFace() As OnBrep
        Dim bd As OnPolyline = Boundary()
        If bd Is Nothing Then Return Nothing
        Dim p As New OnPolylineCurve(bd)
        Dim output() As OnBrep = Nothing

        Dim c(0) As OnCurve
        c(0) = p

        RhinoMakePlanarBreps(c, output)
        If output Is Nothing Then Return Nothing

        Return output(0)
    End Function

#End Region

#Region "sorting"

    ''' <summary>
    ''' Orders facets by vertex count alone, so facets with equal counts compare as equal. obj must
    ''' be a VoronoiBubbleFacet.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim f As VoronoiBubbleFacet = obj
        Return Me.Count.CompareTo(f.Count)
    End Function

#End Region

End Class

End Namespace
