Partial Class Form1

    Private Sub Form1_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        VbScreen.EndreSkjermStørrelse()
        Show()
    End Sub

    Private Sub Form1_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' The window is mapped only once Load has returned, so the game loop starts here.
        Mario.Game()
        End
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Closing the window ends the menu loop through ExitGame.
        Mario.ExitGame = True
    End Sub

    Private Sub Form1_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
        VbScreen.UpdateScale(Me.ClientRectangle)
    End Sub
End Class
