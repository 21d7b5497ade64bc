' Represents one beat: a duration, a position inside its bar, and notes that AddNote re-sorts from
' highest pitch down. Its render and staff positions add the owning bar's position, so the beat
' must be attached by Bar.AddBeat or InsertBeat before they are read. Save skips Rasgado and
' BeatMods at their defaults, and Load resets those defaults first so omitted elements round-trip.
Imports System.Xml

Namespace Music.Notation
Public Class Beat
  Inherits StreamPlayer.Sound.Rendering.Renderable

  Public Bar As Bar
  Public Duration As Double
  Public Position As Double
  Public Notes As New List(Of Note)

#Region "Draw"
  Public DrawProps As DrawableProps
#End Region

  Public SustainDuration As Double
  Public BeatMods As SustainPedal = SustainPedal.None

  Public Sub New(ByVal Duration As Double)
    Me.Duration = Duration
  End Sub

  Public Sub New()

  End Sub

  ReadOnly Property HasAnyAccidents() As Boolean
    Get
      For Each Note As Note In Notes
        ' Any explicit accidental counts, Natural included; only None is passed over.
        If Note.Accidents <> Notation.NoteAccident.None Then Return True
      Next
      Return False
    End Get
  End Property

  Public Sub AddNote(ByVal Note As Note)
    Notes.Add(Note)
    Notes.Sort(AddressOf BeatNoteSorter)
  End Sub

  ReadOnly Property IsRest() As Boolean
    Get
      Return Notes.Count = 0
    End Get
  End Property

  Private Shared Function BeatNoteSorter(ByVal A As Note, ByVal B As Note) As Integer
    Return B.Pitch - A.Pitch
  End Function

  Public Rasgado As Double = 1

  ''' <summary>
  ''' Notes run from high to low. With Rasgado 1 and four notes, the lowest (index 3) gets 0 and the
  ''' highest (index 0) gets 3/128. A negative Rasgado flips the order, giving index 0 zero and
  ''' index 3 three times Rasgado over 128.
  ''' </summary>
  Public Function GetNoteRasgadoPosition(ByVal NoteIndex As Integer) As Single
    Dim RasgadoTotalMs As Single = 128
    NoteIndex = Notes.Count - 1 - NoteIndex
    If Rasgado >= 0 Then
      Return NoteIndex * Rasgado / RasgadoTotalMs
    Else
      NoteIndex = Notes.Count - 1 - NoteIndex
      Return NoteIndex * Rasgado / RasgadoTotalMs
    End If
  End Function


#Region "Renderable"
  Public Overrides ReadOnly Property RenderDuration() As Double
    Get
      Return Duration
    End Get
  End Property

  Public Overrides ReadOnly Property RenderPosition() As Double
    Get
      Return Position + Me.Bar.Position
    End Get
  End Property

  ReadOnly Property StaffPosition() As Double
    Get
      Return Position + Me.Bar.Position
    End Get
  End Property

  ''' <summary>
  ''' ContainsPlayPos uses this instead of Duration, so a SustainDuration of 0 makes the beat match
  ''' no play position.
  ''' </summary>
  ReadOnly Property RealDuration() As Double
    Get
      Return SustainDuration
    End Get
  End Property

  ''' <summary>
  ''' Uses a half-open window from BarPos plus Position to that plus RealDuration. With BarPos 4,
  ''' Position 1 and sustain 0.5, positions from 5 up to but not including 5.5 match.
  ''' </summary>
  Function ContainsPlayPos(ByVal BarPos As Double, ByVal PlayPos As Double) As Boolean
    Dim BeatEndPos As Double = BarPos + Me.Position + Me.RealDuration
    Return PlayPos >= (BarPos + Me.Position) And _
           PlayPos < BeatEndPos
  End Function
#End Region

  Public Sub Save(ByVal Writer As XmlWriter)
    Writer.WriteElementString("Duration", Me.Duration)
    If Rasgado <> 1 Then Writer.WriteElementString("Rasgado", Me.Rasgado)
    If BeatMods <> SustainPedal.None Then _
     Writer.WriteElementString("BeatMods", BeatMods.ToString)
    For Each Note As Note In Me.Notes
      Writer.WriteStartElement("Note")
      Note.Save(Writer)
      Writer.WriteEndElement()
    Next
  End Sub

  Public Sub Load(ByVal Reader As XmlReader)
    Me.Duration = 1
    Rasgado = 1
    BeatMods = SustainPedal.None
    Me.Notes.Clear()
    With Reader
      While .Read()
        Select Case .NodeType
          Case XmlNodeType.Element
            Select Case .Name
              Case "Duration"
                Reader.Read()
                ' The value is parsed as Single, so a Double duration keeps only Single precision
                ' after a reload.
                Me.Duration = Single.Parse(Reader.Value)
                Reader.Read()
              Case "Rasgado"
                Reader.Read()
                Me.Rasgado = Single.Parse(Reader.Value)
                Reader.Read()
              Case "BeatMods"
                Reader.Read()
                Me.BeatMods = CType([Enum].Parse(GetType(SustainPedal), Reader.Value), SustainPedal)
                Reader.Read()
              Case "Note"
                Dim NewNote As New Note()
                NewNote.Load(Reader)
                ' AddNote re-sorts the notes, so loaded notes end up highest pitch first whatever
                ' their order in the file.
                Me.AddNote(NewNote)
            End Select
          Case XmlNodeType.EndElement
            If Reader.Name = "Beat" Then Return

        End Select
      End While
    End With
  End Sub

End Class
End Namespace
