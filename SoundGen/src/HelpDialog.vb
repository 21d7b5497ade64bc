''' <summary>
''' Shows the songwriter's starting guide.
''' </summary>
Public Class HelpDialog
    Private Sub HelpDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        TextBox1.Text = My.Resources.Songwriter_starting_guide
    End Sub
End Class
