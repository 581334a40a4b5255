' Registers a Rhino command that asks the user to pick vertices. It projects them, builds a
' ConvexHull from the vertex server, adds the hull curve to the active document and redraws.
' Declining the selection prompt cancels the command without changing the document.
Imports System.Windows.Forms
Imports PointConstruct.Components.ConvexHull

Namespace Plugin

  Public Class ConvexHullCommand : Inherits RMA.Rhino.MRhinoCommand

    Public Overrides Function CommandUUID() As System.Guid
      Return New Guid("{ebc0ae0e-976b-462c-9a50-d62346da5f31}")
    End Function

    Public Overrides Function EnglishCommandName() As String
      Return "ConvexHull"
    End Function

    Public Overrides Function RunCommand(ByVal context As RMA.Rhino.IRhinoCommandContext) As RMA.Rhino.IRhinoCommand.result

      ' The server is projected before the hull is built, so ConvexHull receives the vertices
      ' after projection.
      Dim vServer As New Components.VertexServer
      If Not vServer.PromptForInput("Select vertices for convex hull") Then Return RMA.Rhino.IRhinoCommand.result.cancel

      vServer.Project()
      Dim ch As New ConvexHull(vServer)

      RMA.Rhino.RhUtil.RhinoApp.ActiveDoc.AddCurveObject(ch.Hull)
      RMA.Rhino.RhUtil.RhinoApp.ActiveDoc.Regen()

      Return RMA.Rhino.IRhinoCommand.result.success
    End Function

  End Class
End Namespace
