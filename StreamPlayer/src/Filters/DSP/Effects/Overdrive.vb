' Distorts each sample with FMath.SoftClipping of the raw input, and also steps its CenterSignal
' stage once per sample.
Imports StreamPlayer.Filters.DSP.Subtractive

Namespace Filters.DSP.Effects
    Public Class Overdrive
        Inherits DSPFilter

        Dim CenterSignal As New CenterSignal
        Dim _Tone As Single = 0

        Public Overrides Sub Process()
            Dim Centered As Int16 = CenterSignal.Process(Inputs)
            Dim Clipped As Int16 = FMath.SoftClipping(Inputs)
            Outputs = Clipped
        End Sub
    End Class
End Namespace
