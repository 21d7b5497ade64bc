' Reverb over an 11050-sample delay line, read at 16 random fractions of its length that Rnd fixes
' at construction. The averaged taps plus the input are low-passed and fed back into the line. The
' output adds to the input five times the tap average minus a slowly tracking center.
Imports StreamPlayer.Filters.DSP.Subtractive

Namespace Filters.DSP.Effects
    Public Class Reverb
        Inherits DSPFilter

        Dim Delay As New DelayLine(11050, 11050)
        Dim LP As New LowPass
        Dim LP2 As New LowPass
        Dim Taps(15) As Single
        Dim AverageSignalCenter As Int16
        Dim SlowSignalCenter As Single

        Public Sub New()
            For i = 0 To Taps.Length - 1
                Taps(i) = Rnd()
            Next
        End Sub

        Public Overrides Sub Process()
            Dim Average As Int32
            For i = 0 To Taps.Length - 1
                ' Each tap is divided by 16 before summing, so Average is the mean of the taps.
                Average += Delay.ReadTapped(Taps(i)) / Taps.Length
            Next
            Dim avToInputs As Int32 = (Average - AverageSignalCenter) * 5
            Dim ave As Int16 = LP.Process(Filter.Clamp(Average + Inputs) * 1.0)
            Delay.Write(ave)
            SlowSignalCenter = Filter.Lerp(SlowSignalCenter, 0.01 + (Math.Abs(AverageSignalCenter / Int16.MaxValue) * 0.5), 0.01)
            AverageSignalCenter = Filter.Clamp(Filter.Lerp(AverageSignalCenter, LP2.Process(Average), SlowSignalCenter))
            Outputs = Filter.Clamp(avToInputs + Inputs)
        End Sub

    End Class
End Namespace
