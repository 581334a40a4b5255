' Test command that labels the corners of one selected object's bounding box with text dots,
' showing the order in which GetCorners lists them.
Imports System
Imports RMA.Rhino
Imports RMA.OpenNURBS

Namespace Plugin
    Public Class Rhino_BoxTestCommand
        Inherits RMA.Rhino.MRhinoTestCommand
        Public Overrides Function CommandUUID() As System.Guid
            Return New Guid("{75104922-F39F-4fe0-BEAF-C3A647ED39C3}")
        End Function

        Public Overrides Function EnglishCommandName() As String
            Return "TestOnBoundingBoxCornerStructure"
        End Function

        Public Overrides Function RunCommand(ByVal context As IRhinoCommandContext) As IRhinoCommand.result
            Dim gObject As New MRhinoGetObject
            gObject.SetCommandPrompt("Select a object for boundingbox corner structure")
            gObject.EnablePreSelect(True)
            gObject.AcceptNothing(True)
            ' Exactly one object is requested and a preselected object counts; Enter yields a
            ' nothing result.
            Dim rc As IRhinoGet.result = gObject.GetObjects(1, 1)
            If rc = IRhinoGet.result.[object] Then
                ' Guards the Object(0) access below.
                If gObject.ObjectCount() <> 1 Then
                    Return IRhinoCommand.result.failure
                End If
                Dim box As OnBoundingBox = gObject.Object(0).Object().BoundingBox()
                Dim corners As New On3dPointArray()
                box.GetCorners(corners)
                Dim i As Integer
                For i = 0 To corners.Count() - 1
                    ' Each dot shows the corner's index in the array.
                    AddTextDot(corners(i), i.ToString())
                Next
                ' Redraws so the new dots appear.
                RMA.Rhino.RhUtil.RhinoApp().ActiveDoc().Regen()
                Return IRhinoCommand.result.success
            End If
            ' Any result other than a selected object, including Enter, ends as cancel.
            Return IRhinoCommand.result.cancel
        End Function
        ''' <summary>
        ''' Adds a text dot showing tag at pt to the active document.
        ''' </summary>
        Protected Sub AddTextDot(ByVal pt As On3dPoint, ByVal tag As String)
            Dim _dot As New MRhinoTextDot
            _dot.SetPoint(pt)
            _dot.SetTextString(tag)
            RMA.Rhino.RhUtil.RhinoApp().ActiveDoc().AddObject(_dot)
        End Sub
    End Class
End Namespace
