' Builds a Voronoi partition of the vertex server's points and exposes it as Rhino curves,
' bounding boxes and painted cells. Prepare clears old cells and adds noise to the vertices, and
' Recover removes that noise. The process grows each cell from a box around the sites and slices
' it against every neighbour the face server reports, then paints the result. Cell boundaries are
' unprojected through the vertex server's guide and held in a lazy cache that DestroyCaches
' empties. The command-line hooks let the user set the noise amount and pick a painter.
Imports System.Drawing.Color
Imports System.Windows.Forms.Application
Imports RMA.OpenNURBS
Imports RMA.Rhino
Imports RMA.Rhino.RhUtil
Imports PointConstruct.RhLib.Collections
Imports PointConstruct.RhLib.Caching
Imports PointConstruct.Components.Delaunay
Imports PointConstruct.Components.Voronoi.Painters

Namespace Components.Voronoi

Public Class VoronoiCellServer
    Inherits IPointConstructAlgorithm.AbstractPointConstructAlgorithm(Of VoronoiCell)

    Protected m_FaceServer As FaceServer

    ''' <summary>
    ''' Filled by CreateBoundaries on the first read of CellBoundaries and kept until DestroyCaches
    ''' runs.
    ''' </summary>
    Protected cache_Boundary As _
    New CacheObject(Of OnPolyline())(AddressOf CreateBoundaries)

    Public Sub New(ByVal FaceServer As Delaunay.FaceServer)

        MyBase.New(FaceServer.VertexServer)
        m_FaceServer = FaceServer
        Painter = New PointConstruct.Components.Voronoi.Painters.RandomPainter
    End Sub

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Create a voronoi diagram solution from an unorganised pointset"
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Voronoi"
        End Get
    End Property

    ''' <summary>
    ''' Adds one curve for each cell whose unprojected boundary exists and returns how many were
    ''' added. Box cells go under the exterior attribute set and other cells under the interior set,
    ''' both labelled with the current time. Each cell's name records its site's x and y.
    ''' </summary>
    Public Overrides Function AddGeometryToRhino() As Integer
        If Count = 0 Then Return 0

        Dim Added As Integer = 0

        Dim Exteriorattributes As MRhinoObjectAttributes = _
        DefaultAttributes("Exterior Voronoi cells [" & System.DateTime.Now.ToLongTimeString & "]")

        Dim Interiorattributes As MRhinoObjectAttributes = _
             DefaultAttributes("Interior Voronoi cells [" & System.DateTime.Now.ToLongTimeString & "]")

        Dim i As Integer

        For i = 0 To Count - 1
            Dim attributes As MRhinoObjectAttributes
            If Me(i).IsBoxCell Then
                attributes = Exteriorattributes
                attributes.m_name = _
                        "Exterior voronoi-cell [site: " & Me(i).Site.x & ", " & Me(i).Site.y & "]"
            Else
                attributes = Interiorattributes
                attributes.m_name = _
                        "Interior voronoi-cell [site: " & Me(i).Site.x & ", " & Me(i).Site.y & "]"
            End If

            Dim Boundary As OnPolyline = Me(i).UnprojectBoundary(VertexServer.Guide)
            If Not Boundary Is Nothing Then
                RhinoApp.ActiveDoc.AddCurveObject(Boundary, attributes)
                Added += 1
            End If
        Next
        Return Added
    End Function

    Public Overrides Sub DestroyCaches()
        MyBase.DestroyCaches()
        cache_Boundary.DestroyCache()
    End Sub

    ''' <summary>
    ''' This algorithm has no mesh form, so both mesh members return Nothing.
    ''' </summary>
    Protected Overloads Overrides _
    Function ComputeMeshManifestation() As OnMesh
        Return Nothing
    End Function

    Public Overrides ReadOnly Property MeshManifestation() As OnMesh
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property CellBoundaries() As OnPolyline()
        Get
            Return cache_Boundary.Cache
        End Get
    End Property

    ''' <summary>
    ''' Returns one entry per cell in cell order, or Nothing when there are no cells. Single entries
    ''' can be Nothing when UnprojectBoundary gives no curve.
    ''' </summary>
    Protected Function CreateBoundaries() As OnPolyline()

        If Count = 0 Then Return Nothing

        Dim output(Count - 1) As OnPolyline
        Dim i As Integer
        For i = 0 To Count - 1
            output(i) = m_T(i).UnprojectBoundary(Me.VertexServer.Guide)
        Next
        Return output

    End Function

    Public Property FaceServer() As Delaunay.FaceServer
        Get
            Return m_FaceServer
        End Get
        Set(ByVal value As Delaunay.FaceServer)
            m_FaceServer = value
        End Set
    End Property

    Protected Overrides Function ComputeBoundingbox() As OnBox
        ' Only an already-built boundary cache is used, so asking for the box never triggers the
        ' unprojection. Without a cache, the vertex server's display box is returned.
        If Not cache_Boundary.IsCache Then Return Me.VertexServer.DisplayBoundingbox

        ' Cells without a boundary (Nothing entries) add nothing to the box.
        Dim output As OnBox = Nothing
        Dim i As Integer
        For i = 0 To cache_Boundary.Cache.GetUpperBound(0)
            If cache_Boundary.Cache(i) Is Nothing Then Continue For
            If output Is Nothing Then output = New OnBox(cache_Boundary.Cache(i).BoundingBox) Else output.Grow(cache_Boundary.Cache(i).BoundingBox)
        Next
        ' The display box is also returned when every cached entry is Nothing.
        If output Is Nothing Then Return Me.VertexServer.DisplayBoundingbox
        Return output
    End Function

    ''' <summary>
    ''' Returns False and keeps the current painter when the user cancels either the selection or
    ''' the settings prompt. On success, the new painter repaints all cells at once.
    ''' </summary>
    Public Overrides Function PromptForPainter() As Boolean
        Dim result As Object = _
        VertexServer.PromptForInstanceObject(GetType(AbstractVoronoiPainter), _
                                             "Select a voronoi shader", Painter.Name)

        If result Is Nothing Then Return False

        Dim out As AbstractVoronoiPainter = result

        If Not out.PromptForSettings(Me) Then Return False

        Painter = out
        Painter.Paint(Me, Nothing)
        Return True
    End Function

    ''' <summary>
    ''' Numbers typed at the prompt set the noise through RespondToNumber. Shader is the only named
    ''' option.
    ''' </summary>
    Public Overrides Sub Participate(ByVal iGetter As RMA.Rhino.MRhinoGet)
        iGetter.AcceptNumber(True)
        iGetter.AcceptString(True)
        iGetter.AddCommandOption(New MRhinoCommandOptionName("Shader"), _
                                 New MRhinoCommandOptionValue(Painter.Name))
        iGetter.SetCommandPrompt("Voronoi partition options")
    End Sub

    Public Overrides Function RespondToNumber(ByVal iNumber As Double) As Boolean
        ' Zero is accepted; only negative noise is refused.
        If iNumber < 0 Then
            RhinoApp.Print("Noise values have to be equal to or larger than zero" & vbCrLf)
            Return False
        End If

        VertexServer.Noise = iNumber
        Return True
    End Function

    Public Overrides Function RespondToOption(ByVal iGetter As RMA.Rhino.MRhinoGet) As Boolean

        ' Shader opens the painter prompt and still returns False. Any other option name leaves
        ' the Select and returns the Function default, False.
        Select Case iGetter.Option.m_english_option_name
            Case "Shader"
                PromptForPainter()
                Return False
        End Select
    End Function

    Public Overrides Function RespondToString(ByVal iString As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Counts cells not tagged as box cells. ExteriorCellCount is the remainder, so the two always
    ''' sum to Count.
    ''' </summary>
    Public ReadOnly Property InteriorCellCount() As Integer
        Get
            If Count = 0 Then Return 0
            Dim out As Integer = 0
            Dim i As Integer

            For i = 0 To Count - 1
                If Not m_T(i).IsBoxCell Then out += 1
            Next
            Return out
        End Get
    End Property

    Public ReadOnly Property ExteriorCellCount() As Integer
        Get
            Return Count - InteriorCellCount
        End Get
    End Property

    ''' <summary>
    ''' Old caches and cells are dropped before noise is added, so nothing from an earlier run
    ''' remains. Recover removes the same noise afterwards.
    ''' </summary>
    Protected Overrides Sub Prepare()
        Me.DestroyCaches()
        Me.Clear()
        VertexServer.ApplyNoise(VertexServer.NoiseAlgorithm.Add)
    End Sub

    Protected Overrides Function ProcessInstance() As IPointConstructAlgorithm.AbstractPointConstructAlgorithm(Of VoronoiCell).Process
        Return New VoronoiProcess(Me)
    End Function

    Protected Overrides Sub Recover()
        VertexServer.ApplyNoise(VertexServer.NoiseAlgorithm.Remove)
        DestroyCaches()
    End Sub

#Region "processes"

    Public Class VoronoiProcess
        Inherits IPointConstructAlgorithm.AbstractPointConstructAlgorithm(Of VoronoiCell).Process

        Protected m_CellServer As VoronoiCellServer

        Sub New(ByVal nCellServer As VoronoiCellServer)
            MyBase.New(nCellServer.VertexServer, "Voronoi")
            m_CellServer = nCellServer
        End Sub

        Protected Overrides Sub Internal_Process()

            ' define the voronoi boundary according to a master box
            Dim bbox As OnBoundingBox = VertexServer.UVWBoundingBox
            Dim xf As New OnXform
            ' Growing the box by 10% about its centre leaves a margin around the sites, so a box
            ' 10 units wide becomes 11, half a unit wider on each side.
            xf.Scale(bbox.Center, 1.1)
            bbox.Transform(xf)

            ' partition the domain into voronoi cells
            Dim i As Integer

            For i = 0 To VertexServer.Count - 1

                ' Percentage of sites started, so with 50 sites, i = 25 gives 50.
                m_Progress = (100 * i) / VertexServer.Count

                ' initialize a projected voronoi cell
                Dim cell As New VoronoiCell(Me.VertexServer(i).UVWPoint, bbox)

                ' iterate through all nodes adjacent to the current node
                ' cut the voronoi cell with each one of these
                Dim faces As SmartInt32Array = m_CellServer.FaceServer.AdjacentNodes(i)
                ' Sites with no reported neighbours get no cell, so cell indices need not match
                ' vertex indices.
                If Not faces Is Nothing AndAlso faces.Count > 0 Then
                    Dim j As Integer
                    For Each j In faces
                        cell.SliceCell(VertexServer(j).UVWPoint)
                    Next

                    ' determine if the cell is located on the boundary
                    cell.ComputeBoxTag(bbox)

                    ' clear up memory
                    cell.DestroyCaches()

                    m_CellServer.Add(cell)
                End If
            Next i

            ' completed phase - paint the cells
            m_CellServer.Painter.Paint(m_CellServer, Nothing)
        End Sub

    End Class

#End Region

End Class

End Namespace
