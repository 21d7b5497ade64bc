Imports StreamPlayer
Imports StreamPlayer.Data
Imports StreamPlayer.Filters.DSP.FM
Imports StreamPlayer.Filters.Programable
Imports StreamPlayer.Instruments
Imports StreamPlayer.Instruments.Applied
Imports StreamPlayer.Instruments.Rendering
Imports StreamPlayer.Music.Notation
Imports StreamPlayer.Sound
Imports Xunit

Public Class StreamPlayerTests
    ''' <summary>
    ''' Step 1 is A 440 (the piano's carrier plays it at half, 220 Hz); step 3 is C 523, which the
    ''' nylon guitar plays an octave down, 261.6 Hz. The second read is 0.2 s to 1.2 s, past the
    ''' notes' onsets.
    ''' </summary>
    <Fact>
    Public Sub PlayingASongWritesItsNotesAtTheirPitches()
        Dim Path As String = NewOutput()
        Dim Song As New Song
        Song.AddTrack(MakeTrack("Piano", 1, 1))
        Song.AddTrack(MakeTrack("Nylon guitar", 3, 3))
        Dim Player As New SongPlayer(IntPtr.Zero)
        For Each Track As VoiceTrack In Song.Tracks
            Player.Tracks.Add(New InstrumentTrackPlayer(Player, Track, Track.Instrument))
        Next
        Song.PlayAction()
        Player.ControlPlaying = True
        Threading.Thread.Sleep(2000)
        Player.ForcedStop()
        Dim Notes() As Double = ReadLeft(Path, 8820, 44100)
        Assert.Equal(44100, Notes.Length)
        Assert.True(Tone(Notes, 220) > 4 * Tone(Notes, 300))
        Assert.True(Tone(Notes, 261.6) > 4 * Tone(Notes, 300))
    End Sub

    Private Shared ReadOnly PickerNames() As String = {"Piano", "Nylon guitar", "Steel guitar", "Clean guitar", "Overdriven guitar 1", "Overdriven guitar 2", "Solo guitar", "Bass", "Clarinet", "Square lead", "Triangle lead", "Synth string", "Synth bass", "Pad", "Marimba", "Organ 1", "Nylon dampped guitar", "Twelve string guitar", "Bass smooth", "Synth bass smooth", "Synth bass hard", "no such name"}

    <Fact>
    Public Sub EveryInstrumentsNotesProduceSamples()
        For Each Name As String In PickerNames
            Dim Instrument As Instrument = InstrumentFactory.GetInstrument(Name)
            Assert.Equal(Name, Instrument.Name)
            Assert.True(Filtered(Instrument, 0).Left.Data.Any(Function(V) Math.Abs(V) > 100), Name)
        Next
        ' The drum kit's samples are blank placeholders here: its notes play them without fault.
        Filtered(InstrumentFactory.GetInstrument("Drum kit"), 5)
        ' A string plucked with half the force sounds about half as loud.
        Dim Loud As Integer = Filtered(InstrumentFactory.GetInstrument("Nylon guitar"), 0).Left.Data.Max(Function(V) Math.Abs(CInt(V)))
        Dim Soft As Integer = Filtered(InstrumentFactory.GetInstrument("Nylon guitar"), 0, 0.5).Left.Data.Max(Function(V) Math.Abs(CInt(V)))
        Assert.InRange(Soft, Loud \ 3, Loud * 2 \ 3)
        ' The synth bass shapes its modulator by ModPow 7; with 1 it sounds otherwise.
        Dim Shaped As OsciPair = OsciPair.SynthBass
        Dim Plain As OsciPair = OsciPair.SynthBass
        Plain.ModPow = 1
        Shaped.Enveolpe.NoteOn()
        Plain.Enveolpe.NoteOn()
        Assert.NotEqual(Enumerable.Range(0, 2000).Select(Function(I) Shaped.Process(0)).ToArray(), Enumerable.Range(0, 2000).Select(Function(I) Plain.Process(0)).ToArray())
    End Sub

    ''' <summary>
    ''' A tenth of a second of one note of Instrument.
    ''' </summary>
    Private Function Filtered(ByVal Instrument As Instrument, ByVal NoteIndex As Integer, Optional ByVal Force As Single = 1) As StereoBuffer
        Dim Buffer As New StereoBuffer(4410)
        Dim Voice As New VoicePlayer(Instrument)
        Instrument.Voices.Add(Voice)
        Voice.NoteOn(NoteIndex, Force, 1)
        Buffer.ClearRange(4410)
        Instrument.Filter(Buffer, 4410)
        Return Buffer
    End Function

    <Fact>
    Public Sub AProgrammedInstrumentPlaysItsScript()
        Dim Instrument As ProgInstrument = InstrumentFactory.GetInstrument("Programable")
        Instrument.PFilter.SetCode("FILTER osc = Oscillator(Sine, 1)" & vbCrLf & "Out = Proc(osc, NoteFreq) * 0.5F")
        Dim Left() As Short = Filtered(Instrument, 0).Left.Data
        ' Half of full scale, at 440 Hz: 44 rising zero crossings in a tenth of a second.
        Assert.InRange(Left.Max(), 15500, 16800)
        Dim Rising As Integer = Enumerable.Range(1, Left.Length - 1).Count(Function(I) Left(I - 1) < 0 AndAlso Left(I) >= 0)
        Assert.InRange(Rising, 43, 45)
        ' A sum of two products keeps both (500 + 1000), and a second compile starts its filters
        ' afresh.
        Dim Program As New ProgFilter With {.Enabled = True}
        Program.SetCode("Out = 1000 * 0.5F + 2000 * 0.5F")
        Assert.Equal(1500S, Program.Process(0))
        Dim Compiler As New Compiler
        Compiler.Compile("FILTER osc = Oscillator(Sine, 1)")
        Compiler.Compile("FILTER osc = Oscillator(Sine, 1)")
        Assert.Single(Compiler.FilterDec)
    End Sub

    <Fact>
    Public Sub PreRenderedNotesAreReplayedByLaterNotes()
        Dim Song As New Song
        Song.AddTrack(MakeTrack("Piano", 1))
        Song.RenderNotes(120)
        Dim Instrument As Instrument = Song.Tracks(0).Instrument
        Dim Rendered As RenderedNote = Instrument.RenderPool.Notes.Single()
        ' One beat at 120 beats a minute lasts half a second.
        Dim Note As MonoPlayer = Instrument.GetNote(0, 1, 0.5)
        Assert.IsType(Of RenderMonoPlayer)(Note)
        Dim Buffer As New StereoBuffer(1000)
        Buffer.ClearRange(1000)
        Note.Filter(Buffer, 1000)
        Assert.Equal(Rendered.Buffer.Data.Take(1000), Buffer.Left.Data)
        Assert.Contains(Buffer.Left.Data, Function(V) V <> 0)
    End Sub

    <Fact>
    Public Sub PlayPositionsMoveAsDocumented()
        Dim Song As New Song
        Song.AddTrack(MakeTrack("Piano", 1))
        Song.AddTrack(MakeTrack("Piano", 1))
        Song.SetBeatPlayingPos(3)
        Assert.All(Song.Tracks, Sub(T) Assert.Equal(3.0, T.PlayingPosition))
        ' A selected staff of 4 beats repeated over 10: from position 9 (third repetition) a move to
        ' 1 in the staff goes to 1 + 8.
        Dim Staff As Staff = Song.Tracks(1).Tracks(0).Staffs(0)
        Staff.TrackDuration = 10
        Staff.DrawProps.IsSelected = True
        Song.Tracks(0).PlayingPosition = 9
        Song.SetBeatPlayingPos(1)
        Assert.All(Song.Tracks, Sub(T) Assert.Equal(9.0, T.PlayingPosition))
        Song.Tracks(1).PlayingPosition = 2
        Song.Sync()
        Assert.Equal(9.0, Song.Tracks(1).PlayingPosition)
        ' Past the last bound (10) a repeating, playing song starts again.
        Song.Repeat = True
        Song.Update()
        Assert.Equal(9.0, Song.Tracks(0).PlayingPosition)
        Song.PlayAction()
        Song.Tracks(0).PlayingPosition = 10.5
        Song.Update()
        Assert.All(Song.Tracks, Sub(T) Assert.Equal(0.0, T.PlayingPosition))
    End Sub

    <Fact>
    Public Sub AVoiceLeftOverReleasesItsNotesAndTheOneInUseKeepsThem()
        Dim Track As VoiceTrack = MakeTrack("Piano")
        Dim LeftOver As New VoicePlayer(Track.Instrument)
        Dim InUse As New VoicePlayer(Track.Instrument)
        Track.Instrument.Voices.AddRange({LeftOver, InUse})
        LeftOver.NoteOn(0, 1, 1)
        InUse.NoteOn(0, 1, 1)
        Track.Play()
        Track.Update(120, 0.01)
        Assert.Same(InUse, Track.Instrument.Voices.Single())
        Assert.True(InUse.Notes.Single().IsPressed)
        Assert.False(LeftOver.Notes.Single().IsPressed)
    End Sub

    <Fact>
    Public Sub ASavedSongLoadsTheSame()
        Dim Song As New Song
        Song.AddTrack(MakeTrack("Piano", 1, 2))
        Song.AddTrack(MakeTrack("Nylon guitar", 3))
        ' A voice with no phrases is written as an empty element.
        Song.Tracks(0).AddVoice(New StaffTrack)
        Dim Staff As Staff = Song.Tracks(0).Tracks(0).Staffs(0)
        Staff.Position = 2
        Staff.KeySignature.F = NoteAccident.Sharp
        Staff.AddBar(New Bar)
        Dim Beat As Beat = Staff.Bars(1).Beats(0)
        Beat.AddNote(New Note(4, NoteAccident.Flat, 0.5))
        Beat.AddNote(New Note(-2, NoteAccident.Natural))
        Beat.Rasgado = 64
        Beat.BeatMods = SustainPedal.SustainOn
        Staff.Bars(0).Beats(1).BeatMods = SustainPedal.SustainOff
        Dim Saved As String = SaveText(Song)
        Dim Loaded As New Song
        Using Reader As Xml.XmlReader = Xml.XmlReader.Create(New IO.StringReader(Saved), New Xml.XmlReaderSettings With {.IgnoreWhitespace = True})
            Loaded.Load(Reader)
        End Using
        Assert.Equal(Saved, SaveText(Loaded))
        Dim LoadedBeat As Beat = Loaded.Tracks(0).Tracks(0).Staffs(0).Bars(1).Beats(0)
        Assert.Equal(New Integer() {4, -2}, LoadedBeat.Notes.Select(Function(N) N.Pitch))
        Assert.Equal(NoteAccident.Flat, LoadedBeat.Notes(0).Accidents)
        Assert.Equal(0.5F, LoadedBeat.Notes(0).Force)
        Assert.Equal(SustainPedal.SustainOn, LoadedBeat.BeatMods)
        Assert.Equal("Nylon guitar", Loaded.Tracks(1).Instrument.Name)
        ' A phrase read again into a staff replaces its bars.
        Dim Again As Staff = Loaded.Tracks(0).Tracks(0).Staffs(0)
        Using Reader As Xml.XmlReader = Xml.XmlReader.Create(New IO.StringReader(Saved), New Xml.XmlReaderSettings With {.IgnoreWhitespace = True})
            Reader.ReadToFollowing("Phrase")
            Again.Load(Reader)
        End Using
        Assert.Equal(2, Again.Bars.Count)
    End Sub

    Private Function SaveText(ByVal Song As Song) As String
        Dim Text As New IO.StringWriter
        Using Writer As Xml.XmlWriter = Xml.XmlWriter.Create(Text, New Xml.XmlWriterSettings With {.Indent = True})
            Song.Save(Writer)
        End Using
        Return Text.ToString()
    End Function
End Class
