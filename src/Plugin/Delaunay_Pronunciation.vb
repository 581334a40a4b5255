' Shows the DelaunayPronunciation dialog modally over the Rhino main window, disposes it once it
' closes, and always reports success.
Imports RMA.Rhino

Namespace Plugin
Public Class Delaunay_Pronunciation
  Inherits MRhinoCommand

  Public Overrides Function CommandUUID() As System.Guid
    Return New System.Guid("{e3bf797e-7f11-419b-a668-2bb5c2026e7e}")
  End Function

  Public Overrides Function EnglishCommandName() As String
    Return "Delaunay_Pronunciation"
  End Function

  Overrides Function RunCommand(ByVal context As RMA.Rhino.IRhinoCommandContext) As RMA.Rhino.IRhinoCommand.result
    Dim D_Dlg As GUI.DelaunayPronunciation = New GUI.DelaunayPronunciation()
    D_Dlg.ShowDialog(RMA.Rhino.RhUtil.RhinoApp.MainWnd())
    D_Dlg.Dispose()
    Return IRhinoCommand.result.success
  End Function
End Class
End Namespace
