' Wraps a programmable ProgFilter as an instrument. Every note gets its own copy of the template
' filter, enabled and tuned to the note, and that copy produces the samples that are recorded and
' mixed into both channels. Whether notes are recorded follows the filter's Render flag.
Imports StreamPlayer.Data
Imports StreamPlayer.Filters
Imports StreamPlayer.Filters.Programable
Imports StreamPlayer.Filters.DSP
Imports StreamPlayer.Filters.DSP.Effects
Imports StreamPlayer.Instruments
Imports StreamPlayer.Instruments.Rendering
Imports StreamPlayer.Music
Namespace Instruments.Applied
	Public Class ProgInstrument
		Inherits Instrument
		
		Public PFilter As ProgFilter
		
		Public Sub New(ByVal Filter As ProgFilter)
			MyBase.new(0, 1)
			PFilter = Filter
		End Sub
		
		Protected Overrides Sub BodyFilter(ByVal Buffer As StereoBuffer, ByVal Samples As Integer)
			' When rendering is off, the pool is emptied every block, so GetNote never finds a
			' stored recording to replay.
			If PFilter.Render = False Then
				RenderPool.Notes.Clear()
			End If
		End Sub
		
		Protected Overrides Function InternGetNote(ByVal NoteIndex As Integer, ByVal Force As Single) As MonoPlayer
			' Each note gets a copy so that notes don't share filter state.
			Return New ProgMonoPlayer(PitchOffset, PFilter.GetCopy(), NoteIndex)
		End Function
		
		Public Overrides ReadOnly Property IsProgramable() As Boolean
			Get
				Return True
			End Get
		End Property
		
	End Class
	
	Public Class ProgMonoPlayer
		Inherits MonoPlayer
		
		Private Filter As ProgFilter
		
		Public Sub New(ByVal PitchOffset As Integer, ByVal Filter As ProgFilter, ByVal Pitch As Integer)
			MyBase.new(PitchOffset)
			Me.Filter = Filter
			Me.Filter.Enabled = True
			' The note frequency comes from Pitch alone; the pitch offset goes only to the base
			' class.
			Me.Filter.NoteFreq = MusicHelper.CalcNoteFreq(Pitch)
		End Sub
		
		Protected Overrides Sub InternFilter(ByVal Buffer As StereoBuffer, ByVal Samples As Integer)
			Buffer.Filter(Samples)
			Dim I As Integer, Value As Int16
			For I = 0 To Samples - 1
				Value = Filter.Process(0)
				RenderValue(Value)
				Buffer.WriteAdd(Value, Value)
			Next
		End Sub
		
		Protected Overrides Function InternIsSlepping() As Boolean
			Return True
		End Function
		
		Protected Overrides Sub InternNoteOff()
			Filter.NoteOff()
		End Sub
		
		Protected Overrides Sub InternNoteOn()
			Filter.NoteOn()
		End Sub
		
		Public Overrides ReadOnly Property SupportRendering() As Boolean
			Get
				Return Filter.Render
			End Get
		End Property
	End Class
End Namespace
