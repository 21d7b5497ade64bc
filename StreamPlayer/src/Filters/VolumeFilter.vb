Namespace Filters
    ''' <summary>
    ''' Processes the requested number of stereo samples one at a time, passing each channel through
    ''' its own CenterSignal and then scaling it by Vol before it is written back.
    ''' </summary>
    Public Class VolumeFilter
        Inherits Filter
        Public Vol As Single = 10
        ''' <summary>
        ''' Each channel keeps its own centring state, and centring runs before the volume is
        ''' applied.
        ''' </summary>
        Public LeftCS As New DSP.Subtractive.CenterSignal
        Public RightCS As New DSP.Subtractive.CenterSignal


        Protected Overrides Sub InternFilter(ByVal Buffer As Data.StereoBuffer, ByVal Samples As Integer)
            Dim L As Short
            Dim R As Short
            Buffer.Filter(Samples)
            For I As Integer = 0 To Samples - 1
                ' Reads the stereo pair at the buffer's WritePointer; the processed pair goes back
                ' through Write at the end of the same pass.
                Buffer.ReadAtAbsoluteIndex(Buffer.WritePointer, L, R)


                L = LeftCS.Process(L)
                R = RightCS.Process(R)


                L = FilterMath.Multiply(L, Vol)
                R = FilterMath.Multiply(R, Vol)

                Buffer.Write(L, R)
            Next
        End Sub
    End Class
End Namespace
