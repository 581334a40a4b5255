' Removes triangles from a Delaunay face server by marking them culled, one face at a time.
' AbstractCuller drives each run: CullFaces calls Prepare, then repeats PreProcessIteration, a
' CullFace test on every face not yet culled, and PostProcessIteration, and finally calls Recover.
' A further pass runs only while Iterative is set and the last pass culled something.
' NakedEdgeDependantCuller uses those hooks to keep a boundary edge set that moves inward as faces
' go, so later passes test faces against the new boundary. EdgeCuller culls by that boundary
' alone, while AreaCuller also requires an area above a threshold.
Imports RMA.Rhino
Imports RMA.Rhino.RhUtil
Imports RMA.OpenNURBS

Namespace Components.Delaunay.Cullers
''' <summary>
''' Subclasses supply CullFace, the naming members, CastCopy and FrontEnd. Each culled face is also
''' kept as a triangle in three parallel point arrays, so RenderCuller can draw what the last run
''' removed.
''' </summary>
Public MustInherit Class AbstractCuller
  Implements INamed, ICopyReferenceType(Of AbstractCuller), IComparable, ICuller

#Region "standard properties"
  Public MustOverride ReadOnly Property Name() As String Implements INamed.Name
  Public MustOverride ReadOnly Property Description() As String Implements INamed.Description
  Public MustOverride ReadOnly Property InstanceDescription() As String Implements ICuller.InstanceDescription

  Public MustOverride Function CastCopy() As AbstractCuller Implements ICopyReferenceType(Of AbstractCuller).CastCopy
  Private Function ICuller_CastCopy() As ICuller Implements ICopyReferenceType(Of ICuller).CastCopy
    Return CastCopy()
  End Function

  ''' <summary>
  ''' Subclasses read this field directly. Writing the field instead of the property skips
  ''' RespondToFaceServerAssignment, as the CastCopy overrides do.
  ''' </summary>
  Protected m_FaceServer As FaceServer
  Public Property FaceServer() As FaceServer
    Get
      Return m_FaceServer
    End Get
    Set(ByVal value As FaceServer)
      m_FaceServer = value
      ' Runs after the field is set, so an override sees the new server; AreaCuller resets its
      ' threshold here.
      RespondToFaceServerAssignment()
    End Set
  End Property

  ''' <summary>
  ''' ICuller's view of the culler: the vertex server of its face server.
  ''' </summary>
  Public Property VertexServer() As VertexServer Implements ICuller.VertexServer
    Get
      ' A face server must be assigned first, since there is no null check.
      Return m_FaceServer.VertexServer
    End Get
    Set(ByVal value As VertexServer)
      m_FaceServer.VertexServer = value
    End Set
  End Property

  Protected Overridable Sub RespondToFaceServerAssignment()
    ' This method is designed to be overridden - we only need to worry about it if something has to happen when the face server is assigned
  End Sub

#End Region


#Region "run the culler"
  ''' <summary>
  ''' Returns the number of faces culled over all passes. Faces culled earlier stay culled and are
  ''' skipped, so each face is counted at most once.
  ''' </summary>
  Public Overridable Function CullFaces() As Integer Implements ICuller.CullFaces
    ' The feedback arrays are reset before any check, so even a run that stops at once clears what
    ' RenderCuller draws.
    m_A = New On3dPointArray()
    m_B = New On3dPointArray()
    m_C = New On3dPointArray()

    ' False converts to zero in this Integer function, so a missing face server or a failed
    ' Prepare reports 0 culled faces.
    If m_FaceServer Is Nothing Then Return False
    If Not Prepare() Then Return False

    Dim num_culled As Integer
    Dim total_culled As Integer = 0

    Do
      ' A hook that returns False stops the passes without failing the run; Recover still runs.
      If Not PreProcessIteration() Then Exit Do
      num_culled = 0

      For Each this_face As Face In m_FaceServer
        If Not this_face.Cull AndAlso CullFace(this_face) Then

          this_face.Cull = True
          num_culled += 1
          total_culled += 1
          ' Debug
          AddFeedbackTriangle( _
            m_FaceServer.VertexServer(this_face.A).XYZPoint, _
            m_FaceServer.VertexServer(this_face.B).XYZPoint, _
            m_FaceServer.VertexServer(this_face.C).XYZPoint)
        End If
      Next
      If Not PostProcessIteration() Then Exit Do
      ' A pass that culls nothing always ends the loop. Otherwise another pass runs only when
      ' Iterative is set.
      If num_culled = 0 Then Exit Do
      If Not m_Iterative Then Exit Do
    Loop
    ' A failed Recover reports 0, although the faces already marked stay culled.
    If Not Recover() Then Return False
    Return total_culled
  End Function

  ''' <summary>
  ''' The default hooks do nothing and return True. Prepare and Recover bracket the whole run, and
  ''' the other two bracket each pass.
  ''' </summary>
  Protected Overridable Function PreProcessIteration() As Boolean
    Return True
  End Function
  Protected Overridable Function PostProcessIteration() As Boolean
    Return True
  End Function
  Protected Overridable Function Prepare() As Boolean
    Return True
  End Function
  Protected Overridable Function Recover() As Boolean
    Return True
  End Function

#End Region

  Protected m_Iterative As Boolean = False
  Public Property Iterative() As Boolean
    Get
      Return m_Iterative
    End Get
    Set(ByVal value As Boolean)
      m_Iterative = value
    End Set
  End Property

  ''' <summary>
  ''' Each culler owns its colour object, which is the fill colour for the feedback triangles.
  ''' </summary>
  Protected m_Colour As New OnColor(0, 0, 0)
  Public Overridable Property Colour() As OnColor Implements ICuller.Colour
    Get
      Return m_Colour
    End Get
    Set(ByVal value As OnColor)
      m_Colour = value
    End Set
  End Property


#Region "commands and application"
  ' **** Commands and application ****
  '
  Public Overridable Function PromptForSettings() As Boolean Implements ICuller.PromptForSettings
    Return False
  End Function

  ''' <summary>
  ''' Decides whether one face that is not yet culled should be culled in the current pass. When it
  ''' returns True, CullFaces marks the face and counts it.
  ''' </summary>
  Protected MustOverride Function CullFace(ByVal iFace As Face) As Boolean

  Private m_A As On3dPointArray
  Private m_B As On3dPointArray
  Private m_C As On3dPointArray

  Protected Sub AddFeedbackTriangle(ByVal A As On3dPoint, ByVal B As On3dPoint, ByVal C As On3dPoint)
    m_A.Append(A)
    m_B.Append(B)
    m_C.Append(C)
  End Sub

  Public Overridable Sub RenderCuller(ByVal iPipeline As MRhinoDisplayPipeline, ByVal iPipelineAttributes As MDisplayPipelineAttributes) Implements ICuller.RenderCuller
    If m_A Is Nothing Then Return
    If m_A.Count = 0 Then Return
    ' Draws the triangles collected by the last CullFaces run, in the culler's Colour.
    For I As Integer = 0 To m_A.Count - 1
      iPipeline.DrawTriangle(m_A(I), m_B(I), m_C(I), Colour)
    Next
  End Sub

#End Region

  ''' <summary>
  ''' Orders cullers by Name. obj must be an ICuller, or the implicit conversion fails.
  ''' </summary>
  Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
    Dim other As ICuller = obj
    Return Name.CompareTo(other.Name)
  End Function

  Public MustOverride Function FrontEnd() As System.Windows.Forms.Control Implements ICuller.FrontEnd
End Class

''' <summary>
''' Tracks the open boundary of the mesh across passes, so the filter can test each face against the
''' edges that are naked at the start of that pass.
''' </summary>
Public MustInherit Class NakedEdgeDependantCuller
  Inherits AbstractCuller


#Region "nakededge properties"
  ''' <summary>
  ''' m_NakedEdges is the boundary that faces are tested against in this pass. m_NewNakedEdges
  ''' gathers the edges of faces culled in this pass and becomes the next boundary.
  ''' </summary>
  Protected m_NakedEdges As EdgeServer, m_NewNakedEdges As EdgeServer
  Protected Overrides Function Prepare() As Boolean
    m_NakedEdges = m_FaceServer.NakedEdges
    Return True
  End Function

  Protected Overrides Function Recover() As Boolean
    m_NakedEdges = Nothing : m_NewNakedEdges = Nothing
    ' Drops both edge sets and the face server's caches once the run is over, so nothing from this
    ' run's boundary is kept.
    m_FaceServer.DestroyCaches()
    Return True
  End Function


  Protected Overrides Function PreProcessIteration() As Boolean
    ' Nothing on the first pass, so the boundary from Prepare is kept. A shared edge between two
    ' faces culled in one pass is added once by each face, and a boundary edge of a culled face
    ' is listed again with the old boundary, so both drop out; the rest of the old boundary stays.
    If Not m_NewNakedEdges Is Nothing Then
      m_NewNakedEdges.Add(m_NakedEdges)
      m_NewNakedEdges.RemoveDuplicates(True)
      m_NakedEdges = m_NewNakedEdges
    End If
    ' A fresh set is made for each pass. AddFaceToNewNakedEdgeServer must not be called before the
    ' first PreProcessIteration, because the set is Nothing until then.
    m_NewNakedEdges = New EdgeServer
    Return True
  End Function

  ''' <summary>
  ''' Adds all three edges of the face, whether or not they lie on the boundary; the next
  ''' PreProcessIteration decides which of them stay.
  ''' </summary>
  Protected Sub AddFaceToNewNakedEdgeServer(ByVal iFace As Face)
    m_NewNakedEdges.Add(New Edge(iFace.A, iFace.B))
    m_NewNakedEdges.Add(New Edge(iFace.B, iFace.C))
    m_NewNakedEdges.Add(New Edge(iFace.C, iFace.A))
  End Sub

  ''' <summary>
  ''' Returns True when the face may be culled under the current filter. For example, if edges 0 and
  ''' 2 of a face lie in iEdges, Naked and Multiple_Exposed accept it, and Longest_Exposed accepts
  ''' it only if edge 0 or 2 is its longest. Any value not listed here, such as a combination of
  ''' enum values, reaches the end and returns False.
  ''' </summary>
  Protected Function FilterFace(ByVal iFace As Face, ByVal iEdges As EdgeServer) As Boolean
    Select Case m_Filter
      Case ProcessTopologyFilter.None
        Return True
      Case ProcessTopologyFilter.Naked
        Return iFace.ContainsEdge(iEdges) >= 0
      Case ProcessTopologyFilter.Longest_Exposed
        Dim exposed_edges As Boolean() = iFace.SharedEdges(iEdges)
        Dim total_exposure As Boolean = exposed_edges(0) Or exposed_edges(1) Or exposed_edges(2)
        If Not total_exposure Then Return False
        Return exposed_edges(iFace.Props.LongestEdgeIndex)
      Case ProcessTopologyFilter.Multiple_Exposed
        Dim exposed_edges As Boolean() = iFace.SharedEdges(iEdges)

        If Not ((exposed_edges(0) And exposed_edges(1)) Or _
                (exposed_edges(1) And exposed_edges(2)) Or _
                (exposed_edges(0) And exposed_edges(2))) Then Return False
        Return True
    End Select

  End Function

  Public Enum ProcessTopologyFilter
    None = 0
    Naked = 1
    Longest_Exposed = 2
    Multiple_Exposed = 4
  End Enum

  Protected m_Filter As ProcessTopologyFilter = ProcessTopologyFilter.None
  Public Property Filter() As ProcessTopologyFilter
    Get
      Return m_Filter
    End Get
    Set(ByVal value As ProcessTopologyFilter)
      m_Filter = value
    End Set
  End Property
#End Region

End Class

Public Class EdgeCuller
  Inherits NakedEdgeDependantCuller

  ''' <summary>
  ''' Every face that passes the filter is culled, so with filter None the first pass culls all
  ''' faces.
  ''' </summary>
  Protected Overrides Function CullFace(ByVal iFace As Face) As Boolean
    If Not FilterFace(iFace, m_NakedEdges) Then Return False

    AddFaceToNewNakedEdgeServer(iFace)
    Return True
  End Function

  Public Overrides ReadOnly Property Description() As String
    Get
      Return "Cull triangles along the edges of the mesh"
    End Get
  End Property

  Public Overrides ReadOnly Property Name() As String
    Get
      Return "Topology"
    End Get
  End Property

  Public Overrides ReadOnly Property InstanceDescription() As String
    Get
      Return String.Format("Filter:{0}  Iterative:{1}", m_Filter, m_Iterative)
    End Get
  End Property

  ''' <summary>
  ''' The copy shares the face server and the current boundary set but gets its own colour values.
  ''' The edge set of the pass in progress is not copied.
  ''' </summary>
  Public Overrides Function CastCopy() As AbstractCuller
    Dim out As New EdgeCuller
    out.m_FaceServer = Me.m_FaceServer
    out.m_Colour.SetRGB(m_Colour.Red, m_Colour.Green, m_Colour.Blue)
    out.m_Iterative = m_Iterative
    out.m_NakedEdges = m_NakedEdges
    out.m_Filter = m_Filter
    Return out
  End Function

  Public Overrides Function FrontEnd() As System.Windows.Forms.Control
    Return Nothing
  End Function

  ''' <summary>
  ''' Loops until Enter or another non-option result, which returns True, or cancel, which returns
  ''' False. Picking Filter cycles through None, Naked, Longest_Exposed and Multiple_Exposed and
  ''' back to None. The prompt shows Longest_Exposed as Topless and Multiple_Exposed as Exposed.
  ''' </summary>
  Public Overrides Function PromptForSettings() As Boolean
    Dim get_topology As New MRhinoGetOption
    get_topology.AcceptNothing(True)
    Dim current_filter_name As String

    Do
      get_topology.SetCommandPrompt("Topology culler options")
      get_topology.ClearCommandOptions()

      current_filter_name = ""
      Select Case m_Filter
        Case ProcessTopologyFilter.None
          current_filter_name = "None"
        Case ProcessTopologyFilter.Naked
          current_filter_name = "Naked"
        Case ProcessTopologyFilter.Longest_Exposed
          current_filter_name = "Topless"
        Case ProcessTopologyFilter.Multiple_Exposed
          current_filter_name = "Exposed"
      End Select
      get_topology.AddCommandOption(New MRhinoCommandOptionName("Filter"), New MRhinoCommandOptionValue(current_filter_name))
      get_topology.AddCommandOptionToggle(New MRhinoCommandOptionName("Iterative"), New MRhinoCommandOptionValue("No"), New MRhinoCommandOptionValue("Yes"), m_Iterative)

      Select Case get_topology.GetOption
        Case IRhinoGet.result.option
          Select Case get_topology.Option.m_english_option_name
            Case "Filter"
              Select Case m_Filter
                Case ProcessTopologyFilter.None
                  m_Filter = ProcessTopologyFilter.Naked
                Case ProcessTopologyFilter.Naked
                  m_Filter = ProcessTopologyFilter.Longest_Exposed
                Case ProcessTopologyFilter.Longest_Exposed
                  m_Filter = ProcessTopologyFilter.Multiple_Exposed
                Case ProcessTopologyFilter.Multiple_Exposed
                  m_Filter = ProcessTopologyFilter.None
              End Select
              Continue Do
            Case "Iterative"
              m_Iterative = Not m_Iterative
          End Select
        Case IRhinoGet.result.cancel
          Return False
        Case Else
          Return True
      End Select
    Loop

  End Function
End Class


''' <summary>
''' Culls faces whose area exceeds the threshold and that also pass the topology filter.
''' </summary>
Public Class AreaCuller
  Inherits NakedEdgeDependantCuller


  ''' <summary>
  ''' Stays NaN until a face server is assigned or settings are prompted. While it is NaN,
  ''' CullFace's area test never rejects a face, because any comparison with NaN is False.
  ''' </summary>
  Protected m_AreaThreshold As Double = Double.NaN

  Public Overrides ReadOnly Property Name() As String
    Get
      Return "Area"
    End Get
  End Property

  Public Overrides ReadOnly Property Description() As String
    Get
      Return "Cull faces by area"
    End Get
  End Property

  ''' <summary>
  ''' Sets the threshold to the largest face area, so a culler given a new server culls nothing
  ''' until the threshold is lowered. For areas 2, 5 and 9 it becomes 9. A missing or empty server
  ''' leaves the threshold as it was.
  ''' </summary>
  Protected Overrides Sub RespondToFaceServerAssignment()
    If m_FaceServer Is Nothing Then Return
    If m_FaceServer.Count = 0 Then Return
    m_AreaThreshold = Double.MinValue
    For I As Integer = 0 To m_FaceServer.Count - 1
      m_AreaThreshold = Math.Max(m_AreaThreshold, m_FaceServer(I).Props.Area)
    Next
  End Sub

  Protected Overrides Function CullFace(ByVal iFace As Face) As Boolean
    ' The area must be strictly greater than the threshold, so a face whose area equals it stays.
    If iFace.Props.Area <= m_AreaThreshold Then Return False
    If Not FilterFace(iFace, m_NakedEdges) Then Return False
    AddFaceToNewNakedEdgeServer(iFace)
    Return True
  End Function

  Public Overrides Function PromptForSettings() As Boolean
    Dim get_area As RMA.Rhino.MRhinoGetOption
    get_area = New RMA.Rhino.MRhinoGetOption
    get_area.AcceptNothing(True)
    get_area.AcceptNumber(True)

    Dim min_Area As Double = Double.MaxValue
    Dim max_Area As Double = Double.MinValue

    For I As Integer = 0 To m_FaceServer.Count - 1
      min_Area = Math.Min(min_Area, m_FaceServer(I).Props.Area)
      max_Area = Math.Max(max_Area, m_FaceServer(I).Props.Area)
    Next

    ' Only an unset threshold is seeded with the largest area; a value chosen before is kept.
    If Double.IsNaN(m_AreaThreshold) Then m_AreaThreshold = max_Area

    Dim get_area_result As IRhinoGet.result
    Dim current_filter_name As String
    Do
      get_area.SetCommandPrompt( _
        String.Format("Area culler options ({0:0.0} to {1:0.0})", min_Area, max_Area))

      get_area.ClearCommandOptions()
      get_area.AddCommandOption(New MRhinoCommandOptionName("Area"), m_AreaThreshold)
      current_filter_name = ""
      Select Case m_Filter
        Case ProcessTopologyFilter.None
          current_filter_name = "None"
        Case ProcessTopologyFilter.Naked
          current_filter_name = "Naked"
        Case ProcessTopologyFilter.Longest_Exposed
          current_filter_name = "Topless"
      End Select
      get_area.AddCommandOption(New MRhinoCommandOptionName("Filter"), New MRhinoCommandOptionValue(current_filter_name))
      get_area.AddCommandOptionToggle(New MRhinoCommandOptionName("Iterative"), New MRhinoCommandOptionValue("No"), New MRhinoCommandOptionValue("Yes"), m_Iterative)

      get_area_result = get_area.GetOption()
      Select Case get_area_result
        Case IRhinoGet.result.number
          ' A typed number must exceed the smallest area; otherwise a message is printed and the
          ' threshold is unchanged.
          If get_area.Number() <= min_Area Then
            RhinoApp.Print("Area must be larger than " & min_Area)
          Else
            m_AreaThreshold = get_area.Number()
          End If
        Case IRhinoGet.result.option
          Select Case get_area.Option().m_english_option_name

            Case "Area"
              ' Asks for the threshold within the range of face areas, starting from the current
              ' value.
              RhinoGetNumber("Area threshold", True, False, m_AreaThreshold, min_Area, max_Area)
            Case "Filter"
              ' This cycle has only three states. Multiple_Exposed shows an empty label, and
              ' choosing Filter leaves it unchanged.
              Select Case m_Filter
                Case ProcessTopologyFilter.None
                  m_Filter = ProcessTopologyFilter.Naked
                Case ProcessTopologyFilter.Naked
                  m_Filter = ProcessTopologyFilter.Longest_Exposed
                Case ProcessTopologyFilter.Longest_Exposed
                  m_Filter = ProcessTopologyFilter.None
              End Select
              Continue Do
            Case "Iterative"
              m_Iterative = Not m_Iterative
          End Select
        Case IRhinoGet.result.cancel
          Return False
        Case Else
          Return True
      End Select

    Loop
  End Function


  Public Overrides ReadOnly Property InstanceDescription() As String
    Get
      Return String.Format("Area:{0}  Filter:{1}  Iterative:{2}", m_AreaThreshold, m_Filter, m_Iterative)
    End Get
  End Property

  ''' <summary>
  ''' Unlike EdgeCuller's copy, this one also shares the in-progress edge set and keeps the
  ''' threshold. Setting m_FaceServer directly avoids resetting the threshold to the largest area.
  ''' </summary>
  Public Overrides Function CastCopy() As AbstractCuller
    Dim out As New AreaCuller
    out.m_FaceServer = Me.m_FaceServer
    out.m_Colour.SetRGB(m_Colour.Red, m_Colour.Green, m_Colour.Blue)
    out.m_Iterative = m_Iterative
    out.m_NakedEdges = m_NakedEdges
    out.m_NewNakedEdges = m_NewNakedEdges
    out.m_AreaThreshold = m_AreaThreshold
    out.m_Filter = m_Filter
    Return out
  End Function

  Public Overrides Function FrontEnd() As System.Windows.Forms.Control
    Dim out As New AreaCullerFrontEnd
    out.Culler = Me

    Return out
  End Function

  Public Property AreaThreshold() As Double
    Get
      Return m_AreaThreshold
    End Get
    Set(ByVal value As Double)
      m_AreaThreshold = value
    End Set
  End Property

End Class
End Namespace
