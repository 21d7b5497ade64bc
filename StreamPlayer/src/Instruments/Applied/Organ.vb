' Organ notes are played by OrganMonoPlayer, which sums two DSPOrgan tones, the second tuned 2
' percent above the first. The sum is recorded for rendering and then added equally to both
' channels. Note on and note off are passed to both tones together.
Imports StreamPlayer.Filters.DSP.Effects
Imports StreamPlayer.Filters.DSP
Imports StreamPlayer.Data
Imports StreamPlayer.Filters.DSP.FM
Imports StreamPlayer.Filters.DSP.Subtractive
Imports StreamPlayer.Music
Namespace Instruments.Applied
    Public Class Organ
        Inherits Instrument

        Private Tr As New BasicOscillator(4)
        Public Sub New(ByVal PitchOffset As Integer, ByVal Volume As Single)
            MyBase.new(PitchOffset, Volume)

        End Sub

        Protected Overrides Sub BodyFilter(ByVal Buffer As StereoBuffer, ByVal Samples As Integer)

        End Sub

        Protected Overrides Function InternGetNote(ByVal NoteIndex As Integer, ByVal Force As Single) As MonoPlayer
            ' Force is not used, and the player receives a pitch offset of 0, so the tone
            ' frequency follows NoteIndex alone.
            Return New OrganMonoPlayer(0, NoteIndex)
        End Function
    End Class

    Public Class OrganMonoPlayer
        Inherits MonoPlayer
        Private Note1 As DSPOrgan, Note2 As DSPOrgan
        Public Sub New(ByVal PitchOffset As Integer, ByVal NoteIndex As Integer)
            MyBase.new(PitchOffset)
            Note1 = New DSPOrgan
            Note1.Freq = MusicHelper.CalcNoteFreq(NoteIndex)
            Note2 = New DSPOrgan
            ' At 440 Hz the second tone sits at 448.8 Hz, so the pair beats about 8.8 times a
            ' second.
            Note2.Freq = MusicHelper.CalcNoteFreq(NoteIndex) * 1.02
        End Sub
        Protected Overrides Sub InternFilter(ByVal Buffer As StereoBuffer, ByVal Samples As Integer)
            Buffer.Filter(Samples)
            Dim I As Integer, S As Int16
            For I = 0 To Samples - 1
                S = Note1.Process(0) + Note2.Process(0)
                RenderValue(S)
                Buffer.WriteAdd(S, S)
            Next
        End Sub
        Protected Overrides Function InternIsSlepping() As Boolean
            Return True
        End Function
        Protected Overrides Sub InternNoteOff()
            Note1.NoteOff()
            Note2.NoteOff()
        End Sub
        Protected Overrides Sub InternNoteOn()
            Note1.NoteOn()
            Note2.NoteOn()
        End Sub
        Public Overrides ReadOnly Property SupportRendering() As Boolean
            Get
                Return True
            End Get
        End Property
    End Class
End Namespace
