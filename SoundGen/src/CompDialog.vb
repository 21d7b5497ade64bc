Imports StreamPlayer.Testing

''' <summary>
''' Runs StreamPlayer's diagnostics off the UI thread and lists every line that they report.
''' </summary>
Public Class CompDialog
    Private WithEvents Tester As Tester

    Private Sub CompDialog_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Tester = New Tester(Handle)
        Dim TestThread As New Threading.Thread(AddressOf Tester.StartTest)
        TestThread.IsBackground = True
        TestThread.Start()
    End Sub

    Private Sub Tester_Out(ByVal Text As String) Handles Tester.Out
        If Not IsDisposed Then BeginInvoke(New MethodInvoker(Sub() ListBox1.Items.Add(Text)))
    End Sub
End Class
