' Top of the notation hierarchy: one instrument and several StaffTracks, each bound by index to
' one of the instrument's VoicePlayers. While playing, each update resizes the voice list to the
' track count, hands every track its voice and the shared play position, then advances that
' position by dt converted to beats. While paused, it pauses the tracks and calls
' UpdateRealPlayPos on tracks and staffs. RenderNotes separately renders each note through the
' instrument into a scratch stereo buffer. Save and Load cover the instrument name and the Voice
' elements, and reading ends at the closing Track element.
Imports StreamPlayer.Instruments
Imports StreamPlayer.Sound.Rendering
Imports StreamPlayer.Data

Namespace Music.Notation

    Public Class VoiceTrack
        Inherits StreamPlayer.Instruments.InstrumentPlayer

        ''' <summary>
        ''' Track i plays through Instrument.Voices(i) once FitInstrumentVoices has matched the
        ''' counts.
        ''' </summary>
        Public Tracks As New List(Of StaffTrack)

        Public Instrument As Instruments.Instrument

        Public Icon As System.Drawing.Bitmap

        Public DrawProps As DrawableProps


        ' --- Notes --- '

        Public Sub KillNotes()
            ' Silences every voice of the instrument, including any not bound to a track.
            For Each v As VoicePlayer In Instrument.Voices
                v.KillNotes()
            Next
        End Sub


        ' --- Notes Clips --- '

        Public ReadOnly Property IsSlepping() As Boolean
            Get
                ' True when no tracks exist or every track reports sleeping.
                For Each Track As StaffTrack In Tracks
                    If Not Track.IsSlepping Then Return False
                Next
                Return True
            End Get
        End Property

        ''' <summary>
        ''' A Visual Basic upper bound of 16 gives 17 slots.
        ''' </summary>
        Private Renders(16) As VoiceTrackRendered
        ''' <summary>
        ''' Longest track duration; zero with no tracks.
        ''' </summary>
        Public ReadOnly Property Duration() As Double
            Get
                Dim _Duration As Double

                For Each Track As StaffTrack In Tracks
                    _Duration = Math.Max(_Duration, Track.Duration)
                Next

                Return _Duration
            End Get
        End Property

        Public Sub RenderNotes(ByVal Tempo As Single)
            ' A single buffer of 44100 * 2 * 2 = 176400 capacity is reused for every note.
            Dim StereoBuffer As New StereoBuffer(44100 * 2 * 2)
            Dim TempoSpeed As Single

            Dim Watch As New Stopwatch
            Watch.Reset()
            Watch.Start()

            For Each Track As StaffTrack In Tracks
                For Each Staff As Staff In Track.Staffs
                    ' Positions and sustain spans are refreshed before the beats are read.
                    Staff.UpdatePositions()
                    Dim KeySignature As KeySignature = Staff.KeySignature


                    For Each Beat As Beat In Staff.Beats
                        ' Beat length in seconds: a RealDuration of 2 at tempo 120 gives 1.
                        TempoSpeed = Beat.RealDuration / Tempo * 60

                        For Each Note As Note In Beat.Notes
                            Dim NoteIndex As Integer = KeySignature.GetNoteIndex(Note.Pitch, 0, Note.Accidents)
                            Dim NotePlayer As MonoPlayer = Instrument.GetNote(NoteIndex, Note.Force, TempoSpeed)

                            If NotePlayer.SupportRendering Then
                                ' The buffer is cleared and filled again before each note, so no
                                ' note renders on top of the previous one.
                                StereoBuffer.Clear()
                                StereoBuffer.Fill(0, StereoBuffer.Capacity - 1)

                                RenderNote(StereoBuffer, NotePlayer, TempoSpeed)
                            End If
                        Next
                    Next
                Next
            Next

            Watch.Stop()
            Dim TotalSeconds As Single = Watch.ElapsedMilliseconds / 1000.0!

        End Sub

        ''' <summary>
        ''' Splits the duration into equal chunks of at most 2 s, then keeps filtering for about 30%
        ''' more chunks after the note-off. For example, 5 s gives 3 chunks of about 1.667 s, or
        ''' CInt(1.667 * 44100) = 73500 samples each. The loop runs 0 to CInt(3.9) = 4, releasing
        ''' after chunk 2, so chunks 3 and 4 carry the tail.
        ''' </summary>
        Private Sub RenderNote(ByVal Buffer As StereoBuffer, ByVal Note As MonoPlayer, ByVal Duration As Single)
            Note.NoteOn()

            Dim Compases As Integer = Math.Ceiling(Duration / 2)
            Dim CompaseDuration As Single = Duration / Compases

            Dim NoteOffOut As Integer = Compases - 1
            For i As Integer = 0 To CInt(Compases * 1.3!)
                Note.Filter(Buffer, CInt(CompaseDuration * 44100))

                If i = NoteOffOut Then
                    Note.NoteOff()
                End If
            Next

        End Sub


        ' --- Render --- '

        Public Overrides ReadOnly Property ActualRenderable() As Sound.Rendering.Renderable
            Get
                Return Nothing
            End Get
        End Property


        ' --- Loop --- '

        Private _Playing As Boolean

        Protected Overrides Sub InternPause()
            _Playing = False
        End Sub

        Protected Overrides Sub InternPlay()
            _Playing = True
        End Sub

        Private PlayPos As Double
        Protected Overrides Property InternPlayingPosition() As Double
            Get
                Return PlayPos
            End Get
            Set(ByVal value As Double)
                PlayPos = value
            End Set
        End Property

        ''' <summary>
        ''' More tracks than voices appends new VoicePlayers at the end. Fewer tracks removes voices
        ''' from the front, so the survivors shift down: with 2 tracks and 4 voices, old voices 2
        ''' and 3 become 0 and 1. With no tracks the voices are left alone.
        ''' </summary>
        Private Sub FitInstrumentVoices()
            Dim Diference As Integer = Tracks.Count - Instrument.Voices.Count

            If Diference > 0 Then
                For i As Integer = 1 To Diference
                    Instrument.Voices.Add(New VoicePlayer(Instrument))
                Next
            ElseIf Diference < 0 AndAlso Tracks.Count > 0 Then
                ' The voices about to be removed release their notes first.
                For i As Integer = 0 To -Diference - 1
                    Dim Voice As VoicePlayer = Instrument.Voices(i)
                    If Voice.Notes.Count > 0 Then
                        Voice.KillNotes()
                    End If
                Next

                For i As Integer = 1 To -Diference
                    Instrument.Voices.RemoveAt(0)
                Next
            End If
        End Sub

        Protected Overrides Function InternUpdate(ByVal Tempo As Double, ByVal dt As Single) As Double
            If _Playing Then
                FitInstrumentVoices()

                For i As Integer = 0 To Tracks.Count - 1
                    Dim Track As StaffTrack = Tracks(i)

                    ' Starts any track that is not yet playing, on every tick.
                    If Not Track.Playing Then Track.Play()

                    ' Rebound on every tick because FitInstrumentVoices can shift the voice
                    ' indices.
                    Track.Voice = Instrument.Voices(i)
                    ' Every track receives the same position and works out its staff-local offset
                    ' itself.
                    Track.PlayingPosition = PlayPos
                    Track.Update(Tempo, dt)
                Next

                ' The tracks are updated before the advance, so they see this tick's starting
                ' position. At tempo 120, a dt of 0.1 s adds 0.2 beats.
                Dim Seconds As Double = 60 / Tempo
                Dim Add As Double = dt / Seconds
                PlayPos += Add
            Else
                For i As Integer = 0 To Tracks.Count - 1
                    Dim Track As StaffTrack = Tracks(i)
                    ' Paused tracks and each of their staffs get UpdateRealPlayPos with dt instead
                    ' of a normal update.
                    If Track.Playing Then Track.Pause()
                    Track.UpdateRealPlayPos(dt)

                    For ii As Integer = 0 To Track.Staffs.Count - 1
                        Dim Staff As Staff = Track.Staffs(ii)
                        Staff.UpdateRealPlayPos(dt)

                    Next
                Next

                ' Sleeps 1 ms when the realtime position is already within 0.01 of the playing
                ' position.
                If Math.Abs(RealtimePlayPosition - PlayingPosition) < 0.01 Then
                    Threading.Thread.Sleep(1)
                End If
            End If
        End Function

        Public Overrides ReadOnly Property Playing() As Boolean
            Get
                Return _Playing
            End Get
        End Property

        Public Overrides Sub PlayInstrument()
            ' Runs first so that Instrument.Voices(i) exists for every track index.
            FitInstrumentVoices()

            For i As Integer = 0 To Tracks.Count - 1
                Tracks(i).Voice = Instrument.Voices(i)
                Tracks(i).PlayInstrument()
            Next
        End Sub

        Public Overrides ReadOnly Property Renderables() As List(Of Sound.Rendering.Renderable)
            Get
                Return Nothing
            End Get
        End Property


        ' --- Voices --- '

        Public Sub AddVoice(ByVal Voice As StaffTrack)
            Tracks.Add(Voice)
        End Sub


        ' --- Save && Load --- '

        Public Sub Save(ByVal Writer As System.Xml.XmlWriter)
            ' Only the instrument name is stored; Load rebuilds the instrument from it.
            Writer.WriteElementString("Instrument", Instrument.Name)

            For Each Voice As StaffTrack In Tracks
                Writer.WriteStartElement("Voice")
                Voice.Save(Writer)
                Writer.WriteEndElement()
            Next
        End Sub

        Public Sub Load(ByVal Reader As System.Xml.XmlReader)
            Tracks.Clear()

            With Reader
                Do While .Read
                    Select Case .NodeType
                        Case Xml.XmlNodeType.Element
                            Select Case .Name
                                Case "Instrument"
                                    Reader.Read()
                                    ' The first Read lands on the name text, which both selects
                                    ' the factory instrument and is copied back into its Name.
                                    Instrument = InstrumentFactory.GetInstrument(Reader.Value)
                                    Instrument.Name = Reader.Value
                                    Reader.Read()

                                Case "Voice"
                                    Dim Voice As New StaffTrack
                                    Voice.Load(Reader)
                                    AddVoice(Voice)
                            End Select


                        Case Xml.XmlNodeType.EndElement
                            ' Other end elements are skipped; reading stops at the closing Track
                            ' element.
                            If Reader.Name = "Track" Then Exit Do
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
                For Each s As StaffTrack In Tracks
                    ' Largest track end across all tracks, zero when there are none.
                    tot = Math.Max(tot, s.LastBoundPosition)
                Next
                Return tot
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A Renderable whose duration and position just report the two public fields.
    ''' </summary>
    Public Class VoiceTrackRendered
        Inherits Sound.Rendering.Renderable
        Public Track As VoiceTrack
        Public Duration As Double
        Public Position As Double
        Public Overrides ReadOnly Property RenderDuration() As Double
            Get
                Return Duration
            End Get
        End Property
        Public Overrides ReadOnly Property RenderPosition() As Double
            Get
                Return Position
            End Get
        End Property
    End Class

End Namespace
