' Registers a Rhino command that shows the VoronoiPronunciation form modally over Rhino's main
' window, disposes it once closed and always reports success.
Imports RMA.Rhino
Imports RMA.Rhino.RhUtil
Imports PointConstruct.GUI

Namespace Plugin

Public Class Voronoi_Pronunciation
    Inherits MRhinoCommand

    ''' <summary>
    ''' Rhino identifies the command by this fixed GUID, so it must stay unchanged.
    ''' </summary>
    Public Overrides Function CommandUUID() As System.Guid
        Return New Guid("{50bd347f-5156-4895-8442-8c495f5181fb}")
    End Function

    Public Overrides Function EnglishCommandName() As String
        Return "Voronoi_Pronunciation"
    End Function

    Public Overrides Function RunCommand(ByVal context As RMA.Rhino.IRhinoCommandContext) _
    As RMA.Rhino.IRhinoCommand.result
        Dim form As New VoronoiPronunciation
        form.ShowDialog(RhinoApp.MainWnd)
        form.Dispose()
        Return IRhinoCommand.result.success
    End Function

End Class

End Namespace
