Imports StreamPlayer.Music.Notation

' The sound tests point the one sound output of the process at their own files, one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: a song written in code, the stand-in's output file and a tone detector.
''' </summary>
Public Module Sound
    ''' <summary>
    ''' A track of the named instrument with one phrase of one 4/4 bar holding the given steps,
    ''' one note a beat.
    ''' </summary>
    Public Function MakeTrack(ByVal Instrument As String, ByVal ParamArray Steps() As Integer) As VoiceTrack
        Dim Track As New VoiceTrack
        Track.Instrument = StreamPlayer.Instruments.InstrumentFactory.GetInstrument(Instrument)
        Dim Staff As New Staff With {.DefaultTime = New TimeSignature(4, 4), .KeySignature = New KeySignature}
        Dim Bar As New Bar
        For Each StaffStep As Integer In Steps
            Bar.AddNote(New Note(StaffStep), 1)
        Next
        Staff.AddBar(Bar)
        Dim Voice As New StaffTrack
        Voice.AddStaff(Staff)
        Track.AddVoice(Voice)
        Return Track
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
    ''' The amplitude of the Freq Hz component of Samples (Goertzel).
    ''' </summary>
    Public Function Tone(ByVal Samples() As Double, ByVal Freq As Double) As Double
        Dim K As Double = 2 * Math.Cos(2 * Math.PI * Freq / 44100)
        Dim S1, S2 As Double
        For Each Sample As Double In Samples
            Dim S0 As Double = Sample + K * S1 - S2
            S2 = S1
            S1 = S0
        Next
        Return Math.Sqrt(Math.Max(0, S1 * S1 + S2 * S2 - K * S1 * S2)) / Samples.Length
    End Function
End Module
