''' <summary>
''' The product's name and version, and OK.
''' </summary>
Public Class AboutDialog
    Private Sub AboutDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Label1.Text = My.Application.Info.ProductName & " " & My.Application.Info.Version.ToString(2)
    End Sub
End Class
