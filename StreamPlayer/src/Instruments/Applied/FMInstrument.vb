' Plays notes through an FM oscillator pair. The instrument keeps one OsciPair as a template, and
' for every note requested it builds an FMMonoPlayer that clones the template, tunes the clone to
' the note and scales its output by instrument volume times key force. For each block, the player
' pulls one oscillator sample per output frame, records it for rendering and adds it equally to
' both stereo channels. Note on and note off are passed straight to the clone's envelope.
Imports StreamPlayer.Filters.DSP.Subtractive
Imports StreamPlayer.Music
Imports StreamPlayer.Data
Imports StreamPlayer.Filters.DSP.FM
Imports StreamPlayer.Filters.DSP
Imports StreamPlayer.Filters

Namespace Instruments.Applied
	Public Class FMInstrument
		Inherits Instrument
        Public FM As OsciPair
        Public Sub New(ByVal FM As OsciPair)
            ' Defaults to no pitch offset and a volume of 0.2.
            MyBase.new(0, 0.2)
            Me.FM = FM
        End Sub
        Public Sub New(ByVal PitchOffset As Integer, ByVal Volume As Single, ByVal FM As OsciPair)
            MyBase.new(PitchOffset, Volume)
            Me.FM = FM
        End Sub
        Protected Overrides Sub BodyFilter(ByVal Buffer As StereoBuffer, ByVal Samples As Integer)

        End Sub

        Protected Overrides Function InternGetNote(ByVal NoteIndex As Integer, ByVal Force As Single) As MonoPlayer
            Return New FMMonoPlayer(FM, NoteIndex, Force, Volume, PitchOffset)
        End Function
        Public Class FMMonoPlayer
            Inherits MonoPlayer

            Public FM As OsciPair
            Private Volume As Single
            Public Sub New(ByVal ParentFM As OsciPair, ByVal NoteIndex As Integer, ByVal Force As Single, ByVal Volume As Single, ByVal PitchOffset As Integer)
                MyBase.New(PitchOffset)

                ' Cloning gives each note its own oscillator and envelope state, so overlapping
                ' notes don't disturb each other or the template.
                FM = ParentFM.Clone

                Dim NoteFreq = MusicHelper.CalcNoteFreq(NoteIndex + PitchOffset)

                ' Force scales the instrument volume; for example, volume 0.2 at force 0.5 gives
                ' 0.1.
                Me.Volume = Volume * Force

                FM.Freq = NoteFreq


            End Sub

            Protected Overrides Sub InternFilter(ByVal Buffer As StereoBuffer, ByVal Samples As Integer)

                Buffer.Filter(Samples)
                Dim I As Integer, Value As Single
                For I = 0 To Samples - 1
                    Value = FM.Process(0) * Volume
                    RenderValue(Value)

                    Buffer.WriteAdd(Value, Value)
                Next
            End Sub
            Protected Overrides Function InternIsSlepping() As Boolean
                Return True
            End Function

            Protected Overrides Sub InternNoteOff()
                FM.Enveolpe.NoteOff()
            End Sub

            Protected Overrides Sub InternNoteOn()
                FM.Enveolpe.NoteOn()
            End Sub

            Public Overrides ReadOnly Property SupportRendering() As Boolean
                Get
                    Return True
                End Get
            End Property
        End Class
	End Class
End Namespace
