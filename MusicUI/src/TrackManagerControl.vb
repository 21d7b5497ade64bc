Imports StreamPlayer.Instruments
Imports StreamPlayer.Music.Notation
Imports StreamPlayer.Sound

''' <summary>
''' The song's track list with Add, Remove, Play, Pause and Stop, and the SongPlayer that plays
''' it: the player has an InstrumentTrackPlayer for each VoiceTrack of the song.
''' </summary>
Public Class TrackManagerControl
    Inherits UserControl

    Public WithEvents Player As SongPlayer
    Public Tracks As New Song
    ''' <summary>
    ''' Set by the PickingInstrument handler; Nothing adds no track.
    ''' </summary>
    Public PickedInstrument As Instrument
    Private List As New ListBox With {.Dock = DockStyle.Fill, .BorderStyle = BorderStyle.None, .BackColor = Color.FromArgb(38, 38, 38), .ForeColor = Color.White}

    ''' <summary>
    ''' Raised on the UI thread while the player ticks.
    ''' </summary>
    Public Event CallUpdateDrawing()
    ''' <summary>
    ''' Raised from the player's thread when its loop has stopped.
    ''' </summary>
    Public Event PlayerClosed()
    Public Event TrackListEdited()
    Public Event PickingInstrument()

    Public Sub New()
        Dim Buttons As New ToolStrip With {.Dock = DockStyle.Bottom, .GripStyle = ToolStripGripStyle.Hidden, .LayoutStyle = ToolStripLayoutStyle.Flow, .ForeColor = Color.White}
        Buttons.Renderer = New ToolStripProfessionalRenderer(New DarkProffesionalColors)
        Buttons.Items.Add("Add", Nothing, AddressOf AddTrack)
        Buttons.Items.Add("Remove", Nothing, AddressOf RemoveTrack)
        Buttons.Items.Add("Play", Nothing, Sub() SongAction(Sub() Tracks.PlayAction()))
        Buttons.Items.Add("Pause", Nothing, Sub() SongAction(Sub() Tracks.PauseAction()))
        Buttons.Items.Add("Stop", Nothing, Sub() SongAction(Sub() Tracks.StopAction()))
        Controls.Add(List)
        Controls.Add(Buttons)
    End Sub

    ''' <summary>
    ''' Only the first call makes the player; it then plays the song's tracks.
    ''' </summary>
    Public Sub InitPlayer()
        If Not IsNothing(Player) Then Return
        Player = New SongPlayer(Handle)
        SyncPlayerTracks()
        Player.ControlPlaying = True
    End Sub

    Public Sub StartClosingPlayer()
        If IsNothing(Player) Then
            RaiseEvent PlayerClosed()
        Else
            Player.StopPlayLoop()
        End If
    End Sub

    Public Sub NewSong()
        Tracks.Tracks.Clear()
        SyncPlayerTracks()
    End Sub

    Public Sub LoadSong(ByVal Reader As Xml.XmlReader)
        ' The player follows the song even when reading stops part way.
        Try
            Tracks.Load(Reader)
        Finally
            SyncPlayerTracks()
        End Try
    End Sub

    ''' <summary>
    ''' Lists each track by its instrument, keeping the selection where it can.
    ''' </summary>
    Public Sub UpdateAll()
        Dim Selected As Integer = List.SelectedIndex
        List.Items.Clear()
        For Each Track As VoiceTrack In Tracks.Tracks
            List.Items.Add(Track.Instrument.Name)
        Next
        If Selected < List.Items.Count Then List.SelectedIndex = Selected
    End Sub

    ''' <summary>
    ''' The selected track plays on with Instrument.
    ''' </summary>
    Public Sub ChangeInstrument(ByVal Instrument As Instrument)
        If List.SelectedIndex < 0 Then Return
        Dim Track As VoiceTrack = Tracks.Tracks(List.SelectedIndex)
        SongAction(Sub()
                       Track.KillNotes()
                       Track.Instrument = Instrument
                       For Each Player As InstrumentTrackPlayer In GetTrackPlayers()
                           If Player.InstrumentPlayer Is Track Then Player.Instrument = Instrument
                       Next
                   End Sub)
        UpdateAll()
    End Sub

    Private Sub AddTrack(ByVal sender As Object, ByVal e As EventArgs)
        PickedInstrument = Nothing
        RaiseEvent PickingInstrument()
        If IsNothing(PickedInstrument) Then Return
        Dim Track As New VoiceTrack
        Track.Instrument = PickedInstrument
        Track.AddVoice(New StaffTrack)
        Tracks.AddTrack(Track)
        SyncPlayerTracks()
        UpdateAll()
        RaiseEvent TrackListEdited()
    End Sub

    Private Sub RemoveTrack(ByVal sender As Object, ByVal e As EventArgs)
        If List.SelectedIndex < 0 Then Return
        SongAction(AddressOf Tracks.Tracks(List.SelectedIndex).KillNotes)
        Tracks.Tracks.RemoveAt(List.SelectedIndex)
        SyncPlayerTracks()
        UpdateAll()
        RaiseEvent TrackListEdited()
    End Sub

    ''' <summary>
    ''' Runs Action holding the player's track list, which the play loop holds for each pass.
    ''' </summary>
    Private Sub SongAction(ByVal Action As Action)
        SyncLock GetTrackPlayers()
            Action()
        End SyncLock
    End Sub

    Private Function GetTrackPlayers() As List(Of TrackPlayer)
        If IsNothing(Player) Then Return New List(Of TrackPlayer)
        Return Player.Tracks
    End Function

    ''' <summary>
    ''' Gives the player one InstrumentTrackPlayer for each VoiceTrack of the song, keeping those it
    ''' has; the player stops the sound of the others.
    ''' </summary>
    Private Sub SyncPlayerTracks()
        If IsNothing(Player) Then Return
        SyncLock Player.Tracks
            Dim Old As New List(Of TrackPlayer)(Player.Tracks)
            Player.Tracks.Clear()
            For Each Track As VoiceTrack In Tracks.Tracks
                Dim TrackPlayer As TrackPlayer = Old.Find(Function(P) CType(P, InstrumentTrackPlayer).InstrumentPlayer Is Track)
                If IsNothing(TrackPlayer) Then TrackPlayer = New InstrumentTrackPlayer(Player, Track, Track.Instrument)
                Player.Tracks.Add(TrackPlayer)
            Next
        End SyncLock
    End Sub

    Private Sub Player_CasualTick() Handles Player.CasualTick
        If IsHandleCreated Then BeginInvoke(New MethodInvoker(Sub() RaiseEvent CallUpdateDrawing()))
    End Sub

    Private Sub Player_LoopStopped() Handles Player.LoopStopped
        RaiseEvent PlayerClosed()
    End Sub
End Class
