' Command that asks for points, builds a Network from them, computes it, and hands the result to
' the shared PointConstructCommand routine. A refused prompt or a failed computation returns
' cancel.
Namespace Plugin
Public Class NetworkCommand : Inherits RMA.Rhino.MRhinoCommand

    Public Overrides Function CommandUUID() As System.Guid
        Return New Guid("{f10bb7b2-a566-4efa-bd9b-6c2131b2b73b}")
    End Function

    Public Overrides Function EnglishCommandName() As String
        Return "Network"
    End Function

Public Overrides Function RunCommand(ByVal context As RMA.Rhino.IRhinoCommandContext) As RMA.Rhino.IRhinoCommand.result

'Get vertices to limit analysis to
Dim Srv As New Components.VertexServer
If Srv.PromptForInput("Points for the network") = False Then Return RMA.Rhino.IRhinoCommand.result.cancel

'Calculate solution network
Dim network As New Components.Network.Network(Srv)
If network.ComputeSolution(True) = False Then Return RMA.Rhino.IRhinoCommand.result.cancel

' Unlike OctreeCommand, the vertices are passed to the network without a call to Project first.
Return PointConstructCommand.StandardCommandStructure(network, Nothing)


End Function
End Class
End Namespace
