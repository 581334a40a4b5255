' Command that collects the input vertices and an optional subtraction set into a
' VoronoiBubbleServer. It removes near-duplicate vertices within 0.0001, first inside each set and
' then between the two sets. It then asks for solution geometry and computes the 3D Voronoi
' solution. Cancelling the input or solution-geometry prompt returns cancel, and a failed
' computation closes the local file writer if one exists and returns failure.
Imports PointConstruct.Components
Imports PointConstruct.Components.Voronoi
Imports RMA.Rhino

Namespace Plugin
Public Class Voronoi3DCommand
    Inherits MRhinoCommand

    Public Overrides Function CommandUUID() As Guid

        Return New Guid("{B17659A7-7B7D-4361-A823-86F155C5DC64}")

    End Function

    Public Overrides Function EnglishCommandName() As String

        Return "3DVoronoi"

    End Function

    Public Overrides Function RunCommand(ByVal context As IRhinoCommandContext) As IRhinoCommand.result

        Dim vBubbleServer As New VoronoiBubbleServer(New VertexServer(), New VertexServer())

        If vBubbleServer.VertexServer.PromptForInput("Input geometry for 3D voronoi solution") = False Then
            Return IRhinoCommand.result.cancel
        End If
        ' The prompt is set first and Wait gives the application a moment to show it before the
        ' duplicate search starts.
        RhUtil.RhinoApp().SetCommandPrompt("Searching for duplicates... please wait")
        RhUtil.RhinoApp().Wait(1)
        vBubbleServer.VertexServer.RemoveVerticesByProximity(0.0001)
        RhUtil.RhinoApp().ActiveDoc().UnselectAll()
        RhUtil.RhinoApp().ActiveDoc().Regen()

        ' Ask user for the subtraction set
        If vBubbleServer.SubtractionVertexServer.PromptForInput("Geometry to subtract from solution (optional)") = True Then
            RhUtil.RhinoApp().SetCommandPrompt("Searching for duplicates... please wait")
            RhUtil.RhinoApp().Wait(1)
            vBubbleServer.SubtractionVertexServer.RemoveVerticesByProximity(0.0001)
            RhUtil.RhinoApp().SetCommandPrompt("Searching for cross-set duplicates... please wait")
            RhUtil.RhinoApp().Wait(1)
            ' The main vertex set is passed as a second argument for the cross-set pass, which
            ' runs only after duplicates inside the subtraction set are removed.
            vBubbleServer.SubtractionVertexServer.RemoveVerticesByProximity(0.0001, vBubbleServer.VertexServer)
            ' If duplicate removal empties the subtraction set, it becomes Nothing, the same state
            ' as when the optional prompt is declined.
            If vBubbleServer.SubtractionVertexServer.Count = 0 Then vBubbleServer.SubtractionVertexServer = Nothing
        Else
            vBubbleServer.SubtractionVertexServer = Nothing
        End If

        If vBubbleServer.PromptForSolutionGeometry(True) = False Then
            Return IRhinoCommand.result.cancel
        End If

        If vBubbleServer.ComputeSolution(True) = False Then
            ' The writer is closed only if the server created one, so a failed run does not leave
            ' it open.
            If IsNothing(vBubbleServer.Local3DVfileWriter) = False Then vBubbleServer.Local3DVfileWriter.Close()
            Return IRhinoCommand.result.failure
        End If

        RhUtil.RhinoApp().ActiveDoc().Regen()
        Return IRhinoCommand.result.success

    End Function

End Class
End Namespace
