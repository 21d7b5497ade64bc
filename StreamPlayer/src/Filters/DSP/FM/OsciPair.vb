' Builds one FM synthesizer voice from three Oscillators chained by frequency: Modulator1's output
' bends Modulator2's frequency, Modulator2's output bends the carrier Oscilator, and one shared
' Envelope scales each stage. A triangle-table Beep running at Freq/16 wobbles the carrier's duty
' cycle, and UseLP adds a TwoPole low-pass. Freq is the note, FreqMul and the two Rel fields set
' each stage's multiple, and the Type fields are copied into the oscillators on every Process
' call. The Shared properties each return a freshly built, preconfigured voice.
Imports StreamPlayer.Filters.DSP.Subtractive

Namespace Filters.DSP.FM
    Public Class OsciPair
        Inherits DSPFilter
        Implements ICloneable

        Public Modulator1 As New Oscillator
        Public Modulator2 As New Oscillator
        Public Oscilator As New Oscillator
        Public Freq As Single = 440
        Public ModFreqRel As Single = 1
        Public SubModFreqRel As Single = 5
        Private Const FreqScale As Double = 1.1636008522727272
        ''' <summary>
        ''' These are copied into the oscillators' Type on every Process call, so setting an
        ''' Oscillator's Type directly does not stick.
        ''' </summary>
        Public SubModType, ModType, CarryType As FM.OscillatorType
        Public FreqMul As Single = 1
        Public LFO As New Beep
        ''' <summary>
        ''' Its arguments are in the envelope's time units. At Velocity 2 each Envelope.Process call
        ''' adds about 0.045, so an attack of 500 takes about 11,025 calls.
        ''' </summary>
        Public Enveolpe As New Envelope(1, 500, 0.3, 500)
        Public LP As New TwoPole(0.9, 10)
        Public UseLP As Boolean = False
        ''' <summary>
        ''' Exponent applied to Modulator1's normalized output. A value of 7 turns 0.5 into 0.0078,
        ''' which is about 256 after rescaling.
        ''' </summary>
        Public ModPow As Single = 1
        ''' <summary>
        ''' DoProccesing flips on each call. With StepProc False, the guard in Process is always
        ''' true.
        ''' </summary>
        Private DoProccesing As Boolean
        Private StepProc As Boolean = False
        Private LastOutput As Int16
        ''' <summary>
        ''' The LP filter is not copied, and of the LFO only its table is copied. Process sets LP's
        ''' Beta and frequency each sample when UseLP is on.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            Dim NewOsciPair As New OsciPair
            NewOsciPair.Modulator1 = Modulator1.Clone
            NewOsciPair.Modulator2 = Modulator2.Clone
            NewOsciPair.Oscilator = Oscilator.Clone
            NewOsciPair.Freq = Freq
            NewOsciPair.ModFreqRel = ModFreqRel
            NewOsciPair.SubModFreqRel = SubModFreqRel
            NewOsciPair.SubModType = SubModType
            NewOsciPair.ModType = ModType
            NewOsciPair.CarryType = CarryType
            NewOsciPair.FreqMul = FreqMul
            NewOsciPair.LFO.Table = LFO.Table
            ' Envelope.Clone copies the ADSR times and MaxSustainTime but not Velocity or key
            ' state, so the copy starts released at the default Velocity.
            NewOsciPair.Enveolpe = Enveolpe.Clone
            NewOsciPair.UseLP = UseLP
            NewOsciPair.ModPow = ModPow
            Return NewOsciPair
        End Function

        Public Sub New()
            LFO.Table = Beep.TriangleTable
        End Sub

        ''' <summary>
        ''' Each preset getter builds a new OsciPair on every read, so voices taken from it share no
        ''' state. Presets declared without a type return Object.
        ''' </summary>
        Public Shared ReadOnly Property Piano() As OsciPair
            Get
                Dim OsciPair = New OsciPair
                OsciPair.Enveolpe = New Envelope(1, 1500, 0.7, 500)
                ' MaxSustainTime is 24000 units: the sustain level fades linearly to zero over
                ' that much time after attack and decay.
                OsciPair.Enveolpe.MaxSustainTime = 1000 * 24
                OsciPair.ModFreqRel = 1
                OsciPair.SubModFreqRel = 5
                OsciPair.Modulator2.Amplitude = 0.13
                OsciPair.FreqMul = 0.5
                Piano = OsciPair
            End Get
        End Property

        ''' <summary>
        ''' A Modulator1 amplitude of 0 leaves Out1 at 0, so Modulator2 runs at plain ModFreqRel.
        ''' </summary>
        Public Shared ReadOnly Property Pad() As OsciPair
            Get
                Dim OsciPair = New OsciPair
                OsciPair.Enveolpe = New Envelope(500, 500, 0.9, 1500)
                OsciPair.ModFreqRel = 2
                OsciPair.SubModFreqRel = 10
                OsciPair.Modulator1.Amplitude = 0
                OsciPair.Modulator2.Amplitude = 0.05
                OsciPair.FreqMul = 0.5
                OsciPair.ModType = OscillatorType.Square
                Pad = OsciPair
            End Get
        End Property

        Public Shared ReadOnly Property Marimba()
            Get
                Dim OsciPair = New OsciPair
                OsciPair.Enveolpe = New Envelope(1, 500, 0.5, 500)
                OsciPair.ModFreqRel = 5
                OsciPair.SubModFreqRel = 15
                OsciPair.Modulator2.Amplitude = 0.2
                OsciPair.CarryType = OscillatorType.Sine
                Marimba = OsciPair
            End Get
        End Property

        Public Shared ReadOnly Property SynthString()
            Get
                Dim OsciPair = New OsciPair
                OsciPair.Enveolpe = New Envelope(1500, 500, 0.9, 1500)
                OsciPair.ModFreqRel = 5.01
                OsciPair.SubModFreqRel = 25
                OsciPair.Modulator2.Amplitude = 0.13
                OsciPair.FreqMul = 0.25
                OsciPair.CarryType = OscillatorType.Square
                OsciPair.UseLP = True
                SynthString = OsciPair
            End Get
        End Property

        Public Shared ReadOnly Property SynthBass()
            Get
                Dim OsciPair = New OsciPair
                OsciPair.Enveolpe = New Envelope(50, 150, 0.9, 100)
                OsciPair.ModFreqRel = 1
                OsciPair.SubModFreqRel = 3
                OsciPair.Modulator2.Amplitude = 0.02
                OsciPair.FreqMul = 0.25
                OsciPair.ModPow = 7
                OsciPair.CarryType = OscillatorType.Sine
                SynthBass = OsciPair
            End Get
        End Property


        Public Shared ReadOnly Property SynthBassSmooth()
            Get
                Dim OsciPair = New OsciPair
                OsciPair.Enveolpe = New Envelope(10, 500, 0.5, 10)
                OsciPair.ModFreqRel = 1
                OsciPair.SubModFreqRel = 5
                OsciPair.Modulator2.Amplitude = 0.00
                OsciPair.FreqMul = 0.5
                OsciPair.CarryType = OscillatorType.Square
                SynthBassSmooth = OsciPair
            End Get
        End Property
        Public Shared ReadOnly Property SynthBassHard()
            Get
                Dim OsciPair As New OsciPair
                OsciPair.Enveolpe = New Envelope(10, 5000, 0.0, 500)
                OsciPair.ModFreqRel = 1
                OsciPair.SubModFreqRel = 5
                OsciPair.Modulator2.Amplitude = 0.13
                OsciPair.FreqMul = 0.5
                OsciPair.CarryType = OscillatorType.Square
                SynthBassHard = OsciPair
            End Get
        End Property
        Public Shared ReadOnly Property Bell()
            Get
                Dim OsciPair = New OsciPair
                OsciPair.Enveolpe = New Envelope(10, 500, 0.9, 1000)
                OsciPair.ModFreqRel = 5
                OsciPair.SubModFreqRel = 8
                OsciPair.Modulator2.Amplitude = 0.1
                OsciPair.ModType = OscillatorType.Sine
                OsciPair.CarryType = OscillatorType.Triangle
                Bell = OsciPair
            End Get
        End Property

        Public Shared ReadOnly Property TriangleLead()
            Get
                Dim OsciPair = New OsciPair
                OsciPair.Enveolpe = New Envelope(10, 500, 0.9, 1000)
                OsciPair.FreqMul = 0.5
                OsciPair.ModFreqRel = 1
                OsciPair.SubModFreqRel = 5
                OsciPair.Modulator2.Amplitude = 0.2
                OsciPair.ModType = OscillatorType.Sine
                OsciPair.CarryType = OscillatorType.Triangle
                TriangleLead = OsciPair
            End Get
        End Property

        ''' <summary>
        ''' A Modulator2 amplitude of 0 skips the whole modulator block, leaving an unmodulated
        ''' square carrier.
        ''' </summary>
        Public Shared ReadOnly Property SquareLead()
            Get
                Dim OsciPair = New OsciPair
                OsciPair.Enveolpe = New Envelope(1, 1, 1, 80)
                OsciPair.Modulator1.Amplitude = 0
                OsciPair.Modulator2.Amplitude = 0
                OsciPair.CarryType = OscillatorType.Square
                SquareLead = OsciPair
            End Get
        End Property

        Public Shared ReadOnly Property Clarinet()
            Get
                Dim OsciPair = New OsciPair
                OsciPair.Enveolpe = New Envelope(1, 100, 0.9, 100)
                OsciPair.ModFreqRel = 2
                OsciPair.SubModFreqRel = 5
                OsciPair.Modulator1.Amplitude = 0
                OsciPair.Modulator2.Amplitude = 0.23
                OsciPair.ModType = OscillatorType.Sine
                OsciPair.CarryType = OscillatorType.Sine
                Clarinet = OsciPair
            End Get
        End Property

        Public Overrides Sub Process()
            If DoProccesing Or (Not StepProc) Then


                ' NewFreq × FreqScale, times each stage's multiple, is passed as the Int16 input,
                ' so it must fit in Int16. For example, Freq 440 with FreqMul 0.5 gives about 256
                ' for the carrier and 1280 for Modulator1 at SubModFreqRel 5.
                Dim NewFreq As Single = Freq * FreqMul
                'LFO
                LFO.SetFrequency(Freq / 16, 44100)
                ' With the LFO's amplitude at 0.5, its output stays near ±16383, so this duty
                ' cycle swings between about 0.425 and 0.475. It affects only a Square carrier.
                Oscilator.DutyCycle = (LFO.Process(0) / Short.MinValue * 0.5 + 0.5) * 0.1 + 0.4

                Modulator1.Type = SubModType
                Modulator2.Type = ModType
                Oscilator.Type = CarryType

                Dim Out1 As Int16 = 0
                Dim Out2 As Int16 = 0

                ' Modulator2's amplitude gates both modulators. Modulator1 also needs its own
                ' amplitude above zero.
                If Modulator2.Amplitude > 0 Then
                    If Modulator1.Amplitude > 0 Then
                        ' Each Enveolpe.Process call advances the same envelope's clock, so with
                        ' both modulators active the clock moves three steps per sample.
                        Out1 = Enveolpe.Process(Modulator1.Process(NewFreq * FreqScale * SubModFreqRel))
                    End If
                    ' Normalizes Out1 to about -1..1, applies ModPow and rescales. With Modulator1
                    ' off, Out1 stays 0.
                    Out1 = (((Out1 / 32768.0!) ^ ModPow) * Int16.MaxValue)

                    Out2 = Enveolpe.Process(Modulator2.Process(NewFreq * FreqScale * ModFreqRel + Out1 * 0.8))
                End If

                If UseLP Then
                    LP.Beta = 0.05
                    LP.SetRadFreq(0.8, 100)
                    Outputs = LP.Process(Enveolpe.Process(Oscilator.Process(NewFreq * FreqScale + Out2 * 0.8)))
                Else
                    Outputs = Enveolpe.Process(Oscilator.Process(NewFreq * FreqScale + Out2 * 0.8))
                End If

            End If

            DoProccesing = Not DoProccesing
            ' This scaling applies on every call; for example, 16000 becomes 2000.
            Outputs *= 0.125
        End Sub
    End Class

End Namespace
