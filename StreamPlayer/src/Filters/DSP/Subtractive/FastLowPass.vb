' Blends each input with the previous one using the weights Alpha and 1 - Alpha, stored as bytes
' for FMath.Multiply. Samples = 1.5 gives Alpha 0.333 and a weight of 0.667 on the prior input,
' and the getter recovers 1.5 from Alpha.
Namespace Filters.DSP.Subtractive
Public Class FastLowPass
    Inherits DSPFilter
    Private Alpha, InvAlpha As Single
    Private _samples As Integer

    Private bAlpha, biAlpha As Byte
    Private LastInput As Short

    Public Property Samples() As Single
        Get
            Return -1 / (Alpha - 1)
        End Get
        Set(ByVal Value As Single)
            If Value >= 2 Then
                Stop
            End If
            Alpha = (Value - 1) / (Value)
            InvAlpha = 1 - Alpha
            Me._samples = CInt(Value)

            bAlpha = FMath.ToByte(Alpha)
            biAlpha = FMath.ToByte(InvAlpha)
        End Set
    End Property

    Overrides Sub Process()
        Outputs = FMath.Multiply(Inputs, bAlpha) + FMath.Multiply(LastInput, biAlpha)

        LastInput = Inputs
    End Sub

End Class
End Namespace
