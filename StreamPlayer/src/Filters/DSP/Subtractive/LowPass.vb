' Moving average with a fractional window: the Samples setter splits the length into whole and
' fractional parts and caches its reciprocal, and Process sums the whole delays plus one partly
' weighted delay before scaling by that reciprocal.
Namespace Filters.DSP.Subtractive
    Public Class LowPass
        Inherits StreamPlayer.Filters.DSP.DSPFilter
        Dim Buffer As New StreamPlayer.Data.CircularBuffer(75000 / 150)
        Public Sub New()
            Samples = 15

        End Sub
        Dim IntSamples As Integer
        Dim FracSamples As Single
        Dim InvSampleSum As Single
        Dim SampleSum As Single
        Public Property Samples() As Single
            Get
                Return SampleSum
            End Get
            Set(ByVal Value As Single)
                SampleSum = Value
                InvSampleSum = 1 / SampleSum
                ' Example: 15.5 gives IntSamples 15, FracSamples 0.5 and InvSampleSum about
                ' 0.0645, so delay 16 counts half.
                IntSamples = Math.Floor(Value)
                FracSamples = SampleSum - IntSamples
            End Set
        End Property
        Public Overrides Sub Process()
            Dim Sum As Integer
            Dim Input As Short = Inputs

            Buffer.Write(Input)
            Buffer.Read()
            For C As Integer = 1 To IntSamples
                Sum += Buffer.ReadDelay(C)
            Next
            If FracSamples > 0 Then
                ' The Single product is rounded when added into the Integer Sum.
                Sum += Buffer.ReadDelay(IntSamples + 1) * FracSamples
            End If
            ' Sum is an Integer, so the scaled average is rounded back to a whole number.
            Sum *= InvSampleSum
            Outputs = Sum

        End Sub
    End Class
End Namespace
