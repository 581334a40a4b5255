' Base class for painters that colour a Network's links and draw them. Paint casts the construct
' to Network and passes it to the subclass's Paint_Network, which sets each link's Colour. Render
' later reads those colours and draws every link as a line. Colours drawn by Render reflect a
' painter only after that painter's Paint has run.
Namespace Components.Network.Painters
Public MustInherit Class AbstractNetworkPainter : Implements IConstructPainter

    Public MustOverride ReadOnly Property Description() As String Implements IConstructPainter.Description

    Protected MustOverride Sub Paint_Network(ByVal network As Network)
    Public Sub Paint(ByVal construct As IPointConstructAlgorithm, Optional ByVal goo As Object = Nothing) Implements IConstructPainter.Paint
        If construct Is Nothing Then Return
        ' CType throws if the construct is not a Network; the optional goo argument is ignored.
        Paint_Network(CType(construct, Network))
    End Sub

    Public Overridable Function PromptForSettings(ByVal construct As IPointConstructAlgorithm) As Boolean Implements IConstructPainter.PromptForSettings
        Return True
    End Function

    Public MustOverride ReadOnly Property Name() As String Implements IConstructPainter.Name

    Public Overridable Sub Render(ByVal dp As RMA.Rhino.MRhinoDisplayPipeline, ByVal att As RMA.Rhino.MDisplayPipelineAttributes, ByVal construct As IPointConstructAlgorithm) Implements IConstructPainter.Render
        If construct Is Nothing Then Return
        Dim network As Network = CType(construct, Network)
        For Each nod As NetworkNode In network
            For Each link As NetworkNode.NetworkLink In nod
                ' Both ends go through the network's VertexServer.UnprojectGeometry before
                ' drawing, so node and link use the same mapping; the line width is 1.
                dp.DrawLine(network.VertexServer.UnprojectGeometry(nod.Coordinate), network.VertexServer.UnprojectGeometry(link.Other.Coordinate), link.Colour, 1)
            Next
        Next
    End Sub

End Class
End Namespace
