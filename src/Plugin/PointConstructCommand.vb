' Runs the shared interactive loop for a point construct algorithm: a preview conduit stays up
' while the user adjusts Noise, Guide and the algorithm's own options. Each accepted input adds
' noise to the vertex data, recomputes the dependent algorithms and then this one, and removes the
' noise again. Enter or Complete ends the loop and commits the algorithm's geometry; cancel or
' exit disposes the preview and frees the algorithm's caches without adding anything.
Imports System
Imports System.Collections.Generic
Imports PointConstruct.Components

Namespace Plugin
    Public NotInheritable Class PointConstructCommand
        Private Sub New()
        End Sub

        ''' <summary>
        ''' DependsOn lists algorithms recomputed before iAlgorithm on each pass; Nothing means
        ''' none.
        ''' </summary>
        Public Shared Function StandardCommandStructure(ByVal iAlgorithm As Components.IPointConstructAlgorithm, Optional ByVal DependsOn As Components.IPointConstructAlgorithm() = Nothing) As RMA.Rhino.IRhinoCommand.result
            ' Preview for the algorithm; it is disposed on every way out of this function.
            Dim iConduit As GUI.GenericProcessConduit = New GUI.GenericProcessConduit(iAlgorithm)

            Dim rc As RMA.Rhino.IRhinoGet.result
            Do ' allow for looping
                ' The option list is rebuilt on each pass so Noise and Guide show their current
                ' values.
                Dim go As New RMA.Rhino.MRhinoGetOption
                go.SetCommandPrompt(String.Format("{0} options", iAlgorithm.Name))
                go.AcceptNothing(True)
                go.AddCommandOption(New RMA.Rhino.MRhinoCommandOptionName("Noise"), iAlgorithm.VertexServer.Noise)
                go.AddCommandOption(New RMA.Rhino.MRhinoCommandOptionName("Guide"), New RMA.Rhino.MRhinoCommandOptionValue(iAlgorithm.VertexServer.Guide.Name))
                ' The algorithm adds its own options between Guide and Complete.
                iAlgorithm.Participate(go)
                go.AddCommandOption(New RMA.Rhino.MRhinoCommandOptionName("Complete"))
                ' Redraws the views so the latest solution shows before the prompt waits.
                RMA.Rhino.RhUtil.RhinoApp.ActiveDoc.Regen()
                rc = go.GetOption()
                If rc = RMA.Rhino.IRhinoGet.result.exit_rhino Then
                    iConduit.Dispose()
                    iConduit = Nothing
                    iAlgorithm.DestroyCaches()
                    iAlgorithm = Nothing
                    Return RMA.Rhino.IRhinoCommand.result.exit_rhino
                ElseIf rc = RMA.Rhino.IRhinoGet.result.cancel Then
                    iConduit.Dispose()
                    iConduit = Nothing
                    iAlgorithm.DestroyCaches()
                    iAlgorithm = Nothing
                    ' Redraws after the preview is gone so it disappears from the views.
                    RMA.Rhino.RhUtil.RhinoApp.ActiveDoc.Regen()
                    Return RMA.Rhino.IRhinoCommand.result.cancel
                    ' catch - empty - enter
                ElseIf rc = RMA.Rhino.IRhinoGet.result.no_result OrElse rc = RMA.Rhino.IRhinoGet.result.[nothing] Then
                    Exit Do
                    ' catch - number and text
                ElseIf rc = RMA.Rhino.IRhinoGet.result.number Then
                    ' A False response means nothing changed, so the recompute is skipped and the
                    ' prompt reappears.
                    If Not iAlgorithm.RespondToNumber(go.Number()) Then
                        Continue Do
                    End If
                ElseIf rc = RMA.Rhino.IRhinoGet.result.[string] Then
                    If Not iAlgorithm.RespondToString(go.String()) Then
                        Continue Do
                    End If
                    ' catch option
                ElseIf rc = RMA.Rhino.IRhinoGet.result.[option] Then
                    Select Case go.Option().m_english_option_name
                        Case "Noise"
                            If Not iAlgorithm.VertexServer.PromptForNoise() Then
                                Continue Do
                            End If
                        Case "Guide"
                            If Not iAlgorithm.VertexServer.PromptForGuide() Then
                                Continue Do
                            End If
                        Case "Complete"
                            Exit Do
                        Case Else
                            ' Options other than the three built-in ones are handed to the
                            ' algorithm.
                            If Not iAlgorithm.RespondToOption(go) Then
                                Continue Do
                            End If
                    End Select
                ElseIf Not iAlgorithm.RespondToNonCanonicalResult(go) Then
                    Continue Do
                End If
                ' Order matters: noise goes on first so the dependents and then iAlgorithm compute
                ' on the same noisy vertices, and it is removed afterward so the next pass starts
                ' from data without it.
                iAlgorithm.VertexServer.ApplyNoise(Components.VertexServer.NoiseAlgorithm.Add)
                If DependsOn IsNot Nothing Then
                    For Each iAlg As Components.IPointConstructAlgorithm In DependsOn
                        ' force a recompute of the current noisy data
                        iAlg.ComputeSolution(True)
                    Next
                End If
                iAlgorithm.ComputeSolution(True)
                iAlgorithm.VertexServer.ApplyNoise(Components.VertexServer.NoiseAlgorithm.Remove)
            Loop

            ' if we got here we have input, save our results
            If iConduit IsNot Nothing Then
                iConduit.Dispose()
                iConduit = Nothing
            End If
            ' AddGeometryToRhino reports how many objects it added; zero is reported as failure.
            If iAlgorithm.AddGeometryToRhino() = 0 Then
                RMA.Rhino.RhUtil.RhinoApp.Print(String.Format("No {0} solution could be found", iAlgorithm.Name) & vbCrLf)
                RMA.Rhino.RhUtil.RhinoApp.ActiveDoc.Regen()
                Return RMA.Rhino.IRhinoCommand.result.failure
            Else
                RMA.Rhino.RhUtil.RhinoApp.ActiveDoc.Regen()
                Return RMA.Rhino.IRhinoCommand.result.success
            End If
        End Function
    End Class
End Namespace
