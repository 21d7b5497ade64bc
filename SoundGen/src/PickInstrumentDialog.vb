' Modal dialog that lets the user pick an instrument from a tree and returns it through the public
' PickedInstrument field. Load expands every top-level node, OK resolves the selected node's Name
' through InstrumentFactory.GetInstrument, and Cancel clears the field; both set DialogResult
' before closing, so callers read PickedInstrument afterwards.
Imports StreamPlayer.Instruments
Public Class PickInstrumentDialog
    Public PickedInstrument As Instrument
    

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' A node named "Parent" is a group, so its first child's Name is used instead; this
        ' expects a selected node and at least one child under a group.
        If TreeView1.SelectedNode.Name = "Parent" Then
            PickedInstrument = InstrumentFactory.GetInstrument(TreeView1.SelectedNode.Nodes(0).Name)
        Else
            PickedInstrument = InstrumentFactory.GetInstrument(TreeView1.SelectedNode.Name)
        End If

        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        PickedInstrument = Nothing
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub PickInstrumentDialog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        For Each n As TreeNode In TreeView1.Nodes
            n.ExpandAll()
        Next
    End Sub

    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
End Class
