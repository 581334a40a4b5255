' Conduit that displays a running point-construct algorithm. The bounding box comes from the
' algorithm, or from its vertex server when the algorithm has none. Post-draw adds the algorithm's
' own rendering after the base guide, and the foreground shows its runtime message in the lower
' left corner.
Imports RMA.OpenNURBS
Imports PointConstruct.Components
Imports RMA.Rhino

Namespace GUI
    Public Class GenericProcessConduit
        Inherits FeedbackConduit

#Region " Members "

        Protected m_Process As IPointConstructAlgorithm

#End Region

#Region " Constructor "

        Public Sub New(ByVal nProcess As IPointConstructAlgorithm)
            ' The algorithm's vertex server goes to the base, which draws its guide and supplies
            ' the fallback box.
            MyBase.New(nProcess.VertexServer())
            Me.m_Process = nProcess
        End Sub

#End Region

#Region " Methods "

        ''' <summary>
        ''' Implementation for calculating the bbox of all objects
        ''' </summary>
        Protected Overrides Sub CalcBoundingBox(ByVal dp As MRhinoDisplayPipeline)
            ' The algorithm's own box takes priority over the vertex server's display box.
            If Not Me.m_Process.BoundingBox Is Nothing Then
                Me.m_pChannelAttrs.m_BoundingBox = Me.m_Process.BoundingBox
            ElseIf Not Me.m_VertexServer Is Nothing Then
                Me.m_pChannelAttrs.m_BoundingBox = Me.m_VertexServer.DisplayBoundingbox()
            End If
        End Sub

        Protected Overrides Sub DrawForeGround(ByVal dp As MRhinoDisplayPipeline)
            Dim m As String = Me.m_Process.RuntimeMessage
            ' A missing or empty message draws nothing.
            If m Is Nothing Then Exit Sub
            If m = "" Then Exit Sub

            ' Black text 5 pixels from the left edge and 10 pixels above the bottom of the frame.
            dp.DrawString(m, New OnColor(0, 0, 0), New On2dPoint(5, dp.GetFrameSize.Height - 10))
        End Sub

        ''' <summary>
        ''' Override for a custom render of construct components
        ''' </summary>
        Protected Overrides Sub PostDrawObjects(ByVal dp As MRhinoDisplayPipeline)
            Me.m_Process.RenderInRhinoView(dp, m_pDisplayAttrs)
        End Sub

#End Region

    End Class
End Namespace
