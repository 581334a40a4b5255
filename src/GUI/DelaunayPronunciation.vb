' Form that hides itself and reports OK as its dialog result when its picture is clicked.
Imports RMA.OpenNURBS
Imports RMA.Rhino
Imports System.Windows.Forms

Namespace GUI
Public Class DelaunayPronunciation
    Inherits System.Windows.Forms.Form

    Private Sub PictureBox1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox1.Click
        Me.Hide()
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

End Class
End Namespace
