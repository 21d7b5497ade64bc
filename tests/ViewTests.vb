Imports System.Drawing
Imports System.Windows.Forms
Imports StreamPlayer.Instruments
Imports StreamPlayer.Music.Notation
Imports StreamPlayer.Sound
Imports Xunit

''' <summary>
''' Tests clicking and double-clicking on the track and staff controls by calling their mouse
''' handlers directly with coordinates taken from the layout's DrawProps bounds. The track view
''' checks staff selection and the placing of new phrases; the staff view checks adding and removing
''' notes and bars. A last test edits a staff hundreds of times while a SongPlayer plays it and
''' checks that the player keeps ticking.
''' </summary>
Public Class ViewTests
    Private Class TrackView
        Inherits MusicUI.TrackControl
        ''' <summary>
        ''' Holds the last staff reported by ActualStaffChanged, so a test can see which staff the
        ''' control raised.
        ''' </summary>
        Public Raised As Staff
        Public Sub New(ByVal Song As Song)
            Size = New Size(600, 100)
            Me.Tracks = Song
            AddHandler ActualStaffChanged, Sub(S As Staff) Raised = S
        End Sub
        Public Sub Press(ByVal X As Integer, ByVal Y As Integer)
            ' Calling the protected handler skips real input messages; the click count of 1 here
            ' and 2 in DoubleClickAt is the only difference between the two.
            OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, X, Y, 0))
        End Sub
        Public Sub DoubleClickAt(ByVal X As Integer, ByVal Y As Integer)
            OnMouseDoubleClick(New MouseEventArgs(MouseButtons.Left, 2, X, Y, 0))
        End Sub
    End Class

    Private Class StaffView
        Inherits MusicUI.StaffControl
        Public Sub New(ByVal Staff As Staff)
            Size = New Size(600, 180)
            Me.Staff = Staff
        End Sub
        Public Sub Press(ByVal Button As MouseButtons, ByVal X As Integer, ByVal Y As Integer)
            OnMouseDown(New MouseEventArgs(Button, 1, X, Y, 0))
        End Sub
    End Class

    ''' <summary>
    ''' A 4/4 staff with one bar, so its TrackDuration is 4 beats, as ClickPastLastBarAddsBar
    ''' checks.
    ''' </summary>
    Private Shared Function NewStaff(ByVal Position As Double) As Staff
        Dim Staff As New Staff
        Staff.DefaultTime = New TimeSignature(4, 4)
        Staff.KeySignature = New KeySignature
        Staff.Position = Position
        Staff.AddBar(New Bar)
        Return Staff
    End Function

    Private Shared Function NewSong(ByVal Voice As StaffTrack) As Song
        Dim Track As New VoiceTrack
        Track.AddVoice(Voice)
        Dim Song As New Song
        Song.AddTrack(Track)
        Return Song
    End Function

    ''' <summary>
    ''' Y of a step, from the bar bounds that span the lines of steps 6 (top) to -2 (bottom).
    ''' </summary>
    Private Shared Function StepY(ByVal Bar As Bar, ByVal StaffStep As Integer) As Integer
        ' The eight step spaces share the height evenly, and the product is taken before the
        ' integer division so that rounding happens once. For example, with bottom 100 and height
        ' 80, step 0 gives 100 - 2 * 80 \ 8 = 80, and step 6 gives 20, the top.
        Return Bar.DrawProps.Bounds.Bottom - (StaffStep + 2) * Bar.DrawProps.Bounds.Height \ 8
    End Function

    <Fact>
    Public Sub ClickSelectsOnlyTheStaffAndReportsIt()
        Dim Voice As New StaffTrack
        Dim A As Staff = NewStaff(0), B As Staff = NewStaff(8)
        Voice.AddStaff(A)
        Voice.AddStaff(B)
        A.DrawProps.IsSelected = True
        Dim View As New TrackView(NewSong(Voice))

        Dim Block As Rectangle = B.DrawProps.Bounds
        ' B starts at beat 8 and A ends at beat 4, so a point just inside B's corner cannot hit A.
        View.Press(Block.X + 2, Block.Y + 2)

        Assert.Same(B, View.Raised)
        Assert.True(B.DrawProps.IsSelected)
        Assert.False(A.DrawProps.IsSelected)
    End Sub

    <Fact>
    Public Sub DoubleClickOnEmptyPlaceAddsPlayablePhrase()
        Dim Voice As New StaffTrack
        Dim A As Staff = NewStaff(0)
        Voice.AddStaff(A)
        Dim View As New TrackView(NewSong(Voice))
        ' Width of the one 4/4 bar divided by its four beats.
        Dim PixelsPerBeat As Integer = A.DrawProps.Bounds.Width \ 4

        ' Aimed at the middle of beat 6, in the empty stretch past A; the test expects the new
        ' phrase to snap to position 6.0.
        View.DoubleClickAt(PixelsPerBeat * 6 + PixelsPerBeat \ 2, Voice.DrawProps.Bounds.Y + 5)

        Dim Added As Staff = Voice.Staffs(1)
        Assert.Same(Added, View.Raised)
        Assert.True(Added.DrawProps.IsSelected And Not A.DrawProps.IsSelected)
        Assert.Equal(6.0, Added.Position)
        Assert.Equal(1, Added.Bars.Count)
        Assert.Equal(4.0, Added.TrackDuration)
        ' Playable: a G on the first beat reaches the voice as -2 semitones from A 440.
        Added.Bars(0).Beats(0).AddNote(New Note(0))
        Added.Voice = New VoicePlayer(InstrumentFactory.GetInstrument("Piano"))
        Added.Play()
        Added.Update(120, 0.01)
        Added.PlayInstrument()
        Assert.True(Added.Voice.IsPressed(-2))
    End Sub

    <Fact>
    Public Sub ClickOnStepAddsNoteAndRightClickRemovesIt()
        Dim Staff As Staff = NewStaff(0)
        Dim View As New StaffView(Staff)
        Dim Bar As Bar = Staff.Bars(0)
        Dim First As Beat = Bar.Beats(0)

        ' Second line from the bottom is G (-2); the space above it is A (0), in a new beat.
        View.Press(MouseButtons.Left, First.DrawProps.Bounds.X + 2, StepY(Bar, 0))
        ' A point just inside the bar's right edge lies past the first beat, so the note goes into
        ' a second beat at position 1.
        View.Press(MouseButtons.Left, Bar.DrawProps.Bounds.Right - 2, StepY(Bar, 1))

        Assert.Equal(2, Bar.Beats.Count)
        ' Pitches are compared through GetNoteIndex with the staff's key, so the assertion holds
        ' however the accidental is stored.
        Assert.Equal(-2, Staff.KeySignature.GetNoteIndex(First.Notes(0).Pitch, 0, First.Notes(0).Accidents))
        Dim Second As Beat = Bar.Beats(1)
        Assert.Equal(1.0, Second.Position)
        Assert.Equal(0, Staff.KeySignature.GetNoteIndex(Second.Notes(0).Pitch, 0, Second.Notes(0).Accidents))

        Dim Head As Rectangle = First.Notes(0).DrawProps.Bounds
        ' A right click at the centre of the note head removes that note, leaving the first beat
        ' empty.
        View.Press(MouseButtons.Right, Head.X + Head.Width \ 2, Head.Y + Head.Height \ 2)
        Assert.Empty(First.Notes)
    End Sub

    <Fact>
    Public Sub ClickPastLastBarAddsBar()
        Dim Staff As Staff = NewStaff(0)
        Assert.Equal(4.0, Staff.TrackDuration)
        Dim View As New StaffView(Staff)

        ' Ten pixels past the last bar's right edge adds a second bar, doubling the duration from
        ' 4 to 8 beats.
        View.Press(MouseButtons.Left, Staff.Bars(0).DrawProps.Bounds.Right + 10, StepY(Staff.Bars(0), 2))

        Assert.Equal(2, Staff.Bars.Count)
        Assert.Equal(8.0, Staff.TrackDuration)
    End Sub

    <Fact>
    Public Sub EditingWhileThePhrasePlaysKeepsThePlayerRunning()
        Dim Track As VoiceTrack = MakeTrack("Piano", 1, 3)
        Dim Staff As Staff = Track.Tracks(0).Staffs(0)
        Dim Player As New SongPlayer(IntPtr.Zero)
        Player.Tracks.Add(New InstrumentTrackPlayer(Player, Track, Track.Instrument))
        Track.Play()
        Player.ControlPlaying = True
        Dim View As New StaffView(Staff)
        ' Edits go through the view with SongLock set to the player's track list, while the player
        ' runs on its own.
        View.SongLock = Player.Tracks
        For I As Integer = 1 To 300
            ' An X of Integer.MaxValue always lands past the last bar, so each pass adds one bar;
            ' the second press adds a note on the first beat at steps 0 through 7 in turn.
            View.Press(MouseButtons.Left, Integer.MaxValue, StepY(Staff.Bars(0), 2))
            View.Press(MouseButtons.Left, Staff.Bars(0).DrawProps.Bounds.X + 2, StepY(Staff.Bars(0), I Mod 8))
            Threading.Thread.Sleep(1)
        Next
        Dim Ticked As New Threading.ManualResetEvent(False)
        AddHandler Player.CasualTick, Sub() Ticked.Set()
        Assert.True(Ticked.WaitOne(1000))
        Player.ForcedStop()
        ' One starting bar plus one per pass: 1 + 300 = 301.
        Assert.Equal(301, Staff.Bars.Count)
    End Sub
End Class
