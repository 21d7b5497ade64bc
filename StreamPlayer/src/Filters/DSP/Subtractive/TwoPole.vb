' Two-pole resonator: SetRadFreq turns a pole radius and frequency into Alpha1 and Alpha2, and
' Process computes Beta times the input minus Alpha1 and Alpha2 times the last two outputs,
' clamped to Short. GetAlpha1And2 gives the same coefficients without an instance.
Namespace Filters.DSP.Subtractive
    Public Class TwoPole
        Inherits StreamPlayer.Filters.DSP.DSPFilter
        Public Alpha1, Alpha2, Beta As Single
        Dim Delay1, Delay2 As Short

        Sub New()
            Beta = 1
        End Sub
        Sub New(ByVal Radius As Single, ByVal Frequency As Single)
            Beta = 1
            SetRadFreq(Radius, Frequency)
        End Sub
        Sub SetRadFreq(ByVal Radius As Single, ByVal Frequency As Single)
            ' SampleTime is fixed, so the angle ignores SamplesPerSecond; Frequency 0 with Radius
            ' 0.9 gives Alpha1 -1.8 and Alpha2 0.81.
            Const SampleTime As Single = 0.000022675737
            Dim Angle As Single = SampleTime * 2 * Math.PI * Frequency
            Alpha1 = -2 * Radius * Math.Cos(Angle)
            Alpha2 = Radius * Radius
        End Sub
        Shared Sub GetAlpha1And2(ByVal Radius As Single, ByVal Frequency As Single, ByRef Alpha1 As Single, ByRef Alpha2 As Single)
            Const SampleTime As Single = 0.000022675737
            Dim Angle As Single = SampleTime * 2 * Math.PI * Frequency
            Alpha1 = -2 * Radius * Math.Cos(Angle)
            Alpha2 = Radius * Radius
        End Sub
        Public Overrides Sub Process()
            Dim Output As Single
            Dim In1 As Single = Inputs * Beta
            Dim Out1, Out2, Sum As Single
            Out1 = Delay1 * -Alpha1
            Sum = Delay2 * -Alpha2
            Out2 = Sum + Out1
            Output = In1 + Out2
            ' A Radius below 1 keeps the feedback decaying; clamping bounds stored outputs to
            ' -32767..32766 regardless.
            Outputs = Filter.Clamp(Output)
            Delay2 = Delay1
            Delay1 = Filter.Clamp(Output)
        End Sub
    End Class
End Namespace
