' Coordinates the voice tracks of a song. Playback commands and the playing position are applied
' to every track, and track 0 serves as the reference the others follow. A seek respects a
' selected staff by keeping the repetition of that staff that track 0 is currently in. Save writes
' its own Song element around the Track elements, and Load reads them back until that element
' closes.
Imports System.Xml

Namespace Music.Notation
Public Class Song
  Public Tracks As New List(Of VoiceTrack)
  Public Repeat As Boolean = False
  Public Sub AddTrack(ByVal Track As VoiceTrack)
    Tracks.Add(Track)
  End Sub

  Public Sub SetBeatPlayingPos(ByVal Pos As Double)
    Dim Staff As Staff = Nothing
    If Tracks.Count > 0 Then
      For i As Integer = 0 To Tracks.Count - 1
        Dim Track As VoiceTrack = Tracks(i)
        For j As Integer = 0 To Track.Tracks.Count - 1
          Dim STrack As StaffTrack = Track.Tracks(j)
          For k As Integer = 0 To STrack.Staffs.Count - 1
            Dim S As Staff = STrack.Staffs(k)
            ' Exit For leaves only the staff loop, so when several staff tracks hold a selected
            ' staff, the last one found wins.
            If S.DrawProps.IsSelected Then Staff = S : Exit For
          Next
        Next
      Next
      If IsNothing(Staff) Then
        For i As Integer = 0 To Tracks.Count - 1
          Tracks(i).PlayingPosition = Pos
        Next
      Else
        Dim oldPos As Double = Tracks(0).PlayingPosition
        ' Clamped to the repetitions TrackDuration allows. With Position 8, StaffDuration 4,
        ' TrackDuration 12 and a current position of 17, floor(9 / 4) = 2 and the cap is ceil(3) -
        ' 1 = 2, so Pos moves on by 8.
        Dim Repetition As Integer = Math.Floor((oldPos - Staff.Position) / Staff.StaffDuration)
        Repetition = Math.Max(Math.Min(Repetition, Math.Ceiling(Staff.TrackDuration / Staff.StaffDuration) - 1), 0)
        For i As Integer = 0 To Tracks.Count - 1
          Tracks(i).PlayingPosition = Pos + Repetition * Staff.StaffDuration
        Next
      End If
    End If
  End Sub

  ''' <summary>
  ''' Copies track 0's playing position to every other track.
  ''' </summary>
  Sub Sync()
    If Not IsNothing(Tracks) AndAlso Tracks.Count > 0 Then
      Dim Pos As Double = Tracks(0).PlayingPosition
      For i As Integer = 1 To Tracks.Count - 1
        Dim Track As VoiceTrack = Tracks(i)
        Track.PlayingPosition = Pos
      Next
    End If
  End Sub

  Public Sub RenderNotes(ByVal Tempo As Single)
    For Each VT As VoiceTrack In Tracks
      VT.RenderNotes(Tempo)
    Next
  End Sub

  ReadOnly Property LastBoundPosition() As Double
    Get
      Dim Pos As Double = 0
      For i As Integer = 0 To Tracks.Count - 1
        Dim VoiceTrax As VoiceTrack = Tracks(i)
        ' The result is 0 when there are no tracks or all bounds are negative.
        Pos = Math.Max(Pos, VoiceTrax.LastBoundPosition)
      Next
      Return Pos
    End Get
  End Property

  ''' <summary>
  ''' Acts only when Repeat is set and track 0 is playing. Once track 0's position passes
  ''' LastBoundPosition, every track returns to 0.
  ''' </summary>
  Public Sub Update()
    If Me.Repeat AndAlso Not IsNothing(Tracks) Then
      If Tracks.Count > 0 Then
        If Tracks(0).Playing Then
          Dim LastBoundPos As Single = 0
          For Each Track As VoiceTrack In Tracks
            LastBoundPos = Math.Max(Track.LastBoundPosition, LastBoundPos)
          Next
          Dim MeasPos As Double = Tracks(0).PlayingPosition
          If MeasPos > LastBoundPosition Then
            For Each Track As VoiceTrack In Tracks
              Track.PlayingPosition = 0
            Next
          End If
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Notes are killed first. A playing track restarts from 0, and one not playing calls Play
  ''' without moving its position.
  ''' </summary>
  Public Sub PlayAction()
    For Each Track As VoiceTrack In Tracks
      Track.KillNotes()
      If Track.Playing Then
        Track.PlayingPosition = 0
        Track.Play()
      Else
        Track.Play()
      End If
    Next
  End Sub

  Public Sub StopAction()
    For Each Track As VoiceTrack In Tracks
      Track.KillNotes()
      Track.StopPlaying()
    Next
  End Sub

  Public Sub PauseAction()
    For Each Track As VoiceTrack In Tracks
      Track.KillNotes()
      Track.Pause()
    Next
  End Sub

  Public Sub Save(ByVal Writer As XmlWriter)
    Writer.WriteStartElement("Song")
    For Each Track As VoiceTrack In Me.Tracks
      Writer.WriteStartElement("Track")
      Track.Save(Writer)
      Writer.WriteEndElement()
    Next
    Writer.WriteEndElement()
  End Sub

  Public Sub Load(ByVal Reader As XmlReader)
    Me.Tracks.Clear()
    With Reader
      While .Read()
        Select Case .NodeType
          Case XmlNodeType.Element
            Select Case .Name
              Case "Track"
                Dim NewTrack As New VoiceTrack()
                NewTrack.Load(Reader)
                Me.AddTrack(NewTrack)
            End Select
          Case XmlNodeType.EndElement
            If Reader.Name = "Song" Then Return

        End Select
      End While
    End With
  End Sub

End Class
End Namespace
