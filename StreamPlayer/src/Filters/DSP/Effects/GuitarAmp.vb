' Amp simulation: the input is centered first. When UseLP is set, the signal is boosted tenfold,
' band-passed around 2 kHz and soft-clipped by Overdrive. It is then split into a 10 kHz low-pass
' and a 500 Hz band-pass, whose halves are summed and scaled by 0.6.
Imports StreamPlayer.Filters.DSP.Subtractive

Namespace Filters.DSP.Effects
    Public Class GuitarAmp
        Inherits DSPFilter

        Dim Distor As New Overdrive
        Dim PreLP As BiQuad
        Dim PostBP As BiQuad
        Dim PostLP As BiQuad
        Public UseDistor As Boolean = True
        Public UseLP As Boolean = True
        Public Scale As Single = 0.5
        Public center As New CenterSignal
        Public Volume As Single = 1

        Public Sub New()
            PreLP = BiQuad.BandPassFilterConstantSkirtGain(44100, 2000, 0.5)
            PostBP = BiQuad.BandPassFilterConstantSkirtGain(44100, 500, 0.5)
            PostLP = BiQuad.LowPassFilter(44100, 10000, 0.1)
        End Sub

        Public Overrides Sub Process()
            Outputs = center.Process(Inputs)
            If UseLP Then
                Dim Boosted As Int16 = Filter.Clamp(CInt(Outputs * 10.0!))
                Dim Distorted As Int16 = Distor.Process(PreLP.Process(Boosted))
                ' Each branch is halved by the shift before the two are summed.
                Outputs = PostLP.Process(Distorted) >> 1
                Outputs += PostBP.Process(Distorted) >> 1
                Outputs *= 0.6!
            End If
        End Sub
    End Class
End Namespace
