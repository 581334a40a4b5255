' Declares a named painter for an IPointConstructAlgorithm: it can prompt for settings, paint the
' construct with an optional extra object, and render it in a Rhino display pipeline.
Imports RMA.OpenNURBS
Imports System.Windows.Forms
Imports RMA.Rhino
Imports System.Math

Namespace Components
    Public Interface IConstructPainter
        Inherits INamed

        Function PromptForSettings(ByVal construct As IPointConstructAlgorithm) As Boolean
        Sub Paint(ByVal construct As IPointConstructAlgorithm, Optional ByVal goo As Object = Nothing)
        Sub Render(ByVal dp As MRhinoDisplayPipeline, ByVal att As MDisplayPipelineAttributes, ByVal construct As IPointConstructAlgorithm)
    End Interface

End Namespace
