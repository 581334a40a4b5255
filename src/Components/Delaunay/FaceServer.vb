' Holds the triangles of a Delaunay triangulation built over a VertexServer's points, along with
' what is derived from them: area and ratio statistics, neighbour lookups, edge sets, cull tags
' and a painted mesh. Prepare clears the server and adds noise to the vertices, and Recover
' removes that noise again. In between, the nested DelaunayProcess triangulates the UV coordinates
' inside four far corner points, hands the finished faces back to this server, recomputes their
' properties and reapplies the cullers. Edges, naked edges, the bounding box and the mesh are lazy
' caches, and changes to faces or cull tags destroy them so they rebuild on the next read. Culled
' faces are left out of the mesh, the edge sets and TotalArea.
Imports PointConstruct.RhLib.Collections
Imports PointConstruct.RhLib.Caching
Namespace Components.Delaunay
Public Class FaceServer
    Inherits IPointConstructAlgorithm.AbstractPointConstructAlgorithm(Of Face)
    Implements ICopyReferenceType(Of FaceServer)

    ''' <summary>
    ''' Cullers run in list order by SolveCullTags, and each one sets Cull flags on this server's
    ''' faces.
    ''' </summary>
    Protected m_CullerServer As New SmartArray(Of ICuller)()
    ''' <summary>
    ''' The culler browser opened by the CULLSERVER string; it is kept so that CLOSECULLSERVER can
    ''' apply its cullers and close it.
    ''' </summary>
    Protected m_CullerBrowser As GUI.CullerBrowser
    Public Sub New(ByVal nVertexServer As VertexServer)
        MyBase.New(nVertexServer)
        ' Project is called on the shared VertexServer, and the UVW painter becomes the default
        ' shader.
        nVertexServer.Project()
        Me.Painter = New Painters.UVWPainter
    End Sub
    Public Sub New(ByVal nVertexServer As VertexServer, ByVal InitialCapacity As Integer)
        MyClass.New(nVertexServer)
        Me.Capacity = InitialCapacity
    End Sub
    ''' <summary>
    ''' A shallow copy: the face array is new, but Array.Copy copies the Face references, so both
    ''' servers share the same Face objects, unlike CastCopy.
    ''' </summary>
    Public Sub New(ByVal nOther As FaceServer)
        MyBase.New(nOther.VertexServer)
        Me.m_T = New Face(nOther.Count - 1) {}
        Array.Copy(nOther.m_T, Me.m_T, nOther.Count)
        RepairBookkeeping()
    End Sub
    Public Overrides ReadOnly Property Description As String
        Get
            Return "Compute a delaunay triangulation through" & _
            " a set of unorganized points"
        End Get
    End Property
    Public Overrides ReadOnly Property Name As String
        Get
            Return "Delaunay"
        End Get
    End Property
    Public Property CullerServer() As SmartArray(Of ICuller)
        Get
            Return m_CullerServer
        End Get
        Set(ByVal value As SmartArray(Of ICuller))
            m_CullerServer = value
        End Set
    End Property
    Public Function CastCopy() As FaceServer Implements ICopyReferenceType(Of FaceServer).CastCopy
        ' The copy is built through the first constructor, so it gets a fresh UVWPainter rather
        ' than this server's painter, and Project runs on the VertexServer again.
        Dim copy As New FaceServer(Me.VertexServer)
        copy.m_Capacity = Me.m_Capacity
        copy.m_Count = Me.m_Count
        copy.m_Sorted = Me.m_Sorted

        ' Cached results are handed across so the copy does not have to recompute its edges,
        ' bounding box or mesh.
        copy.cache_Edges.Cache = cache_Edges.Cache
        copy.cache_NakedEdges.Cache = cache_NakedEdges.Cache
        copy.cache_BBox.Cache = cache_BBox.Cache
        copy.cache_MeshManifestation.Cache = cache_MeshManifestation.Cache
        copy.cache_MeshManifestationObject.Cache = cache_MeshManifestationObject.Cache
        If Me.Count = 0 Then Return copy
        ' Each face is deep-copied through Face.CastCopy, and empty slots stay Nothing.
        copy.m_T = New Face(m_T.GetUpperBound(0)) {}
        For t = 0 To m_T.GetUpperBound(0)
            If m_T(t) Is Nothing Then Continue For
            copy.m_T(t) = Me.m_T(t).CastCopy
        Next
        Return copy
    End Function


    Public ReadOnly Property HighestRatio() As Double
        Get
            ' On an empty list this returns Double.MinValue. The unrestricted statistics below
            ' include culled faces; only TotalArea skips them.
            Dim highest_ratio As Double = Double.MinValue
            For Each t In m_T
                highest_ratio = Math.Max(highest_ratio, t.Props.Ratio)
            Next
            Return highest_ratio
        End Get
    End Property
    ''' <summary>
    ''' Limits the scan to the face indices given. For example, the ratios {1.2, 3.5} at indices {4,
    ''' 7} give 3.5.
    ''' </summary>
    Public ReadOnly Property HighestRatio(ByVal iLimitToList As SmartInt32Array) As Double
        Get
            Dim highest_ratio As Double = Double.MinValue
            For Each ti In iLimitToList
                highest_ratio = Math.Max(highest_ratio, Me(ti).Props.Ratio)
            Next
            Return highest_ratio
        End Get
    End Property
    Public ReadOnly Property LowestRatio() As Double
        Get
            Dim lowest_ratio As Double = Double.MaxValue
            For Each t In m_T
                lowest_ratio = Math.Min(lowest_ratio, t.Props.Ratio)
            Next
            Return lowest_ratio
        End Get
    End Property
    ReadOnly Property LowestRatio(ByVal iLimitToList As SmartInt32Array) As Double
        Get
            Dim lowest_ratio As Double = Double.MaxValue
            For Each ti In iLimitToList
                lowest_ratio = Math.Min(lowest_ratio, Me(ti).Props.Ratio)
            Next
            Return lowest_ratio
        End Get
    End Property
    ReadOnly Property LargestArea() As Double
        Get
            Dim largest_area As Double = Double.MinValue
            For Each t In m_T
                largest_area = Math.Max(largest_area, t.Props.Area)
            Next
            Return largest_area
        End Get
    End Property
    ReadOnly Property LargestArea(ByVal iLimitToList As SmartInt32Array) As Double
        Get
            Dim largest_area As Double = Double.MinValue
            For Each ti In iLimitToList
                largest_area = Math.Max(largest_area, Me(ti).Props.Area)
            Next
            Return largest_area
        End Get
    End Property
    ReadOnly Property SmallestArea() As Double
        Get
            Dim smallest_area As Double = Double.MaxValue
            For Each t In m_T
                smallest_area = Math.Min(smallest_area, t.Props.Area)
            Next
            Return smallest_area
        End Get
    End Property
    ReadOnly Property SmallestArea(ByVal iLimitToList As SmartInt32Array) As Double
        Get
            Dim smallest_area As Double = Double.MaxValue
            For Each ti In iLimitToList
                smallest_area = Math.Min(smallest_area, Me(ti).Props.Area)
            Next
            Return smallest_area
        End Get
    End Property
    ReadOnly Property TotalArea() As Double
        Get
            Dim total_area As Double = 0.0
            ' Only unculled faces count, so the total matches the faces that the mesh shows.
            For Each t In Me
                If t.Cull Then Continue For
                total_area += t.Props.Area
            Next
            Return total_area
        End Get
    End Property
    Delegate Function FaceFilter(ByVal iFace As Face) As Boolean
    Delegate Function FacePropExtracter(ByVal iFace As Face) As Double
    ''' <summary>
    ''' Indices come out in ascending face order; an empty server gives an empty list, not Nothing.
    ''' </summary>
    Public Function FilteredIndexList(ByVal iFilter As FaceFilter) As SmartInt32Array
        Dim index_list As New SmartInt32Array
        If Me.Count = 0 Then Return index_list
        For t = 0 To Me.Count - 1
            If iFilter.Invoke(m_T(t)) Then index_list.Add(t)
        Next
        Return index_list
    End Function
    ''' <summary>
    ''' The result is parallel to the faces, so item i belongs to face i; pass FaceAreaDelegate,
    ''' FaceRatioDelegate or FaceCCRadiusDelegate as the extractor.
    ''' </summary>
    Public Function NumericPropList(ByVal iPropertyExtractor As FacePropExtracter) As SmartDoubleArray
        Dim list As New SmartDoubleArray()
        If Me.Count = 0 Then Return list
        list.Count = Me.Count
        For i = 0 To Me.Count - 1
            list(i) = iPropertyExtractor.Invoke(m_T(i))
        Next
        Return list
    End Function

    ''' <summary>
    ''' Gathers the other two corners of every face that uses the vertex, culled faces included,
    ''' then sorts and drops repeats. For example, faces (5,1,2) and (5,2,3) with index 5 give
    ''' 1,2,2,3, which becomes 1,2,3. Returns Nothing, not an empty list, when no face uses the
    ''' vertex.
    ''' </summary>
    Public Function AdjacentNodes(ByVal index As Integer) As SmartInt32Array
        Dim flat_list As New SmartInt32Array
        For Each t In Me
            If t.A = index Then
                flat_list.Add(t.B)
                flat_list.Add(t.C)
            ElseIf t.B = index Then
                flat_list.Add(t.A)
                flat_list.Add(t.C)
            ElseIf t.C = index Then
                flat_list.Add(t.A)
                flat_list.Add(t.B)
            End If
        Next
        If flat_list.Count = 0 Then Return Nothing
        flat_list.Sort()
        Dim list As New SmartInt32Array
        list.Add(flat_list.FirstItem())
        For i = 1 To flat_list.Count - 1
            If flat_list(i) <> flat_list(i - 1) Then list.Add(flat_list(i))
        Next
        Return list
    End Function

    ''' <summary>
    ''' Returns the indices of unculled faces that use the vertex, or an empty list when there are
    ''' none.
    ''' </summary>
    Public Function AdjacentFaces(ByVal vertexIndex As Integer) As SmartInt32Array
        Dim list As New SmartInt32Array()
        For f = 0 To Me.Count - 1
            If Me(f).Cull Then Continue For
            If Me(f)(vertexIndex) >= 0 Then list.Add(f)
        Next
        Return list
    End Function

    ''' <summary>
    ''' Grows a neighbourhood of vertex indices around the vertex base, despite the face-oriented
    ''' names. Each round takes the unculled faces around the vertices added last, collects their
    ''' corners, and keeps those not already listed. Depth 0 returns only base, and depth 1 returns
    ''' base plus its direct neighbours.
    ''' </summary>
    Public Function CreateLocalIndexList(ByVal base As Integer, ByVal depth As Integer) As SmartInt32Array
        Dim total_index_list As New SmartInt32Array
        Dim newer_faces As New SmartInt32Array
        Dim older_faces As New SmartInt32Array
        Dim working_face_list As New SmartInt32Array

        total_index_list.Add(base)
        newer_faces.Add(base)
        For r = 1 To depth
            working_face_list.Clear()
            ' This leaves room for about six faces per vertex.
            working_face_list.Capacity = newer_faces.Count * 6
            For Each nf In newer_faces
                working_face_list.Add(Me.AdjacentFaces(nf))
            Next

            working_face_list.RemoveSortedDuplicates(False)

            older_faces.Clear()
            older_faces.Capacity = working_face_list.Count * 3

            For Each wf In working_face_list
                older_faces.Add(Me(wf).A)
                older_faces.Add(Me(wf).B)
                older_faces.Add(Me(wf).C)
            Next

            ' Vertices found in earlier rounds are dropped, so each round adds only the new outer
            ' ring.
            older_faces.RemoveSimilar(total_index_list)

            older_faces.RemoveSortedDuplicates(False)

            total_index_list.Add(older_faces)

            ' newer_faces now refers to this array, so older_faces needs a new one; clearing it
            ' next round would otherwise wipe the frontier.
            newer_faces = older_faces
            older_faces = New SmartInt32Array


        Next

        Return total_index_list
    End Function
#Region "Calculated/Hidden Properties"

    Protected Overrides Function ComputeBoundingbox() As OnBox
        ' A cached mesh has culled faces and unused vertices removed, so its box can be tighter
        ' than the XYZ box of every vertex.
        If cache_MeshManifestation.IsCache() Then _
        Return New OnBox(cache_MeshManifestation.Cache.BoundingBox())
        Return VertexServer.XYZBoundingBox
    End Function
    Public Shared Function FaceAreaDelegate(ByVal iFace As Face) As Double
        Return iFace.Props.Area
    End Function
    Public Shared Function FaceRatioDelegate(ByVal iFace As Face) As Double
        Return iFace.Props.Ratio
    End Function
    Public Shared Function FaceCCRadiusDelegate(ByVal iFace As Face) As Double
        Return iFace.CCRadius
    End Function
#End Region

#Region "Participating"
    ''' <summary>
    ''' Offers the culler types by name; the one picked asks for its settings and joins
    ''' CullerServer. True when a culler was added.
    ''' </summary>
    Public Function PromptForCullers() As Boolean
        ' The server is attached before the settings prompt runs. If the prompt is cancelled, this
        ' returns False and the culler is never added.
        Dim culler As Cullers.AbstractCuller = VertexServer.PromptForInstanceObject(GetType(ICuller), "Add a culler", "")
        If culler Is Nothing Then Return False
        culler.FaceServer = Me
        If Not culler.PromptForSettings() Then Return False
        CullerServer.Add(culler)
        Return True
    End Function
    Public Overrides Function PromptForPainter() As Boolean
        Dim inst = VertexServer.PromptForInstanceObject(GetType(Painters.AbstractDelaunayPainter), "Select a surface shader", Painter.Name)
        If inst Is Nothing Then Return False
        Dim inst_p = CType(inst, Painters.AbstractDelaunayPainter)
        If Not inst_p.PromptForSettings(Me) Then Return False
        Me.Painter = inst_p
        ' Dropping both mesh caches makes the next read rebuild the mesh, and
        ' ComputeMeshManifestation paints it with the new painter.
        Me.cache_MeshManifestation.DestroyCache()
        Me.cache_MeshManifestationObject.DestroyCache()
        Return True
    End Function

#End Region

#Region "Mesh Manifestation"
    Protected Overrides Function ComputeMeshManifestation() As RMA.OpenNURBS.OnMesh
        If Me.VertexServer Is Nothing Then Return Nothing
        If Me.Count = 0 Then Return Nothing

        ' Space is reserved for all faces and vertices, with vertex normals and texture
        ' coordinates enabled.
        Dim mesh As New RMA.OpenNURBS.OnMesh(Me.Count, Me.VertexServer.Count, True, True)

        Dim uvw_box As OnBox = Me.VertexServer.UVWBoundingBox
        Dim img_i As Integer = -1
        ' load the mesh render vertices
        For i = 0 To VertexServer.Count - 1
            mesh.SetVertex(i, VertexServer(i).XYZPoint)

            Dim uv = New RMA.OpenNURBS.On2fPoint
            ' UV is normalised to 0..1 over the UVW box. For example, U = 3 in a box from 2 to 6
            ' gives 0.25.
            uv.x = CSng((VertexServer(i).U - uvw_box.m_min.x) / (uvw_box.m_max.x - uvw_box.m_min.x))
            uv.y = CSng((VertexServer(i).V - uvw_box.m_min.y) / (uvw_box.m_max.y - uvw_box.m_min.y))
            mesh.m_T.Append(uv)
        Next i
        img_i = -1
        ' load the mesh faces
        For t = 0 To Me.Count - 1
            If m_T(t).Cull Then Continue For
            ' Culled faces are skipped, and img_i packs the kept ones densely from mesh face 0.
            img_i += 1
            mesh.SetTriangle(img_i, Me(t).A, Me(t).B, Me(t).C)
        Next t
        ' Normals are computed before painting, so painters such as those using ShadeMesh can read
        ' them.
        mesh.ComputeVertexNormals()
        mesh.ComputeFaceNormals()

        ' Painting runs while mesh vertex i is still server vertex i, before unused vertices are
        ' culled below.
        Painter.Paint(Me, mesh)

        mesh.CullDegenerateFaces()
        mesh.CullUnusedVertices()

        Return mesh
    End Function
#End Region


    ''' <summary>
    ''' Each culler's feedback is drawn over the painted solution.
    ''' </summary>
    Public Overrides Sub RenderInRhinoView(ByVal dp As RMA.Rhino.MRhinoDisplayPipeline, ByVal att As RMA.Rhino.MDisplayPipelineAttributes)
        MyBase.RenderInRhinoView(dp, att)
        For Each c In CullerServer
            c.RenderCuller(dp, att)
        Next
    End Sub

    Public Overrides Sub Clear()
        DestroyCaches()
        MyBase.Clear()
    End Sub
    Public Overrides Sub DestroyCaches()
        MyBase.DestroyCaches()
        cache_Edges.DestroyCache()
        cache_NakedEdges.DestroyCache()
    End Sub

    Public Sub SolveCullTags()
        If Me.Count = 0 Then Return
        For t = 0 To Me.Count - 1
            ' All tags are reset first, so the tags afterwards come only from the cullers now in
            ' CullerServer.
            m_T(t).Cull = False
        Next
        If CullerServer.Count = 0 Then Return
        For Each c In CullerServer
            c.CullFaces()
        Next

    End Sub
#Region "Caching"
    ''' <summary>
    ''' Both caches fill on first read through the Gather functions and are emptied by
    ''' DestroyCaches.
    ''' </summary>
    Protected cache_Edges As New CacheObject(Of EdgeServer)(AddressOf GatherAllEdges)
    Protected cache_NakedEdges As New CacheObject(Of EdgeServer)(AddressOf GatherNakedEdges)

    Public ReadOnly Property AllEdges() As EdgeServer
        Get
            Return cache_Edges.Cache
        End Get
    End Property
    Public ReadOnly Property NakedEdges() As EdgeServer
        Get
            Return cache_NakedEdges.Cache
        End Get
    End Property


    Protected Function GatherAllEdges() As EdgeServer
        Dim edge_server As New EdgeServer
        If Count = 0 Then Return edge_server
        ' Each unculled face gives three edges, so an edge shared by two faces appears twice.
        edge_server.Capacity = 3 * Count
        For Each t In m_T
            If t.Cull Then Continue For
            edge_server.Add(New Edge(t.A, t.B))
            edge_server.Add(New Edge(t.B, t.C))
            edge_server.Add(New Edge(t.C, t.A))
        Next
        edge_server.Shrink()
        Return edge_server
    End Function
    Protected Function GatherNakedEdges() As EdgeServer
        'Examines face mother servers for husbandless edge sets
        Dim edge_server = cache_Edges.Cache.CastCopy
        edge_server.RemoveDuplicates(True)
        Return edge_server
    End Function
    Public Sub RecomputeAllFaceProperties()
        If Me.Count = 0 Then Return
        For t = 0 To Count - 1
            ' The properties come from the current vertex positions, so this must be rerun after
            ' vertices move.
            m_T(t).ComputeProps(VertexServer)
        Next t
    End Sub
#End Region
#Region "Legacy Participating and Looping Functions"

#Region "IRhinoCommand Inheritence Functions"
    Public Overrides Sub Participate(ByVal iGetter As RMA.Rhino.MRhinoGet)
        'Add local options
        iGetter.AcceptNumber(True)
        iGetter.AcceptString(True)
        iGetter.SetCommandPrompt("Delaunay triangulation options")
        iGetter.AddCommandOption(New RMA.Rhino.MRhinoCommandOptionName("Cullers"))
        iGetter.AddCommandOption(New RMA.Rhino.MRhinoCommandOptionName("Shader"), New RMA.Rhino.MRhinoCommandOptionValue(Painter.Name))
    End Sub

    Public Overrides Function RespondToNumber(ByVal iNumber As Double) As Boolean
        ' Negative input is rejected with a message; an accepted value is stored as the
        ' VertexServer noise that Prepare applies.
        If iNumber < 0 Then
            RMA.Rhino.RhUtil.RhinoApp().Print("Noise values have to be equal to or larger than zero" & vbCrLf)
            Return False
        End If
        VertexServer.Noise = iNumber
        Return True
    End Function
    Public Overrides Function RespondToOption(ByVal iGetter As RMA.Rhino.MRhinoGet) As Boolean
        Select Case iGetter.Option().m_english_option_name
            Case "Cullers"
                If PromptForCullers() Then
                    ' The culler tags are reapplied with the new culler included, and caches are
                    ' dropped so that edges and the mesh exclude the newly culled faces.
                    SolveCullTags()
                    DestroyCaches()
                End If
                Return False
            Case "Shader"
                ' A new painter drops the mesh, which is painted again as it is rebuilt.
                If PromptForPainter() Then
                    cache_MeshManifestationObject.DestroyCache()
                End If
                Return False
        End Select
    End Function
    Public Overrides Function RespondToString(ByVal iString As String) As Boolean
        ' Matching ignores case.
        Select Case iString.ToUpper
            Case "BAKEUVW"
                RMA.Rhino.RhUtil.RhinoApp().ActiveDoc().AddPointCloudObject(Me.VertexServer.UVWCloud)
            Case "BAKEXYZ"
                RMA.Rhino.RhUtil.RhinoApp().ActiveDoc().AddPointCloudObject(Me.VertexServer.XYZCloud)
            Case "CULLSERVER"
                Dim browser = New PointConstruct.GUI.CullerBrowser
                browser.LoadServer(Me)
                ' The browser is shown modelessly over the main window; a second CULLSERVER
                ' replaces the stored reference.
                browser.Show(RMA.Rhino.RhUtil.RhinoApp().MainWnd())
                m_CullerBrowser = browser
            Case "CLOSECULLSERVER"
                ' The browser's OK sends this: its cullers are applied and it closes.
                If m_CullerBrowser Is Nothing Then Return False
                m_CullerBrowser.ApplyCullers()
                m_CullerBrowser.Close()
                m_CullerBrowser = Nothing
        End Select
    End Function
#End Region

#End Region

    Protected Overrides Sub Prepare()
        DestroyCaches()
        Clear()
        ' The noise added here is taken out again by Recover.
        VertexServer.ApplyNoise(PointConstruct.Components.VertexServer.NoiseAlgorithm.Add)
    End Sub
    Protected Overrides Function ProcessInstance() As IPointConstructAlgorithm.AbstractPointConstructAlgorithm(Of Face).Process
        Return New DelaunayProcess(Me)
    End Function
    Protected Overrides Sub Recover()
        ' A triangulation stopped half way leaves its four corners last. They go, with its faces.
        If VertexServer.LastItem.Tag = Vertex.VertexType.SuperTriangle Then
            Call New DelaunayProcess(Me).RemoveSuperTriangleVertices()
            Clear()
        End If
        ' This undoes the noise that Prepare added.
        VertexServer.ApplyNoise(PointConstruct.Components.VertexServer.NoiseAlgorithm.Remove)
        DestroyCaches()
    End Sub
    Protected NotInheritable Class DelaunayProcess
        Inherits IPointConstructAlgorithm.AbstractPointConstructAlgorithm(Of Face).Process
        ''' <summary>
        ''' m_fStatic is the server that receives the final faces. m_fDynamic holds the working
        ''' faces that new points may still split.
        ''' </summary>
        Private m_fStatic As FaceServer
        Private m_fDynamic As FaceServer

        Public Sub New(ByVal FaceServer As FaceServer)
            MyBase.New(FaceServer.VertexServer, "Delaunay")
            Me.m_fStatic = FaceServer
        End Sub

        ''' <summary>
        ''' The UVW box is scaled a millionfold about its centre so the four corners lie outside
        ''' every point and outside the circumcircle of every thin triangle on the hull: U from 0
        ''' to 2 becomes -999999 to 1000001. The corners follow the original vertices as n, n+1,
        ''' n+2 and n+3.
        ''' </summary>
        Protected Sub AddSuperTriangleVertices()
            Dim bbox As OnBox = Me.VertexServer.UVWBoundingBox
            Dim original_vertex_count As Integer = Me.VertexServer.Count
            Dim scale As New RMA.OpenNURBS.OnXform
            ' The box is scaled in place, so its corners are the far corners used below.
            scale.Scale(bbox.Center, 1000000)
            bbox.Transform(scale)

            Dim u, v As Double
            u = bbox.m_min.x
            v = bbox.m_min.y

            ' Each corner gets the same coordinates in both coordinate triples and is tagged
            ' SuperTriangle, which RemoveSuperTriangleVertices and Recover look for.
            Me.VertexServer.Add(New Vertex(u, _
                                           v, _
                                           0, _
                                           u, _
                                           v, _
                                           0, _
                                           Vertex.VertexType.SuperTriangle, _
                                           -1))
            u = bbox.m_min.x
            v = bbox.m_max.y
            Me.VertexServer.Add(New Vertex(u, _
                                           v, _
                                           0, _
                                           u, _
                                           v, _
                                           0, _
                                           Vertex.VertexType.SuperTriangle, _
                                           -1))
            u = bbox.m_max.x
            v = bbox.m_max.y
            Me.VertexServer.Add(New Vertex(u, _
                                           v, _
                                           0, _
                                           u, _
                                           v, _
                                           0, _
                                           Vertex.VertexType.SuperTriangle, _
                                           -1))
            u = bbox.m_max.x
            v = bbox.m_min.y
            Me.VertexServer.Add(New Vertex(u, _
                                           v, _
                                           0, _
                                           u, _
                                           v, _
                                           0, _
                                           Vertex.VertexType.SuperTriangle, _
                                           -1))

            ' m_fDynamic must already exist, as Internal_Process creates it before this call. The
            ' corners are n = (min,min), n+1 = (min,max), n+2 = (max,max) and n+3 = (max,min), so
            ' the two faces split the rectangle along the diagonal from n to n+2.
            m_fDynamic.Count = 2
            m_fDynamic(0) = New Face(original_vertex_count, _
                                     original_vertex_count + 2, _
                                     original_vertex_count + 1, _
                                     Me.VertexServer)

            m_fDynamic(1) = New Face(original_vertex_count, _
                                     original_vertex_count + 3, _
                                     original_vertex_count + 2, _
                                     Me.VertexServer)
        End Sub
        Friend Sub RemoveSuperTriangleVertices()
            ' Only the last vertex is checked, so a second call after the corners are gone does
            ' nothing. Otherwise the last four vertices are removed.
            If Me.VertexServer.LastItem.Tag <> Vertex.VertexType.SuperTriangle Then Return
            Me.VertexServer.Count -= 4
            Me.VertexServer.Shrink()
            Me.VertexServer.DestroyCaches()
        End Sub

        Protected Overrides Sub Internal_Process()
            Me.m_fStatic.Clear()
            Me.m_fDynamic = New FaceServer(Me.VertexServer)

            AddSuperTriangleVertices()

            ' A planar triangulation of n points has fewer than 2n faces, so this capacity covers
            ' the result.
            Me.m_fStatic.Capacity = 2 * Me.VertexServer.Count
            Dim working_edges As New EdgeServer
            Dim max_valid_vert_index As Integer

            ' Count includes the four corners, so i visits only the original points. For example,
            ' 10 points give a Count of 14 and i from 0 to 9.
            For i = 0 To Me.VertexServer.Count - 5
                ' For example, with 100 points plus 4 corners, point 50 reports about 48.
                m_Progress = 100 * i / Me.VertexServer.Count
                working_edges.Clear()
                working_edges.Capacity = 15
                For f = 0 To m_fDynamic.Count - 1
                    Dim T = m_fDynamic(f)
                    ' Faces for which IncludesCoordinate is true at point i are taken out, and
                    ' their three edges are collected.
                    If Not T.IncludesCoordinate(Me.VertexServer(i).U, _
                                                Me.VertexServer(i).V) Then Continue For
                    working_edges.Add(New Edge(T.A, T.B))
                    working_edges.Add(New Edge(T.B, T.C))
                    working_edges.Add(New Edge(T.C, T.A))
                    'Mark face as dead
                    m_fDynamic(f) = Nothing
                    T = Nothing
                Next f
                ' Removed faces are only set to Nothing during the scan and compacted here, so f
                ' keeps indexing the right faces while the scan runs.
                m_fDynamic.RemoveNulls()
                ' This is the same call GatherNakedEdges uses; it reduces the collected edges to
                ' those not shared by two removed faces, which form the boundary of the removed
                ' region.
                working_edges.RemoveDuplicates(True)
                ''form new faces
                If working_edges.Count > 0 Then
                    For k = 0 To working_edges.Count - 1
                        ' Each boundary edge is joined to point i to form a new face.
                        m_fDynamic.Add(New Face(working_edges(k).Father, _
                                                working_edges(k).Mother, _
                                                i, _
                                                Me.VertexServer))
                    Next
                End If
                'magic number

                If (i + 1) Mod 100 = 0 Then
                    ' At every 100th point (i = 99, 199, ...), faces that IsBeyondCC reports for
                    ' this point's U move to the static server, so later points scan fewer working
                    ' faces.
                    Dim lowest = Me.VertexServer(i).U
                    For j = 0 To m_fDynamic.Count - 1
                        If Not m_fDynamic(j).IsBeyondCC(lowest) Then Continue For
                        Me.m_fStatic.Add(m_fDynamic(j))
                        m_fDynamic(j) = Nothing
                    Next
                    m_fDynamic.RemoveNulls()
                End If
            Next i

            For f = 0 To m_fDynamic.Count - 1
                ' Faces still in the working list once all points are in are final as well.
                Me.m_fStatic.Add(m_fDynamic(f))
            Next
            RemoveSuperTriangleVertices()

            'Cull faces that connect to super triangle
            max_valid_vert_index = Me.VertexServer.Count - 1
            ' With the corners removed, the last valid index is n - 1; for example, 100 points
            ' leave index 99, so faces using corners 100 to 103 are dropped.
            For f = Me.m_fStatic.Count - 1 To 0 Step -1
                If Me.m_fStatic(f) Is Nothing Then Continue For
                If Me.m_fStatic(f).ExceedsIndexThreshold(max_valid_vert_index) Then _
                Me.m_fStatic(f) = Nothing
            Next
            Me.m_fStatic.RemoveNulls()
            Me.m_fStatic.DestroyCaches()
            ' Cullers and the culler front ends read the face properties, so the cullers the
            ' server holds tag the new faces after them.
            Me.m_fStatic.RecomputeAllFaceProperties()
            Me.m_fStatic.SolveCullTags()
        End Sub

    End Class
End Class
End Namespace
