' Defines the base for instruments and their per-note players. An Instrument, which is itself a
' Filter, hands out MonoPlayers through GetNote. It prefers to replay a previously recorded note
' from its RenderPool and otherwise asks the subclass for a fresh synthesizer. Each block, it lets
' every note of every voice add its samples into the shared buffer, then applies its own body
' filter. A MonoPlayer must receive Init before use; after that it tracks key state and release
' time and can record its first output samples into a RenderedNote held by the pool.
Imports System.Drawing
Imports StreamPlayer.Data
Imports StreamPlayer.Filters
Imports StreamPlayer.Filters.Programable
Imports StreamPlayer.Filters.DSP
Imports StreamPlayer.Filters.DSP.Subtractive
Imports StreamPlayer.Filters.DSP.Effects
Imports StreamPlayer.Instruments.Applied
Imports StreamPlayer.Instruments.Rendering
Imports StreamPlayer.Music

Namespace Instruments
	Public MustInherit Class Instrument
		Inherits Filter

		Public RenderPool As New RenderPool
		
		Public Voices As New Generic.List(Of VoicePlayer)
		Public Name As String = "Instrument"
		Public Icon As Bitmap
		Public Volume As Single = 1
		Public PitchOffset As Integer
		Public Distortion As Filter
        Public SkipChorus As Boolean
		
		Public Sub New(ByVal PitchOffset As Integer, ByVal Volume As Single)
			MyBase.new()
			Me.PitchOffset = PitchOffset
			Me.Volume = Volume
		End Sub

		Protected MustOverride Function InternGetNote(ByVal NoteIndex As Integer, ByVal Force As Single) As MonoPlayer
		Public Function GetNote(ByVal NoteIndex As Integer, ByVal Force As Single, ByVal AproxDuration As Single) As MonoPlayer
			Dim NewNote As MonoPlayer
			Dim Rendered As RenderedNote
			
			' A recording that matches the note and approximate duration is reused in place of
			' synthesis.
			Rendered = RenderPool.GetNote(NoteIndex, AproxDuration)
			If Not IsNothing(Rendered) Then
				NewNote = New RenderMonoPlayer(PitchOffset, Rendered, Volume)
			Else
				NewNote = InternGetNote(NoteIndex, Force)
			End If
			' Both values are set before Init, which reads them to tune the beep and size the
			' recording buffer.
			NewNote.NoteIndex = NoteIndex
			NewNote.AproxDuration = AproxDuration
			NewNote.Init(RenderPool)
			Return NewNote
		End Function
		
		Protected MustOverride Sub BodyFilter(ByVal Buffer As StereoBuffer, ByVal Samples As Integer)
		Protected Overrides Sub InternFilter(ByVal Buffer As StereoBuffer, ByVal Samples As Integer)
			Dim Player As VoicePlayer
            Dim MP As MonoPlayer
            Dim NoteIndex As Integer

            ' Notes add into Buffer, so all notes are mixed before BodyFilter runs.
            For Each Player In Voices

                For NoteIndex = 0 To Player.Notes.Count - 1
                    MP = Player.Notes(NoteIndex)
                    MP.Filter(Buffer, Samples)
                Next

            Next

			BodyFilter(Buffer, Samples)
		End Sub

        Public Overridable ReadOnly Property IsProgramable() As Boolean
			Get
				Return False
			End Get
		End Property

	End Class

	Public MustInherit Class MonoPlayer
		Public NoteIndex As Integer
		Public PitchOffset As Integer
		Public AproxDuration As Single

		Private RenderPool As RenderPool

		Public IsPressed As Boolean

		Public UpdateCicles As Integer
		Protected MustOverride Sub InternNoteOn()
		Protected MustOverride Sub InternNoteOff()
		Protected MustOverride Function InternIsSlepping() As Boolean
		Protected MustOverride Sub InternFilter(ByVal Buffer As StereoBuffer, ByVal Samples As Integer)
		Private TimeSinceNoteOff As Double
        Public MustOverride ReadOnly Property SupportRendering() As Boolean
		Public Sub New(ByVal PitchOffset As Integer)
			Me.PitchOffset = PitchOffset
		End Sub
		Private Beep As New Beep
		Public Sub Init(ByVal RenderPool As RenderPool)

			Me.RenderPool = RenderPool

			Dim BaseFreq = MusicHelper.CalcNoteFreq(NoteIndex - PitchOffset)
			
			Beep.SetFrequency(BaseFreq, 44100)

			If SupportRendering Then
				' Leaves room for the expected duration plus 3 seconds: 2 seconds gives 5 × 44100
				' = 220500 samples.
				RenderedStream = New Data.CircularBuffer((AproxDuration + 3) * 44100)
				RenderedNote = New RenderedNote(Me)
				' The note is registered in the pool before any audio exists; its buffer fills as
				' the note plays.
				RenderPool.Notes.Add(RenderedNote)
			End If
		End Sub	
		Public Sub NoteOn()
			IsPressed = True
			InternNoteOn()
		End Sub

		Public Sub NoteOff()
			
			IsPressed = False
			InternNoteOff()
		End Sub
		Public Function IsSlepping() As Boolean
			' A note counts as sleeping after more than one second of release.
			Return (TimeSinceNoteOff > 1)
		End Function
		Public Sub Filter(ByVal Buffer As StereoBuffer, ByVal Samples As Integer)
			InternFilter(Buffer, Samples)
			If Not IsPressed Then
				' Release time advances only while the key is up, with blocks timed at 44100 Hz.
				TimeSinceNoteOff += Samples / 44100.0#
			End If
		End Sub
		
		Private Sub BeepFilter(ByVal Buffer As StereoBuffer, ByVal Samples As Integer)
			Dim I As Integer, Value As Double
			If IsPressed Then
				Buffer.Filter(Samples)
				For I = 0 To Samples - 1
					Value = Beep.Process(0) * 0.2
					Buffer.WriteAdd(Value, Value)
				Next
			End If
		End Sub		
		Public RenderedStream As CircularBuffer
		Public RenderedNote As Rendering.RenderedNote
		Private RenderFilled As Boolean
		Protected Sub RenderValue(ByVal Value As Int16)
			' Recording stops for good once the buffer reaches capacity, so only the first part of
			' a long note is kept.
			If Not RenderFilled And SupportRendering Then
				Me.RenderedStream.Write(Value)
				RenderFilled = RenderedStream.Count >= RenderedStream.Capacity
			End If
		End Sub	
		Public Sub Delete()
		End Sub
	End Class

End Namespace
