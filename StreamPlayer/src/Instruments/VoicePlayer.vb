Imports StreamPlayer.Data

Namespace Instruments
    ''' <summary>
    ''' Keeps the active voices of one instrument. NoteOn retriggers a key by deleting its
    ''' still-pressed voice, then gets a fresh MonoPlayer from the Instrument, starts it, and
    ''' enforces the polyphony cap. NoteOff only releases the voice, leaving it in Notes. Update
    ''' later deletes voices that are released, sleeping and older than five update cycles.
    ''' PressedNotes tracks which keys are held, independently of the voices.
    ''' </summary>
    Public Class VoicePlayer
        ''' <summary>
        ''' When a 49th voice is added, the oldest one (index 0) is deleted so the count returns to
        ''' 48.
        ''' </summary>
        Const MaxPolyphony As Integer = 48

        Public Notes As New List(Of MonoPlayer)
        Public Instrument As Instrument
        Private PressedNotes As New HashSet(Of Integer)
        Private NoteBalance As Integer
        Public Sub New(ByVal Instrument As Instrument)
            Me.Instrument = Instrument
        End Sub
        Public Function IsPressed(ByVal NoteIndex As Integer) As Boolean
            Return PressedNotes.Contains(NoteIndex)
        End Function

        ''' <summary>
        ''' Releases rather than deletes every voice. The voices stay in Notes until Update prunes
        ''' them.
        ''' </summary>
        Public Sub KillNotes()
            For Each Note As MonoPlayer In Notes
                Note.NoteOff()
            Next

            PressedNotes.Clear()
        End Sub

        Public Sub NoteOn(ByVal NoteIndex As Integer, ByVal Force As Single, ByVal AproxDuration As Single)
            KillNote(NoteIndex)

            NoteBalance += 1
            Dim Note As MonoPlayer = Instrument.GetNote(NoteIndex, Force, AproxDuration)
            Note.NoteOn()
            Notes.Add(Note)

            If Notes.Count > MaxPolyphony Then
                Notes(0).Delete()
                Notes.RemoveAt(0)
            End If

            If Not PressedNotes.Contains(NoteIndex) Then PressedNotes.Add(NoteIndex)
        End Sub
        ''' <summary>
        ''' Deletes only the first pressed voice with this index, because of Exit For. ToKill
        ''' therefore holds at most one entry.
        ''' </summary>
        Private Sub KillNote(ByVal NoteIndex As Integer)
            Dim Found As Boolean = False
            Dim ToKill As New List(Of Integer)
            For I = 0 To Notes.Count - 1
                If Notes(I).IsPressed And Notes(I).NoteIndex = NoteIndex Then
                    NoteBalance -= 1
                    Notes(I).Delete()
                    ToKill.Add(I)

                    Found = True
                    Exit For
                End If
            Next

            For I = ToKill.Count - 1 To 0 Step -1
                Notes.RemoveAt(ToKill(I))
            Next
        End Sub
        ''' <summary>
        ''' Releases only the first pressed voice for this index. A key's PressedNotes entry is
        ''' removed even when no voice matched.
        ''' </summary>
        Public Sub NoteOff(ByVal NoteIndex As Integer)
            Dim Found As Boolean = False
            For I = 0 To Notes.Count - 1
                If Notes(I).IsPressed And Notes(I).NoteIndex = NoteIndex Then
                    NoteBalance -= 1
                    Notes(I).NoteOff()

                    Found = True
                    Exit For
                End If
            Next

            If PressedNotes.Contains(NoteIndex) Then PressedNotes.Remove(NoteIndex)
        End Sub

        ''' <summary>
        ''' Removal runs backwards so that deleting one index does not shift the ones still to be
        ''' removed. A voice becomes eligible only after its counter exceeds 5, giving it a few
        ''' updates before sleep is checked.
        ''' </summary>
        Public Sub Update()
            Dim NotesToRemove As New List(Of Integer)
            Dim PlayingCount As Integer

            For I As Integer = 0 To Notes.Count - 1
                If Notes(I).UpdateCicles > 5 AndAlso Not Notes(I).IsPressed AndAlso
                    Notes(I).IsSlepping() Then
                    NotesToRemove.Add(I)
                End If


                If Notes(I).IsPressed Then PlayingCount += 1
                Notes(I).UpdateCicles += 1
            Next
            For I = NotesToRemove.Count - 1 To 0 Step -1
                Notes(NotesToRemove(I)).Delete()
                Notes.RemoveAt(NotesToRemove(I))
            Next
        End Sub
    End Class
End Namespace
