Imports System.Windows.Forms
Imports StreamPlayer.Instruments
Imports StreamPlayer.Music.Notation
Imports StreamPlayer.Sound
Imports Xunit

''' <summary>
''' Drives the track manager control through its own buttons and checks both the song model and the
''' sound it writes. One test adds a piano track, plays it, pauses and stops it, swaps in a clarinet
''' and plays again, judging pitch from the written output. The other adds two tracks, removes one
''' and starts a new song, then checks that drawing callbacks run on the test's thread and that each
''' way of stopping the player raises PlayerClosed once.
''' </summary>
Public Class TrackManagerTests
    ''' <summary>
    ''' A track manager whose PickingInstrument handler picks Picked, as the songwriter's picker
    ''' does.
    ''' </summary>
    Private Class Manager
        Inherits MusicUI.TrackManagerControl
        ''' <summary>
        ''' When Picked is Nothing the handler hands back no instrument, and the first Add then
        ''' creates no track.
        ''' </summary>
        Public Picked As Instrument
        ''' <summary>
        ''' Counts TrackListEdited; the tests check the total after a run of button clicks.
        ''' </summary>
        Public Edits As Integer
        Public Sub New()
            AddHandler PickingInstrument, Sub() PickedInstrument = Picked
            AddHandler TrackListEdited, Sub() Edits += 1
            InitPlayer()
        End Sub
    End Class

    ''' <summary>
    ''' Step 1 is A 440: the piano's carrier sounds it at 220 Hz, the clarinet at 440 Hz.
    ''' </summary>
    <Fact>
    Public Sub AnAddedTrackPlaysWithItsInstrumentAndTheNewOne()
        Dim Path As String = NewOutput()
        Dim Manager As New Manager
        ClickItem(Manager, "Add")
        Assert.Empty(Manager.Tracks.Tracks)
        Manager.Picked = InstrumentFactory.GetInstrument("Piano")
        ClickItem(Manager, "Add")
        Assert.Equal(1, Manager.Edits)
        Dim Track As VoiceTrack = Manager.Tracks.Tracks.Single()
        Assert.Same(Manager.Picked, Track.Instrument)
        Track.Tracks.Single().AddStaff(MakeStaff(1, 1, 1, 1))
        ' Frames already in the output are counted first, so the later reads are offset from where
        ' this play begins.
        Dim Played As Integer = FramesIn(Path)
        ClickItem(Manager, "Play")
        Threading.Thread.Sleep(1000)
        ' Sound is fed 400 ms ahead of the play cursor.
        Dim Piano() As Double = ReadLeft(Path, Played + 13230, 22050)
        ' At 44100 frames a second, the read covers 0.3 s to 0.8 s past that start (13230 and
        ' 22050 frames).
        Assert.True(Tone(Piano, 220) > 4 * Tone(Piano, 300))

        ClickItem(Manager, "Pause")
        Assert.False(Track.Playing)
        Assert.True(Track.PlayingPosition > 1)
        ' Stopped first, so that no note starts with the new instrument before Play.
        ClickItem(Manager, "Stop")
        Assert.Equal(0.0, Track.PlayingPosition)
        ' ChangeInstrument acts on the track selected in the control's only list box, so index 0
        ' is selected first.
        AllIn(Manager).OfType(Of ListBox)().Single().SelectedIndex = 0
        Manager.ChangeInstrument(InstrumentFactory.GetInstrument("Clarinet"))
        Dim Changed As Integer = FramesIn(Path)
        ClickItem(Manager, "Play")
        Threading.Thread.Sleep(1300)
        Manager.Player.ForcedStop()
        ' The piano's stopped notes ring for a quarter of a second after the new ones start.
        Dim Clarinet() As Double = ReadLeft(Path, Changed + 30870, 22050)
        ' This read covers 0.7 s to 1.2 s past the second start (30870 plus 22050 frames). A
        ' clarinet A 440 outweighs the piano's 220 Hz carrier there.
        Assert.True(Tone(Clarinet, 440) > 4 * Tone(Clarinet, 220))
    End Sub

    <Fact>
    Public Sub RemovingNewSongsAndClosingFollowThePlayer()
        Dim Manager As New Manager
        Dim Closed As Integer
        Dim DrawnOn As New List(Of Integer)
        AddHandler Manager.PlayerClosed, Sub() Closed += 1
        AddHandler Manager.CallUpdateDrawing, Sub() DrawnOn.Add(Threading.Thread.CurrentThread.ManagedThreadId)
        Manager.Picked = InstrumentFactory.GetInstrument("Piano")
        ClickItem(Manager, "Add")
        Manager.Picked = InstrumentFactory.GetInstrument("Bass")
        ClickItem(Manager, "Add")
        AllIn(Manager).OfType(Of ListBox)().Single().SelectedIndex = 0
        ClickItem(Manager, "Remove")
        ' Two adds and one remove give three edits.
        Assert.Equal(3, Manager.Edits)
        Dim Song As Song = Manager.Tracks
        Assert.Same(Manager.Picked, Song.Tracks.Single().Instrument)
        ' The removed track was the piano at index 0, so the bass track is left, and the player
        ' holds exactly one track player wrapping it.
        Assert.Same(Song.Tracks(0), CType(Manager.Player.Tracks.Single(), InstrumentTrackPlayer).InstrumentPlayer)
        Manager.NewSong()
        ' NewSong keeps the same Song object and empties both its tracks and the player's.
        Assert.Same(Song, Manager.Tracks)
        Assert.Empty(Song.Tracks)
        Assert.Empty(Manager.Player.Tracks)

        Assert.True(WaitFor(Function() DrawnOn.Count > 0))
        ' Every CallUpdateDrawing call so far has run on the test's own thread.
        Assert.All(DrawnOn, Sub(Id) Assert.Equal(Threading.Thread.CurrentThread.ManagedThreadId, Id))
        Manager.Player.ForcedStop()
        Assert.True(WaitFor(Function() Closed = 1))
        ' The player is restarted after the forced stop so that StartClosingPlayer has a running
        ' player to close, raising PlayerClosed a second time.
        Manager.Player.RestartForcedStop()
        Manager.StartClosingPlayer()
        Assert.True(WaitFor(Function() Closed = 2))
    End Sub
End Class
