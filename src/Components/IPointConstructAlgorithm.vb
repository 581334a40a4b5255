' Defines an algorithm that turns the points held by a VertexServer into a mesh, plus an abstract
' base that implements most of that contract. The base keeps three caches: a bounding box, a mesh,
' and a Rhino mesh object wrapping that mesh. Each cache is filled by an overridable Compute or
' Construct method, and DestroyCaches clears all three. ComputeSolution readies the vertices,
' calls Prepare, runs a Process subclass either inline or on a worker thread, then removes the
' added noise and calls Recover. Drawing is handed to an optional painter, and the base's
' command-line hooks all decline.
Imports PointConstruct.RhLib.Collections
Imports PointConstruct.RhLib.Caching
Imports RMA.Rhino
Imports RMA.Rhino.RhUtil
Imports RMA.OpenNURBS

Namespace Components
    Public Interface IPointConstructAlgorithm
        Inherits ICacheObjectImplementation
        Inherits ICommandLineParticipant
        Inherits INamed
        Property VertexServer() As VertexServer
        ReadOnly Property BoundingBox() As OnBox
        ReadOnly Property RuntimeMessage() As String
        ReadOnly Property MeshManifestation() As RMA.OpenNURBS.OnMesh
        ReadOnly Property MeshManifestationObject() As RMA.Rhino.MRhinoMeshObject
        Function AddGeometryToRhino() As Integer
        Function ComputeSolution(Optional ByVal bThreaded As Boolean = False) As Boolean
        Sub RenderInRhinoView(ByVal dp As RMA.Rhino.MRhinoDisplayPipeline, ByVal att As RMA.Rhino.MDisplayPipelineAttributes)
        ''' <summary>
        ''' The base is itself a SmartArray of T, so derived algorithms keep their items in it.
        ''' </summary>
        MustInherit Class AbstractPointConstructAlgorithm(Of T As IComparable)
            Inherits SmartArray(Of T)
            Implements IPointConstructAlgorithm
            ''' <summary>
            ''' The caches point at the MustOverride Compute methods, so each derived class supplies
            ''' the values that fill them.
            ''' </summary>
            Protected cache_BBox As CacheObject(Of OnBox) = New CacheObject(Of OnBox)(AddressOf ComputeBoundingbox)
            Protected cache_MeshManifestation As CacheObject(Of OnMesh) = _
              New CacheObject(Of OnMesh)(AddressOf ComputeMeshManifestation)
            ''' <summary>
            ''' Building the mesh object reads MeshManifestation, so this cache depends on the mesh
            ''' cache.
            ''' </summary>
            Protected cache_MeshManifestationObject As CacheObject(Of MRhinoMeshObject) = _
              New CacheObject(Of MRhinoMeshObject)(AddressOf ConstructMeshManifestationObject)
            ''' <summary>
            ''' The parameterless constructor leaves this Nothing. ComputeSolution dereferences it
            ''' straight away, so it must be set before solving.
            ''' </summary>
            Private m_VertexServer As VertexServer
            Private m_Painter As IConstructPainter
            Public MustOverride ReadOnly Property Description() As String Implements INamed.Description
            Public MustOverride ReadOnly Property Name() As String Implements INamed.Name
            Protected MustOverride Function ComputeBoundingbox() As OnBox
            Protected MustOverride Function ComputeMeshManifestation() As OnMesh
            ''' <summary>
            ''' Called once per ComputeSolution, on both the threaded and the inline path.
            ''' </summary>
            Protected MustOverride Function ProcessInstance() As Process
            ''' <summary>
            ''' Prepare runs after noise is added and before the process starts; Recover runs after
            ''' the noise is removed again.
            ''' </summary>
            Protected MustOverride Sub Prepare()
            Protected MustOverride Sub Recover()
            Protected Sub New()
            End Sub
            Protected Sub New(ByVal nVertexServer As VertexServer)
                m_VertexServer = nVertexServer
            End Sub
            Public Overridable ReadOnly Property RuntimeMessage() As String Implements IPointConstructAlgorithm.RuntimeMessage
                Get
                    Return String.Format("Computing {0} solution...", Name)
                End Get
            End Property
            Public Overridable ReadOnly Property BoundingBox() As OnBox Implements IPointConstructAlgorithm.BoundingBox
                Get
                    ' The value comes from converting the cache object to its content type.
                    Return CType(cache_BBox, OnBox)
                End Get
            End Property
            Public Overridable ReadOnly Property MeshManifestation() As OnMesh Implements IPointConstructAlgorithm.MeshManifestation
                Get
                    Return CType(cache_MeshManifestation, OnMesh)
                End Get
            End Property
            Public Overridable ReadOnly Property MeshManifestationObject() As MRhinoMeshObject Implements IPointConstructAlgorithm.MeshManifestationObject
                Get
                    Return CType(cache_MeshManifestationObject, MRhinoMeshObject)
                End Get
            End Property
            ''' <summary>
            ''' The wrapper is built from the cached mesh instance itself, and it is Nothing
            ''' whenever there is no mesh.
            ''' </summary>
            Protected Overridable Function ConstructMeshManifestationObject() As MRhinoMeshObject
                Dim iMeshManifestation As OnMesh = MeshManifestation
                If (iMeshManifestation Is Nothing) Then Return Nothing
                Dim iObject As MRhinoMeshObject = New MRhinoMeshObject
                iObject.SetMesh(iMeshManifestation) 'directly give ownership of the iMeshManifestation
                Return iObject
            End Function
            Public Property VertexServer() As VertexServer Implements IPointConstructAlgorithm.VertexServer
                Get
                    Return m_VertexServer
                End Get
                Set(ByVal value As VertexServer)
                    m_VertexServer = value
                End Set
            End Property
            Public Property Painter() As IConstructPainter
                Get
                    Return m_Painter
                End Get
                Set(ByVal value As IConstructPainter)
                    m_Painter = value
                End Set
            End Property
            ''' <summary>
            ''' Every call that passes a name adds a new group to the active document, even when
            ''' that name was used before.
            ''' </summary>
            Public Shared Function DefaultAttributes(Optional ByVal nGroupName As String = Nothing) As RMA.Rhino.MRhinoObjectAttributes
                Dim iAttributes As RMA.Rhino.MRhinoObjectAttributes = New RMA.Rhino.MRhinoObjectAttributes
                iAttributes.Default()
                If Not (nGroupName Is Nothing) Then
                    Dim iGroup As RMA.OpenNURBS.OnGroup = New RMA.OpenNURBS.OnGroup
                    iGroup.SetGroupName(nGroupName)
                    iAttributes.AddToGroup(RhinoApp.ActiveDoc.m_group_table.AddGroup(iGroup))
                End If
                iAttributes.m_layer_index = RhinoApp.ActiveDoc().m_layer_table.CurrentLayerIndex
                iAttributes.m_wire_density = 0
                Return iAttributes
            End Function
            ''' <summary>
            ''' The result is the number of objects added, either 0 or 1. The group name is the
            ''' algorithm name followed by the current long time string in brackets, so each
            ''' addition gets its own group.
            ''' </summary>
            Public Overridable Function AddGeometryToRhino() As Integer Implements IPointConstructAlgorithm.AddGeometryToRhino
                Dim iMesh As OnMesh = MeshManifestation
                If (iMesh Is Nothing) Then Return 0 'nothing to add
                Dim iAtt As RMA.Rhino.MRhinoObjectAttributes = DefaultAttributes(String.Format("{0} [{1}]", Name, DateTime.Now.ToLongTimeString))
                RhinoApp.ActiveDoc.AddMeshObject(iMesh, iAtt)
                Return 1
            End Function
            Public Overridable Sub RenderInRhinoView(ByVal dp As RMA.Rhino.MRhinoDisplayPipeline, ByVal att As RMA.Rhino.MDisplayPipelineAttributes) Implements IPointConstructAlgorithm.RenderInRhinoView
                ' The painter receives the algorithm itself, which gives it the caches and the
                ' vertex server.
                If Not (Painter Is Nothing) Then Painter.Render(dp, att, Me)
            End Sub
            ''' <summary>
            ''' The base has no painter choices to offer, so it reports that none was chosen.
            ''' </summary>
            Public Overridable Function PromptForPainter() As Boolean
                Return False
            End Function
            Public Overridable Sub DestroyCaches() Implements IPointConstructAlgorithm.DestroyCaches
                cache_BBox.DestroyCache()
                cache_MeshManifestation.DestroyCache()
                cache_MeshManifestationObject.DestroyCache()
            End Sub
            ''' <summary>
            ''' The inline path always returns True and the threaded path returns whether the
            ''' process completed. Exiting Rhino returns False straight from the loop, skipping
            ''' noise removal and Recover.
            ''' </summary>
            Public Overridable Function ComputeSolution(Optional ByVal bThreaded As Boolean = False) As Boolean Implements IPointConstructAlgorithm.ComputeSolution
                ' Projection and sorting are redone only when they are stale. Noise is added on
                ' every call and removed once the process ends.
                If Not VertexServer.IsProjectionValid Then VertexServer.Project()
                If Not VertexServer.Sorted Then VertexServer.Sort()
                VertexServer.ApplyNoise(VertexServer.NoiseAlgorithm.Add)
                Me.Prepare()
                If bThreaded Then
                    Dim gs As New RMA.Rhino.MRhinoGetString
                    gs.SetCommandPrompt(CancelMessage())
                    gs.AcceptNothing()
                    ' The polling interval grows with the poll count: 0.1 s for the first 50
                    ' polls, 0.25 s up to 100, 0.5 s up to 500, and 1 s after that. The later If
                    ' lines override the earlier ones.
                    gs.SetWaitDuration(0.1)
                    Dim Process As Process = ProcessInstance()
                    ' The worker runs Process.Process, which catches the wrapped abort itself.
                    Dim t As New System.Threading.Thread(AddressOf Process.Process)
                    t.Start()
                    Dim i As Integer = 0
                    While (True)
                        i += 1
                        If (i > 50) Then gs.SetWaitDuration(0.25)
                        If (i > 100) Then gs.SetWaitDuration(0.5)
                        If (i > 500) Then gs.SetWaitDuration(1.0)
                        ' Until the worker finishes, each poll shows its progress as the prompt. Once
                        ' it has, its last step (the document regen) is waited for before clean-up.
                        If (Process.IsCompleted) Then
                            t.Join()
                            Exit While
                        Else
                            gs.SetCommandPrompt(Process.ProgressMessage)
                            ' Results other than cancel and exit_rhino keep the loop polling.
                            Select Case gs.GetString()
                                Case IRhinoGet.result.cancel
                                    ' Cancel leaves the loop so cleanup still runs once the worker
                                    ' has ended. The result is then False unless the process
                                    ' finished meanwhile.
                                    t.Abort()
                                    t.Join()
                                    Exit While
                                Case IRhinoGet.result.exit_rhino
                                    t.Abort()
                                    Return False
                            End Select ' result
                        End If
                    End While
                    'clean up in case we are on the UI thread or in "step-by-step" mode
                    VertexServer.ApplyNoise(VertexServer.NoiseAlgorithm.Remove)
                    RhinoApp.Wait(5UI) 'avoid interted updates of the progress message
                    Recover()
                    t.Abort()
                    Return (Process.IsCompleted) 'we have completed
                Else
                    ' Runs on the calling thread and blocks until the process returns, with no
                    ' progress prompt.
                    Dim Process As Process = ProcessInstance()
                    Process.Process()
                    VertexServer.ApplyNoise(VertexServer.NoiseAlgorithm.Remove)
                    'clean up in case we are on the UI thread or in "step-by-step" mode
                    RhinoApp.Wait(5UI) 'avoid interted updates of the progress message
                    Recover()
                    Return True
                End If
            End Function
            Protected Overridable ReadOnly Property CancelMessage() As String
                Get
                    Return String.Format("Computing {0} solution, press escape to cancel...", Name)
                End Get
            End Property
            ''' <summary>
            ''' By default an algorithm adds no command-line options, and each Respond hook below
            ''' declines its input.
            ''' </summary>
            Public Overridable Sub Participate(ByVal iGetter As MRhinoGet) Implements ICommandLineParticipant.Participate
            End Sub
            Public Overridable Function RespondToNonCanonicalResult(ByVal iGetter As MRhinoGet) As Boolean Implements ICommandLineParticipant.RespondToNonCanonicalResult
                Return False
            End Function
            Public Overridable Function RespondToNumber(ByVal iNumber As Double) As Boolean Implements ICommandLineParticipant.RespondToNumber
                Return False
            End Function
            Public Overridable Function RespondToOption(ByVal iGetter As MRhinoGet) As Boolean Implements ICommandLineParticipant.RespondToOption
                Return False
            End Function
            Public Overridable Function RespondToString(ByVal iString As String) As Boolean Implements ICommandLineParticipant.RespondToString
                Return False
            End Function
            ''' <summary>
            ''' A single run of an algorithm's work, which the solver can run on a worker thread.
            ''' Subclasses update m_Progress as a percentage, which the polling loop reads.
            ''' </summary>
            MustInherit Class Process
                Protected m_VertexServer As VertexServer
                Protected m_ProcessName As String = ""
                Protected m_Completed As Boolean = False
                Protected m_Progress As Double = 0.0
                Protected MustOverride Sub Internal_Process()
                Protected Sub New(ByVal VertexServer As VertexServer, Optional ByVal ProcessName As String = "")
                    m_VertexServer = VertexServer
                    m_ProcessName = ProcessName
                End Sub
                ''' <summary>
                ''' IsCompleted becomes True, and the document is regenerated, only when
                ''' Internal_Process returns normally. An aborted run leaves it False.
                ''' </summary>
                Public Sub Process()
                    m_Completed = False
                    Try
                        Internal_Process()
                    Catch ex As InvalidOperationException When TypeOf ex.InnerException Is System.Threading.ThreadAbortException
                        ' Mono wraps an abort that lands inside Array.Sort. The cancelled run just ends.
                        Return
                    End Try
                    m_Completed = True
                    RhUtil.RhinoApp.ActiveDoc.Regen()
                End Sub
                Public Overridable ReadOnly Property ProgressMessage() As String
                    Get
                        ' A process named Delaunay at progress 42.37 shows "Computing Delaunay
                        ' solution 42.4%".
                        Return String.Format("Computing {0} solution {1:#0.0}%   Press Escape to cancel...", m_ProcessName, m_Progress)
                    End Get
                End Property
                Public ReadOnly Property Progress() As Double
                    Get
                        Return m_Progress
                    End Get
                End Property
                Public ReadOnly Property IsCompleted() As Boolean
                    Get
                        Return m_Completed
                    End Get
                End Property
                Public Property VertexServer() As VertexServer
                    Get
                        Return m_VertexServer
                    End Get
                    Set(ByVal value As VertexServer)
                        m_VertexServer = value
                    End Set
                End Property
            End Class
        End Class
    End Interface
End Namespace
