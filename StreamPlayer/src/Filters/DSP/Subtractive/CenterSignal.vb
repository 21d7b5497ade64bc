' Subtracts a slow running average of the input from each sample.
Namespace Filters.DSP.Subtractive
    Public Class CenterSignal
        Inherits StreamPlayer.Filters.DSP.DSPFilter
        Dim AverageSignalCenter As Short
        Dim SlowSignalCenter As Single
        Sub New()
            Dim Amount As Double = 0.01
            Am = FMath.ToByte(Amount)
            InvAm = FMath.ToByte(1 - Amount)
        End Sub
        Dim Am, InvAm As Byte
        Public Overrides Sub Process()
            ' Each call moves the Short average 1% toward the input, e.g. from 0 toward 1000 gives
            ' 10; gaps of 49 or less round to no change.
            AverageSignalCenter = Filter.Lerp(AverageSignalCenter, Inputs, 0.01)
            Outputs = FMath.Add(Inputs, -AverageSignalCenter)
        End Sub
    End Class
End Namespace
