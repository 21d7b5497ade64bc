''' <summary>
''' Splash form that closes on any key but F8, a Label1 click or a Timer1 tick, and picks the next
''' window. The CompDialogOpen flag swaps TrackMan for CompDialog, while the ShowCompDialog setting
''' alone shows CompDialog alongside TrackMan.
''' </summary>
Public NotInheritable Class SplashScreen
    Dim CompDialogOpen As Boolean = False
    Private Sub SplashScreen_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' F8 only sets the flag and leaves the splash open, so the next close opens CompDialog
        ' without TrackMan.
        If e.KeyCode = Keys.F8 Then
            CompDialogOpen = True
        Else
            CloseSplash()
        End If

    End Sub

    Private Sub CloseSplash()
        If My.Settings.ShowCompDialog Or CompDialogOpen Then
            CompDialog.Show()
        End If
        If CompDialogOpen = False Then
            TrackMan.Show()
        End If
        Me.Close()
    End Sub

    Private Sub Label1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label1.Click
        CloseSplash()
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        CloseSplash()
    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        ' Like F8, this does not close the splash; it only changes what a later close will show.
        CompDialogOpen = True
    End Sub
End Class
