' Builds and edits a directed link network over the vertices held by a VertexServer, with one
' NetworkNode per vertex index. Prepare sorts the vertices, rebuilds the blank node list and fills
' in a default MaxLength. The NetworkProcess then bins the vertices into a pixel grid and calls
' ComputeShellConnectivity, which links each vertex to nearby vertices within MaxLength and trims
' each node to MaxOccupancy links. Recover removes one side of each mutual link pair and paints
' the result. AddGeometryToRhino then writes one line curve per remaining link into the active
' document.
Imports PointConstruct.Components.PixelGrid


Namespace Components.Network

  Public Class Network : Inherits IPointConstructAlgorithm.AbstractPointConstructAlgorithm(Of NetworkNode)

    ''' <summary>
    ''' The node list is built here so that it matches the vertex count at construction time.
    ''' Prepare rebuilds it again before each run.
    ''' </summary>
    Sub New(ByVal nVertexServer As VertexServer)
      MyBase.New(nVertexServer)
      Me.CreateBlankNetwork()
      Me.Painter = New Painters.StrainPainter
    End Sub


#Region " State Management "

#Region " Data Members "

    ''' <summary>
    ''' Both limits are exposed as command options in Participate. MaxLength starts at
    ''' Double.MaxValue, which Prepare treats as "not set yet".
    ''' </summary>
    Protected m_MaxOccupancy As Integer = 3
    Protected m_MaxLength As Double = Double.MaxValue

    Public Property MaxOccupancy() As Integer
      Get
        Return Me.m_MaxOccupancy
      End Get
      Set(ByVal Value As Integer)
        Me.m_MaxOccupancy = Value
      End Set
    End Property

    Public Property MaxLength() As Double
      Get
        Return Me.m_MaxLength
      End Get
      Set(ByVal Value As Double)
        Me.m_MaxLength = Value
      End Set
    End Property

#End Region

    Public Overrides ReadOnly Property Description() As String
      Get
        Return "Represents a connectivity network for a set of nodes"
      End Get
    End Property
    Public Overrides ReadOnly Property Name() As String
      Get
        Return "Network"
      End Get
    End Property

    ''' <summary>
    ''' Links are stored on the node they leave, so a link held by both endpoints is counted twice.
    ''' </summary>
    Public ReadOnly Property LinkCount() As Integer
      Get
        Dim n As Integer = 0
        For Each X As NetworkNode In Me
          n += X.Count
        Next

        Return n
      End Get
    End Property

    ''' <summary>
    ''' A node counts as isolated when it has no links of its own, even if other nodes link to it.
    ''' </summary>
    Public ReadOnly Property IsolatedVertexCount() As Integer
      Get
        Dim n As Integer = 0
        For Each X As NetworkNode In Me
          If X.Count = 0 Then n += 1
        Next

        Return n
      End Get
    End Property

    ''' <summary>
    ''' Matches by reference identity rather than equality, and returns -1 when the node is not in
    ''' the list.
    ''' </summary>
    Public ReadOnly Property FindInstanceIndex(ByVal Node As NetworkNode) As Integer
      Get
        If Me.Count = 0 Then Return -1

        For i As Integer = 0 To Me.Count - 1
          If (Me(i) Is Node) Then Return i
        Next
        Return -1
      End Get
    End Property

#End Region

#Region " Manifestation "

    Protected Overrides Function ComputeBoundingbox() As OnBox
      Return Me.VertexServer.XYZBoundingBox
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

    ''' <summary>
    ''' The two options are bound to the backing fields. RespondToOption is what updates them
    ''' through the property setters.
    ''' </summary>
    Public Overrides Sub Participate(ByVal iGetter As RMA.Rhino.MRhinoGet)
      iGetter.AcceptNumber(True)
      iGetter.AddCommandOption(New RMA.Rhino.MRhinoCommandOptionName("Occupancy"), Me.m_MaxOccupancy)
      iGetter.AddCommandOption(New RMA.Rhino.MRhinoCommandOptionName("Length"), Me.m_MaxLength)
    End Sub

    Public Overrides Function RespondToNumber(ByVal iNumber As Double) As Boolean
      Return MyBase.RespondToNumber(iNumber)
    End Function

    ''' <summary>
    ''' Each prompt is seeded with the current value, and the value is only replaced when the prompt
    ''' succeeds. A recognised option returns True even when its prompt is cancelled, so the getter
    ''' treats it as handled.
    ''' </summary>
    Public Overrides Function RespondToOption(ByVal iGetter As RMA.Rhino.MRhinoGet) As Boolean
      Select Case iGetter.Option().m_english_option_name
        Case "Occupancy"
          Dim x As Integer = Me.MaxOccupancy
          If RMA.Rhino.RhUtil.RhinoGetInteger("Maximum occupancy for each node", True, x) = RMA.Rhino.IRhinoCommand.result.success Then Me.MaxOccupancy = x
          Return True
        Case "Length"
          Dim x As Double = Me.MaxLength
          If RMA.Rhino.RhUtil.RhinoGetNumber("Maximum length for each link", True, False, x) = RMA.Rhino.IRhinoCommand.result.success Then Me.MaxLength = x
          Return True
        Case Else
          Return False
      End Select
    End Function


    Public Overrides Function AddGeometryToRhino() As Integer
      Dim N As Integer = 0
      Dim NameTemplate As String = "Network_{0}"
      ' A single attributes object, named once with the current time, is reused for every curve.
      ' Only its colour is changed for each link before the curve is added.
      Dim defAttributes As RMA.Rhino.MRhinoObjectAttributes = Network.DefaultAttributes(String.Format(NameTemplate, Date.Now.ToLongTimeString))
      For Each Node As NetworkNode In Me
        For Each link As NetworkNode.NetworkLink In Node
          defAttributes.SetColorSource(RMA.OpenNURBS.IOn.object_color_source.color_from_object)
          defAttributes.m_color = link.Colour
          ' Node coordinates are held in the server's projected space, so both endpoints are
          ' unprojected back into document space first.
          Dim l As New RMA.OpenNURBS.OnLine(VertexServer.UnprojectGeometry(Node.Coordinate), VertexServer.UnprojectGeometry(link.Other.Coordinate))
          RMA.Rhino.RhUtil.RhinoApp.ActiveDoc.AddCurveObject(l, defAttributes)
          N += 1
        Next
      Next
      Return N
    End Function

#Region " Topological Functions "


    ''' <summary>
    ''' Returns a visit count for each node index. Each of PathCount walks starts at a uniformly
    ''' random node and takes up to PathLength steps, following a randomly chosen outgoing link at
    ''' each step. For example, with PathLength 3 a walk adds 3 to the totals, or fewer if it
    ''' reaches a node with no links first. That dead-end node is still counted before the walk
    ''' stops.
    ''' </summary>
    Public Function RandomPathWalker(ByVal PathLength As Integer, ByVal PathCount As Integer) As Integer()
      Dim rp(Count - 1) As Integer
      For i As Integer = 0 To Count - 1
        rp(i) = 0
      Next

      Dim rand As New Random
      Dim index As Integer
      For w As Integer = 1 To PathCount
        index = rand.Next(0, Count)

        For i As Integer = 1 To PathLength
          rp(index) += 1
          If Me(index).Count = 0 Then Exit For
          index = Me(index)(rand.Next(Me(index).Count)).Other.Index
        Next
      Next

      Return rp
    End Function

#End Region

#Region " Establish Connectivity "

    Public Sub ReleaseUnusedMemory()
      For Each A As NetworkNode In Me
        A.Shrink()
      Next
      Me.Shrink()
    End Sub

    ''' <summary>
    ''' Upstream links are set to Nothing while scanning so the loop indices stay valid. RemoveNulls
    ''' then compacts the list once per node, and only if something was removed.
    ''' </summary>
    Public Sub RemoveUpstreamLinks()
      Dim OK As Boolean
      For Each Node As NetworkNode In Me
        OK = False
        If Node.Count > 0 Then
          For i As Integer = 0 To Node.Count - 1
            If Node(i).IsUpstream Then
              Node(i) = Nothing
              OK = True
            End If
          Next

          If OK Then Node.RemoveNulls()

        End If
      Next
    End Sub
    ''' <summary>
    ''' When a node's target links back to it, the link on the node visited first is removed and
    ''' compacted away before the later node is scanned. The later node's check then no longer finds
    ''' a return link, so it keeps its own side of the pair.
    ''' </summary>
    Public Sub RemoveBidirectionalLinks()
      Dim OK As Boolean
      Dim j As Integer
      For Each Node As NetworkNode In Me
        OK = False
        For i As Integer = 0 To Node.Count - 1
          j = Node(i).Other.FindLinkWith(Node.Index)
          If j >= 0 Then
            Node(i) = Nothing
            OK = True
          End If
        Next

        If OK Then Node.RemoveNulls()

      Next
    End Sub
    Public Sub SortAllLinks()
      For Each Node As NetworkNode In Me
        If Not Node.Sorted Then Node.Sort()
      Next
    End Sub
    ''' <summary>
    ''' Links are sorted before truncating, so each node keeps the first iLimit links in its sorted
    ''' order. Setting Count drops the rest.
    ''' </summary>
    Public Sub LimitPerNodeLinkCount(ByVal iLimit As Integer)
      Me.SortAllLinks()
      For Each Node As NetworkNode In Me
        If Node.Count > iLimit Then
          Node.Count = iLimit
        End If
      Next
    End Sub
    Public Sub LimitLinkLength(ByVal nLength As Double)
      Dim OK As Boolean
      For Each Node As NetworkNode In Me
        OK = False
        For i As Integer = 0 To Node.Count - 1
          If Node(i).Length > nLength Then
            Node(i) = Nothing
            OK = True
          End If
        Next

        If OK Then Node.RemoveNulls()
      Next
    End Sub

    ''' <summary>
    ''' Node i refers to vertex i of the VertexServer. That mapping is only valid for the vertex
    ''' order that exists at the time this runs.
    ''' </summary>
    Public Sub CreateBlankNetwork()
      Me.Clear()
      For i As Integer = 0 To Me.VertexServer.Count - 1
        Me.Add(New NetworkNode(Me, i))
      Next
    End Sub

#Region " Euclidean determination "

    ''' <summary>Establishes a surface-copy of the pixel grid solution (by pixel coordinates) between the vertices.</summary>
    ''' <remarks>Grid must have already been allocated</remarks>
    Public Sub ComputeConnectivity(ByVal iMaxDistance As Double, ByVal iMaxAmount As Integer, ByVal iGrid As PixelGrid.PixelGrid)
      For Each Node As NetworkNode In Me
        ' Every vertex index in the pixels found around the node is linked, except the node's own
        ' index. No per-vertex distance check is made here, and the count is only trimmed
        ' afterwards.
        Dim Pixels As RhLib.Collections.SmartArray(Of Pixel) = iGrid.FindPixels(Node.Coordinate.x, Node.Coordinate.y, iMaxDistance, Double.NaN)
        If Not Pixels Is Nothing Then
          For Each Pix As Pixel In Pixels
            For i As Integer = 0 To Pix.Count - 1
              If Pix(i) <> Node.Index Then Node.AddLink(Me(Pix(i)))
            Next
          Next
        End If
      Next

      Me.LimitPerNodeLinkCount(iMaxAmount)
    End Sub

    ''' <summary>
    ''' Compares squared distances, so no square root is needed per candidate. With iMaxDistance 2
    ''' the limit becomes 4, and a squared distance of 3 is accepted with link length sqrt(3), about
    ''' 1.732. Returns how many links were added.
    ''' </summary>
    Private Function ComputeConnectivity(ByVal iBaseIndex As Integer, ByVal iPixels As RhLib.Collections.SmartArray(Of Pixel), ByVal iMaxDistance As Double) As Integer
      Dim Added As Integer = 0
      ' Initialize the maxdistance.
      iMaxDistance *= iMaxDistance

      Dim dist As Double
      For Each Pix As Pixel In iPixels
        For Each index As Integer In Pix
          If index = iBaseIndex Then Continue For
          dist = Me.VertexServer(iBaseIndex).Distance_uvw2(Me.VertexServer(index))
          If dist <= iMaxDistance Then
            Me(iBaseIndex).AddLink(Me(index), Math.Sqrt(dist))
            Added += 1
          End If
        Next
      Next

      Return Added
    End Function

    ''' <summary>
    ''' Clamping to the UVW diagonal stops the ring expansion below from running past the extent of
    ''' the data.
    ''' </summary>
    Public Sub ComputeShellConnectivity(ByVal iMaxDistance As Double, ByVal iMaxAmount As Integer, ByVal iGrid As PixelGrid.PixelGrid)
      ' Initialize the maxdistance.
      iMaxDistance = Math.Min(iMaxDistance, Me.VertexServer.UVWBoundingBox.Diagonal().Length)

      For Each Pix As Pixel In iGrid
        If Pix.Count > 0 Then
          ' Local group around the pixel.
          Dim LocalGroup As RhLib.Collections.SmartArray(Of Pixel) = iGrid.GetLocalGroup(Pix)
          ' Vertices in the pixel are first linked to the pixel's local group without checking
          ' occupancy.
          For Each index As Integer In Pix
            ComputeConnectivity(index, LocalGroup, iMaxDistance)
          Next

          Dim RemoteGroup As RhLib.Collections.SmartArray(Of Pixel)
          Dim n As Integer = 1
          Dim Established As Boolean
          ' Rings are searched outward while the current cluster radius is still within the
          ' distance limit. n is incremented before each lookup, so the first remote group fetched
          ' is level 2. An empty ring does not end the search.
          While iGrid.ClusterLevelRadius(n) <= iMaxDistance
            n += 1
            RemoteGroup = iGrid.GetRemoteGroup(Pix, n)
            If RemoteGroup.Count > 0 Then
              Established = False
              ' Only vertices still below iMaxAmount search the ring. A vertex can exceed the
              ' limit within one ring, which is why links are trimmed at the end.
              For Each index As Integer In Pix
                ' Ensure not maxed.
                If Me(index).Count >= iMaxAmount Then
                  ' Do nothing.
                Else
                  Established = True
                  ComputeConnectivity(index, RemoteGroup, iMaxDistance)
                End If
              Next

              ' Once every vertex in the pixel is full, no further rings are searched for that
              ' pixel.
              If Not Established Then
                Exit While
              End If
            End If
          End While

        End If
      Next

      Me.SortAllLinks()
      Me.LimitPerNodeLinkCount(iMaxAmount)
    End Sub

    Public Sub ComputeTopologicalConnectivity(ByVal iMaxDistance As Double, ByVal iMaxAmount As Integer, ByVal Topology As Delaunay.FaceServer)

    End Sub

#End Region

#End Region

    ''' <summary>
    ''' The vertices are sorted before the nodes are rebuilt, so node indices follow the sorted
    ''' order. The default length is stored in the property, so later runs keep it; for example, a
    ''' UVW diagonal of 50 gives a MaxLength of 5.
    ''' </summary>
    Protected Overrides Sub Prepare()
      If Not Me.VertexServer.Sorted Then Me.VertexServer.Sort()
      Me.CreateBlankNetwork()
      If Me.MaxLength = Double.MaxValue Then Me.MaxLength = Me.VertexServer.UVWBoundingBox.Diagonal.Length / 10
    End Sub
    Protected Overrides Function ProcessInstance() As IPointConstructAlgorithm.AbstractPointConstructAlgorithm(Of NetworkNode).Process
      Return New NetworkProcess(Me)
    End Function
    Protected Overrides Sub Recover()
      Me.RemoveBidirectionalLinks()
      Me.Painter.Paint(Me, Nothing)
    End Sub

    Public Class NetworkProcess : Inherits IPointConstructAlgorithm.AbstractPointConstructAlgorithm(Of NetworkNode).Process
      Protected m_Network As Network

      Sub New(ByVal network As Network)
        MyBase.New(network.VertexServer, "Network")
        Me.m_Network = network
      End Sub

      Protected Overrides Sub Internal_Process()
        ' The grid is fixed at 100 by 100 cells and made square. Its solution is computed before
        ' the grid is handed to ComputeShellConnectivity.
        Dim Grid As New PixelGrid.PixelGrid(Me.VertexServer, 100, 100)
        Grid.SquareGrid = True
        Grid.ComputeSolution(False)

        m_Network.ComputeShellConnectivity(Me.m_Network.MaxLength, Me.m_Network.MaxOccupancy, Grid)
      End Sub

      Public Overrides ReadOnly Property ProgressMessage() As String
        Get
          Return "Computing network solution.   Press Escape to cancel..."
        End Get
      End Property

    End Class

  End Class

End Namespace
