Imports StreamPlayer.Filters.DSP.Subtractive

Namespace Filters.DSP.Effects
    Public Class BassOver
        Inherits DSPFilter

        Dim CenterSignal As New CenterSignal
        Dim PreLP As BiQuad
        Dim PostLP As BiQuad
        Dim _Tone As Single = 0

        Public Sub New()
            ' Both filters get the same settings, 6000 Hz at a 44100 sample rate; Process runs
            ' them in series, so the cut above 6000 Hz is steeper than one filter alone gives.
            PreLP = BiQuad.LowPassFilter(44100, 6000, 0.1)
            PostLP = BiQuad.LowPassFilter(44100, 6000, 0.1)
        End Sub

        Private Function Amplify(ByVal V As Int16) As Int16
            ' Soft clipping acts on a tenth of the sample, and the result is then scaled back up
            ' by 10.
            Return FMath.SoftClipping(V * 0.1!) * 10
        End Function

        Public Overrides Sub Process()
            ' The signal is centered before filtering.
            Dim A As Int16 = CenterSignal.Process(Inputs)


            A = PreLP.Process(A)
            Dim B As Int16 = PostLP.Process(A)
            Outputs = B
        End Sub
    End Class
End Namespace
