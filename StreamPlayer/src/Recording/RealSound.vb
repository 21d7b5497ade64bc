' Builds a looping eight-second recording under live playback. For each sample, InternFilter reads
' the loop a TotalDelay's worth of samples ahead of the write head and adds an optional click
' track. It then stores the latest captured sample at Data.Pointer and adds the clamped mono
' result to both channels of the passing buffer. Time drives the clicks and restarts whenever the
' loop pointer wraps.
Namespace Recording
    Public Class RealSound
        Inherits StreamPlayer.Filters.Filter
        Public State As RealSoundMode = RealSoundMode.RecordMix
        Public Data As New Data.DynamicBuffer
        Public Recorder As New SoundRecorder(Nothing)
        Public ActualReadingIndex As Integer = 0
        Public Monitor As Boolean = True
        Public Metronome As Boolean = True
        Public PlayControl As Boolean = True
        Public Distor As Boolean = False
        Public Time As Double
        Public DistEffect As New StreamPlayer.Filters.DSP.Effects.Overdrive
        Public Sub New()
            ResetTime()
        End Sub
        ''' <summary>
        ''' Halves each stored loop sample in place, e.g. 1000 becomes 500.
        ''' </summary>
        Public Sub Attenuate()
            For i As Integer = 0 To Data.Items.Length - 1
                Data.Items(i) = CShort(Data.Items(i) * 0.5F)
            Next
        End Sub
        ''' <summary>
        ''' The result is in milliseconds; InternFilter turns it into samples at 44100 Hz, so the
        ''' fixed 400 ms part alone is 17640 samples.
        ''' </summary>
        Public ReadOnly Property TotalDelay() As Single
            Get
                Dim monitorDelay As Single = 400
                Dim processDelay As Single = Recorder.Delay
                Return processDelay + monitorDelay
            End Get
        End Property
        Protected Overrides Sub InternFilter(ByVal Buffer As Data.StereoBuffer, ByVal Samples As Integer)
            Buffer.Filter(Samples)
            ' 4 × 44100 × 2 = 352800 samples, eight seconds at 44100 Hz.
            Dim DataLength As Integer = 4 * 44100 * 2
            Dim LatencyMonitor As Integer = CInt(TotalDelay * 44100 / 1000)
            For i As Integer = 0 To Samples - 1
                Time += 1 / 44100
                Dim Value As Integer = 0
                Dim Point As Short
                If Recorder.Buffer.Count > 0 Then
                    Point = Recorder.Buffer.Read()
                End If
                If Distor Then
                    Point = Filters.Filter.Clamp(DistEffect.Process(Filters.Filter.Clamp(Point * 3)) * 3)
                End If
                If PlayControl Then
                    Dim LastWroted As Integer = Data.Pointer + LatencyMonitor
                    LastWroted = LastWroted Mod DataLength
                    If LastWroted < 0 Then LastWroted += DataLength
                    Value += Data.Items(LastWroted)
                End If

                ' RecordMix adds the captured sample onto the loop, RecordOver replaces it, and
                ' None writes nothing and only moves the head.
                Select Case State
                    Case RealSoundMode.RecordMix
                        Data.WriteAdd(Point)

                    Case RealSoundMode.RecordOver
                        Data.Write(Point)

                    Case RealSoundMode.None
                        Data.Pointer += 1

                End Select

                If Metronome Then
                    Dim FinalFrec As Single = 32
                    ' The 10000th power keeps only a narrow pulse where |sin| is 1, at Time 0.25,
                    ' 0.75, 1.25 and so on, giving two clicks per second.
                    Dim Base As Double = Math.Pow(Math.Sin(Time * Math.PI * 2), 10000)
                    ' Click pitch is 50 for the first click at 0.25 s, 16 for the click at 2k +
                    ' 0.25 s in every later two-second span, and 32 otherwise.
                    If Time < 0.5 Then
                        FinalFrec = 50
                    Else
                        Dim div As Double = Math.Floor(Time / 2) * 2
                        If Time > div And Time < div + 0.5 Then
                            FinalFrec = 16
                        End If
                    End If
                    Dim Intern As Double = Math.Sin(Time * Math.PI * 2 * FinalFrec * 16) + Math.Sin(Time * Math.PI * 2 * FinalFrec)
                    Value = CInt(Value + Base * Intern * Short.MaxValue * 0.5)
                End If

                UpdateActualIndex()
                Value = Filters.Filter.Clamp(Value)
                Buffer.WriteAdd(Value, Value)
            Next

            ' This is checked once per block, so the pointer may overrun DataLength inside a
            ' block; the read index above is wrapped with Mod for that reason.
            If Data.Pointer >= DataLength Then
                Data.Pointer = 0
                ResetTime()
            End If

        End Sub
        Private Sub ResetTime()
            Time = 0
        End Sub
        Private Sub UpdateActualIndex()
            ActualReadingIndex += 1
            If ActualReadingIndex >= Data.Capacity Then
                ActualReadingIndex = 0
            End If
        End Sub

    End Class
End Namespace
