' Rhino command that asks for vertices, projects them, builds a SpanningCircle using its default
' accurate solution, adds the resulting circle to the active document and redraws.
Imports PointConstruct.Components.SpanningCircle
Imports PointConstruct.Components
Imports RMA.OpenNURBS
Imports RMA.Rhino

Namespace Plugin
Public Class SpanningCircleCommand
    Inherits MRhinoCommand

    Public Overrides Function CommandUUID() As Guid

        Return New Guid("{1E4FFD77-1550-4D03-8412-09CBF21D5648}")

    End Function

    Public Overrides Function EnglishCommandName() As String

        Return "SpanningCircle"

    End Function

    Public Overrides Function RunCommand(ByVal context As IRhinoCommandContext) As IRhinoCommand.result

        Dim vServer As New VertexServer()
        If vServer.PromptForInput("Select vertices for spanning circle solution") = False Then
            Return IRhinoCommand.result.cancel
        End If
        ' Projection has to come first, because the SpanningCircle constructor computes the circle
        ' straight away from the server's current points.
        vServer.Project()
        Dim iSpanningCircle As New PointConstruct.Components.SpanningCircle.SpanningCircle(vServer)

        RhUtil.RhinoApp().ActiveDoc().AddCurveObject(iSpanningCircle.Circle)
        RhUtil.RhinoApp().ActiveDoc().Regen()

        Return IRhinoCommand.result.success

    End Function


End Class
End Namespace
