' Second-order recursive filter: the shared factories fill the six raw coefficients for a
' low-pass, high-pass or band-pass response, CalcCoeff divides them by A0, and Process applies the
' result to one sample per call using two past inputs and outputs. A BiQuad made with New alone
' has all normalized coefficients zero and outputs zero. The Sub overloads retune an existing
' filter in place, keeping its history.
Namespace Filters.DSP.Subtractive
    Public Class BiQuad
        Inherits StreamPlayer.Filters.DSP.DSPFilter

        Dim XN1, XN2, YN1, YN2 As Short
        Dim A0, A1, A2, B0, B1, B2 As Single
        ''' <summary>
        ''' Process reads only these, so raw coefficients changed without calling CalcCoeff have no
        ''' effect.
        ''' </summary>
        Dim B0A0, B1A0, B2A0, A1A0, A2A0 As Single
        Private Sub CalcCoeff()
            B0A0 = B0 / A0
            B1A0 = B1 / A0 'Recalc these five.
            B2A0 = B2 / A0
            A1A0 = A1 / A0
            A2A0 = A2 / A0
        End Sub
        Public Overrides Sub Process()
            'Ok so we have 5 precomputed multiplications
            Outputs = (B0A0 * Inputs) + (B1A0 * XN1) + (B2A0 * XN2) - (A1A0 * YN1) - (A2A0 * YN2)
            ' Older slots are shifted first; updating XN1 before XN2 would lose the previous XN1.
            XN2 = XN1
            YN2 = YN1
            XN1 = Inputs
            YN1 = Outputs
        End Sub
        Shared Function LowPassFilter(ByVal SampleRate As Single, ByVal CutOffFrequency As Single, ByVal Q As Single) As BiQuad
            Dim BQ As New BiQuad
            LowPassFilter(SampleRate, CutOffFrequency, Q, BQ)
            Return BQ
        End Function
        Shared Sub LowPassFilter(ByVal SampleRate As Single, ByVal CutOffFrequency As Single, ByVal Q As Single, ByVal Filter As BiQuad)
            ' Example: 1000 Hz at 44100 gives W0 about 0.1425 and, with Q 0.707, Alpha about
            ' 0.100; Q must be nonzero.
            Dim W0 As Single = System.Math.PI * 2 * CutOffFrequency / SampleRate
            Dim CosW0 As Double = System.Math.Cos(W0)
            Dim Alpha As Single = System.Math.Sin(W0) / (2 * Q)
            'Low pass filter
            Filter.B0 = (1 - CosW0) / 2
            Filter.B1 = 1 - CosW0
            Filter.B2 = (1 - CosW0) / 2
            Filter.A0 = 1 + Alpha
            Filter.A1 = -2 * CosW0
            Filter.A2 = 1 - Alpha
            Filter.CalcCoeff()
        End Sub
        Shared Function HighPassFilter(ByVal SampleRate As Single, ByVal CutOffFrequency As Single, ByVal Q As Single) As BiQuad
            Dim W0 As Single = System.Math.PI * 2 * CutOffFrequency / SampleRate
            Dim CosW0 As Double = System.Math.Cos(W0)
            Dim Alpha As Single = System.Math.Sin(W0) / (2 * Q)
            ' There is no in-place high-pass overload, so retuning needs a new BiQuad and starts
            ' with empty history. At Nyquist B0 - B1 + B2 and A0 - A1 + A2 both equal 2 +
            ' 2cos(W0), giving unity gain there.
            Dim BQ As New BiQuad
            'HighPass filter
            '(1 + cos(w0))/2
            '-(1 + cos(w0))
            '(1 + cos(w0))/2
            '1 + alpha
            '-2*cos(w0)
            '1 - alpha
            BQ.B0 = (1 + System.Math.Cos(W0)) / 2
            BQ.B1 = -(1 + System.Math.Cos(W0))
            BQ.B2 = (1 + System.Math.Cos(W0)) / 2
            BQ.A0 = 1 + Alpha
            BQ.A1 = -2 * System.Math.Cos(W0)
            BQ.A2 = 1 - Alpha
            BQ.CalcCoeff()
            Return BQ
        End Function
        Shared Function BandPassFilterConstantSkirtGain(ByVal SampleRate As Single, ByVal CenterFrequency As Single, ByVal Q As Single) As BiQuad
            Dim BQ As New BiQuad
            BandPassFilterConstantSkirtGain(SampleRate, CenterFrequency, Q, BQ)
            Return BQ
        End Function
        Shared Sub BandPassFilterConstantSkirtGain(ByVal SampleRate As Single, ByVal CenterFrequency As Single, ByVal Q As Single, ByVal Filter As BiQuad)
            Dim W0 As Single = System.Math.PI * 2 * CenterFrequency / SampleRate
            Dim CosW0 As Double = System.Math.Cos(W0)
            Dim SinW0 As Double = System.Math.Sin(W0)
            Dim Alpha As Single = SinW0 / (2 * Q)
            ' B1 is zero and B2 is -B0, so the B terms cancel both at DC and at Nyquist, leaving
            ' only a band around the center.
            Filter.B0 = SinW0 / 2
            Filter.B1 = 0
            Filter.B2 = -SinW0 / 2
            Filter.A0 = 1 + Alpha
            Filter.A1 = -2 * CosW0
            Filter.A2 = 1 - Alpha
            Filter.CalcCoeff()
        End Sub
    End Class
End Namespace
