' Builds a 3D Voronoi solution one cell at a time and either inserts each cell into the active
' Rhino document or streams it to a .3dv file. For each input point, the processing step starts a
' cell as a padded box around the whole point set and slices it with every other point and any
' subtraction points. It then outputs the cell in the chosen form and releases it. Prepare adds
' noise to the vertex servers before the run, and Recover removes it. A second constructor reloads
' cells from a .3dv file in the layout that process writes.
Imports PointConstruct.RhLib.Collections
Imports RMA.OpenNURBS
Imports RMA.Rhino
Imports RMA.Rhino.RhUtil

Namespace Components.Voronoi
Public Class VoronoiBubbleServer
    Inherits IPointConstructAlgorithm.AbstractPointConstructAlgorithm(Of VoronoiBubble)
#Region "Definitions"
    ''' <summary>
    ''' Output form chosen by PromptForSolutionGeometry; the first four take values 0 to 3, and
    ''' Save3dvFile also needs SolutionFilePath set.
    ''' </summary>
    Public Enum GeometrySolution
        InsertVertices
        InsertBoundaries
        InsertBRep
        InsertMesh
        Save3dvFile = 10
    End Enum
#End Region
#Region "Constructors / Destructor / Disposal"
    ''' <summary>Constructor used when creating a new solution, requires a vertexServer</summary>
    ''' <param name="vServer"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal vServer As VertexServer, Optional ByVal vSubtract As VertexServer = Nothing)
        MyBase.New(vServer)
        m_vSubtract = vSubtract
    End Sub
    ''' <summary>Constructor used when loading a solution from .3dv file</summary>
    ''' <param name="FilePath_3dv"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal FilePath_3dv As String, Optional ByRef Success As Boolean = False)
        MyBase.New(Nothing)
        Success = True
        Try
            ' The layout is an Int32 bubble count followed by each bubble as
            ' VoronoiBubble.WriteTo3dvFile lays it out, which is what Internal_Process writes.
            Using nFileStream As New IO.FileStream(FilePath_3dv, IO.FileMode.Open, IO.FileAccess.Read)
                Dim nReader As New IO.BinaryReader(nFileStream)
                '-read total number of bubbles
                Dim BubbleCount As Integer = nReader.ReadInt32
                For i As Integer = 0 To BubbleCount - 1
                    Dim newB As New VoronoiBubble(nReader, Success)
                    ' A bubble that fails to read stops the loop, and bubbles read before it stay
                    ' in the solution.
                    If Not Success Then Exit For
                    Add(newB)
                Next
            End Using
            ' Success is recomputed from Count. A file whose later bubbles fail still reports True
            ' if at least one bubble was read, and a count of zero reports False.
            Success = (Count > 0)
        Catch ex As Exception
            ' Any exception during opening or reading, such as a missing file or a truncated
            ' stream, is shown to the user and reported through Success.
            Success = False
            MsgBox("An error occured during 3DV file parsing:" + vbNewLine + ex.Message, MsgBoxStyle.Critical, "3DVoronoi server")
        End Try
    End Sub
#End Region
#Region "Properties"
    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Represents a three-dimensional voronoi solution"
        End Get
    End Property
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "3DVoronoi"
        End Get
    End Property
    ''' <summary>
    ''' Extra points that cut cells but get no cells of their own; Nothing means there are none.
    ''' </summary>
    Protected m_vSubtract As VertexServer
    Public Overridable Property SubtractionVertexServer() As VertexServer
        Get
            Return m_vSubtract
        End Get
        Set(ByVal value As VertexServer)
            m_vSubtract = value
        End Set
    End Property

    Protected m_Solution As GeometrySolution = GeometrySolution.InsertBRep
    Public Property Solution() As GeometrySolution
        Get
            Return m_Solution
        End Get
        Set(ByVal value As GeometrySolution)
            m_Solution = value
        End Set
    End Property
    Protected m_3dvFilePath As String = ""
    Public Property SolutionFilePath() As String
        Get
            Return m_3dvFilePath
        End Get
        Set(ByVal value As String)
            m_3dvFilePath = value
        End Set
    End Property
#End Region
#Region "Operations"
    ''' <summary>
    ''' Sets Solution from the chosen option and returns False if the prompt is cancelled or the
    ''' save dialog is dismissed. The File option is offered only when bIncludeFileOption is True
    ''' and also stores the chosen path.
    ''' </summary>
    Public Function PromptForSolutionGeometry(Optional ByVal bIncludeFileOption As Boolean = True) As Boolean
        Dim gOption As New MRhinoGetOption
        gOption.SetCommandPrompt("3D Voronoi solution")
        gOption.AddCommandOption(New MRhinoCommandOptionName("Boundaries"))
        gOption.AddCommandOption(New MRhinoCommandOptionName("Polysurfaces"))
        gOption.AddCommandOption(New MRhinoCommandOptionName("Meshes"))
        If bIncludeFileOption Then gOption.AddCommandOption(New MRhinoCommandOptionName("File"))
        If gOption.GetOption = IRhinoGet.result.[option] Then
            Select Case gOption.Option.m_english_option_name
                Case "Boundaries"
                    Solution = GeometrySolution.InsertBoundaries
                Case "Polysurfaces"
                    Solution = GeometrySolution.InsertBRep
                Case "Meshes"
                    Solution = GeometrySolution.InsertMesh
                Case "Vertices"
                    Solution = GeometrySolution.InsertVertices
                Case "File"
                    'FileOption
                    Dim SFDialog As New Windows.Forms.SaveFileDialog
                    SFDialog.Title = "Location of 3DVoronoi file"
                    SFDialog.FileName = "3DVoronoiSolution"
                    SFDialog.Filter = "3DVoronoi solution (*.3dv)|*.3dv"
                    Dim DlgResult As Windows.Forms.DialogResult = SFDialog.ShowDialog
                    If DlgResult = Windows.Forms.DialogResult.OK Then
                        SolutionFilePath = SFDialog.FileName
                        Solution = GeometrySolution.Save3dvFile
                    Else
                        Return False
                    End If
                Case Else
                    '-shouldn't ever reach this point
                    Return False
            End Select
        Else
            Return False
        End If
        Return True
    End Function
    Public Overrides Sub Clear()
        MyBase.Clear()
        DestroyCaches()
    End Sub
    Public Overrides Sub DestroyCaches()
        MyBase.DestroyCaches()
    End Sub
#End Region
#Region "Main solution"
    ''' <summary>
    ''' Holds the writer between the start and end of Internal_Process; it is opened only for
    ''' Save3dvFile.
    ''' </summary>
    Public Property Local3DVfileWriter() As IO.BinaryWriter
        Get
            Return m_3DVFileWriter
        End Get
        Set(ByVal value As IO.BinaryWriter)
            m_3DVFileWriter = value
        End Set
    End Property
    Protected m_3DVFileWriter As IO.BinaryWriter

    Protected Overrides Sub Prepare()
        Clear()
        VertexServer.ApplyNoise(VertexServer.NoiseAlgorithm.Add)
        If Not SubtractionVertexServer Is Nothing Then SubtractionVertexServer.ApplyNoise(VertexServer.NoiseAlgorithm.Add)
    End Sub
    Protected Overrides Function ProcessInstance() As Process
        Return New VoronoiBubbleProcess(Me)
    End Function
    Protected Overrides Sub Recover()
        VertexServer.ApplyNoise(VertexServer.NoiseAlgorithm.Remove)
        If Not SubtractionVertexServer Is Nothing Then SubtractionVertexServer.ApplyNoise(VertexServer.NoiseAlgorithm.Remove)
    End Sub
    ''' <summary>
    ''' Bounds come from the XYZ box of the input points.
    ''' </summary>
    Protected Overrides Function ComputeBoundingbox() As OnBox
        Return VertexServer.XYZBoundingBox
    End Function
    Protected Overrides Function ComputeMeshManifestation() As RMA.OpenNURBS.OnMesh
        Return Nothing
    End Function
    Public Overrides ReadOnly Property MeshManifestation() As RMA.OpenNURBS.OnMesh
        Get
            Return Nothing
        End Get
    End Property
#End Region
#Region "Process"
    ''' <summary>
    ''' Runs the solve for the server it was created with, reading points from that server's vertex
    ''' server and output settings from the server itself.
    ''' </summary>
    Public Class VoronoiBubbleProcess
        Inherits Process
        Public Sub New(ByVal nServer As VoronoiBubbleServer)
            MyBase.New(nServer.VertexServer, "3DVoronoi")
            m_BubbleServer = nServer
        End Sub
        Protected m_BubbleServer As VoronoiBubbleServer
        Public Property BubbleServer() As VoronoiBubbleServer
            Get
                Return m_BubbleServer
            End Get
            Set(ByVal value As VoronoiBubbleServer)
                m_BubbleServer = value
            End Set
        End Property
#Region "Voronoi Bubble Culling"
        Protected Overrides Sub Internal_Process()
            '-sorting is required for the fastest cutting/culling algorithm, do not remove!!
            If Not VertexServer.Sorted Then VertexServer.Sort()
            '-----------------------------------------------------------------------------------------
            If BubbleServer.Solution = VoronoiBubbleServer.GeometrySolution.Save3dvFile Then
                '-open a file stream and create a binary writer object
                Dim nFS As New IO.FileStream(BubbleServer.SolutionFilePath, IO.FileMode.Create, IO.FileAccess.Write)
                ' The writer wraps the file stream, so closing the writer at the end also closes
                ' the file. The header is the input point count, matching the one bubble written
                ' per point.
                BubbleServer.Local3DVfileWriter = New IO.BinaryWriter(nFS)
                BubbleServer.Local3DVfileWriter.Write(VertexServer.Count)
            End If
            '-------------------------------------------------------------------------
            Dim DomainBox As New OnBox(VertexServer.UVWBoundingBox)
            If Not BubbleServer.SubtractionVertexServer Is Nothing Then
                ' Subtraction points also slice cells, so the domain is grown to include their
                ' box.
                DomainBox.Grow(BubbleServer.SubtractionVertexServer.UVWBoundingBox)
            End If
            ' Offsets the box by a tenth of its diagonal, e.g. a diagonal of 50 gives 5, so outer
            ' cells are bounded by padding beyond the outermost points.
            DomainBox.Offset(DomainBox.Diagonal.Length * 0.1)
            DomainBox.MinimumThickness = 1.0
            ' All objects added in this run share these attributes, whose name carries the current
            ' time.
            Dim nAttributes As MRhinoObjectAttributes = DefaultAttributes(String.Format("3D Voronoi cells [{0}]", DateTime.Now.ToLongTimeString))
            For i As Integer = 0 To VertexServer.Count - 1
                ' Percent of points started, e.g. point 25 of 100 gives 25.
                m_Progress = CDbl(100 * i) / CDbl(VertexServer.Count)
                Dim bubble As New VoronoiBubble(VertexServer(i).XYZPoint, DomainBox)

                '-from previously considered points down
                For j As Integer = i - 1 To 0 Step -1
                    ' Every other input point cuts the cell, so the work grows with the square of
                    ' the point count. Points nearest i in sort order come first on both sides.
                    ' When that order keeps near points together, the cell shrinks early and
                    ' distant points fail the corner test in SliceBubble.
                    bubble.SliceBubble(VertexServer(j).XYZPoint)
                Next
                '-form next points onwards
                For j As Integer = i + 1 To VertexServer.Count - 1
                    bubble.SliceBubble(VertexServer(j).XYZPoint)
                Next
                '-subtraction vertices
                If Not BubbleServer.SubtractionVertexServer Is Nothing Then
                    For Each vertex As Vertex In BubbleServer.SubtractionVertexServer
                        ' These cut the cell like input points, but no cells are built for them.
                        bubble.SliceBubble(vertex.XYZPoint)
                    Next
                End If
                '-add bubble to solution
                Dim AddBubbleDirectly As Boolean = False

                If AddBubbleDirectly Then
                    BubbleServer.Add(bubble)
                Else
                    ' Boundaries, a joined polysurface or a mesh go into the active document;
                    ' InsertVertices adds nothing, and Save3dvFile appends the cell to the open
                    ' writer.
                    Select Case BubbleServer.Solution
                        Case VoronoiBubbleServer.GeometrySolution.InsertBoundaries
                            Dim nBoundaries As SimpleArray(Of OnPolyline) = bubble.Boundaries
                            If Not nBoundaries Is Nothing Then
                                For Each segment As OnPolyline In nBoundaries
                                    RhinoApp.ActiveDoc.AddCurveObject(segment, nAttributes)
                                Next
                            End If
                        Case VoronoiBubbleServer.GeometrySolution.InsertBRep
                            RhinoApp.ActiveDoc.AddBrepObject(bubble.BRep, nAttributes)
                        Case VoronoiBubbleServer.GeometrySolution.InsertMesh
                            RhinoApp.ActiveDoc.AddMeshObject(bubble.Mesh, nAttributes)
                        Case VoronoiBubbleServer.GeometrySolution.InsertVertices
                        Case VoronoiBubbleServer.GeometrySolution.Save3dvFile
                            bubble.WriteTo3dvFile(BubbleServer.Local3DVfileWriter)
                        Case Else

                    End Select
                    ' Each cell is released after output, so memory holds one cell regardless of
                    ' point count.
                    bubble.Clear()
                    bubble.DestroyCaches()
                    bubble = Nothing
                End If
                ' Redraws on every fifth cell: i = 0, 5, 10 and so on.
                If i Mod 5 = 0 Then RhinoApp.ActiveDoc.Regen()
            Next

            If BubbleServer.Solution = VoronoiBubbleServer.GeometrySolution.Save3dvFile Then
                BubbleServer.Local3DVfileWriter.Flush()
                BubbleServer.Local3DVfileWriter.Close()
            End If


        End Sub
#End Region
    End Class
#End Region
End Class
End Namespace
