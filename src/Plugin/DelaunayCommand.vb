' Triangulates points the user picks. The points are read, Project is called on them and sorted
' duplicates are removed. The remaining points go to a FaceServer, whose solution is handed to the
' shared construct-command routine.
Imports RMA.Rhino
Imports RMA.Rhino.RhUtil

Namespace Plugin
Public Class DelaunayCommand
  Inherits MRhinoCommand

  Public Overrides Function CommandUUID() As System.Guid
    Return New System.Guid("{0cf175e2-9a65-4f07-a44a-4d5e3656ebab}")
  End Function

  Public Overrides Function EnglishCommandName() As String
    Return "Delaunay"
  End Function

  Overrides Function RunCommand(ByVal context As IRhinoCommandContext) As IRhinoCommand.result
    Dim vertices As New Components.VertexServer
    If Not vertices.PromptForInput("Select vertices for delaunay triangulation") Then Return IRhinoCommand.result.cancel
    vertices.Project()
    RhinoApp.SetCommandPrompt("Searching for duplicates... please wait") : RhinoApp.Wait(1)
    vertices.RemoveSortedDuplicates(False)
    Dim delaunay_solver As New Components.Delaunay.FaceServer(vertices)

    ' A failed solve ends the command as a failure, not a cancel.
    If Not delaunay_solver.ComputeSolution(True) Then Return IRhinoCommand.result.failure

    Return PointConstructCommand.StandardCommandStructure(delaunay_solver, Nothing)
  End Function

End Class
End Namespace
