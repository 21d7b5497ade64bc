' Moving average: each input goes into a 5000-slot circular buffer and Outputs is the mean of the
' values at delays 1 through Samples, 15 by default.
Namespace Filters.DSP.Subtractive
    Public Class IntegerLowPass
        Inherits StreamPlayer.Filters.DSP.DSPFilter
        Dim Buffer As New StreamPlayer.Data.CircularBuffer(5000)
        Public Sub New()
            Samples = 15
        End Sub
        Dim _Samples As Integer
        Public Property Samples() As Integer
            Get
                Return _Samples
            End Get
            Set(ByVal Value As Integer)
                _Samples = Value
            End Set
        End Property
        Public Overrides Sub Process()
            Dim Sum As Integer
            Dim Input As Short = Inputs

            Buffer.Write(Input)
            Buffer.Read()
            For C As Integer = 1 To _Samples
                Sum += Buffer.ReadDelay(C)
            Next
            ' Integer division truncates, e.g. a sum of 31 over 15 gives 2; Samples must be at
            ' least 1.
            Outputs = Sum \ _Samples
        End Sub
    End Class
End Namespace
