' A dialog that closes with an OK result when its picture is clicked.
Namespace GUI
Public Class VoronoiPronunciation

 Private Sub PictureBox1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox1.Click
  Me.Hide()
  Me.DialogResult = Windows.Forms.DialogResult.OK
 End Sub
End Class
End Namespace
