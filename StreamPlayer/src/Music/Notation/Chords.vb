' Supplies fixed chord note sets. Each getter builds a new list of new Note objects on every call,
' so a caller can change the result without affecting later calls.
Namespace Music.Notation
Public Class Chords
  Public Shared ReadOnly Property GMajor() As IEnumerable(Of Note)
    Get
      ' Pitches are listed lowest first; Beat.AddNote re-sorts them highest first when they join a
      ' beat.
      Dim List As New List(Of Note)
      List.Add(New Note(-7))
      List.Add(New Note(-5))
      List.Add(New Note(-3))
      List.Add(New Note(0))
      List.Add(New Note(2))
      List.Add(New Note(7))
      Return List
    End Get
  End Property

  Public Shared ReadOnly Property CMaj7() As IEnumerable(Of Note)
    Get
      Dim List As New List(Of Note)
      List.Add(New Note(-4))
      List.Add(New Note(-2))
      List.Add(New Note(0))
      List.Add(New Note(2))
      List.Add(New Note(5))
      Return List
    End Get
  End Property

  Public Shared ReadOnly Property Amsus4() As IEnumerable(Of Note)
    Get
      Dim List As New List(Of Note)
      List.Add(New Note(-9))
      List.Add(New Note(-6))
      List.Add(New Note(-2))
      List.Add(New Note(1))
      List.Add(New Note(2))
      List.Add(New Note(5))
      Return List
    End Get
  End Property

  Public Shared ReadOnly Property E5() As IEnumerable(Of Note)
    Get
      Dim List As New List(Of Note)
      List.Add(New Note(-9))
      List.Add(New Note(-5))
      List.Add(New Note(-2))
      List.Add(New Note(2))
      List.Add(New Note(5))
      Return List
    End Get
  End Property
End Class

End Namespace
