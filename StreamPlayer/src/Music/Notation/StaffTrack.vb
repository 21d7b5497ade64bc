' Places several staffs, or phrases, at offsets on one timeline and plays only the staff whose
' span covers the current playing position. Each playing update converts the track position into a
' staff-local position that wraps around that staff's bar length, then plays and updates that
' staff. SetIsPlaying stops the other staffs, or every staff while paused. PlayInstrument gives
' every staff the track's Voice and drains each staff's note queue. Staffs are saved as Phrase
' elements, and loading stops at the closing Voice element.
Imports System.Xml

Namespace Music.Notation

    Public Class StaffTrack
        Inherits StreamPlayer.Instruments.InstrumentPlayer

        Public Staffs As New List(Of Staff)

        Public DrawProps As DrawableProps

        ''' <summary>
        ''' Furthest staff end, Position + TrackDuration; a staff at 8 with length 4 gives 12. Zero
        ''' when there are no staffs.
        ''' </summary>
        Public ReadOnly Property Duration() As Double
            Get
                Dim _Duration As Double = 0

                For i As Integer = 0 To Staffs.Count - 1
                    _Duration = Math.Max(Staffs(i).Position + Staffs(i).TrackDuration, _Duration)
                Next

                Return _Duration
            End Get
        End Property

        Public Sub AddStaff(ByVal Staff As Staff)
            Staffs.Add(Staff)
        End Sub

        ''' <summary>
        ''' Returns the first staff in list order whose span, from its start up to but not including
        ''' its end, holds PlayingPosition, so earlier staffs win where spans overlap. Returns
        ''' Nothing in gaps.
        ''' </summary>
        Public ReadOnly Property ActualStaff() As Staff
            Get
                For i As Integer = 0 To Staffs.Count - 1
                    If PlayingPosition >= Staffs(i).Position AndAlso PlayingPosition < Staffs(i).Position + Staffs(i).TrackDuration Then
                        Return Staffs(i)
                    End If
                Next

                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' While playing, stops only staffs outside the current position; while paused, stops every
        ''' staff.
        ''' </summary>
        Private Sub SetIsPlaying()
            For i As Integer = 0 To Staffs.Count - 1
                If ControlPlay Then
                    If Not (PlayingPosition >= Staffs(i).Position AndAlso PlayingPosition < Staffs(i).Position + Staffs(i).TrackDuration) Then
                        Staffs(i).StopPlaying()
                    End If
                Else
                    Staffs(i).StopPlaying()
                End If
            Next
        End Sub


        ' --- Notes Clips --- '

        Public ReadOnly Property IsSlepping() As Boolean
            Get
                ' Each staff span is widened by Margin on both sides. For a staff spanning 4 to 8
                ' at position 8.5, LastTime is 7.5, which is below 8, so the track counts as
                ' awake.
                Dim Margin As Single = 1

                Dim ActualTime As Double = _PlayingPosition + Margin
                Dim LastTime As Double = _PlayingPosition - Margin
                ' The staff active at the last update is tested first, before scanning the list.
                If Not IsNothing(LastActualStaff) AndAlso ActualTime >= LastActualStaff.Position AndAlso LastTime < LastActualStaff.Position + LastActualStaff.TrackDuration Then Return False

                For i As Integer = 0 To Staffs.Count - 1
                    If ActualTime >= Staffs(i).Position AndAlso LastTime < Staffs(i).Position + Staffs(i).TrackDuration Then Return False
                Next

                Return True
            End Get
        End Property


        ' --- Render --- '

        Public Overrides ReadOnly Property ActualRenderable() As Sound.Rendering.Renderable
            Get
                Return Nothing
            End Get
        End Property


        ' --- Loop --- '

        Private ControlPlay As Boolean

        Protected Overrides Sub InternPause()
            ControlPlay = False

            ' The pause is passed on to every staff.
            For Each Staff As Staff In Staffs
                Staff.Pause()
            Next
        End Sub

        Protected Overrides Sub InternPlay()
            ControlPlay = True
        End Sub

        Public Overrides ReadOnly Property Playing() As Boolean
            Get
                Return ControlPlay
            End Get
        End Property

        Private _PlayingPosition As Double
        ''' <summary>
        ''' Set on each playing update and read by IsSlepping.
        ''' </summary>
        Private LastActualStaff As Staff
        Protected Overrides Property InternPlayingPosition() As Double
            Get
                Return _PlayingPosition
            End Get
            Set(ByVal value As Double)
                _PlayingPosition = value
            End Set
        End Property

        Public Overrides Sub PlayInstrument()
            ' Every staff drains its queue, not only the active one, so note-offs queued by staffs
            ' that just went out of range still reach the voice.
            For Each Staff As Staff In Staffs
                Staff.Voice = Voice
                Staff.PlayInstrument()
            Next
        End Sub

        Public Overrides ReadOnly Property Renderables() As System.Collections.Generic.List(Of Sound.Rendering.Renderable)
            Get
                Return Nothing
            End Get
        End Property

        Protected Overrides Function InternUpdate(ByVal Tempo As Double, ByVal dt As Single) As Double
            If ControlPlay Then
                Dim ActualStaff As Staff = Me.ActualStaff
                LastActualStaff = Me.ActualStaff

                If Not IsNothing(ActualStaff) Then
                    ' Wraps the position around StaffDuration, which can be shorter than
                    ' TrackDuration: with StaffDuration 4 and Pos 5, Wraps is 4 and Pos becomes 1.
                    ' When StaffDuration is 0, Wraps comes out NaN, so the test fails and Pos is
                    ' left unchanged.
                    Dim Pos As Double = _PlayingPosition - ActualStaff.Position
                    Dim Wraps As Double = Math.Floor(Pos / ActualStaff.StaffDuration) * ActualStaff.StaffDuration
                    If Wraps > 0 Then Pos -= Wraps

                    ' Play comes before Update because the staff queues notes only in its playing
                    ' state. Setting a position earlier than the last one releases the notes it
                    ' has sounded.
                    ActualStaff.Play()
                    ActualStaff.PlayingPosition = Pos
                    ActualStaff.Update(Tempo, dt)
                End If
            Else
                ' While paused, if the realtime position is within 0.01 of the playing position,
                ' the loop sleeps 1 ms instead of spinning.
                If Math.Abs(RealtimePlayPosition - PlayingPosition) < 0.01 Then
                    Threading.Thread.Sleep(1)
                End If
            End If

            ' Runs in both branches, so pausing stops every staff on the next update.
            SetIsPlaying()
        End Function

        Public Sub Save(ByVal Writer As System.Xml.XmlWriter)
            For Each Staff As Staff In Staffs
                Writer.WriteStartElement("Phrase")
                Staff.Save(Writer)
                Writer.WriteEndElement()
            Next
        End Sub

        ''' <summary>
        ''' Reading stops at the closing Voice element; an empty Voice element has none and holds
        ''' no phrases.
        ''' </summary>
        Public Sub Load(ByVal Reader As System.Xml.XmlReader)
            Staffs.Clear()
            ' An empty Voice element has no closing tag, so reading on would consume the elements
            ' that follow it.
            If Reader.IsEmptyElement Then Return

            With Reader
                Do While .Read
                    Select Case .NodeType
                        Case XmlNodeType.Element
                            Select Case .Name
                                Case "Phrase"
                                    Dim Staff As New Staff
                                    Staff.Load(Reader)
                                    AddStaff(Staff)
                            End Select

                        Case XmlNodeType.EndElement
                            If Reader.Name = "Voice" Then Exit Do
                    End Select
                Loop
            End With
        End Sub

        Public Overrides ReadOnly Property CanKillVoiceNotes() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property LastBoundPosition() As Double
            Get
                Dim tot As Double
                For Each s As Staff In Staffs
                    ' Staff.LastBoundPosition returns TrackDuration, so this matches Duration.
                    Dim end_pos As Double = s.Position + s.LastBoundPosition
                    tot = Math.Max(tot, end_pos)
                Next
                Return tot
            End Get
        End Property

    End Class

End Namespace
