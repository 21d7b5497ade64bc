<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TrackMan
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim Song1 As StreamPlayer.Music.Notation.Song = New StreamPlayer.Music.Notation.Song
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog
        Me.TrackControl1 = New MusicUI.TrackControl
        Me.StaffControl1 = New MusicUI.StaffControl
        Me.TrackManagerControl1 = New MusicUI.TrackManagerControl
        Me.TrackMenuBar1 = New MusicUI.TrackMenuBar
        Me.SuspendLayout()
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'TrackControl1
        '
        Me.TrackControl1.BackColor = System.Drawing.Color.FromArgb(CType(CType(25, Byte), Integer), CType(CType(25, Byte), Integer), CType(CType(25, Byte), Integer))
        Me.TrackControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TrackControl1.Location = New System.Drawing.Point(156, 23)
        Me.TrackControl1.Name = "TrackControl1"
        Me.TrackControl1.Size = New System.Drawing.Size(565, 275)
        Me.TrackControl1.TabIndex = 0
        Me.TrackControl1.Tracks = Nothing
        '
        'StaffControl1
        '
        Me.StaffControl1.BackColor = System.Drawing.Color.White
        Me.StaffControl1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.StaffControl1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.StaffControl1.Location = New System.Drawing.Point(156, 298)
        Me.StaffControl1.Name = "StaffControl1"
        Me.StaffControl1.Size = New System.Drawing.Size(565, 179)
        Me.StaffControl1.Staff = Nothing
        Me.StaffControl1.TabIndex = 2
        '
        'TrackManagerControl1
        '
        Me.TrackManagerControl1.Dock = System.Windows.Forms.DockStyle.Left
        Me.TrackManagerControl1.Location = New System.Drawing.Point(0, 23)
        Me.TrackManagerControl1.Name = "TrackManagerControl1"
        Me.TrackManagerControl1.Player = Nothing
        Me.TrackManagerControl1.Size = New System.Drawing.Size(156, 454)
        Me.TrackManagerControl1.TabIndex = 3
        Me.TrackManagerControl1.Tracks = Song1
        '
        'TrackMenuBar1
        '
        Me.TrackMenuBar1.BackColor = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(51, Byte), Integer), CType(CType(51, Byte), Integer))
        Me.TrackMenuBar1.Dock = System.Windows.Forms.DockStyle.Top
        Me.TrackMenuBar1.Location = New System.Drawing.Point(0, 0)
        Me.TrackMenuBar1.MaximumSize = New System.Drawing.Size(0, 24)
        Me.TrackMenuBar1.MinimumSize = New System.Drawing.Size(200, 0)
        Me.TrackMenuBar1.Name = "TrackMenuBar1"
        Me.TrackMenuBar1.Size = New System.Drawing.Size(721, 23)
        Me.TrackMenuBar1.TabIndex = 4
        '
        'TrackMan
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(721, 477)
        Me.Controls.Add(Me.TrackControl1)
        Me.Controls.Add(Me.StaffControl1)
        Me.Controls.Add(Me.TrackManagerControl1)
        Me.Controls.Add(Me.TrackMenuBar1)
        Me.Name = "TrackMan"
        Me.Text = "ELDENIA Songwriter"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TrackControl1 As MusicUI.TrackControl
    Friend WithEvents StaffControl1 As MusicUI.StaffControl
    Friend WithEvents TrackManagerControl1 As MusicUI.TrackManagerControl
    Friend WithEvents TrackMenuBar1 As MusicUI.TrackMenuBar
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog

End Class
