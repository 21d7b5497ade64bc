Imports StreamPlayer.Sound

''' <summary>
''' The songwriter's menu bar: the song file buttons, change instrument, the sound quality and
''' where the sound buffers go, help and about. Each item raises its event.
''' </summary>
Public Class TrackMenuBar
    Inherits UserControl

    ''' <summary>
    ''' Every event except SetSoundQuality carries no argument, so a handler has to work from its
    ''' own state.
    ''' </summary>
    Public Event NewButtonClick()
    Public Event OpenButtonClick()
    Public Event SaveButtonClick()
    Public Event SaveAsButtonClick()
    Public Event ChangeInstrumentClick()
    Public Event SetSoundQuality(ByVal Quality As SoundQuality)
    Public Event LocateSoftware()
    Public Event LocateHardware()
    Public Event HelpClick()
    Public Event AboutClick()

    Public Sub New()
        ' Docked to fill, the strip takes up the whole control, so the control's size sets the
        ' bar's size.
        Dim Bar As New ToolStrip With {.Dock = DockStyle.Fill, .GripStyle = ToolStripGripStyle.Hidden, .ForeColor = Color.White}
        ' This is the same renderer and colour table as the track manager's buttons, so both
        ' strips look alike.
        Bar.Renderer = New ToolStripProfessionalRenderer(New DarkProffesionalColors)
        ' The lambdas raise the events during the click, so the handlers run on the UI thread
        ' before the click returns.
        Bar.Items.Add("New", Nothing, Sub() RaiseEvent NewButtonClick())
        Bar.Items.Add("Open", Nothing, Sub() RaiseEvent OpenButtonClick())
        Bar.Items.Add("Save", Nothing, Sub() RaiseEvent SaveButtonClick())
        Bar.Items.Add("Save as", Nothing, Sub() RaiseEvent SaveAsButtonClick())
        Bar.Items.Add(New ToolStripSeparator)
        Bar.Items.Add("Change instrument", Nothing, Sub() RaiseEvent ChangeInstrumentClick())
        ' The sound settings sit in a drop-down that opens from the bar rather than lying on it.
        Dim Sound As New ToolStripDropDownButton("Sound")
        ' SoundQuality.Hi is the only quality this menu offers.
        Sound.DropDownItems.Add("Quality High", Nothing, Sub() RaiseEvent SetSoundQuality(SoundQuality.Hi))
        Sound.DropDownItems.Add("Locate in software", Nothing, Sub() RaiseEvent LocateSoftware())
        Sound.DropDownItems.Add("Locate in hardware", Nothing, Sub() RaiseEvent LocateHardware())
        Bar.Items.Add(Sound)
        Bar.Items.Add(New ToolStripSeparator)
        Bar.Items.Add("Help", Nothing, Sub() RaiseEvent HelpClick())
        Bar.Items.Add("About", Nothing, Sub() RaiseEvent AboutClick())
        Controls.Add(Bar)
    End Sub
End Class
