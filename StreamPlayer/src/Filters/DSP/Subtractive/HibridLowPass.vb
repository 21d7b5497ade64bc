' Picks a low-pass stage by width: a value below 2 samples goes to FastLowPass as a fraction, and
' any other value goes to IntegerLowPass as CInt of it. Process forwards through whichever stage
' was picked last.
Namespace Filters.DSP.Subtractive
Public Class HibridLowPass
    Inherits DSPFilter
    Private FracPass As New FastLowPass
    Private IntPass As New IntegerLowPass

    Private UsingPass As DSPFilter

    Private _Samples As Single

    Public Property Samples() As Single
        Get
            Return _Samples
        End Get
        Set(ByVal Value As Single)
            _Samples = Value
            If Value < 2.0 Then
                UsingPass = FracPass
                FracPass.Samples = Value
            Else
                UsingPass = IntPass
                IntPass.Samples = CInt(Value)
            End If
        End Set
    End Property

    Sub New()
        ' The default of 15 selects IntegerLowPass.
        Samples = 15
    End Sub

    Overrides Sub Process()
        Outputs = UsingPass.Process(Inputs)

    End Sub
End Class
End Namespace
