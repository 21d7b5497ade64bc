' Models a plucked string with a delay line. Its output passes through a HibridLowPass, is scaled
' by LinearDamping, added to an excitation sample and written back, so the loop length sets the
' pitch. PluckString fills Brust with a shaped burst, and each Process call then takes one sample
' from Brust and runs one step of the loop.
Namespace Filters.DSP
Public Class Piano
    Inherits DSPFilter
    Public DelayLine1 As DelayLine
    Public Brust As Data.CircularBuffer
    Public Filter1 As Subtractive.HibridLowPass
    Public BendFactor As Single = 0
    Public LinearDamping As Single = 0.999

    Private MuteFilter As New Subtractive.OneZero(0.1, 0.9)
    Private Eq1 = New Subtractive.TwoPole(0.99, 7040)
    Private Noise As WaveFileBufferRead = Instruments.Samples.PianoSamples.PianoNoise.Value.GetReader
    Public LastImpulse As New Data.StereoBuffer(2205)
    Sub New()
        DelayLine1 = New DelayLine(2205, 100)
        Brust = New Data.CircularBuffer(2205)
        Filter1 = New Subtractive.HibridLowPass
    End Sub
    ''' <summary>
    ''' Pitch is the sample rate divided by the loop length. GetFrequency reverses this, so a length
    ''' of 100 at 44100 samples per second gives 441 Hz.
    ''' </summary>
    Sub SetFrequency(ByVal Freq As Single, ByVal SamplesPerSecond As Integer)
        DelayLine1.Length = SamplesPerSecond / Music.MusicHelper.CalcBendFreq(Freq, 1)
    End Sub
    Function GetFrequency(ByVal SamplesPerSecond As Integer) As Single
        Return SamplesPerSecond / DelayLine1.Length
    End Function
    Sub PluckString(ByVal Force As Single)

        Dim s As New Effects.Reverb

        Noise.ReadPosition = 0

        Brust.Clear()

        LastImpulse.Clear()

        Dim f1, f2, f3 As Subtractive.TwoPole

        f1 = New Subtractive.TwoPole(0.9, 10)
        f2 = New Subtractive.TwoPole(0.8, 10)
        f3 = New Subtractive.TwoPole(0.7, 10)
        f1.Beta = 0.8
        f2.Beta = 0.4
        f3.Beta = 0.25
        ' Three spikes sit at 0, a fifth and a third of the loop, so a length of 100 puts them at
        ' 0, 20 and 33; each is smoothed by its own two-pole filter.
        Dim Spike1 As Integer = 0
        Dim Spike2 As Integer = DelayLine1.Length / 5
        Dim Spike3 As Integer = DelayLine1.Length / 3
        Dim Gain1 As Single = 1
        Dim Gain2 As Single = 1
        Dim Gain3 As Single = 1
        Dim Gain As Single = 1
        For j = 0 To DelayLine1.Length - 1

            Dim Impulse1 As Short = If(j = Spike1, 9830.1, 0)
            Dim Impulse2 As Short = If(j = Spike2, 9830.1, 0)
            Dim Impulse3 As Short = If(j = Spike3, 9830.1, 0)

            Dim Shaped = f1.Process(Impulse1) * Gain1 + f2.Process(Impulse2) * Gain2 + f3.Process(Impulse3) * Gain3

            Dim Sample = Filter.Clamp(CInt(Shaped * Gain))
            Me.Brust.Write(Sample)

            LastImpulse.Write(Sample, Sample)
        Next

    End Sub

    Overrides Sub Process()
        Dim TapOutput As Integer = 0
        Dim OutputSample As Short

        Brust.Write(0)

        TapOutput = Brust.Read()

        OutputSample = ProcessString(TapOutput, DelayLine1, Filter1)

        Outputs = OutputSample
    End Sub

    Private Function ProcessString(ByVal Brust As Short, ByVal DelayLine As DelayLine, ByVal Filter As Subtractive.HibridLowPass) As Short
        Dim DLoutput As Short = DelayLine.Read()
        Filter.Inputs = DLoutput
        Filter.Process()
        ' With the default LinearDamping of 0.999, each pass through the loop loses another 0.1%
        ' on top of the filter's loss, which makes the note decay.
        Dim FLOutput As Short = Filter.Outputs * LinearDamping
        Dim sOutput As Short = FMath.Add(Brust, FLOutput)
        DelayLine.Write(sOutput)
        Return sOutput
    End Function
    Private Function CalcImpulse(ByVal Input As Short) As Short
        Return Eq1.Process(Input)
    End Function
End Class
End Namespace
