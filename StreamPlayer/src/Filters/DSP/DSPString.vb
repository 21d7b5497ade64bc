' Feedback delay loop: each Process reads the delay's output, filters and damps it, adds Inputs
' and writes the sum back, so the delay length sets the pitch. Filter has no default and must be
' assigned before Process.
Namespace Filters.DSP
    Public Class DSPString
        Inherits DSPFilter
        Public DelayLine As New DelayLine(44100 / 20, 100)
        Public Filter As Subtractive.BiQuad
        Public BendFactor As Single = 0
        Sub SetFrequency(ByVal Freq As Single, ByVal SamplesPerSecond As Integer)
            ' E.g. 441 Hz at 44100 samples per second gives a length of 100; GetFrequency divides
            ' back.
            DelayLine.Length = SamplesPerSecond / Freq
        End Sub
        Function GetFrequency(ByVal SamplesPerSecond As Integer) As Single
            Return SamplesPerSecond / DelayLine.Length
        End Function
        Public LinearDamping As Single = 0.999
        Public Overrides Sub Process()
            Dim Ret As Short = DelayLine.Read
            Dim XN As Short = FMath.Add(Inputs, Filter.Process(Ret) * LinearDamping)
            DelayLine.Write(XN)
            Outputs = XN
        End Sub
    End Class
End Namespace
