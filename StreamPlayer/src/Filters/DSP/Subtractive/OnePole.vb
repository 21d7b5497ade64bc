' One-pole recursive filter with byte-scaled factors: Process outputs Beta times the input minus
' Alpha times the previous output, then keeps that output in UnitDelay for the next call.
Namespace Filters.DSP.Subtractive
    Public Class OnePole
        Inherits StreamPlayer.Filters.DSP.DSPFilter

        Dim bAlpha As Byte
        Dim bBeta As Byte

        Dim UnitDelay As Short
        Dim AlphaNeg As Boolean

        Public Sub New(ByVal Alpha As Single, ByVal Beta As Single)
            ' The byte factor holds only a magnitude, so a negative Alpha is stored negated with
            ' AlphaNeg set; SetAlphaBeta repeats this.
            If Alpha < 0 Then
                bAlpha = FMath.ToByte(-Alpha)
                AlphaNeg = True
            Else
                bAlpha = FMath.ToByte(Alpha)
                AlphaNeg = False
            End If
            bBeta = FMath.ToByte(Beta)
        End Sub

        Public Sub SetAlphaBeta(ByVal Alpha As Single, ByVal Beta As Single)
            If Alpha < 0 Then
                bAlpha = FMath.ToByte(-Alpha)
                AlphaNeg = True
            Else
                bAlpha = FMath.ToByte(Alpha)
                AlphaNeg = False
            End If
            bBeta = FMath.ToByte(Beta)
        End Sub

        Public Overrides Sub Process()
            Dim X1 As Short = FMath.Multiply(Inputs, bBeta)
            Dim X2 As Short
            ' E.g. Alpha -0.9 adds 0.9 of the last output, smoothing; a positive Alpha subtracts
            ' it.
            If AlphaNeg Then
                X2 = FMath.Multiply(UnitDelay, bAlpha)
            Else
                X2 = FMath.Multiply(-Math.Max(UnitDelay, -Short.MaxValue), bAlpha)
            End If
            Outputs = FMath.Add(X1, X2)
            UnitDelay = Outputs
        End Sub
    End Class
End Namespace
