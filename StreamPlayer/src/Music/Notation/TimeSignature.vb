' Holds a time signature and derives lengths in quarter-note units.
Namespace Music.Notation
    Public Structure TimeSignature
        Public NotesPerBar As Integer
        Public NoteInvDuration As Integer

        Public Sub New(ByVal NotesPerBar As Integer, ByVal NoteInvDuration As Integer)
            Me.NotesPerBar = NotesPerBar
            Me.NoteInvDuration = NoteInvDuration
        End Sub

        Public ReadOnly Property CompassDuration() As Double
            Get
                ' 3/4 gives 3 and 6/8 also gives 3. The division is floating point, so a zero
                ' denominator yields Infinity.
                Return NotesPerBar / NoteInvDuration * 4
            End Get
        End Property
        Public ReadOnly Property NoteDuration() As Double
            Get
                Return 4.0F / NoteInvDuration
            End Get
        End Property
    End Structure

End Namespace
