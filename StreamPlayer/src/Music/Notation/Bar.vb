' Keeps one bar's beats in play order and places each beat at the sum of the durations before it,
' so positions are bar-relative and are set on every add or insert. The note and chord methods all
' end in AddBeat, which, like InsertBeat, also links the beat back to this bar and sorts its notes
' from highest pitch down. Load rebuilds the beats through AddBeat, so positions are never stored.
Imports System.Xml

Namespace Music.Notation
Public Class Bar
  Public Time As TimeSignature
  Public Beats As New List(Of Beat)
  Public Position As Double

  Public ReadOnly Property Duration() As Double
    Get
      Return Time.CompassDuration
    End Get
  End Property

  ''' <summary>
  ''' End of the last beat, which is where AddBeat places the next one. It is 0 with no beats, and
  ''' beats of 1, 0.5 and 0.5 give 2.
  ''' </summary>
  ReadOnly Property PlayingDuration() As Double
    Get
      Dim Pos As Double = 0
      For i As Integer = 0 To Beats.Count - 1
        Pos += Beats(i).Duration
      Next
      Return Pos
    End Get
  End Property

  Public Sub AddBeat(ByVal Beat As Beat)
    Beat.Position = Me.PlayingDuration
    Beat.Bar = Me
    Beat.Notes.Sort(AddressOf BeatNoteSorter)
    Beats.Add(Beat)
  End Sub

  Private Shared Function BeatNoteSorter(ByVal A As Note, ByVal B As Note) As Integer
    Return B.Pitch - A.Pitch
  End Function

  ''' <summary>
  ''' The beat starts where the beat at Index started, and the beats after it move on by its
  ''' duration.
  ''' </summary>
  Public Sub InsertBeat(ByVal Index As Integer, ByVal Beat As Beat)
    ' An Index equal to Count appends at the current end; a lower Index takes the displaced beat's
    ' position.
    Beat.Position = Me.PlayingDuration
    If Index < Beats.Count Then Beat.Position = Beats(Index).Position
    Beat.Bar = Me
    Beat.Notes.Sort(AddressOf BeatNoteSorter)
    Beats.Insert(Index, Beat)
    For i As Integer = Index + 1 To Beats.Count - 1
      Beats(i).Position += Beat.Duration
    Next
  End Sub

  ''' <summary>
  ''' Compares the Double exactly against stored positions and returns -1 when no beat starts there.
  ''' </summary>
  Public Function GetBeatIndex(ByVal BeatPosition As Double) As Integer
    For i As Integer = 0 To Beats.Count - 1
      If Beats(i).Position = BeatPosition Then Return i
    Next
    Return -1
  End Function
#Region "Draw"
  Public DrawProps As DrawableProps
#End Region

  Public AddNoteDefaultDuration As Double
  Public Sub AddNote(ByVal Note As Note)
    Me.AddNote(Note, Me.AddNoteDefaultDuration)
  End Sub

  Public Sub AddNote(ByVal Note As Note, ByVal Duration As Double)
    Dim Beat As New Beat(Duration)
    Beat.Position = Me.PlayingDuration
    Beat.AddNote(Note)
    AddBeat(Beat)
  End Sub

  Public Sub AddChord(ByVal Notes As IEnumerable(Of Note), ByVal Duration As Double, ByVal Rasgado As Double)
    Dim Beat As New Beat(Duration)
    Beat.Position = Me.PlayingDuration
    For Each Note As Note In Notes
      Beat.AddNote(Note)
    Next
    Beat.Rasgado = Rasgado
    AddBeat(Beat)
  End Sub

  ''' <summary>
  ''' Adds one beat per duration with the same notes; when Notes is a list, those beats share its
  ''' Note objects.
  ''' </summary>
  Public Sub AddChord(ByVal Notes As IEnumerable(Of Note), ByVal Durations As IEnumerable(Of Double), ByVal Rasgado As Double)
    For Each Duration As Double In Durations
      AddChord(Notes, Duration, Rasgado)
    Next
  End Sub

  Public Sub Save(ByVal Writer As XmlWriter)
    For Each Beat As Beat In Me.Beats
      Writer.WriteStartElement("Beat")
      Beat.Save(Writer)
      Writer.WriteEndElement()
    Next
  End Sub

  ''' <summary>
  ''' Stops at the Bar end element. Each Beat.Load returns on its own end element, so this loop
  ''' resumes at the next sibling.
  ''' </summary>
  Public Sub Load(ByVal Reader As XmlReader)
    Me.Beats.Clear()

    With Reader
      While .Read()
        Select Case .NodeType
          Case XmlNodeType.Element
            Select Case .Name
              Case "Beat"
                Dim NewBeat As New Beat()
                NewBeat.Load(Reader)
                Me.AddBeat(NewBeat)
            End Select
          Case XmlNodeType.EndElement
            If Reader.Name = "Bar" Then Return

        End Select
      End While
    End With
  End Sub

End Class
End Namespace
