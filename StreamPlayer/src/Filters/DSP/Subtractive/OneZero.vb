' Process outputs Beta0 times the input plus Beta1 times the previous output, both as byte
' factors, and keeps that output in UnitDelay.
Namespace Filters.DSP.Subtractive
    Public Class OneZero
        Inherits StreamPlayer.Filters.DSP.DSPFilter

        Dim bBeta0 As Byte
        Dim bBeta1 As Byte

        Dim UnitDelay As Short

        Public Sub New(ByVal Beta0 As Single, ByVal Beta1 As Single)
            bBeta0 = FMath.ToByte(Beta0)
            bBeta1 = FMath.ToByte(Beta1)
        End Sub

        ''' <summary>
        ''' The weights sum to one, e.g. 0.2 takes 0.2 of the input and 0.8 of the previous output.
        ''' </summary>
        Public Sub SetLowpass(ByVal AlphaBeta As Single)
            bBeta0 = FMath.ToByte(AlphaBeta)
            bBeta1 = FMath.ToByte(1 - AlphaBeta)
        End Sub

        Public Overrides Sub Process()
            Dim X0 As Short
            Dim X1 As Short = FMath.Multiply(UnitDelay, bBeta1)
            X0 = FMath.Multiply(Inputs, bBeta0)
            Outputs = FMath.Add(X0, X1)
            UnitDelay = Outputs
        End Sub
    End Class
End Namespace
