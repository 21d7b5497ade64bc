' Defines a note as a pitch, an optional written accidental and a force, plus the per-object
' drawing state in DrawableProps. Save always writes Pitch but writes Accidents and Force only
' when they differ from None and 1. Load resets those defaults before reading, so omitted elements
' keep them.
Imports System.Drawing
Imports System.Xml

Namespace Music.Notation
Public Structure DrawableProps
  ''' <summary>
  ''' Reads and writes only the X and Y of Bounds and leaves its size unchanged.
  ''' </summary>
  Public Property Position() As Point
    Get
      Return New Point(Bounds.X, Bounds.Y)
    End Get
    Set(ByVal value As Point)
      Bounds.X = value.X
      Bounds.Y = value.Y
    End Set
  End Property
  Public Bounds As Rectangle
  Public InvertedBounds As Rectangle
  Public InvertSteam As Boolean
  Public SteamOffset As Single
  Public IsPlaying As Boolean
  Public BackBeam As Boolean
  Public ForwardBeam As Boolean
  Public BeamOffset As Single
  Public IsSelected As Boolean
  Public Color As Color
  Public LastBounds As Rectangle
End Structure

Public Class Note
  ''' <summary>
  ''' Beat keeps its notes sorted by this value, highest first.
  ''' </summary>
  Public Pitch As Integer = 0
  ''' <summary>
  ''' None means no written accidental; KeySignature.GetNoteIndex then uses the key's accidental for
  ''' the letter.
  ''' </summary>
  Public Accidents As NoteAccident = NoteAccident.None
  Public Force As Single = 1

#Region "Draw"
  Public DrawProps As DrawableProps
#End Region

  Public HasPlayed As Boolean

  Public Sub New()

  End Sub

  Public Sub New(ByVal Pitch As Integer)
    Me.Pitch = Pitch
  End Sub

  Public Sub New(ByVal Pitch As Integer, ByVal Accident As NoteAccident)
    Me.Pitch = Pitch
    Me.Accidents = Accident
  End Sub

  Public Sub New(ByVal Pitch As Integer, ByVal Accident As NoteAccident, ByVal Force As Single)
    Me.Pitch = Pitch
    Me.Accidents = Accident
    Me.Force = Force
  End Sub

  Public Sub Save(ByVal Writer As XmlWriter)
    Writer.WriteElementString("Pitch", Me.Pitch)
    If Me.Accidents <> Notation.NoteAccident.None Then Writer.WriteElementString("Accidents", Me.Accidents.ToString)
    If Me.Force <> 1 Then Writer.WriteElementString("Force", Me.Force)
  End Sub

  ''' <summary>
  ''' Stops at the Note end element. Each value element is read by stepping onto its text and then
  ''' past it.
  ''' </summary>
  Public Sub Load(ByVal Reader As XmlReader)
    Me.Pitch = 0
    Me.Accidents = NoteAccident.None
    Me.Force = 1
    With Reader
      While .Read()
        Select Case .NodeType
          Case XmlNodeType.Element
            Select Case .Name
              Case "Pitch"
                Reader.Read()
                Me.Pitch = Integer.Parse(Reader.Value)
                Reader.Read()
              Case "Accidents"
                Reader.Read()
                Me.Accidents = CType([Enum].Parse(GetType(NoteAccident), Reader.Value), NoteAccident)
                Reader.Read()
              Case "Force"
                Reader.Read()
                Me.Force = Single.Parse(Reader.Value)
                Reader.Read()
            End Select
          Case XmlNodeType.EndElement
            If Reader.Name = "Note" Then Return
        End Select
      End While
    End With
  End Sub

End Class
End Namespace
