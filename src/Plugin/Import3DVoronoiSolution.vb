' Rhino command that reads a 3DVoronoi solution file, asks which bubbles to import and what
' geometry to create, then adds that geometry to the active document. The selection is a 1-based
' range min..count stepped by freq, turned into zero-based indices by the insert loop. Undo
' recording is switched off around the insertion and switched back on after it. The document is
' regenerated at the end.
Imports PointConstruct.Components.Voronoi

Namespace Plugin
Public Class Import3DVoronoiSolution : Inherits RMA.Rhino.MRhinoCommand

    Public Overrides Function CommandUUID() As System.Guid
        Return New Guid("{ad3b5198-782d-444d-8045-e81ca53f4388}")
    End Function

    Public Overrides Function EnglishCommandName() As String
        Return "Import3DVoronoiSolution"
    End Function

Public Overrides Function RunCommand(ByVal context As RMA.Rhino.IRhinoCommandContext) As RMA.Rhino.IRhinoCommand.result

Using d As New OpenFileDialog
d.Title = "Location of 3DVoronoi file"
d.FileName = "3DVoronoiSolution"
d.Filter = "3DVoronoi solution (*.3dv)|*.3dv"
Select Case d.ShowDialog
    Case DialogResult.OK
        Dim ok As Boolean
        ' The outcome of reading the file is judged by ok after construction; False leads to the
        ' message box and a failure result.
        Dim bubbleServer As New VoronoiBubbleServer(d.FileName, ok)
        If ok Then
            'decide which bubbles to put into
            Dim min As Integer = 1
            Dim count As Integer = bubbleServer.Count
            Dim freq As Integer = 1

            Dim go As New RMA.Rhino.MRhinoGetOption
            go.SetCommandPrompt(String.Format("{0} voronoi bubbles were read from file. Which ones do you want to import?", count))
            go.AddCommandOption(New RMA.Rhino.MRhinoCommandOptionName("All"))
            go.AddCommandOption(New RMA.Rhino.MRhinoCommandOptionName("Every_Nth"))
            go.AddCommandOption(New RMA.Rhino.MRhinoCommandOptionName("First_N"))
            go.AddCommandOption(New RMA.Rhino.MRhinoCommandOptionName("SubSet"))
            ' Although an empty answer is allowed, only result.option goes on; any other result,
            ' including Enter alone, reaches Case Else and cancels.
            go.AcceptNothing(True)
            Select Case go.GetOption
                Case RMA.Rhino.IRhinoGet.result.option
                    Select Case go.Option.m_english_option_name
                        ' All keeps the default range and step.
                        Case "All"
                        Case "Every_Nth"
                            ' The suggested step is 2, bounded 1..count. With count 10 and step 3,
                            ' bubbles 1, 4, 7 and 10 are imported.
                            freq = 2
                            If RMA.Rhino.RhUtil.RhinoGetInteger("Insertion frequency", True, freq, 1, count) <> RMA.Rhino.IRhinoCommand.result.success Then Return RMA.Rhino.IRhinoCommand.result.cancel
                        Case "First_N"
                            ' This overwrites count, which is the loop's upper bound.
                            If RMA.Rhino.RhUtil.RhinoGetInteger("Number of bubbles to import", True, count, 1, count) <> RMA.Rhino.IRhinoCommand.result.success Then Return RMA.Rhino.IRhinoCommand.result.cancel
                        Case "SubSet"
                            If RMA.Rhino.RhUtil.RhinoGetInteger("Index of first bubble to import", True, min, 1, count) <> RMA.Rhino.IRhinoCommand.result.success Then Return RMA.Rhino.IRhinoCommand.result.cancel
                            ' The lower bound is min, so the range cannot be reversed. First 3 and
                            ' last 5 import zero-based indices 2, 3 and 4.
                            If RMA.Rhino.RhUtil.RhinoGetInteger("Index of flast bubble to import", True, count, min, count) <> RMA.Rhino.IRhinoCommand.result.success Then Return RMA.Rhino.IRhinoCommand.result.cancel
                    End Select
                Case Else
                    Return RMA.Rhino.IRhinoCommand.result.cancel
            End Select


            ' The chosen geometry kind is stored in bubbleServer.Solution, which the loop below
            ' reads for every bubble.
            If Not bubbleServer.PromptForSolutionGeometry(False) Then Return RMA.Rhino.IRhinoCommand.result.cancel

            'Insert solution into current Rhino document
            Dim attrib As RMA.Rhino.MRhinoObjectAttributes = Components.IPointConstructAlgorithm.AbstractPointConstructAlgorithm(Of Boolean).DefaultAttributes("3DVoronoi solution " & Now.ToLongTimeString)
            RMA.Rhino.RhUtil.RhinoApp.ActiveDoc.EnableUndoRecording(False)
            For n As Integer = min - 1 To count - 1 Step freq
                Dim bubble As VoronoiBubble = bubbleServer(n)
                Select Case bubbleServer.Solution
                    ' Vertices are not inserted by this loop; this case adds nothing.
                    Case VoronoiBubbleServer.GeometrySolution.InsertVertices
                    Case VoronoiBubbleServer.GeometrySolution.InsertBoundaries
                        Dim plins As RhLib.Collections.SimpleArray(Of RMA.OpenNURBS.OnPolyline) = bubble.Boundaries
                        ' Bubbles without boundary polylines are skipped, and an empty collection
                        ' adds nothing.
                        If plins Is Nothing Then Continue For
                        If plins.Count > 0 Then
                            For Each c As RMA.OpenNURBS.OnPolyline In plins
                                RMA.Rhino.RhUtil.RhinoApp.ActiveDoc.AddCurveObject(New RMA.OpenNURBS.OnPolylineCurve(c), attrib)
                            Next
                        End If
                    Case VoronoiBubbleServer.GeometrySolution.InsertBRep
                        RMA.Rhino.RhUtil.RhinoApp.ActiveDoc.AddBrepObject(bubble.BRep, attrib)
                    Case VoronoiBubbleServer.GeometrySolution.InsertMesh
                        RMA.Rhino.RhUtil.RhinoApp.ActiveDoc.AddMeshObject(bubble.Mesh, attrib)
                End Select
            Next
            RMA.Rhino.RhUtil.RhinoApp.ActiveDoc.EnableUndoRecording(True)
        Else
            MsgBox("3DVoronoi solution file did not import successfully.", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "3dVoronoi")
            Return RMA.Rhino.IRhinoCommand.result.failure
        End If
    Case Else : Return RMA.Rhino.IRhinoCommand.result.cancel
End Select
End Using
'make in invalid
RMA.Rhino.RhUtil.RhinoApp.ActiveDoc.Regen()

Return RMA.Rhino.IRhinoCommand.result.success


End Function
End Class
End Namespace
