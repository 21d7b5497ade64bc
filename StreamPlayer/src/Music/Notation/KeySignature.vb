Imports System.Xml

Namespace Music.Notation
Public Class KeySignature
  ''' <summary>
  ''' Pitch of each natural letter in octave 0, indexed like Accidents: the A entry is 0 and C is
  ''' -9.
  ''' </summary>
  Public NoteDistances As Integer() = New Integer() {-9, -7, -5, -4, -2, 0, 2}
  Public Accidents As NoteAccident() = New NoteAccident(6) {}

  Public Sub New()
    Me.C = NoteAccident.Natural
    Me.D = NoteAccident.Natural
    Me.E = NoteAccident.Natural
    Me.F = NoteAccident.Natural
    Me.G = NoteAccident.Natural
    Me.A = NoteAccident.Natural
    Me.B = NoteAccident.Natural
  End Sub

  Public Property C() As NoteAccident
    Get
      Return Accidents(0)
    End Get
    Set(ByVal value As NoteAccident)
      Accidents(0) = value
    End Set
  End Property

  Public Property D() As NoteAccident
    Get
      Return Accidents(1)
    End Get
    Set(ByVal value As NoteAccident)
      Accidents(1) = value
    End Set
  End Property

  Public Property E() As NoteAccident
    Get
      Return Accidents(2)
    End Get
    Set(ByVal value As NoteAccident)
      Accidents(2) = value
    End Set
  End Property

  Public Property F() As NoteAccident
    Get
      Return Accidents(3)
    End Get
    Set(ByVal value As NoteAccident)
      Accidents(3) = value
    End Set
  End Property

  Public Property G() As NoteAccident
    Get
      Return Accidents(4)
    End Get
    Set(ByVal value As NoteAccident)
      Accidents(4) = value
    End Set
  End Property

  Public Property A() As NoteAccident
    Get
      Return Accidents(5)
    End Get
    Set(ByVal value As NoteAccident)
      Accidents(5) = value
    End Set
  End Property

  Public Property B() As NoteAccident
    Get
      Return Accidents(6)
    End Get
    Set(ByVal value As NoteAccident)
      Accidents(6) = value
    End Set
  End Property
  Public Function GetNoteEffectiveAccident(ByVal YPos As Integer, ByVal ClefOffset As Integer) As NoteAccident
    Dim NewYPos As Integer = YPos + ClefOffset + 4
    ' Floor division by 7 with a non-negative remainder. The sign trick truncates toward zero and
    ' the correction below fixes negatives, so NewYPos -3 gives I -1 and J 4, and 10 gives I 1 and
    ' J 3.
    Dim Q As Integer = Math.Sign(NewYPos)
    Dim I As Integer = Math.Floor(NewYPos * Q / 7) * Q
    Dim J As Integer = NewYPos - I * 7
    If J < 0 Then
      J += 7
      I -= 1
    End If
    Return Accidents(J)
  End Function

  ''' <summary>
  ''' Maps a step 0 to 11 above C to the letter index used by NoteDistances and Accidents; the
  ''' in-between steps map to the letter below them.
  ''' </summary>
  Public NaturalRelatives As Integer() = New Integer() {0, 0, 1, 1, 2, 3, 3, 4, 4, 5, 5, 6}
  Public Function GetNoteIndex(ByVal YPos As Integer, ByVal ClefOffset As Integer, ByVal Accidents As NoteAccident) As Integer
    Dim NewYPos As Integer = YPos + ClefOffset + 4
    Dim Q As Integer = Math.Sign(NewYPos)
    Dim I As Integer = Math.Floor(NewYPos * Q / 7) * Q
    Dim J As Integer = NewYPos - I * 7
    If J < 0 Then
      J += 7
      I -= 1
    End If
    Dim Accident As NoteAccident
    ' None means no written accidental, so the key's entry for that letter applies. An explicit
    ' Natural leaves the pitch unshifted even in a sharp or flat key.
    If Accidents = NoteAccident.None Then
      Accident = Me.Accidents(J)
    Else
      Accident = Accidents
    End If
    Dim Pitch As Integer
    ' With clef offset 0 and no accidentals, YPos 1 gives J 5 and pitch 0, and a Sharp override
    ' makes it 1. YPos -5 gives I -1, J 6 and pitch 2 - 12 = -10.
    Pitch = NoteDistances(J) + 12 * I
    Select Case Accident
      Case NoteAccident.Flat
        Pitch -= 1
      Case NoteAccident.Sharp
        Pitch += 1
    End Select
    Return Pitch
  End Function

  Public Function GetNoteByAbsuluteIndex(ByVal NoteIndex As Integer) As Note
    ' The +9 aligns octaves so J runs from -9 to 2 and J + 9 indexes NaturalRelatives from 0 to
    ' 11.
    Dim I As Integer = Math.Floor((NoteIndex + 9) / 12)
    Dim J As Integer = NoteIndex - I * 12
    Dim K As Integer = NaturalRelatives(J + 9)
    Dim Dist As Integer = NoteDistances(K)
    Dim Accid As NoteAccident = Accidents(K)
    ' AccidKey is the semitone distance from the letter as the key alters it. With a natural
    ' letter, 1 gives Sharp and 0 sets nothing; the natural of an altered letter gives Natural.
    Dim AccidKey As Integer = J - Dist
    If Accid = NoteAccident.Sharp Then AccidKey -= 1
    If Accid = NoteAccident.Flat Then AccidKey += 1
    Dim R As New Note
    ' NoteIndex 1 gives K 5, I 0 and Pitch 1, marked Sharp when the key leaves that letter
    ' natural.
    R.Pitch = K + I * 7 - 4
    Select Case Accid
      Case NoteAccident.Natural
        If AccidKey = 1 Then
          R.Accidents = NoteAccident.Sharp
        ElseIf AccidKey = -1 Then
          R.Accidents = NoteAccident.Flat
        ElseIf AccidKey <> 0 Then
          Debugger.Break()
        End If
      ' For example, NoteIndex -2 in a key with G Sharp has AccidKey -1, so it returns Pitch 0
      ' marked Natural.
      Case NoteAccident.Sharp
        If AccidKey = -1 Then
          R.Accidents = NoteAccident.Natural
        ElseIf AccidKey <> 0 Then
          Debugger.Break()
        End If
      Case NoteAccident.Flat
        If AccidKey = 1 Then
          R.Accidents = NoteAccident.Natural
        ElseIf AccidKey <> 0 Then
          Debugger.Break()
        End If
    End Select
    Return R
  End Function

  Public Sub Save(ByVal Writer As XmlWriter)
    Writer.WriteElementString("C", Me.C.ToString)
    Writer.WriteElementString("D", Me.D.ToString)
    Writer.WriteElementString("E", Me.E.ToString)
    Writer.WriteElementString("F", Me.F.ToString)
    Writer.WriteElementString("G", Me.G.ToString)
    Writer.WriteElementString("A", Me.A.ToString)
    Writer.WriteElementString("B", Me.B.ToString)
  End Sub

  ''' <summary>
  ''' Resets every letter to Natural first, so a missing element means natural. Reading stops at the
  ''' Key end element, and an unknown name makes Enum.Parse throw.
  ''' </summary>
  Public Sub Load(ByVal Reader As XmlReader)
    Me.C = NoteAccident.Natural
    Me.D = NoteAccident.Natural
    Me.E = NoteAccident.Natural
    Me.F = NoteAccident.Natural
    Me.G = NoteAccident.Natural
    Me.A = NoteAccident.Natural
    Me.B = NoteAccident.Natural
    With Reader
      While .Read()
        Select Case .NodeType
          Case XmlNodeType.Element
            Select Case .Name
              Case "C"
                Reader.Read()
                Me.C = CType([Enum].Parse(GetType(NoteAccident), Reader.Value), NoteAccident)
                Reader.Read()
              Case "D"
                Reader.Read()
                Me.D = CType([Enum].Parse(GetType(NoteAccident), Reader.Value), NoteAccident)
                Reader.Read()
              Case "E"
                Reader.Read()
                Me.E = CType([Enum].Parse(GetType(NoteAccident), Reader.Value), NoteAccident)
                Reader.Read()
              Case "F"
                Reader.Read()
                Me.F = CType([Enum].Parse(GetType(NoteAccident), Reader.Value), NoteAccident)
                Reader.Read()
              Case "G"
                Reader.Read()
                Me.G = CType([Enum].Parse(GetType(NoteAccident), Reader.Value), NoteAccident)
                Reader.Read()
              Case "A"
                Reader.Read()
                Me.A = CType([Enum].Parse(GetType(NoteAccident), Reader.Value), NoteAccident)
                Reader.Read()
              Case "B"
                Reader.Read()
                Me.B = CType([Enum].Parse(GetType(NoteAccident), Reader.Value), NoteAccident)
                Reader.Read()
            End Select
          Case XmlNodeType.EndElement
            If Reader.Name = "Key" Then Return
        End Select
      End While
    End With
  End Sub
End Class
End Namespace
