' Command that asks for vertices, projects them through the server, builds an OcTree from the
' server and computes it, then hands it to the shared command routine. A refused prompt returns
' cancel; a failed computation returns failure.
Namespace Plugin
Public Class OctreeCommand : Inherits RMA.Rhino.MRhinoCommand

Public Overrides Function CommandUUID() As System.Guid
    Return New Guid("{d3484729-92dd-4215-be6e-054bcb79224a}")
End Function

Public Overrides Function EnglishCommandName() As String
    Return "Octree"
End Function

Public Overrides Function RunCommand(ByVal context As RMA.Rhino.IRhinoCommandContext) As RMA.Rhino.IRhinoCommand.result 

'Get vertices to limit analysis to
Dim Srv As New Components.VertexServer
If Srv.PromptForInput("Select vertices for OcTree calculation") = False Then Return RMA.Rhino.IRhinoCommand.result.cancel
' Runs before the OcTree is created from Srv, so the tree is built after the server's projection
' step.
Srv.Project()

'Calculate solution OcTree
Dim octree As New Components.BinaryTree.OcTree(Srv)
If octree.ComputeSolution(True) = False Then Return RMA.Rhino.IRhinoCommand.result.failure

'insert into active RhinoDoc
Return PointConstructCommand.StandardCommandStructure(octree, Nothing)


End Function
End Class
End Namespace
