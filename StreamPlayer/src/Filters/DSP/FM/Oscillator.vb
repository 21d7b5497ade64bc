' Generates one oscillator sample per Process call, treating the Int16 input as a frequency. The
' input, rescaled by CounterScale and FreqScale, is added to the running phase Time. The waveform
' chosen by Type is read at |Time / CounterScale| mod 2 and scaled by Amplitude. A cycle spans two
' phase units, and Clone copies Time so the copy continues in step.
Namespace Filters.DSP.FM
    Public Class Oscillator
        Inherits DSPFilter
        Implements ICloneable

        ''' <summary>
        ''' um mit Frequs korrespondieren zu, Simpel C = 440 hz, 262125 Hz pro sample
        ''' </summary>
        Public Const FreqScale As Double = 1.1636008522727272
        Public Amplitude As Single = 0.3!
        Private Time As Double
        Public Type As OscillatorType
        Private CounterScale As Double = 100
        Public DutyCycle As Double = 0.5

        Public Function Clone() As Object Implements System.ICloneable.Clone
            Dim NewOsc As New Oscillator
            NewOsc.Amplitude = Amplitude
            NewOsc.Time = Time
            NewOsc.Type = Type
            NewOsc.CounterScale = CounterScale
            NewOsc.DutyCycle = DutyCycle
            Return NewOsc
        End Function

        Public Sub New()

        End Sub

        Private Function SinFunc(ByVal FreqTime As Double) As Double
            Return System.Math.Sin(FreqTime * Math.PI * 2 / CounterScale)
        End Function

        ''' <summary>
        ''' Nimmt eine Zeit als 0 - 2 und gibt die Triangle zurück
        ''' </summary>
        Private Function TriangleFunc(ByVal FreqTime As Double) As Double

            Dim Zeit As Double = FreqTime / CounterScale Mod 2
            ' 0 bis =>1: 0 bis 1
            If Zeit < 0.5 Then Return (Zeit) * 2
            ' 0.5 bis =>1: 0 bis  1
            If Zeit < 1 Then Return (1 - (Zeit - 0.5) * 2)
            '1 bis  =>1.5   -1
            If Zeit < 1.5 Then Return -(Zeit - 1) * 2
            '1.5 bis 2 0
            If Zeit < 2 Then Return -(1 - (Zeit - 1.5) * 2)

        End Function


        ''' <summary>
        ''' DutyCycle 0.5 gives a limit of 1, so the first half of each two-unit cycle is +32767 and
        ''' the rest is -32767. Abs folds negative Time onto positive phase.
        ''' </summary>
        Private Function SquareFunc(ByVal FreqTime As Double) As Int16
            FreqTime = Math.Abs(FreqTime / CounterScale) Mod 2
            Dim Limit As Double = DutyCycle * 2
            If FreqTime < Limit Then Return Short.MaxValue
            Return -Short.MaxValue
        End Function

        ''' <summary>
        ''' Die Eingabe wird als Frequenz angesehen
        ''' </summary>
        Public Overrides Sub Process()
            ' An input of 256 advances Time / CounterScale by 256 / (1.1636 × 44100), about 0.005
            ' per sample. A two-unit Square cycle therefore lasts about 401 samples, roughly 110
            ' Hz.
            Dim IIn As Double = Inputs * CounterScale / FreqScale
            Time += IIn / 44100

            Select Case Type
                Case OscillatorType.Saw
                    Outputs = FMath.Sawthooth(Math.Abs(Time / CounterScale) Mod 2) * Amplitude
                Case OscillatorType.Sine
                    Outputs = FMath.Sin(Math.Abs(Time / CounterScale) Mod 2) * Amplitude
                Case OscillatorType.Square
                    Outputs = SquareFunc(Time) * Amplitude
                Case OscillatorType.Triangle
                    Outputs = FMath.Triangle(Math.Abs(Time / CounterScale) Mod 2) * Amplitude
            End Select
        End Sub

    End Class
End Namespace
