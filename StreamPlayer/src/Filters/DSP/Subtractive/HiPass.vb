' Adds to each input the negation of the buffer value at delay 2.
Namespace Filters.DSP.Subtractive
    Public Class HiPass
        Inherits StreamPlayer.Filters.DSP.DSPFilter
        Dim Buffer As New StreamPlayer.Data.CircularBuffer(3)
        Public Overrides Sub Process()
            Dim Delayed As Short
            Dim Input As Short = Inputs

            Buffer.Write(Input)
            Buffer.Read()

            Delayed += Buffer.ReadDelay(2)
            ' Capping at -Short.MaxValue first lets -32768 negate to 32767 instead of overflowing.
            Delayed = -Math.Max(Delayed, -Short.MaxValue)

            Outputs = FMath.Add(Input, Delayed)
        End Sub
    End Class
End Namespace
