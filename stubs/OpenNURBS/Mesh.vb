' Stand-in for the CAD host's SDK (RMA.OpenNURBS): meshes, with real normals, culling,
' appending and vertex valence.
Namespace OpenNURBS

    ''' <summary>
    ''' A triangle repeats its third index in the fourth place.
    ''' </summary>
    Public Class OnMeshFace
        Public vi(3) As Integer
        Public ReadOnly Property IsTriangle() As Boolean
            Get
                Return vi(2) = vi(3)
            End Get
        End Property
    End Class

    Public Class OnMeshFaceArray
        Inherits OnArray(Of OnMeshFace)
        Public Sub New(ByVal capacity As Integer)
            MyBase.New(capacity)
        End Sub
        Protected Overrides Function NewItem() As OnMeshFace
            Return New OnMeshFace()
        End Function
    End Class

    Public Class IOnMesh
        Inherits OnGeometry
        Public m_V As New On3fPointArray()
    End Class

    Public Class IOnMeshTopology
        Friend m_Valence() As Integer
        Public Function TopVertex(ByVal i As Integer) As OnMeshTopologyVertex
            Return New OnMeshTopologyVertex(m_Valence(i))
        End Function
    End Class

    Public Class OnMeshTopologyVertex
        Public m_tope_count As Integer
        Public Sub New(ByVal count As Integer)
            m_tope_count = count
        End Sub
    End Class

    Public Class OnMeshVertexRef
        Protected m_Topology As IOnMeshTopology
        Protected m_Index As Integer
        Public Sub New(ByVal topology As IOnMeshTopology, ByVal index As Integer)
            m_Topology = topology : m_Index = index
        End Sub
        Public ReadOnly Property MeshTopologyVertex() As OnMeshTopologyVertex
            Get
                Return m_Topology.TopVertex(m_Index)
            End Get
        End Property
    End Class

    Public Class OnMesh
        Inherits IOnMesh
        Public m_F As OnMeshFaceArray
        Public m_N As New On3fVectorArray()
        Public m_FN As New On3fVectorArray()
        Public m_C As New ArrayOnColor()
        Public m_T As New On2fPointArray()
        ''' <summary>
        ''' Built on first use and dropped by every call that changes the faces.
        ''' </summary>
        Private m_Topology As IOnMeshTopology

        Public Sub New()
            m_F = New OnMeshFaceArray(0)
        End Sub
        ''' <summary>
        ''' Both flags are ignored here, whereas openNURBS uses them to reserve room in the
        ''' vertex-normal and texture-coordinate arrays as well.
        ''' </summary>
        Public Sub New(ByVal faceCount As Integer, ByVal vertexCount As Integer, ByVal bVertexNormals As Boolean, ByVal bTextureCoords As Boolean)
            m_F = New OnMeshFaceArray(faceCount)
            m_V = New On3fPointArray(vertexCount)
        End Sub
        Public Sub New(ByVal other As OnMesh)
            Me.New()
            Append(other)
        End Sub

        Public ReadOnly Property VertexCount() As Integer
            Get
                Return m_V.Count
            End Get
        End Property
        ''' <summary>
        ''' This overload and the next always return True; openNURBS returns false for a negative
        ''' index or one past the vertex count, but here such an index throws from the underlying
        ''' list.
        ''' </summary>
        Public Function SetVertex(ByVal i As Integer, ByVal p As IOn3dPoint) As Boolean
            m_V(i) = New On3fPoint(CSng(p.x), CSng(p.y), CSng(p.z))
            Return True
        End Function
        Public Function SetVertex(ByVal i As Integer, ByVal p As IOn3fPoint) As Boolean
            m_V(i) = New On3fPoint(p.x, p.y, p.z)
            Return True
        End Function
        Public Function SetQuad(ByVal f As Integer, ByVal a As Integer, ByVal b As Integer, ByVal c As Integer, ByVal d As Integer) As Boolean
            Dim face As New OnMeshFace()
            face.vi = New Integer() {a, b, c, d}
            m_F(f) = face
            m_Topology = Nothing
            Return True
        End Function
        Public Function SetTriangle(ByVal f As Integer, ByVal a As Integer, ByVal b As Integer, ByVal c As Integer) As Boolean
            Return SetQuad(f, a, b, c, c)
        End Function

        ''' <summary>
        ''' Adds the other mesh's vertices, faces (re-indexed) and per-vertex data.
        ''' </summary>
        Public Function Append(ByVal other As OnMesh) As Boolean
            m_Topology = Nothing
            Dim offset As Integer = m_V.Count
            For Each p As On3fPoint In other.m_V : m_V.Append(New On3fPoint(p.x, p.y, p.z)) : Next
            For Each f As OnMeshFace In other.m_F
                Dim nf As New OnMeshFace()
                For k As Integer = 0 To 3 : nf.vi(k) = f.vi(k) + offset : Next
                m_F.Append(nf)
            Next
            For Each c As OnColor In other.m_C : m_C.Append(New OnColor(c)) : Next
            For Each n As On3fVector In other.m_N : m_N.Append(New On3fVector(n.x, n.y, n.z)) : Next
            For Each n As On3fVector In other.m_FN : m_FN.Append(New On3fVector(n.x, n.y, n.z)) : Next
            For Each t As On2fPoint In other.m_T : m_T.Append(New On2fPoint(t.x, t.y)) : Next
            Return True
        End Function

        Private Function Vertex3d(ByVal i As Integer) As On3dPoint
            Return New On3dPoint(m_V(i).x, m_V(i).y, m_V(i).z)
        End Function
        ''' <summary>
        ''' Area-weighted normal of a face: half the cross product of its diagonals.
        ''' </summary>
        Private Function FaceNormal(ByVal f As OnMeshFace) As On3dVector
            Dim d1 As On3dVector = Vertex3d(f.vi(2)) - Vertex3d(f.vi(0))
            Dim d2 As On3dVector = Vertex3d(f.vi(3)) - Vertex3d(f.vi(1))
            If f.IsTriangle Then d2 = Vertex3d(f.vi(2)) - Vertex3d(f.vi(1)) : d1 = Vertex3d(f.vi(1)) - Vertex3d(f.vi(0))
            Return OnUtil.ON_CrossProduct(d1, d2) * 0.5
        End Function
        Public Function ComputeFaceNormals() As Boolean
            m_FN = New On3fVectorArray()
            For Each f As OnMeshFace In m_F
                Dim n As On3dVector = FaceNormal(f) : n.Unitize()
                m_FN.Append(New On3fVector(CSng(n.x), CSng(n.y), CSng(n.z)))
            Next
            Return True
        End Function
        Public Function ComputeVertexNormals() As Boolean
            Dim sums(m_V.Count - 1) As On3dVector
            For i As Integer = 0 To m_V.Count - 1 : sums(i) = New On3dVector(0, 0, 0) : Next
            For Each f As OnMeshFace In m_F
                Dim n As On3dVector = FaceNormal(f)
                For Each v As Integer In f.vi.Distinct()
                    sums(v).x += n.x : sums(v).y += n.y : sums(v).z += n.z
                Next
            Next
            m_N = New On3fVectorArray()
            For Each s As On3dVector In sums
                s.Unitize()
                m_N.Append(New On3fVector(CSng(s.x), CSng(s.y), CSng(s.z)))
            Next
            Return True
        End Function
        ''' <summary>
        ''' Removes faces with repeated corners or no area; returns how many went.
        ''' </summary>
        Public Function CullDegenerateFaces() As Integer
            m_Topology = Nothing
            Dim removed As Integer = 0
            For i As Integer = m_F.Count - 1 To 0 Step -1
                Dim f As OnMeshFace = m_F(i)
                Dim distinctCorners As Integer = f.vi.Distinct().Count()
                If distinctCorners < 3 OrElse (f.IsTriangle AndAlso f.vi(0) = f.vi(1)) OrElse FaceNormal(f).Length = 0.0 Then
                    m_F.RemoveAt(i) : removed += 1
                    If m_FN.Count > i Then m_FN.RemoveAt(i)
                End If
            Next
            Return removed
        End Function
        ''' <summary>
        ''' Removes vertices no face uses, keeping colours, normals and texture points aligned.
        ''' </summary>
        Public Function CullUnusedVertices() As Integer
            Dim used(m_V.Count - 1) As Boolean
            For Each f As OnMeshFace In m_F
                For Each v As Integer In f.vi : used(v) = True : Next
            Next
            Dim map(m_V.Count - 1) As Integer
            Dim n As Integer = 0
            For i As Integer = 0 To m_V.Count - 1
                If used(i) Then map(i) = n : n += 1 Else map(i) = -1
            Next
            Dim removed As Integer = m_V.Count - n
            If removed = 0 Then Return 0
            m_Topology = Nothing
            For Each f As OnMeshFace In m_F
                For k As Integer = 0 To 3 : f.vi(k) = map(f.vi(k)) : Next
            Next
            Dim count As Integer = m_V.Count
            m_V = Compact(Of On3fPointArray, On3fPoint)(m_V, used, count)
            If m_C.Count = count Then m_C = Compact(Of ArrayOnColor, OnColor)(m_C, used, count)
            If m_N.Count = count Then m_N = Compact(Of On3fVectorArray, On3fVector)(m_N, used, count)
            If m_T.Count = count Then m_T = Compact(Of On2fPointArray, On2fPoint)(m_T, used, count)
            Return removed
        End Function
        Private Shared Function Compact(Of TArray As {OnArray(Of TItem), New}, TItem)(ByVal arr As TArray, ByVal keep() As Boolean, ByVal count As Integer) As TArray
            Dim result As New TArray()
            For i As Integer = 0 To count - 1
                If keep(i) Then result.Append(arr(i))
            Next
            Return result
        End Function

        ''' <summary>
        ''' Vertex valence: the number of distinct edges at each vertex.
        ''' </summary>
        Public ReadOnly Property Topology() As IOnMeshTopology
            Get
                ' Valence here is counted per mesh vertex index, whereas openNURBS topology merges
                ' mesh vertices at identical locations into one topological vertex, so coincident
                ' vertices would share their edge count there.
                If m_Topology IsNot Nothing Then Return m_Topology
                Dim neighbours(m_V.Count - 1) As HashSet(Of Integer)
                For i As Integer = 0 To m_V.Count - 1 : neighbours(i) = New HashSet(Of Integer) : Next
                For Each f As OnMeshFace In m_F
                    Dim corners() As Integer = If(f.IsTriangle, New Integer() {f.vi(0), f.vi(1), f.vi(2)}, f.vi)
                    For k As Integer = 0 To corners.Length - 1
                        Dim a As Integer = corners(k), b As Integer = corners((k + 1) Mod corners.Length)
                        If a <> b Then neighbours(a).Add(b) : neighbours(b).Add(a)
                    Next
                Next
                Dim top As New IOnMeshTopology()
                ReDim top.m_Valence(m_V.Count - 1)
                For i As Integer = 0 To m_V.Count - 1 : top.m_Valence(i) = neighbours(i).Count : Next
                m_Topology = top
                Return top
            End Get
        End Property
        Public Function VertexRef(ByVal i As Integer) As OnMeshVertexRef
            Return New OnMeshVertexRef(Topology, i)
        End Function

        ''' <summary>
        ''' Reverses every face's winding and every normal.
        ''' </summary>
        Public Sub Flip()
            For Each f As OnMeshFace In m_F
                If f.IsTriangle Then f.vi = New Integer() {f.vi(0), f.vi(2), f.vi(1), f.vi(1)} Else Array.Reverse(f.vi)
            Next
            For Each n As On3fVector In m_N : n.x = -n.x : n.y = -n.y : n.z = -n.z : Next
            For Each n As On3fVector In m_FN : n.x = -n.x : n.y = -n.y : n.z = -n.z : Next
        End Sub

        Public Overrides Function BoundingBox() As OnBoundingBox
            Dim pts As New List(Of On3dPoint)
            For i As Integer = 0 To m_V.Count - 1 : pts.Add(Vertex3d(i)) : Next
            Return OnBoundingBox.Of3d(pts)
        End Function
        Public Overrides Function ObjectType() As IOn.object_type
            Return IOn.object_type.mesh_object
        End Function
        Public Overrides Function Describe() As String
            Dim box As OnBoundingBox = BoundingBox()
            Return String.Format("mesh vertices={0} faces={1} colours={2} box=({3})-({4})", m_V.Count, m_F.Count, If(m_C.Count > 0 AndAlso m_C.Count = m_V.Count, "yes", "no"), box.m_min, box.m_max)
        End Function
    End Class

End Namespace
