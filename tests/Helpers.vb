Imports StreamPlayer.Music.Notation

' The sound tests point the one sound output of the process at their own files, one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: a song written in code, the stand-in's output file and a tone detector.
''' </summary>
Public Module Helpers
    ''' <summary>
    ''' A track of the named instrument with one phrase of one 4/4 bar holding the given steps,
    ''' one note a beat.
    ''' </summary>
    Public Function MakeTrack(ByVal Instrument As String, ByVal ParamArray Steps() As Integer) As VoiceTrack
        Dim Track As New VoiceTrack
        Track.Instrument = StreamPlayer.Instruments.InstrumentFactory.GetInstrument(Instrument)
        Dim Voice As New StaffTrack
        Voice.AddStaff(MakeStaff(Steps))
        Track.AddVoice(Voice)
        Return Track
    End Function

    Public Function MakeStaff(ByVal ParamArray Steps() As Integer) As Staff
        Dim Staff As New Staff With {.DefaultTime = New TimeSignature(4, 4), .KeySignature = New KeySignature}
        Dim Bar As New Bar
        For Each StaffStep As Integer In Steps
            Bar.AddNote(New Note(StaffStep), 1)
        Next
        Staff.AddBar(Bar)
        Return Staff
    End Function

    ''' <summary>
    ''' Points the stand-in sound device at a new file; devices made after this write there.
    ''' </summary>
    Public Function NewOutput() As String
        Dim Path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".wav")
        Environment.SetEnvironmentVariable("DIRECTSOUND_OUTPUT", Path)
        Return Path
    End Function

    ''' <summary>
    ''' A 16-bit 44100 Hz WAV file of Samples (interleaved when stereo), with an odd-sized LIST
    ''' chunk before the data when OddChunk.
    ''' </summary>
    Public Function WavBytes(ByVal Channels As Short, ByVal Samples() As Short, Optional ByVal OddChunk As Boolean = False) As Byte()
        Dim Wav As New IO.MemoryStream
        Dim Writer As New IO.BinaryWriter(Wav)
        Writer.Write(Text.Encoding.ASCII.GetBytes("RIFF----WAVEfmt "))
        Writer.Write(16)
        Writer.Write(1S)
        Writer.Write(Channels)
        Writer.Write(44100)
        Writer.Write(88200 * Channels)
        Writer.Write(CShort(2 * Channels))
        Writer.Write(16S)
        If OddChunk Then
            Writer.Write(Text.Encoding.ASCII.GetBytes("LIST"))
            Writer.Write(3)
            Writer.Write(New Byte() {0, 0, 0, 0})
        End If
        Writer.Write(Text.Encoding.ASCII.GetBytes("data"))
        Writer.Write(Samples.Length * 2)
        For Each Sample As Short In Samples
            Writer.Write(Sample)
        Next
        Return Wav.ToArray()
    End Function

    ''' <summary>
    ''' The frames written to a 16-bit stereo WAV file so far (none before it is made).
    ''' </summary>
    Public Function FramesIn(ByVal Path As String) As Integer
        If Not IO.File.Exists(Path) Then Return 0
        Return CInt((New IO.FileInfo(Path).Length - 44) \ 4)
    End Function

    ''' <summary>
    ''' The left channel of a 16-bit stereo WAV file, from First for Length frames.
    ''' </summary>
    Public Function ReadLeft(ByVal Path As String, ByVal First As Integer, ByVal Length As Integer) As Double()
        Dim Bytes() As Byte
        Using Stream As New IO.FileStream(Path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            Bytes = New Byte(CInt(Stream.Length) - 1) {}
            Stream.Read(Bytes, 0, Bytes.Length)
        End Using
        Dim Frames As Integer = Math.Min(Length, (Bytes.Length - 44) \ 4 - First)
        Dim Left(Math.Max(Frames, 0) - 1) As Double
        For I As Integer = 0 To Left.Length - 1
            Left(I) = BitConverter.ToInt16(Bytes, 44 + (First + I) * 4)
        Next
        Return Left
    End Function

    ''' <summary>
    ''' The amplitude of the Freq Hz component of Samples (Goertzel), averaged over tenths of a
    ''' second, so that a jump of phase from one note to the next does not cancel it.
    ''' </summary>
    Public Function Tone(ByVal Samples() As Double, ByVal Freq As Double) As Double
        Dim K As Double = 2 * Math.Cos(2 * Math.PI * Freq / 44100)
        Dim Sum As Double
        Dim Chunks As Integer = Samples.Length \ 4410
        For Chunk As Integer = 0 To Chunks - 1
            Dim S1, S2 As Double
            For I As Integer = Chunk * 4410 To Chunk * 4410 + 4409
                Dim S0 As Double = Samples(I) + K * S1 - S2
                S2 = S1
                S1 = S0
            Next
            Sum += Math.Sqrt(Math.Max(0, S1 * S1 + S2 * S2 - K * S1 * S2)) / 4410
        Next
        Return Sum / Chunks
    End Function

    ''' <summary>
    ''' Runs the UI until Done holds or Seconds have passed.
    ''' </summary>
    Public Function WaitFor(ByVal Done As Func(Of Boolean), Optional ByVal Seconds As Double = 5) As Boolean
        Dim Clock As Stopwatch = Stopwatch.StartNew()
        Do Until Done() OrElse Clock.Elapsed.TotalSeconds > Seconds
            Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Return Done()
    End Function

    ''' <summary>
    ''' Every control inside Parent, at any depth.
    ''' </summary>
    Public Function AllIn(ByVal Parent As Windows.Forms.Control) As IEnumerable(Of Windows.Forms.Control)
        Dim Found As New List(Of Windows.Forms.Control)
        For Each Child As Windows.Forms.Control In Parent.Controls
            Found.Add(Child)
            Found.AddRange(AllIn(Child))
        Next
        Return Found
    End Function

    ''' <summary>
    ''' Clicks the tool strip item (or its drop-down item) of that text inside Parent.
    ''' </summary>
    Public Sub ClickItem(ByVal Parent As Windows.Forms.Control, ByVal Text As String)
        For Each Strip As Windows.Forms.ToolStrip In AllIn(Parent).OfType(Of Windows.Forms.ToolStrip)()
            For Each Item As Windows.Forms.ToolStripItem In Strip.Items
                If Item.Text = Text Then Item.PerformClick() : Return
                If TypeOf Item Is Windows.Forms.ToolStripDropDownItem Then
                    For Each SubItem As Windows.Forms.ToolStripItem In CType(Item, Windows.Forms.ToolStripDropDownItem).DropDownItems
                        If SubItem.Text = Text Then SubItem.PerformClick() : Return
                    Next
                End If
            Next
        Next
        Throw New ArgumentException(Text)
    End Sub

    ''' <summary>
    ''' Once a modal dialog is open, gives it to Answer (the dialog's own loop runs the timer).
    ''' </summary>
    Public Sub WhenDialog(ByVal Answer As Action(Of Windows.Forms.Form))
        Dim Timer As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler Timer.Tick, Sub()
                                   Dim Dialog As Windows.Forms.Form = Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().FirstOrDefault(Function(F) F.Modal)
                                   If IsNothing(Dialog) Then Return
                                   Timer.Stop()
                                   Answer(Dialog)
                               End Sub
        Timer.Start()
    End Sub
End Module
