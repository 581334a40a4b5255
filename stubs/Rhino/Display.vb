' Stand-in for the CAD host's SDK (RMA.Rhino): the display. There is no renderer; a conduit made
' with True is enabled until disposed, Regen runs the enabled conduits through the channels they
' asked for, and the pipeline counts the draw calls and prints them in one line.
Imports RMA.OpenNURBS

Namespace Rhino

    Public Class MSupportChannels
        Public Const SC_CALCBOUNDINGBOX As UInteger = &H1UI
        Public Const SC_POSTDRAWOBJECTS As UInteger = &H200UI
        Public Const SC_DRAWFOREGROUND As UInteger = &H800UI
        Public m_Channels As UInteger
        Public Sub New(ByVal channels As UInteger)
            m_Channels = channels
        End Sub
    End Class

    Public Class MChannelAttributes
        ''' <summary>
        ''' Nothing here reads this box after a conduit sets it in the bounding-box channel; in
        ''' Rhino, that box widens the scene box used to fit and clip the views.
        ''' </summary>
        Public m_BoundingBox As OnBoundingBox
    End Class

    Public Class MDisplayAttributeMaterial
        Public m_bUseVertexColors As Boolean
        Public m_Textures As New List(Of IOnTexture)
        Public Sub AddTexture(ByVal texture As IOnTexture)
            m_Textures.Add(texture)
        End Sub
    End Class

    Public Class MDisplayPipelineMaterial
        Public m_FrontMaterial As MDisplayAttributeMaterial
        Public m_BackMaterial As MDisplayAttributeMaterial
        Public m_bBackIsCustom, m_bFrontIsCustom, m_bUseBackMaterial As Boolean
        Public Sub New()
            Me.New(New MDisplayAttributeMaterial(), New MDisplayAttributeMaterial())
        End Sub
        Public Sub New(ByVal front As MDisplayAttributeMaterial, ByVal back As MDisplayAttributeMaterial)
            m_FrontMaterial = front : m_BackMaterial = back
        End Sub
    End Class

    Public Class MDisplayPipelineAttributes
        Public m_bShowMeshWires, m_bShowMeshNakedEdges, m_bMeshNakedEdgeOverride, m_bShadeSurface As Boolean
        Public m_bUseObjectBFMaterial, m_bUseDefaultBackface, m_bUseDefaultMesh, m_bCullBackfaces As Boolean
        Public m_bUseDefaultShading, m_bUseObjectMaterial As Boolean
        Public m_MeshNakedEdgeColor As New OnColor()
        Public m_nMeshNakedEdgeThickness As Integer
        Public m_nMeshWireThickness As Integer
        Public m_MeshWireColor As Integer
        Public m_pMaterial As New MDisplayPipelineMaterial()
    End Class

    Public Class MRhinoArrowhead
        Public m_point As On3dPoint
        Public m_direction As On3dVector
    End Class

    ''' <summary>
    ''' Draws nothing: each call is counted under its method name.
    ''' </summary>
    Public Class MRhinoDisplayPipeline
        Public ReadOnly Counts As New SortedDictionary(Of String, Integer)(StringComparer.Ordinal)
        Protected Sub Count(ByVal name As String)
            Dim n As Integer = 0
            Counts.TryGetValue(name, n)
            Counts(name) = n + 1
        End Sub

        Public Sub DrawObject(ByVal obj As MRhinoObject)
            Count("DrawObject")
        End Sub
        Public Sub DrawLine(ByVal a As On3dPoint, ByVal b As On3dPoint)
            Count("DrawLine")
        End Sub
        Public Sub DrawLine(ByVal a As On3dPoint, ByVal b As On3dPoint, ByVal color As OnColor, ByVal thickness As Integer)
            Count("DrawLine")
        End Sub
        Public Sub DrawBrep(ByVal brep As OnBrep, ByVal color As OnColor, ByVal thickness As Integer)
            Count("DrawBrep")
        End Sub
        Public Sub DrawArrow(ByVal plane As OnPlane, ByVal arrow As MRhinoArrowhead)
            Count("DrawArrow")
        End Sub
        Public Sub DrawConstructionPlane(ByVal cplane As On3dmConstructionPlane, ByVal bShowGrid As Boolean, ByVal bShowAxes As Boolean, ByVal thin As OnColor, ByVal thick As OnColor, ByVal xColor As OnColor, ByVal yColor As OnColor)
            Count("DrawConstructionPlane")
        End Sub
        Public Sub DrawTriangle(ByVal a As On3dPoint, ByVal b As On3dPoint, ByVal c As On3dPoint, ByVal color As OnColor)
            Count("DrawTriangle")
        End Sub
        Public Sub DrawShadedMesh(ByVal mesh As OnMesh, Optional ByVal material As MDisplayPipelineMaterial = Nothing)
            Count("DrawShadedMesh")
        End Sub
        Public Sub DrawPolygon(ByVal pline As OnPolyline, ByVal color As OnColor, ByVal bFilled As Boolean)
            Count("DrawPolygon")
        End Sub
        Public Sub DrawPolyline(ByVal pline As OnPolyline)
            Count("DrawPolyline")
        End Sub
        Public Sub DrawString(ByVal text As String, ByVal color As OnColor, ByVal p As On2dPoint)
            Count("DrawString")
        End Sub
        Public ReadOnly Property GetFrameSize() As Drawing.Size
            Get
                ' Always 800 by 600, whatever is shown; in Rhino this is the size of the viewport
                ' being drawn.
                Return New Drawing.Size(800, 600)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The view of a point getter; dynamic drawing goes nowhere.
    ''' </summary>
    Public Class MRhinoViewport
        Public Sub DrawConstructionPlane(ByVal cplane As On3dmConstructionPlane, ByVal bShowGrid As Boolean, ByVal bShowAxes As Boolean, ByVal thin As OnColor, ByVal thick As OnColor, ByVal xColor As OnColor, ByVal yColor As OnColor)
        End Sub
        Public Sub DrawDottedLine(ByVal a As On3dPoint, ByVal b As On3dPoint)
        End Sub
        Public Sub DrawPoint(ByVal p As On3dPoint)
        End Sub
        Public Sub DrawActivePoint(ByVal p As On3dPoint)
        End Sub
        Public Sub DrawSphere(ByVal sphere As OnSphere)
        End Sub
    End Class

    Public Class MRhinoDisplayConduit
        Implements IDisposable
        Private Shared ReadOnly s_Enabled As New List(Of MRhinoDisplayConduit)
        Protected m_pChannelAttrs As New MChannelAttributes()
        Protected m_pDisplayAttrs As New MDisplayPipelineAttributes()
        Protected m_Channels As UInteger

        Public Sub New(ByVal channels As MSupportChannels, ByVal bEnable As Boolean)
            m_Channels = channels.m_Channels
            If bEnable Then
                SyncLock s_Enabled : s_Enabled.Add(Me) : End SyncLock
            End If
        End Sub

        Public Overridable Function ExecConduit(ByRef dp As MRhinoDisplayPipeline, ByVal current_channel As UInteger, ByRef termination_flag As Boolean) As Boolean
            Return True
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock s_Enabled : s_Enabled.Remove(Me) : End SyncLock
        End Sub

        Friend Shared Sub DrawAll()
            Dim conduits() As MRhinoDisplayConduit
            SyncLock s_Enabled : conduits = s_Enabled.ToArray() : End SyncLock
            If conduits.Length = 0 Then Return
            ' Each Regen runs every enabled conduit once, against one pipeline whose counts add up
            ' over all conduits; Rhino runs conduits for each view it redraws.
            Dim dp As New MRhinoDisplayPipeline()
            For Each c As MRhinoDisplayConduit In conduits
                For Each channel As UInteger In New UInteger() {MSupportChannels.SC_CALCBOUNDINGBOX, MSupportChannels.SC_POSTDRAWOBJECTS, MSupportChannels.SC_DRAWFOREGROUND}
                    If (c.m_Channels And channel) = 0 Then Continue For
                    Dim terminate As Boolean = False
                    c.ExecConduit(dp, channel, terminate)
                Next
            Next
            Dim parts As New List(Of String)
            For Each kv As KeyValuePair(Of String, Integer) In dp.Counts : parts.Add(kv.Key & "=" & kv.Value) : Next
            RhinoCommandLine.WriteLine(String.Format("[display] conduits={0} {1}", conduits.Length, String.Join(" ", parts.ToArray())).TrimEnd())
        End Sub
    End Class

End Namespace
