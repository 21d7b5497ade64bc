Namespace Filters.DSP
    ''' <summary>
    ''' A full-scale wave of the chosen Type; the input is the frequency in Hz, which is multiplied
    ''' by FreqMul.
    ''' </summary>
    Public Class BasicOscillator
        Inherits DSPFilter
        Public FreqMul As Single = 1
        Public Type As FM.OscillatorType
        Private Wave As New FM.Oscillator With {.Amplitude = 1}

        Public Sub New()
        End Sub

        Public Sub New(ByVal FreqMul As Single)
            Me.FreqMul = FreqMul
        End Sub

        Public Overrides Sub Process()
            Wave.Type = Type
            Outputs = Wave.Process(CShort(Inputs * FreqMul * FM.Oscillator.FreqScale))
        End Sub
    End Class
End Namespace
