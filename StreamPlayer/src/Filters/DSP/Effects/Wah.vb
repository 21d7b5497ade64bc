' Auto-wah: a 1 Hz Beep sweeps the center of a band-pass with a Q argument of 5, whose output is
' tripled, clamped and soft-clipped. Freq1 and Freq2 are reset to 200 and 1000 on every call.
Imports StreamPlayer.Filters.DSP.Subtractive
Imports StreamPlayer.Data

Namespace Filters.DSP.Effects
    Public Class Wah
        Inherits DSPFilter

        Dim BandPass As New BiQuad
        Dim Beep As New Beep
        Dim Freq1 = 450
        Dim Freq2 = 22000
        Dim Overdrive As New Overdrive
        Dim PreOverdrive As New Overdrive
        Dim LP As New OneZero(0.05, 0.95)

        Public Sub New()
            Beep.SetFrequency(1, 44100)
        End Sub

        Public Overrides Sub Process()
            Dim CrevalInput As Int16 = Beep.Process(0)
            Freq1 = 200
            Freq2 = 1000
            ' Beep's default amplitude of 0.5 keeps its output near ±16383, so the fraction stays
            ' between about 0.25 and 0.75. An output of 0 gives 0.5.
            Dim Freq As Single = Filter.Lerp(Freq1, Freq2, (CrevalInput / Short.MaxValue * 0.5 + 0.5))
            BiQuad.BandPassFilterConstantSkirtGain(44100, Freq, 5, BandPass)
            Outputs = Overdrive.Process(Filter.Clamp(BandPass.Process(Inputs) * 3)) * 0.4!

        End Sub
    End Class
End Namespace
