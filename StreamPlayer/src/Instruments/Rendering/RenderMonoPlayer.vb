' Replays pre-rendered notes instead of synthesizing them. RenderedNote snapshots a MonoPlayer's
' note index, approximate duration and rendered CircularBuffer. RenderPool picks one stored note
' matching a requested index and duration. RenderMonoPlayer then streams that note's samples into
' the stereo buffer until the recording ends.
Imports StreamPlayer.Data
Imports StreamPlayer.Filters
Imports StreamPlayer.Sound.Rendering

Namespace Instruments.Rendering
    Public Class RenderMonoPlayer : Inherits MonoPlayer
        Private Playing As Boolean
        Private BufferIndex As Integer
        ''' <summary>
        ''' Starts True and turns False for good once ReadValue reports the end, after which
        ''' InternFilter writes nothing.
        ''' </summary>
        Private Reading As Boolean = True

        Public Volume As Single

        Public Sub New(ByVal PitchOffset As Integer, Note As RenderedNote, ByVal Volume As Single)
            MyBase.new(PitchOffset)
            RenderedNote = Note
            Me.Volume = Volume
        End Sub

        ''' <summary>
        ''' Writes each recorded mono sample to both channels. Once the recording ends mid-block,
        ''' the rest of the block is zero-filled, and later calls skip the block entirely.
        ''' </summary>
        Protected Overrides Sub InternFilter(ByVal Buffer As Data.StereoBuffer, ByVal Samples As Integer)
            If Reading Then
                Buffer.Filter(Samples)

                For I As Integer = 0 To Samples - 1
                    If Reading Then
                        Dim Val As Short
                        Reading = RenderedNote.ReadValue(BufferIndex, Val)
                        Buffer.WriteAdd(Val, Val)
                    Else
                        Buffer.WriteAdd(0, 0)
                    End If
                Next
            End If
        End Sub
        Protected Overrides Function InternIsSlepping() As Boolean
            ' Reports sleeping unconditionally, so this player never blocks removal on being idle.
            Return True
        End Function
        Protected Overrides Sub InternNoteOff()
        End Sub
        Protected Overrides Sub InternNoteOn()
            Playing = True
        End Sub
        Public Overrides ReadOnly Property SupportRendering() As Boolean
            Get
                Return False
            End Get
        End Property
    End Class

    Public Class RenderPool
        Public Notes As New List(Of RenderedNote)

        ''' <summary>
        ''' Collects every stored note that matches, then picks one at random. Int(Rnd() * Count)
        ''' gives 0 to Count-1 because Rnd is below 1. Returns Nothing when no note matches.
        ''' </summary>
        Public Function GetNote(ByVal NoteIndex As Integer, ByVal AproxDuration As Single) As RenderedNote
            Dim ValidNotes As New List(Of RenderedNote)

            For Each Note In Notes
                If Note.CanReplaceNote(NoteIndex, AproxDuration) Then ValidNotes.Add(Note)
            Next

            If ValidNotes.Count > 0 Then
                Return ValidNotes(Int(Rnd() * ValidNotes.Count))
            End If

            Return Nothing
        End Function
    End Class
    Public Class RenderedNote
        Public NoteIndex As Integer
        Public LetRing As Boolean
        Public AproxDuration As Single
        Public Buffer As CircularBuffer

        Public Sub New(ByVal Player As MonoPlayer)
            NoteIndex = Player.NoteIndex
            AproxDuration = Player.AproxDuration
            Buffer = Player.RenderedStream
        End Sub

        Public Function CanReplaceNote(ByVal PNoteIndex As Integer, ByVal PAproxDuration As Single) As Boolean
            ' Matches on the same note index and a duration within 0.01. Any other input falls
            ' through and returns the Boolean default, False.
            If PNoteIndex = NoteIndex AndAlso Math.Abs(AproxDuration - PAproxDuration) < 0.01 Then Return True
        End Function
        ''' <summary>
        ''' Reads first, then advances. With Count 3, reads at 0, 1 and 2 return True, True, False,
        ''' so the last sample is still delivered on the False call.
        ''' </summary>
        Public Function ReadValue(ByRef Index As Integer, ByRef Out As Short) As Boolean
            Out = Buffer.ReadAtAbsoluteIndex(Index)
            Index += 1

            Return Index < Buffer.Count
        End Function
        Public Overloads Overrides Function GetHashCode() As Integer
            Return NoteIndex Xor AproxDuration.GetHashCode
        End Function
    End Class
End Namespace
