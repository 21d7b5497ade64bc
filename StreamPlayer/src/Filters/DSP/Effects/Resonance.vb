' Feedback comb filter: each output is A times the input plus B times a low-passed copy of the
' output from D samples earlier, and that output is written back into the delay line. A and B are
' held as bytes through FMath.ToByte, so their getters return the byte-converted value.
Imports StreamPlayer.Filters.DSP.Subtractive

Namespace Filters.DSP.Effects
    Public Class Resonance
        Inherits DSPFilter
        Dim Delay As New DelayLine(2000, 500)

        Public Sub New()
            A = 0.5
            B = 0.65
        End Sub

        Public Sub New(ByVal TimeInMs As Single, ByVal SamplesPerSecond As Int32)
            Me.New()
            SetDelayTime(TimeInMs, SamplesPerSecond)
        End Sub

        Private LP As New OneZero(0.05, 0.95)
        Private bA, bB As Byte
        Public Property A() As Single
            Get
                Return FMath.ToSingle(bA)
            End Get
            Set(ByVal value As Single)
                bA = FMath.ToByte(value)
            End Set
        End Property
        Public Property B() As Single
            Get
                Return FMath.ToSingle(bB)
            End Get
            Set(ByVal value As Single)
                bB = FMath.ToByte(value)
            End Set
        End Property
        Public Property D() As Int32
            Get
                Return Me.Delay.Length
            End Get
            Set(ByVal value As Int32)
                Me.Delay.Length = value
            End Set
        End Property

        ''' <summary>
        ''' 10 ms at 44100 gives 441 samples. The line holds 2000 samples, about 45 ms at that rate.
        ''' </summary>
        Public Sub SetDelayTime(ByVal Time As Single, ByVal SamplesPerSecond As Int32)
            Delay.Length = (Time / 1000.0!) * SamplesPerSecond
        End Sub

        Public Overrides Sub Process()
            ' The read comes before the write, so the delayed term is the output from D samples
            ' earlier.
            Outputs = FMath.Add(FMath.Multiply(Inputs, bA), FMath.Multiply(LP.Process(Delay.Read), bB))
            Delay.Write(Outputs)
        End Sub

    End Class

End Namespace
