' Produces one synthesized sample per Process call and ignores Inputs: six oscillators, set to
' sine on every call, all run at Freq after a bend driven by a seventh oscillator, are mixed with
' fixed weights and passed through an envelope. NoteOn and NoteOff only forward to that envelope,
' so they start and release the sound.
Namespace Filters.DSP
    Public Class DSPOrgan
        Inherits StreamPlayer.Filters.DSP.DSPFilter
        Dim B1 As New BasicOscillator(1 / 4.0)
        Dim B2 As New BasicOscillator(1 / 4.0 * Music.MusicHelper.Fifth)
        Dim A1 As New BasicOscillator(1)
        Dim A2 As New BasicOscillator(1 / 4.0 * Music.MusicHelper.Fifth * 2)

        Dim A3 As New BasicOscillator(2)
        Dim A4 As New BasicOscillator(2 / 4.0 * Music.MusicHelper.Fifth * 2)
        Dim Env As New Envelope(10, 100, 0.7, 10)
        Sub NoteOn()
            Env.NoteOn()
        End Sub
        Sub NoteOff()
            Env.NoteOff()
        End Sub
        Public Freq As Single = 440
        Dim Tr As New BasicOscillator(1)
        Public Overrides Sub Process()
            ' Tr's output over Short.MaxValue, times 0.05, is the bend amount; Math.Round then
            ' makes the bent frequency whole, e.g. 440.6 becomes 441.
            Dim BentFreq As Single = Math.Round(StreamPlayer.Music.MusicHelper.CalcBendFreq(Freq, Tr.Process(4) / Short.MaxValue * 0.05F))
            A1.Type = DSP.FM.OscillatorType.Sine
            A2.Type = DSP.FM.OscillatorType.Sine
            A3.Type = DSP.FM.OscillatorType.Sine
            A4.Type = DSP.FM.OscillatorType.Sine

            B1.Type = DSP.FM.OscillatorType.Sine
            B2.Type = DSP.FM.OscillatorType.Sine
            Outputs = 0
            Outputs += A1.Process(BentFreq) * 0.5F * 0.25F
            Outputs += A3.Process(BentFreq) * 0.5F * 0.25F
            Outputs += A2.Process(BentFreq) * 0.1F * 0.25F
            Outputs += A4.Process(BentFreq) * 0.1F * 0.25F

            Outputs += B1.Process(BentFreq) * 0.1F * 0.25F
            Outputs += B2.Process(BentFreq) * 0.1F * 0.25F
            Outputs = Env.Process(Outputs) * 0.3F
        End Sub
    End Class
End Namespace
