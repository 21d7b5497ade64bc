Imports Microsoft.DirectX.DirectSound

Namespace Sound.Streaming
    ''' <summary>
    ''' Streams interleaved 16-bit stereo samples into a looping SecondaryBuffer on a Device,
    ''' keeping Latency milliseconds written ahead of its play cursor. Stream holds what the filters
    ''' write before it is fed.
    ''' </summary>
    Public Class StreamSound
        Public Const Latency As Integer = 400
        Public Stream As New Data.StereoBuffer(44100)
        Public SkipChorus As Boolean
        Public LastFeededData() As Short

        Private Format As WaveFormat = GetDefaultWaveFormat(2)
        Private Buffer As SecondaryBuffer
        Private BufferBytes As Integer = Format.AverageBytesPerSecond * Latency * 2 \ 1000
        Private Playing As Boolean
        Private Written, Played As Long
        Private LastPlayPosition As Integer
        Private ChorusLines() As Data.CircularBuffer = {New Data.CircularBuffer(2048), New Data.CircularBuffer(2048)}
        Private ChorusTime As Double

        Public Sub New(ByVal Device As Device, ByVal LocateInHardware As Boolean)
            Dim Description As New BufferDescription(Format)
            Description.BufferBytes = BufferBytes
            Description.GlobalFocus = True
            Description.LocateInHardware = LocateInHardware
            Description.LocateInSoftware = Not LocateInHardware
            Buffer = New SecondaryBuffer(Description, Device)
        End Sub

        ''' <summary>
        ''' 16-bit PCM at 44100 Hz.
        ''' </summary>
        Public Shared Function GetDefaultWaveFormat(ByVal Channels As Short) As WaveFormat
            Dim Format As New WaveFormat
            Format.FormatTag = WaveFormatTag.Pcm
            Format.Channels = Channels
            Format.BitsPerSample = 16
            Format.SamplesPerSecond = 44100
            Format.BlockAlign = Channels * 2S
            Format.AverageBytesPerSecond = Format.SamplesPerSecond * Format.BlockAlign
            Return Format
        End Function

        ''' <summary>
        ''' The frames to write now so that Latency ms stay written ahead of the play cursor; a
        ''' stopped sound asks for the whole latency.
        ''' </summary>
        Public Function GetSamplesToProcess() As Integer
            Dim Ahead As Long = 0
            If Playing Then
                Dim Position As Integer = Buffer.PlayPosition
                Played += (Position - LastPlayPosition + BufferBytes) Mod BufferBytes
                LastPlayPosition = Position
                ' When the cursor has overtaken what was written, writing goes on from the cursor.
                If Played > Written Then Written = Played
                Ahead = Written - Played
            End If
            Return CInt(Math.Max(0, Format.AverageBytesPerSecond * Latency \ 1000 - Ahead) \ Format.BlockAlign)
        End Function

        ''' <summary>
        ''' Writes interleaved left and right samples after what was written before, with the
        ''' chorus unless SkipChorus, and starts the buffer playing when it was stopped.
        ''' </summary>
        Public Sub Feed(ByVal Samples() As Short)
            LastFeededData = Samples
            If Not SkipChorus Then Samples = AddChorus(Samples)
            If Not Playing Then
                LastPlayPosition = Buffer.PlayPosition
                Written = 0
                Played = 0
            End If
            Buffer.Write(CInt((LastPlayPosition + Written - Played) Mod BufferBytes), Samples, LockFlag.None)
            Written += Samples.Length * 2
            If Not Playing Then
                Buffer.Play(0, BufferPlayFlags.Looping)
                Playing = True
            End If
        End Sub

        ''' <summary>
        ''' Stops the buffer, so that it does not replay what it holds.
        ''' </summary>
        Public Sub [Stop]()
            If Playing Then Buffer.Stop()
            Playing = False
        End Sub

        ''' <summary>
        ''' Mixes each side with itself 15 to 25 ms earlier, the delay swinging at 0.8 Hz in
        ''' opposite directions on the two sides.
        ''' </summary>
        Private Function AddChorus(ByVal Samples() As Short) As Short()
            Dim Result(Samples.Length - 1) As Short
            For I As Integer = 0 To Samples.Length - 1
                Dim Side As Integer = I Mod 2
                If Side = 0 Then ChorusTime += 1 / 44100
                ChorusLines(Side).Write(Samples(I))
                Dim Delay As Integer = CInt(882 + 220 * Math.Sin(2 * Math.PI * 0.8 * ChorusTime + Side * Math.PI))
                Result(I) = Filters.Filter.Clamp(CInt(Samples(I) * 0.7 + ChorusLines(Side).ReadDelay(Delay) * 0.5))
            Next
            Return Result
        End Function
    End Class

    Public Class StereoSoundPlayer
        Inherits StreamSound

        Public Sub New(ByVal Device As Device, ByVal LocateInHardware As Boolean)
            MyBase.New(Device, LocateInHardware)
        End Sub

        ''' <summary>
        ''' Feeds the last Samples frames written to Stream.
        ''' </summary>
        Public Overloads Sub Feed(ByVal Samples As Integer)
            Dim Data(Samples * 2 - 1) As Short
            Dim Index As Integer = Stream.WritePointer
            Stream.Left.StepPointer(-Samples, Index)
            For I As Integer = 0 To Samples - 1
                Stream.ReadAtAbsoluteIndex(Index, Data(I * 2), Data(I * 2 + 1))
                Stream.Left.StepPointer(1, Index)
            Next
            Feed(Data)
        End Sub
    End Class
End Namespace
