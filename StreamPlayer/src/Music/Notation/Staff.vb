' Holds one phrase of bars, where bars hold beats and beats hold notes, and turns its play
' position into note-on and note-off instructions for a voice. Each update first recomputes bar
' and beat positions and sustain spans. While playing, it then checks each note's start, offset by
' its rasgado position, against the play position and queues the note instructions. PlayInstrument
' later drains that queue onto Voice, mapping each pitch through the key signature, so notes only
' sound after an update has queued them and PlayInstrument has run. Save and Load write and read
' the Position, Duration, Time, Key and Bar elements, and reading ends at the closing Phrase
' element.
Imports System.Xml

Namespace Music.Notation

    Public Class Staff
        Inherits StreamPlayer.Instruments.InstrumentPlayer

        ''' <summary>
        ''' AddBar stamps this on every bar it adds and uses its NoteDuration for a filler beat;
        ''' CalcSustainDuration takes its CompassDuration as the fixed length of each bar.
        ''' </summary>
        Public DefaultTime As TimeSignature

        ''' <summary>
        ''' Maps a note's pitch and accidents to the voice note index in PlayInstrument; Load
        ''' replaces it with a new instance.
        ''' </summary>
        Public KeySignature As KeySignature


        Public Bars As New List(Of Bar)

        Public DrawProps As DrawableProps

        ''' <summary>
        ''' Offset of this staff on its owning StaffTrack's timeline; the track compares it with its
        ''' own playing position.
        ''' </summary>
        Public Position As Double


        ''' <summary>
        ''' Zero means unset: the getter then caches StaffDuration in it.
        ''' </summary>
        Private _TrackDuration As Double


        ' --- Loop --- '

        Private ControlPlay As Boolean

        ''' <summary>
        ''' Staff-local play position, set through InternPlayingPosition and tested against each
        ''' note's start in InternUpdate.
        ''' </summary>
        Private PlayPos As Double

        ''' <summary>
        ''' End of the furthest bar, rebuilt from zero on every UpdatePositions call.
        ''' </summary>
        Public LastBound As Double

        ''' <summary>
        ''' Builds a new flat list in bar order on each call, so adding to or removing from it
        ''' leaves the bars unchanged.
        ''' </summary>
        Public ReadOnly Property Beats() As List(Of Beat)
            Get
                Dim lBeats As New List(Of Beat)

                For Each Bar As Bar In Bars
                    lBeats.AddRange(Bar.Beats)
                Next

                Return lBeats
            End Get
        End Property

        ''' <summary>
        ''' Same bar-order walk as Beats, keeping only beats whose DrawProps are flagged as
        ''' selected.
        ''' </summary>
        Public ReadOnly Property SelectedBeats() As List(Of Beat)
            Get
                Dim lBeats As New List(Of Beat)

                For Each Bar As Bar In Bars
                    For Each Beat As Beat In Bar.Beats
                        If Beat.DrawProps.IsSelected Then
                            lBeats.Add(Beat)
                        End If
                    Next
                Next

                Return lBeats
            End Get
        End Property


        ''' <summary>
        ''' The position is read before the bar is appended, so bars of duration 4 and 4 put the
        ''' next one at 8. The bar's own time is overwritten with DefaultTime, and an empty bar gets
        ''' one beat so it never has zero beats.
        ''' </summary>
        Public Sub AddBar(ByVal Bar As Bar)
            Bar.Position = StaffDuration
            Bar.Time = DefaultTime
            If Bar.Beats.Count = 0 Then
                Bar.AddBeat(New Beat(DefaultTime.NoteDuration))
            End If
            Bars.Add(Bar)
        End Sub

        ''' <summary>
        ''' Sum of all bar durations; zero when there are no bars.
        ''' </summary>
        Public ReadOnly Property StaffDuration() As Double
            Get
                Dim Duration As Double = 0

                For i As Integer = 0 To Bars.Count - 1
                    Duration += Bars(i).Duration
                Next

                Return Duration
            End Get
        End Property

        Public Property TrackDuration() As Double
            Get
                ' Once cached, the value stays fixed as bars are added or change, until something
                ' sets it back to zero.
                If _TrackDuration = 0 Then _TrackDuration = StaffDuration
                Return _TrackDuration
            End Get
            Set(ByVal value As Double)
                _TrackDuration = value
            End Set
        End Property

        Protected Overrides Sub InternPause()
            ControlPlay = False
        End Sub

        Protected Overrides Sub InternPlay()
            ControlPlay = True
        End Sub

        Protected Overrides Property InternPlayingPosition() As Double
            Get
                Return PlayPos
            End Get
            Set(ByVal value As Double)
                ' Only a backward jump queues NoteOff for every sounded note and clears its flag,
                ' so replaying from an earlier point triggers those notes again. Forward jumps
                ' leave them to InternUpdate's release branch.
                If value < PlayPos Then
                    For Each Bar As Bar In Bars
                        For Each Beat As Beat In Bar.Beats
                            For Each Note As Note In Beat.Notes
                                If Note.HasPlayed Then
                                    NoteOff(Note)
                                    Note.HasPlayed = False
                                End If
                            Next
                        Next
                    Next
                End If

                PlayPos = value
            End Set
        End Property

        ''' <summary>
        ''' Bar positions accumulate from zero across the staff, while beat positions restart at
        ''' zero inside each bar. For example, bars of duration 4 and 4 with beats 1, 1 and 2 put
        ''' the second bar at 4 and its beats at 0, 1 and 2. Playing highlights are cleared here and
        ''' set again by InternUpdate.
        ''' </summary>
        Public Sub UpdatePositions()
            LastBound = 0
            Dim Duration As Double

            For i As Integer = 0 To Bars.Count - 1
                Dim Bar As Bar = Bars(i)
                Bar.Position = Duration
                Duration += Bar.Duration

                Dim Position As Double = 0
                For ii As Integer = 0 To Bar.Beats.Count - 1
                    Dim Beat As Beat = Bar.Beats(ii)
                    Beat.Position = Position
                    Position += Beat.Duration
                    Beat.DrawProps.IsPlaying = False
                Next

                ' Largest bar end seen so far.
                LastBound = Math.Max(LastBound, Bar.Position + Bar.Duration)
            Next

            ' Runs after the positions are set, because the sustain spans use them.
            CalcSustainDuration()
        End Sub

        Protected Overrides Function InternUpdate(ByVal Tempo As Double, ByVal dt As Single) As Double
            ' Positions are refreshed on every tick, so edits to bars or beats take effect during
            ' playback.
            UpdatePositions()
            If ControlPlay Then
                Dim ToPlay As New List(Of Note)
                Dim AproxDuration As Single

                For Each Bar As Bar In Bars
                    For Each Beat As Beat In Bar.Beats
                        ' Highlights the beat whose absolute span, from its start up to but not
                        ' including its end, holds the base class's realtime position.
                        Beat.DrawProps.IsPlaying = (RealtimePlayPosition >= Beat.Position + Bar.Position AndAlso RealtimePlayPosition < Beat.Position + Bar.Position + Beat.Duration)

                        For ii As Integer = 0 To Beat.Notes.Count - 1
                            Dim Note As Note = Beat.Notes(ii)

                            ' Per-note offset inside the beat, added to the bar position before
                            ' ContainsPlayPos compares it with PlayPos.
                            Dim Rasgado As Single = Beat.GetNoteRasgadoPosition(ii)

                            If Beat.ContainsPlayPos(Bar.Position + Rasgado, PlayPos) Then
                                ' Converts the beat's RealDuration to seconds: 1 at tempo 120
                                ' gives 0.5. A single variable is shared, so every note queued
                                ' this tick receives the value from the last matching note.
                                AproxDuration = Beat.RealDuration / Tempo * 60
                                ToPlay.Add(Note)
                            Else
                                ' A note outside its play window that is still sounding is
                                ' released.
                                If Note.HasPlayed Then
                                    NoteOff(Note)
                                    Note.HasPlayed = False
                                End If
                            End If
                        Next
                    Next
                Next

                ' A second pass sends NoteOn only for notes not already sounding, so a held note
                ' is not triggered again on every tick.
                For Each Note As Note In ToPlay
                    If Not Note.HasPlayed Then
                        NoteOn(Note, AproxDuration)
                        Note.HasPlayed = True
                    End If
                Next
            End If
        End Function

        ''' <summary>
        ''' 60 / Tempo is the number of seconds per beat, so dt becomes beats: at tempo 120, a dt of
        ''' 0.25 s adds 0.5.
        ''' </summary>
        Private Sub UpdatePlayPos(ByVal Tempo As Single, ByVal dt As Single)
            Dim Seconds As Double = 60 / Tempo

            Dim Add As Double = dt / Seconds

            PlayPos += Add
        End Sub

        Public Overrides ReadOnly Property Playing() As Boolean
            Get
                Return ControlPlay
            End Get
        End Property

        ''' <summary>
        ''' FIFO filled by InternUpdate and emptied by PlayInstrument, so a NoteOff followed by a
        ''' NoteOn for the same note reaches the voice in that order.
        ''' </summary>
        Private PlayingQueue As Queue(Of BeatPlayIns)

        Public Sub New()
            PlayingQueue = New Queue(Of BeatPlayIns)
        End Sub

        ''' <summary>
        ''' One queued instruction; AproxDuration only matters when NoteOff is False.
        ''' </summary>
        Private Structure BeatPlayIns
            Public Note As Note
            Public NoteOff As Boolean
            Public AproxDuration As Single

            Public Sub New(ByVal Note As Note, ByVal NoteOff As Boolean, ByVal AproxDuration As Single)
                Me.Note = Note
                Me.NoteOff = NoteOff
                Me.AproxDuration = AproxDuration
            End Sub
        End Structure

        Private Sub NoteOn(ByVal Note As Note, ByVal AproxDuration As Single)
            PlayingQueue.Enqueue(New BeatPlayIns(Note, False, AproxDuration))
        End Sub

        Private Sub NoteOff(ByVal Note As Note)
            PlayingQueue.Enqueue(New BeatPlayIns(Note, True, 0))
        End Sub

        ''' <summary>
        ''' Voice.Update runs before the queue is drained. Each instruction is then applied in the
        ''' order it was queued, with the note index taken from KeySignature.GetNoteIndex using 0 as
        ''' its second argument.
        ''' </summary>
        Public Overrides Sub PlayInstrument()
            Voice.Update()

            Do While PlayingQueue.Count <> 0
                Dim BeatIns As BeatPlayIns = PlayingQueue.Dequeue
                Dim Note As Note = BeatIns.Note
                Dim NoteIndex As Integer = KeySignature.GetNoteIndex(Note.Pitch, 0, Note.Accidents)
                If BeatIns.NoteOff Then
                    Voice.NoteOff(NoteIndex)
                Else
                    Voice.NoteOn(NoteIndex, Note.Force, BeatIns.AproxDuration)
                End If
            Loop
        End Sub

        ''' <summary>
        ''' Walks the beats in order, starting each beat's sustain at its own duration. Time here is
        ''' the bar index times the nominal bar length plus the beats before it in that bar. Each
        ''' SustainOn or SustainOff beat stretches every beat queued since the last pedal change so
        ''' that it reaches the current time. For example, with a bar length of 4, a SustainOn beat
        ''' at staff position 1 followed by a SustainOff at the start of bar 1 gets a sustain of 4 -
        ''' 1 = 3.
        ''' </summary>
        Private Sub CalcSustainDuration()
            Dim BarDuration As Double = DefaultTime.CompassDuration

            Dim Sustaining As Boolean = False
            Dim SustainedBeats As New Queue(Of Beat)
            Dim Duration As Double

            For i As Integer = 0 To Bars.Count - 1
                Dim Bar As Bar = Bars(i)
                Duration = i * BarDuration
                For ii As Integer = 0 To Bar.Beats.Count - 1
                    Dim Beat As Beat = Bar.Beats(ii)
                    Beat.SustainDuration = Beat.Duration

                    ' Both pedal events close the pending group, so a second SustainOn restarts it
                    ' instead of extending it.
                    If Beat.BeatMods = SustainPedal.SustainOn Or Beat.BeatMods = SustainPedal.SustainOff Then
                        SetSustainedBeatsDuration(SustainedBeats, Duration)
                    End If

                    If Beat.BeatMods = SustainPedal.SustainOn Then Sustaining = True
                    If Beat.BeatMods = SustainPedal.SustainOff Then Sustaining = False
                    If Sustaining Then
                        SustainedBeats.Enqueue(Beat)
                    End If

                    Duration += Beat.Duration
                Next
            Next

            ' A pedal still down at the end holds its beats to the nominal end of the last bar.
            SetSustainedBeatsDuration(SustainedBeats, Bars.Count * BarDuration)
        End Sub

        ''' <summary>
        ''' Empties the queue, setting each beat's sustain to ActualTime minus its StaffPosition.
        ''' </summary>
        Private Sub SetSustainedBeatsDuration(ByVal SustainedBeats As Queue(Of Beat), ByVal ActualTime As Double)
            Do While SustainedBeats.Count <> 0
                Dim SustainedBeat As Beat = SustainedBeats.Dequeue
                Dim Duration As Double = ActualTime - SustainedBeat.StaffPosition
                SustainedBeat.SustainDuration = Duration
            Loop
        End Sub

        Public Overrides ReadOnly Property ActualRenderable() As Sound.Rendering.Renderable
            Get
                Return Nothing
            End Get
        End Property

        Public Overrides ReadOnly Property Renderables() As System.Collections.Generic.List(Of Sound.Rendering.Renderable)
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Time is written as "NotesPerBar:NoteInvDuration", for example "3:4". Each bar gets its
        ''' own Bar element, and the caller supplies the enclosing Phrase element.
        ''' </summary>
        Public Sub Save(ByVal Writer As System.Xml.XmlWriter)
            Writer.WriteElementString("Position", Position)
            Writer.WriteElementString("Duration", TrackDuration)
            Writer.WriteElementString("Time", DefaultTime.NotesPerBar & ":" & DefaultTime.NoteInvDuration)

            Writer.WriteStartElement("Key")
            KeySignature.Save(Writer)
            Writer.WriteEndElement()

            For Each Bar As Bar In Bars
                Writer.WriteStartElement("Bar")
                Bar.Save(Writer)
                Writer.WriteEndElement()
            Next
        End Sub

        Public Sub Load(ByVal Reader As System.Xml.XmlReader)
            ' Defaults of 4:4, a new key, no bars and zero offsets apply when the matching
            ' elements are missing.
            DefaultTime.NotesPerBar = 4
            DefaultTime.NoteInvDuration = 4
            KeySignature = New KeySignature
            Bars.Clear()
            Position = 0
            TrackDuration = 0

            With Reader
                Do While .Read
                    Select Case .NodeType
                        Case XmlNodeType.Element
                            Select Case .Name
                                Case "Position"

                                    ' The first Read moves onto the text node holding the value,
                                    ' and the second moves past it.
                                    Reader.Read()
                                    Position = Reader.Value
                                    Reader.Read()

                                Case "Duration"

                                    Reader.Read()
                                    TrackDuration = Reader.Value
                                    Reader.Read()

                                Case "Time"

                                    Reader.Read()

                                    ' A value with no colon leaves SplitTime with a single entry,
                                    ' so SplitTime(1) throws IndexOutOfRangeException.
                                    Dim SplitTime() As String = Reader.Value.Split(":"c)
                                    DefaultTime.NotesPerBar = SplitTime(0)
                                    DefaultTime.NoteInvDuration = SplitTime(1)
                                    Reader.Read()

                                Case "Key"

                                    KeySignature.Load(Reader)

                                Case "Bar"

                                    Dim Bar As New Bar
                                    Bar.Load(Reader)
                                    ' AddBar gives the bar its position and whatever DefaultTime
                                    ' has been read so far, so Time must come before the Bar
                                    ' elements, as Save writes them.
                                    AddBar(Bar)

                            End Select

                        Case XmlNodeType.EndElement

                            ' Other end elements are skipped; the closing Phrase comes from
                            ' StaffTrack.Save.
                            If Reader.Name = "Phrase" Then
                                Exit Do
                            End If

                    End Select
                Loop
            End With
        End Sub

        Public Overrides ReadOnly Property CanKillVoiceNotes() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Reports TrackDuration, not the LastBound field.
        ''' </summary>
        Public Overrides ReadOnly Property LastBoundPosition() As Double
            Get
                Return TrackDuration
            End Get
        End Property

    End Class

End Namespace
