' Runs a per-sample DSPFilter over a StereoBuffer: for each of Samples steps it reads the left
' sample at the write pointer, processes it once, and writes the result to both channels, so the
' output is mono.
Namespace Filters.Imps
    Public Class MonoDSPImplementer
        Inherits StreamPlayer.Filters.Filter
        Dim DSP As StreamPlayer.Filters.DSP.DSPFilter
        Sub New(ByVal Filter As StreamPlayer.Filters.DSP.DSPFilter)
            DSP = Filter
        End Sub

        Protected Overrides Sub InternFilter(ByVal Buffer As StreamPlayer.Data.StereoBuffer, ByVal Samples As Integer)
            Dim Left, Right As Short
            Buffer.Filter(Samples)
            For C As Integer = 0 To Samples - 1
                Buffer.ReadAtAbsoluteIndex(Buffer.WritePointer, Left, Right)
                DSP.Inputs = Left
                DSP.Process()
                Buffer.Write(DSP.Outputs, DSP.Outputs)
            Next
        End Sub
    End Class
End Namespace
