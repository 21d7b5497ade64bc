Imports StreamPlayer.Filters.DSP.Subtractive
Namespace Filters.DSP.Effects
    Public Class NewSmileEQ
        Inherits DSPFilter
        Dim Bass, Trebble As BiQuad

        Public Sub New()
            Trebble = BiQuad.HighPassFilter(44100, 6000, 0.2)
            Bass = BiQuad.LowPassFilter(44100, 1000, 0.1)
        End Sub

        Public Sub Normalize()

        End Sub

        Public Overrides Sub Process()
            Dim t As Int16 = Trebble.Process(Inputs)
            ' Lows at 0.9, highs at full level and 0.2 dry lift both ends against the mids.
            Dim b As Double = Bass.Process(Inputs) * 0.9
            Dim m As Single = Inputs * 0.2!
            Outputs = FMath.Add(FMath.Add(b, t), m)
        End Sub

    End Class
End Namespace
