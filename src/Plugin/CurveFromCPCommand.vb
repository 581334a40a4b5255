' An interactive command that builds a cubic NURBS curve from control points picked one at a time.
' Each pick appends a point, deletes the previous curve and adds a new clamped uniform curve built
' from all points so far, with grips on, so the curve grows as the user picks. Enter or Esc ends
' with success and keeps the last curve.
Namespace Plugin
Public Class CurveFromCPCommand
    Inherits RMA.Rhino.MRhinoTestCommand

    Public Overrides Function CommandUUID() As System.Guid

        ' The fixed GUID by which Rhino identifies this command.
        Return New Guid("{42ed0588-bce8-4d4b-b032-dd0f69edfa2b}")

    End Function

    Public Overrides Function EnglishCommandName() As String

        Return "CurveFromCP"

    End Function

    Public Overrides Function RunCommand(ByVal context As RMA.Rhino.IRhinoCommandContext) As RMA.Rhino.IRhinoCommand.result

        Dim lastPoint As RMA.OpenNURBS.On3dPoint = Nothing
        Dim cpCrvObject As RMA.Rhino.MRhinoCurveObject
        Dim cpCrvPts() As RMA.OpenNURBS.On3dPoint = Nothing
        ' Index of the last stored point; -1 means no point yet, so the first ReDim makes a
        ' one-element array.
        Dim cpNUMPTS As Integer = -1

        Dim gp As New RMA.Rhino.MRhinoGetPoint
        ' Lets Enter without a point end input, which comes back as the nothing result.
        gp.AcceptNothing(True)
        cpCrvObject = Nothing

        Dim iReturn As RMA.Rhino.IRhinoGet.result

        While True
            ' Before the first pick there is no base point; afterwards a rubber-band line runs
            ' from the last point to the cursor.
            If lastPoint Is Nothing Then
                gp.SetCommandPrompt("Pick the first point of the control-polygon")
            Else
                gp.SetCommandPrompt("Pick the next point of the control-polygon")
                gp.SetBasePoint(lastPoint)
                gp.DrawLineFromPoint(lastPoint, True)
            End If

            iReturn = gp.GetPoint
            Select Case iReturn
                Case RMA.Rhino.IRhinoGet.result.point
                    'gp.Point is control-point of the new NURBS-Curve
                    lastPoint = New RMA.OpenNURBS.On3dPoint(gp.Point)

                    cpNUMPTS = cpNUMPTS + 1
                    ReDim Preserve cpCrvPts(0 To cpNUMPTS)
                    cpCrvPts(cpNUMPTS) = New RMA.OpenNURBS.On3dPoint(gp.Point)
                    ' Only the latest curve is kept in the document, so the curve from the
                    ' previous pick is deleted first.
                    If Not (cpCrvObject Is Nothing) Then
                        RMA.Rhino.RhUtil.RhinoApp().ActiveDoc().DeleteObject(New RMA.Rhino.MRhinoObjRef(cpCrvObject))
                    End If
                    Dim createdCrv As New RMA.OpenNURBS.OnNurbsCurve

                    ' Dimension 3 and order 4 give a cubic curve, which needs at least four
                    ' control points, so creation fails for the first three picks and no curve is
                    ' shown.
                    If createdCrv.CreateClampedUniformNurbs(3, 4, cpCrvPts) = True Then

                        cpCrvObject = RMA.Rhino.RhUtil.RhinoApp().ActiveDoc().AddCurveObject(createdCrv)
                        cpCrvObject.EnableGrips(True)

                        RMA.Rhino.RhUtil.RhinoApp().ActiveDoc().Regen()
                    End If

                Case RMA.Rhino.IRhinoGet.result.cancel, RMA.Rhino.IRhinoGet.result.nothing
                    GoTo exit_loop

                ' Any other get result ends the command as cancelled, leaving whatever curve was
                ' last added.
                Case Else
                    Return RMA.Rhino.IRhinoCommand.result.cancel

            End Select

        End While

exit_loop:

        Return RMA.Rhino.IRhinoCommand.result.success

    End Function

End Class
End Namespace
