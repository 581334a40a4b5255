' Display conduit that hooks three Rhino pipeline channels for a vertex server: bounding box
' calculation, post-object drawing and foreground drawing. ExecConduit sends each channel to an
' overridable method. The base versions set the box from the vertex server and draw its guide, and
' leave the post-draw and foreground hooks empty for subclasses to fill.
Imports RMA.OpenNURBS
Imports PointConstruct.Components
Imports RMA.Rhino

Namespace GUI
    Public Class FeedbackConduit
        Inherits MRhinoDisplayConduit

#Region " Members "

        Protected m_VertexServer As VertexServer

#End Region

#Region " Constructor "

        Public Sub New(ByVal nVertexServer As VertexServer)
            ' ExecConduit is called only for channels listed in this mask, so a new case there
            ' also needs its flag here.
            MyBase.New(New MSupportChannels(MSupportChannels.SC_CALCBOUNDINGBOX Or MSupportChannels.SC_POSTDRAWOBJECTS _
            Or MSupportChannels.SC_DRAWFOREGROUND), True)

            m_VertexServer = nVertexServer
        End Sub

#End Region

#Region " Methods "

        ''' <summary>
        ''' Implementation for calculating the bbox of all objects
        ''' </summary>
        Protected Overridable Sub CalcBoundingBox(ByVal dp As MRhinoDisplayPipeline)
            ' With no vertex server, the pipeline's bounding box is left as it is.
            If Not m_VertexServer Is Nothing Then m_pChannelAttrs.m_BoundingBox = m_VertexServer.DisplayBoundingbox()
        End Sub

        ''' <summary>
        ''' Override for a custom render of construct components
        ''' </summary>
        Protected Overridable Sub PostDrawObjects(ByVal dp As MRhinoDisplayPipeline)

        End Sub

        Protected Overridable Sub DrawForeGround(ByVal dp As MRhinoDisplayPipeline)

        End Sub

        Public Overrides Function ExecConduit(ByRef dp As MRhinoDisplayPipeline, ByVal current_channel As UInteger, ByRef termination_flag As Boolean) As Boolean

            Select Case current_channel
                ' Calculates the minimum bounding box of all objects
                ' into the default bbox m_pChannelAttrs.m_BoundingBox
                Case MSupportChannels.SC_CALCBOUNDINGBOX
                    CalcBoundingBox(dp)
                Case MSupportChannels.SC_POSTDRAWOBJECTS
                    ' The guide is drawn before the PostDrawObjects hook, so subclass drawing
                    ' lands on top of it.
                    If Not m_VertexServer Is Nothing Then m_VertexServer.Guide.RenderGuide(dp, m_pDisplayAttrs)

                    PostDrawObjects(dp)
                Case MSupportChannels.SC_DRAWFOREGROUND
                    DrawForeGround(dp)
            End Select

            Return True
        End Function

#End Region

    End Class
End Namespace
