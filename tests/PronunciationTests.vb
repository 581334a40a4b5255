Imports System.Windows.Forms

Public Class PronunciationTests
    ''' <summary>
    ''' Clicks the picture of the dialog once it is shown, as a user would to close it.
    ''' </summary>
    Private Shared Function ClickPictureWhenShown() As Timer
        ' Polls every 200 ms until a form opens, then stops itself so the click is sent only once.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   If Application.OpenForms.Count = 0 Then Return
                                   timer.Stop()
                                   Dim picture As Control = Application.OpenForms(0).Controls("PictureBox1")
                                   ' OnClick is protected, so it is called through reflection to
                                   ' raise Click as a user's click would.
                                   GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(picture, {EventArgs.Empty})
                               End Sub
        timer.Start()
        Return timer
    End Function

    <Theory>
    <InlineData("Delaunay_Pronunciation")>
    <InlineData("Voronoi_Pronunciation")>
    Public Sub DialogClosesWhenItsPictureIsClicked(ByVal command As String)
        ' Using disposes the timer once the command returns.
        Using ClickPictureWhenShown()
            Dim output As String = Session.Run(command)
            Assert.Contains(command & ": success", output)
        End Using
        ' The dialog must have closed, not merely been hidden behind another form.
        Assert.Equal(0, Application.OpenForms.Count)
    End Sub
End Class
