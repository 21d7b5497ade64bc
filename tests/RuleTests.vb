Imports System.Threading
Imports StreamPlayer
Imports StreamPlayer.Data
Imports StreamPlayer.Filters.DSP
Imports StreamPlayer.Filters.DSP.Effects
Imports StreamPlayer.Music.Notation
Imports StreamPlayer.Sound
Imports Xunit

Public Class RuleTests
    <Fact>
    Public Sub ARingKeepsItsNewestValues()
        ' A ring of three values gets four writes, so the asserts below show what an overflow
        ' keeps: the newest three, with 1 overwritten.
        Dim Ring As New CircularBuffer(3)
        Ring.Write(New Short() {1, 2, 3, 4})
        Assert.Equal(3, Ring.Count)
        ' ReadDelay counts back from the newest value. Delay 0 is 4, and delay 2 is the oldest
        ' value kept, 2.
        Assert.Equal(4S, Ring.ReadDelay(0))
        Assert.Equal(2S, Ring.ReadDelay(2))
        ' 1 was replaced, so 2 is the oldest unread value.
        Assert.Equal(2S, Ring.Read())
        Assert.Equal(2, Ring.Count)
        Dim Recent(1) As Short
        ' Peek with a count of 2 is expected to give the two newest values, oldest first, and to
        ' leave Count at 2.
        Ring.Peek(Recent, 2)
        Assert.Equal(New Short() {3, 4}, Recent)
        Dim Pointer As Integer = 1
        ' Stepping pointer 1 back by 5 in a ring of 3 wraps to 2. 1 - 5 = -4, and -4 + 6 = 2.
        Ring.StepPointer(-5, Pointer)
        Assert.Equal(2, Pointer)
        Ring.WriteAdd(Short.MaxValue)
        Assert.Equal(Short.MaxValue, Ring.ReadDelay(0))
    End Sub

    <Fact>
    Public Sub AFilterRewritesTheBlockJustWritten()
        ' Trace: writes 1, 2 and 3 fill slots 0 to 2. Filter(2) moves the write pointer back to
        ' slot 1. The two WriteAdds then add into slots 1 and 2: left 2 + 10.4 gives 12 and 3 + 10
        ' gives 13, right 2 + 10 gives 12 and 3 - 10 gives -7. The pointer ends at 3 again.
        Dim Stereo As New StereoBuffer(4)
        Stereo.Write(1, 1)
        Stereo.Write(2, 2)
        Stereo.Write(3, 3)
        Stereo.Filter(2)
        Stereo.WriteAdd(10.4, 10)
        Stereo.WriteAdd(10, -10)
        Assert.Equal(3, Stereo.WritePointer)
        Assert.Equal(New Short() {1, 12, 13, 0}, Stereo.Left.Data)
        Assert.Equal(New Short() {1, 12, -7, 0}, Stereo.Right.Data)
        ' Fill(1, 2) is expected to zero slots 1 and 2 (12 and 13). Slot 3 was still 0.
        Stereo.Fill(1, 2)
        Assert.Equal(New Short() {1, 0, 0, 0}, Stereo.Left.Data)
    End Sub

    <Fact>
    Public Sub StreamsReadFromPosAndGrowAtTheEnd()
        ' Three values go into a stream made with 1. Reading 2 leaves 1 unread, and Grow(2) is
        ' expected to add two zeros behind the 3.
        Dim Stream As New BufferStream(1)
        Stream.Write(New Short() {1, 2, 3})
        Assert.Equal(New Short() {1, 2}, Stream.Read(2))
        Assert.Equal(1, Stream.MaxReadLen)
        Stream.Grow(2)
        Assert.Equal(New Short() {3, 0, 0}, Stream.Read(3))
        Stream.Clear()
        Assert.Equal(0, Stream.MaxReadLen)
        Dim Loop4s As New DynamicBuffer
        ' 4 * 44100 * 2 is 352800 values, four seconds of interleaved stereo at 44100 Hz.
        Assert.Equal(4 * 44100 * 2, Loop4s.Capacity)
        ' With the pointer at the capacity, WriteAdd is expected to store at index 352800 and move
        ' the pointer to 352801, past the capacity rather than back to 0.
        Loop4s.Pointer = Loop4s.Capacity
        Loop4s.WriteAdd(5)
        Assert.Equal(5S, Loop4s.Items(4 * 44100 * 2))
        Assert.Equal(4 * 44100 * 2 + 1, Loop4s.Pointer)
    End Sub

    <Fact>
    Public Sub WavReadersStopAtTheirEnd()
        ' A chunk of odd size before the data is padded to an even length.
        Dim Wav As New IO.MemoryStream(WavBytes(2, {1, 2, 3, 4}, True))
        ' Two stereo frames (1,2) and (3,4). The LIST chunk declares 3 bytes but 4 are written, so
        ' the reader must skip the pad byte to find the data chunk.
        Dim Reader As WaveFileBufferRead = New WavFileReader(Wav).GetReader()
        Dim L, R As Short
        Assert.Equal(2, Reader.Size)
        Assert.True(Reader.Read(L, R) AndAlso Reader.Read(L, R))
        Assert.Equal(New Short() {3, 4}, New Short() {L, R})
        ' A read past the last frame returns False and zeroes both outputs.
        Assert.False(Reader.Read(L, R))
        Assert.Equal(New Short() {0, 0}, New Short() {L, R})
        Reader.ReadPosition = 0
        Assert.True(Reader.Read(L, R) AndAlso L = 1 AndAlso R = 2)
        ' Plain data of one 16-bit sample (-5) is expected to read as one frame with -5 on both
        ' sides and then to be exhausted.
        Dim Plain As WaveFileBufferRead = WavFileReader.GetWavFileReaderFromPlainData(New IO.MemoryStream(BitConverter.GetBytes(-5S))).GetReader()
        Assert.True(Plain.Read(L, R) AndAlso L = -5 AndAlso R = -5)
        Assert.False(Plain.Read(L, R))
    End Sub

    <Fact>
    Public Sub NotesAndBeatsLandWhereTheyPlay()
        ' Every semitone gives a step and accident that play it again, in the natural key and in
        ' one with F sharp and B flat.
        For Each Key As KeySignature In {New KeySignature, New KeySignature With {.F = NoteAccident.Sharp, .B = NoteAccident.Flat}}
            ' Indices -30 to 30 span five octaves each way. Each index turned into a note and back
            ' must give the same index.
            For Index As Integer = -30 To 30
                Dim Note As Note = Key.GetNoteByAbsuluteIndex(Index)
                Assert.Equal(Index, Key.GetNoteIndex(Note.Pitch, 0, Note.Accidents))
            Next
        Next
        ' A beat inserted at the front starts the bar, and the others move on by its length.
        Dim Bar As New Bar
        Bar.AddBeat(New Beat(1))
        Bar.AddBeat(New Beat(1))
        Bar.InsertBeat(0, New Beat(0.5))
        ' The inserted half beat takes position 0. The two whole beats move from 0 and 1 to 0.5
        ' and 1.5.
        Assert.Equal(New Double() {0, 0.5, 1.5}, Bar.Beats.Select(Function(B) B.Position))
    End Sub

    <Fact>
    Public Sub EffectsAndGainsKeepTheirLevels()
        ' A resonance built for its delay time passes its input on.
        Assert.InRange(New Resonance(10, 44100).Process(1000), 400S, 600S)
        ' A large gain comes back from its byte.
        Assert.Equal(CByte(200), DSPFilter.FMath.ToLargeByte(DSPFilter.FMath.ToLargeSingle(200)))
    End Sub

    <Fact>
    Public Sub ThePlayLoopStopsAndRestarts()
        ' IntPtr.Zero is passed as the owner window handle. The stub's SetCooperativeLevel ignores
        ' it, so no window is needed.
        Dim Player As New SongPlayer(IntPtr.Zero)
        Dim Stopped As New ManualResetEvent(False)
        Dim Ticked As New ManualResetEvent(False)
        Dim StopThread As Integer
        AddHandler Player.LoopStopped, Sub()
                                           StopThread = Thread.CurrentThread.ManagedThreadId
                                           Stopped.Set()
                                       End Sub
        AddHandler Player.CasualTick, Sub() Ticked.Set()
        Assert.True(Ticked.WaitOne(1000))
        Player.ForcedStop()
        Assert.True(Stopped.WaitOne(1000))
        ' LoopStopped is expected to run on the loop's own thread, not the test thread that called
        ' ForcedStop.
        Assert.NotEqual(Thread.CurrentThread.ManagedThreadId, StopThread)
        Ticked.Reset()
        ' After a forced stop, no CasualTick may arrive for 200 ms. RestartForcedStop must then
        ' bring the ticks back within a second.
        Assert.False(Ticked.WaitOne(200))
        Player.RestartForcedStop()
        Assert.True(Ticked.WaitOne(1000))
        Stopped.Reset()
        ' StopPlayLoop must raise LoopStopped as well, like ForcedStop.
        Player.StopPlayLoop()
        Assert.True(Stopped.WaitOne(1000))
    End Sub

    ''' <summary>
    ''' Writes a steady level into each block.
    ''' </summary>
    Private Class Level
        Inherits StreamPlayer.Filters.Filter
        ''' <summary>
        ''' Filter(Samples) moves back over the block just written. The loop then overwrites each of
        ''' its frames with 1000 on both sides, so the track's output is a known level.
        ''' </summary>
        Protected Overrides Sub InternFilter(ByVal Buffer As StereoBuffer, ByVal Samples As Integer)
            Buffer.Filter(Samples)
            For I As Integer = 1 To Samples
                Buffer.Write(1000, 1000)
            Next
        End Sub
    End Class

    Private Class SleepyTrack
        Inherits TrackPlayer
        Public Sleeping As Boolean
        Public Rests As Integer
        Public Sub New(ByVal Player As SongPlayer)
            MyBase.New(Player)
            Filters.Add(New Level)
        End Sub
        ''' <summary>
        ''' The override follows the base class's spelling, IsSlepping. The test flips Sleeping to
        ''' silence the track, and counts the RestUpdate calls made while it sleeps.
        ''' </summary>
        Public Overrides ReadOnly Property IsSlepping() As Boolean
            Get
                Return Sleeping
            End Get
        End Property
        Public Overrides Sub RestUpdate(ByVal dt As Double)
            Rests += 1
        End Sub
    End Class

    <Fact>
    Public Sub ASleepingTrackIsSilent()
        ' NewOutput runs before the SongPlayer is made because the stub device reads
        ' DIRECTSOUND_OUTPUT in a field initializer when it is constructed.
        Dim Path As String = NewOutput()
        Dim Player As New SongPlayer(IntPtr.Zero)
        Dim Track As New SleepyTrack(Player)
        Track.Sound.SkipChorus = True
        Player.Tracks.Add(Track)
        Player.ControlPlaying = True
        Thread.Sleep(500)
        ' The track plays its level for 0.5 s and then sleeps for 1 s.
        Track.Sleeping = True
        Thread.Sleep(1000)
        Player.ForcedStop()
        Assert.True(Track.Rests > 0)
        ' Frames 0 to 11024 (the first quarter second) must hold the level 1000. Frames 44100 to
        ' 55124 (from 1 s on, after sleeping began at 0.5 s) must all be 0.
        Assert.Contains(1000.0, ReadLeft(Path, 0, 11025))
        Assert.All(ReadLeft(Path, 44100, 11025), Sub(V) Assert.Equal(0.0, V))
    End Sub
End Class
