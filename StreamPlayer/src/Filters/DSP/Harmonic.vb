' Additive synthesis: each HarmonicDef owns its own Beep, tuned to the base frequency times its
' Freq multiple. Process sums their samples, weighted by Amplitude and by EnvelopeVolume raised to
' that multiple, then divides by the total Amplitude. SetFrequency retunes every Beep, and
' AddHarmonic reuses the last frequency and rate.
Namespace Filters.DSP
    Public Class HarmonicDef
        Public Freq As Single
        Public Amplitude As Single
        Public Beep As Beep
        Public Sub New(ByVal Freq As Single, ByVal Amplitude As Single)
            Me.Freq = Freq
            Me.Amplitude = Amplitude
            Me.Beep = New Beep
        End Sub
    End Class

    Public Class Harmonics
        Inherits DSPFilter
        Public HarmonicDefs As New List(Of HarmonicDef)
        Private Freq As Single
        Private Samples As Int32
        Public Sub New()
            HarmonicDefs.Add(New HarmonicDef(1, 1))
            SetFrequency(440, 44100)
        End Sub

        Public Sub AddHarmonic(ByVal Freq As Single, ByVal Amplitude As Single)
            HarmonicDefs.Add(New HarmonicDef(Freq, Amplitude))
            SetFrequency(Me.Freq, Samples)
        End Sub

        Public Sub SetFrequency(ByVal Freq As Single, ByVal Samples As Int32)
            Me.Freq = Freq
            Me.Samples = Samples
            For Each def In HarmonicDefs
                def.Beep.SetFrequency(Freq * def.Freq, Samples)
            Next
        End Sub

        Public EnvelopeVolume As Single
        Public Overrides Sub Process()

            Dim v As Int32
            Dim Volume As Single
            For Each def In HarmonicDefs
                ' With EnvelopeVolume 0.5, the third harmonic is weighted 0.125 against 0.5 for
                ' the fundamental, so upper harmonics fade faster. At the default of 0, every
                ' weight is 0.
                v += (def.Beep.Process(0) * def.Amplitude) * (EnvelopeVolume ^ def.Freq)
                Volume += def.Amplitude
            Next
            v /= Volume
            Outputs = Filter.Clamp(v)
        End Sub
    End Class
End Namespace
