' Rhino command that asks for points and builds a PixelGrid with the default counts over them. It
' computes the grid and then hands it to the shared command structure. Cancelling the point prompt
' or the computation cancels the command.
Imports RMA.Rhino

Namespace Plugin

Public Class PixelGridCommand
    Inherits MRhinoCommand

    Public Overrides Function CommandUUID() As System.Guid
        ' Fixed identifier by which Rhino knows this command; it must stay stable and unique.
        Return New System.Guid("{d1d8bc9f-54ed-46c2-b4be-618f01c3dc19}")
  End Function

  Public Overrides Function EnglishCommandName() As String
      Return "PixelGrid"
  End Function

    Public Overrides Function RunCommand(ByVal context As IRhinoCommandContext) As IRhinoCommand.result


        Dim vServer As New Components.VertexServer
        If Not vServer.PromptForInput("Points for pixelgrid") Then Return IRhinoCommand.result.cancel
        Dim pGrid As New Components.PixelGrid.PixelGrid(vServer)

        If Not pGrid.ComputeSolution(True) Then Return IRhinoCommand.result.cancel

        Return PointConstructCommand.StandardCommandStructure(pGrid, Nothing)
    End Function
End Class

End Namespace
