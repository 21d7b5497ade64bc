' Hosts the song editor window, tying together the track manager, track list, staff view and menu
' bar by passing each one's events to the others. Any change that must not happen during playback
' (new song, open, sound quality, sound location) first stores a follow-up in PlayerHasStoppedDel
' and then asks the player for a forced stop. When the manager raises PlayerClosed, the follow-up
' runs once on the UI thread and ends by restarting the player. Closing works the same way: the
' first close request is cancelled while the player shuts down, and the form closes itself when
' PlayerClosed arrives.
Imports MusicUI

Public Class TrackMan
    ''' <summary>
    ''' ForceClosing lets the next Close pass through FormClosing. ClosingForm makes the
    ''' PlayerClosed handler close the form instead of running a pending follow-up.
    ''' </summary>
    Private ForceClosing As Boolean
    Private ClosingForm As Boolean
    Private _lastFile As String

    ''' <summary>
    ''' Runs on every activation, not only the first, so InitPlayer is called each time the form
    ''' regains focus. Both views then get the player's Tracks as their SongLock.
    ''' </summary>
    Private Sub TrackMan_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        TrackManagerControl1.InitPlayer()
        TrackControl1.SongLock = TrackManagerControl1.Player.Tracks
        StaffControl1.SongLock = TrackManagerControl1.Player.Tracks
    End Sub

    ''' <summary>
    ''' Cancels the close until the player has shut down. PlayerClosed then calls CloseForm, which
    ''' sets ForceClosing so that the second pass lets the form close.
    ''' </summary>
    Private Sub TrackMan_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If Not ForceClosing Then
            ClosingForm = True
            TrackManagerControl1.StartClosingPlayer()
            e.Cancel = True
        End If
    End Sub

    Private Sub CloseForm()
        ' PlayerClosed may arrive off the UI thread, so Invoke re-enters this method on the form's
        ' own thread, where Close is allowed.
        If InvokeRequired Then
            Invoke(New Action(AddressOf CloseForm))
        Else
            ForceClosing = True
            Close()
        End If
    End Sub

    Private Sub SafePlayerHasStopped()
        ' Makes the same thread hop as CloseForm, so the pending follow-up touches controls only
        ' on the UI thread.
        If InvokeRequired Then
            Invoke(New Action(AddressOf SafePlayerHasStopped))
        Else
            PlayerHasStopped()
        End If
    End Sub

    Private Sub TrackMan_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        TrackControl1.Tracks = TrackManagerControl1.Tracks
    End Sub

    Private Sub TrackManagerControl1_CallUpdateDrawing() Handles TrackManagerControl1.CallUpdateDrawing
        StaffControl1.UpdateDrawing()
        TrackControl1.UpdateDrawing()
    End Sub

    Private Sub TrackManagerControl1_Closed() Handles TrackManagerControl1.PlayerClosed
        ' One event serves both cases: during a form close it finishes closing, and otherwise it
        ' means a forced stop has finished and the pending follow-up may run.
        If ClosingForm Then
            CloseForm()
        Else
            SafePlayerHasStopped()
        End If
    End Sub

    Private Sub TrackManagerControl1_TrackListEdited() Handles TrackManagerControl1.TrackListEdited
        TrackControl1.UpdateAll()
    End Sub

    Private Sub TrackControl1_ActualStaffChanged(ByVal Staff As StreamPlayer.Music.Notation.Staff) Handles TrackControl1.ActualStaffChanged
        StaffControl1.Staff = Staff
    End Sub

    Private Function PickInstrument() As StreamPlayer.Instruments.Instrument
        Return PickInstrumentDialog.PickedInstrument
    End Function
    ''' <summary>
    ''' Whatever PickedInstrument holds after the dialog is handed on, Nothing included, while the
    ''' ChangeInstrument menu path below skips Nothing.
    ''' </summary>
    Private Sub TrackManagerControl1_PickingInstrument() Handles TrackManagerControl1.PickingInstrument
        PickInstrumentDialog.ShowDialog()
        TrackManagerControl1.PickedInstrument = PickInstrumentDialog.PickedInstrument
    End Sub

    Private Sub TrackMenuBar1_AboutClick() Handles TrackMenuBar1.AboutClick
        AboutDialog.ShowDialog()
    End Sub

    Private Sub TrackMenuBar1_ChangeInstrumentClick() Handles TrackMenuBar1.ChangeInstrumentClick
        PickInstrumentDialog.ShowDialog()
        Dim Instrument As StreamPlayer.Instruments.Instrument = PickInstrumentDialog.PickedInstrument
        If Not IsNothing(Instrument) Then
            TrackManagerControl1.ChangeInstrument(Instrument)
        End If
    End Sub

    Private Sub TrackMenuBar1_NewButtonClick() Handles TrackMenuBar1.NewButtonClick
        NewAction()
    End Sub
    Private Sub TrackMenuBar1_OpenButtonClick() Handles TrackMenuBar1.OpenButtonClick
        OpenAction()
    End Sub
    Private Sub TrackMenuBar1_SaveButtonClick() Handles TrackMenuBar1.SaveButtonClick
        SaveAction()
    End Sub
    Public Delegate Sub Action()

    Private Sub NewAction()
        ' The follow-up is stored before ForcedStop, so it is already in place however soon the
        ' player reports that it has stopped.
        PlayerHasStoppedDel = New Action(AddressOf PostNewAction)
        TrackManagerControl1.Player.ForcedStop()
    End Sub

    ''' <summary>
    ''' Clearing the staff view keeps it from showing a staff of the replaced song, and the emptied
    ''' LastFile makes the next Save ask for a name.
    ''' </summary>
    Private Sub PostNewAction()
        TrackManagerControl1.NewSong()
        TrackManagerControl1.UpdateAll()
        StaffControl1.Staff = Nothing
        TrackControl1.UpdateAll()
        StaffControl1.UpdateAll()
        LastFile = ""
        TrackManagerControl1.Player.RestartForcedStop()
    End Sub

    Public Property LastFile() As String
        Set(ByVal Value As String)
            _lastFile = Value
            ' The title shows the bare file name, so Songs\tune.xml gives "tune - TrackManForm".
            Text = IO.Path.GetFileNameWithoutExtension(_lastFile) + " - TrackManForm"
        End Set
        Get
            Return _lastFile
        End Get
    End Property
    Private Sub SaveAction()
        ' Saves silently over LastFile only while it names an existing file. Otherwise, as after
        ' New or when the file was deleted, it asks for a name like Save As.
        If IO.File.Exists(LastFile) Then
            SaveFile(LastFile)
        Else
            If SaveFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
                LastFile = SaveFileDialog1.FileName
                SaveFile(SaveFileDialog1.FileName)
            End If
        End If
    End Sub
    Private Sub SaveFile(ByVal File As String)
        ' FileMode.Create empties an existing file before writing, so its old content is gone even
        ' if writing then fails.
        Dim SaveStream As New IO.FileStream(File, IO.FileMode.Create)
        Try
            ' Output is indented one space per level and has no XML declaration.
            Dim Settings As New Xml.XmlWriterSettings
            Settings.Indent = True
            Settings.IndentChars = " "
            Settings.NewLineChars = ControlChars.NewLine
            Settings.OmitXmlDeclaration = True
            Dim aXmlWriter As Xml.XmlWriter = Xml.XmlWriter.Create(SaveStream, Settings)
            TrackManagerControl1.Tracks.Save(aXmlWriter)
            ' Flush pushes the buffered XML into the stream before the Finally block closes it.
            aXmlWriter.Flush()
            aXmlWriter.Close()
        Finally
            ' The file is released even when writing fails.
            SaveStream.Close()
        End Try
    End Sub
    Private Sub OpenAction()
        ' The dialog comes first, so cancelling it leaves playback untouched. The file is read
        ' later, by PostOpenAction, once the player stops.
        If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            PlayerHasStoppedDel = New Action(AddressOf PostOpenAction)
            TrackManagerControl1.Player.ForcedStop()
        End If
    End Sub

    ''' <summary>
    ''' This runs only after the player has stopped, so the song is never swapped during playback.
    ''' A file that can't be opened or read is reported, and the song keeps what was read of it;
    ''' the file is closed and the player restarted either way.
    ''' </summary>
    Private Sub PostOpenAction()
        Dim OpenStream As IO.FileStream = Nothing
        Try
            OpenStream = New IO.FileStream(OpenFileDialog1.FileName, IO.FileMode.Open)
            ' LastFile is set as soon as the file opens and before any reading, so a file that
            ' fails to parse still becomes the title and the save target.
            LastFile = OpenFileDialog1.FileName
            Dim Settings As New Xml.XmlReaderSettings
            Settings.IgnoreWhitespace = True
            Settings.IgnoreComments = True
            Dim aXmlReader As Xml.XmlReader = Xml.XmlReader.Create(OpenStream, Settings)
            TrackManagerControl1.LoadSong(aXmlReader)
        Catch Ex As Exception
            MessageBox.Show(Ex.Message, Text)
        Finally
            If Not IsNothing(OpenStream) Then OpenStream.Close()
        End Try
        ' These refreshes run after the Try block, on success and failure alike.
        StaffControl1.Staff = Nothing
        TrackManagerControl1.UpdateAll()
        TrackControl1.UpdateAll()
        StaffControl1.UpdateAll()
        TrackManagerControl1.Player.RestartForcedStop()
    End Sub
    Private PlayerHasStoppedDel As Action
    Private Sub PlayerHasStopped()
        ' Runs the pending follow-up once and then clears it. A stop with nothing pending does
        ' nothing here.
        If Not IsNothing(PlayerHasStoppedDel) Then
            PlayerHasStoppedDel.Invoke()
            PlayerHasStoppedDel = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Starts at Hi. The menu handlers below change it, and PostSetQuality applies it after a
    ''' forced stop.
    ''' </summary>
    Private Quality As StreamPlayer.Sound.SoundQuality = StreamPlayer.Sound.SoundQuality.Hi

    Private Sub PostSetQuality()
        With TrackManagerControl1.Player
            .SetSoundQuality(Quality)
            .RestartForcedStop()
        End With
    End Sub

    Private Sub TrackMenuBar1_SetSoundQuality(ByVal Quality As StreamPlayer.Sound.SoundQuality) Handles TrackMenuBar1.SetSoundQuality
        PlayerHasStoppedDel = New Action(AddressOf PostSetQuality)
        ' The new quality is stored now but applied only by PostSetQuality once the player has
        ' stopped.
        Me.Quality = Quality
        With TrackManagerControl1.Player
            .ForcedStop()
        End With
    End Sub

    Private Sub LocateInSoftware() Handles TrackMenuBar1.LocateSoftware
        PlayerHasStoppedDel = New Action(AddressOf PostSetQuality)
        With TrackManagerControl1.Player
            ' Changes only the LocateInHardware flag of the current Quality, keeping its other
            ' settings, then reapplies it through the same stop-and-restart path.
            Quality.LocateInHardware = False
            .ForcedStop()
        End With
    End Sub
    Private Sub LocateInHardware() Handles TrackMenuBar1.LocateHardware
        PlayerHasStoppedDel = New Action(AddressOf PostSetQuality)
        With TrackManagerControl1.Player
            Quality.LocateInHardware = True
            .ForcedStop()
        End With
    End Sub

    ''' <summary>
    ''' Always asks for a name, and the chosen file becomes LastFile so that later Save calls reuse
    ''' it.
    ''' </summary>
    Private Sub TrackMenuBar1_SaveAsButtonClick() Handles TrackMenuBar1.SaveAsButtonClick
        If SaveFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            LastFile = SaveFileDialog1.FileName
            SaveFile(SaveFileDialog1.FileName)
        End If
    End Sub

    Private Sub TrackMenuBar1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrackMenuBar1.Load

    End Sub

    Private Sub TrackMenuBar1_HelpClick() Handles TrackMenuBar1.HelpClick
        ' Show rather than ShowDialog, so help stays open beside the editor, unlike the modal
        ' About dialog.
        HelpDialog.Show()
    End Sub
End Class
