' Base class for anything that plays an instrument's part over time. Subclasses supply timing,
' position and the list of renderables through the MustOverride members. The public wrappers add
' two mechanisms on top. First, a delay line makes RealtimePlayPosition trail PlayingPosition by
' roughly Latency. Second, render bookkeeping writes synthesized audio into each Renderable's
' BufferStream once, then replays it through PlayRendered. HasRendered and IsRenderPlaying flags
' are switched as ActualRenderable changes RenderPosition. Update must be called once per tick for
' the delayed position to advance.
Imports StreamPlayer.Instruments
Imports StreamPlayer.Sound.Rendering

Namespace Instruments
    Public MustInherit Class InstrumentPlayer
        ''' <summary>
        ''' The delay target, compared against dt * 1000 in UpdateRealPlayPos. That makes it
        ''' milliseconds when dt is in seconds.
        ''' </summary>
        Private Latency As Single = 400
        Public LastPlayPos As Single
        ''' <summary>
        ''' The two queues are filled and emptied together, one entry per update: elapsed time in
        ''' one and the position reached in the other. Their heads therefore always describe the
        ''' same tick.
        ''' </summary>
        Private PlayPosDtDelay As New Queue(Of Single)
        Private PlayPosAbDelay As New Queue(Of Single)
        Private RealPlayPos As Single

        Public Voice As VoicePlayer
        Private LastRenderable, LastPlayingRender As Renderable
        Private SumSincePlay As Integer

        Protected MustOverride Function InternUpdate(ByVal Tempo As Double, ByVal dt As Single) As Double
        Public MustOverride Sub PlayInstrument()
        Protected MustOverride Property InternPlayingPosition() As Double
        Public MustOverride ReadOnly Property LastBoundPosition() As Double
        Protected MustOverride Sub InternPlay()
        Protected MustOverride Sub InternPause()
        Public MustOverride ReadOnly Property Playing() As Boolean
        Public MustOverride ReadOnly Property ActualRenderable() As Renderable
        Public MustOverride ReadOnly Property Renderables() As List(Of Renderable)
        Public MustOverride ReadOnly Property CanKillVoiceNotes() As Boolean

        Public Function Update(ByVal Tempo As Double, ByVal dt As Single) As Double
            ' The subclass advances first, so the position recorded into the delay line is the
            ' post-update one.
            Update = InternUpdate(Tempo, dt)
            UpdateRealPlayPos(dt)
        End Function
        ''' <summary>
        ''' Dropping both queues restarts the delay from empty. RealPlayPos keeps its last value
        ''' until Latency worth of time has been queued again.
        ''' </summary>
        Private Sub SetRealTimePlayPos()
            PlayPosAbDelay.Clear()
            PlayPosDtDelay.Clear()
        End Sub
        Private Function GetTotalPlayPosDelay() As Single
            Dim Sum As Single

            For Each Val As Single In PlayPosDtDelay
                Sum += Val
            Next

            Return Sum
        End Function

        ''' <summary>
        ''' Example with Latency 400 and dt 0.1: each call queues 100. On the fourth call the sum
        ''' reaches 400, so the first tick's position is dequeued into RealPlayPos and the sum drops
        ''' to 300. From then on each call releases one entry, so the reported position stays four
        ''' ticks behind.
        ''' </summary>
        Public Sub UpdateRealPlayPos(ByVal dt As Single)
            PlayPosDtDelay.Enqueue(dt * 1000)
            PlayPosAbDelay.Enqueue(PlayingPosition)

            Dim Delay As Single = GetTotalPlayPosDelay()
            While Delay >= Latency
                Dim CurrentDelay, CurrentPos As Single

                CurrentDelay = PlayPosDtDelay.Dequeue
                CurrentPos = PlayPosAbDelay.Dequeue

                RealPlayPos = CurrentPos
                Delay -= CurrentDelay
            End While
        End Sub

        Public Property PlayingPosition() As Double
            Get
                Return InternPlayingPosition
            End Get
            Set(ByVal value As Double)
                InternPlayingPosition = value
            End Set
        End Property
        Public ReadOnly Property RealtimePlayPosition() As Double
            Get
                Return RealPlayPos
            End Get
        End Property

        Public Sub Play()
            InternPlay()
        End Sub

        Public Sub Pause()
            InternPause()
        End Sub

        ''' <summary>
        ''' Appends synthesized samples to the current renderable's stream. A renderable already
        ''' flagged HasRendered is cleared and rendered afresh. When ActualRenderable moves to a new
        ''' RenderPosition, the previous one is marked finished and tracking switches to the new
        ''' one.
        ''' </summary>
        Public Sub Render(ByVal Data() As Short)
            If IsNothing(LastRenderable) Then LastRenderable = ActualRenderable
            If ActualRenderable.HasRendered Then
                ActualRenderable.HasRendered = False
                ActualRenderable.RenderStream.Clear()
            End If

            If IsNothing(ActualRenderable.RenderStream) Then
                ActualRenderable.RenderStream = New Data.BufferStream(100)
            End If

            ActualRenderable.RenderStream.Write(Data)
            If LastRenderable.RenderPosition <> ActualRenderable.RenderPosition Then
                LastRenderable.HasRendered = True
                LastRenderable = ActualRenderable
            End If
        End Sub

        ''' <summary>
        ''' Called by subclasses on loop-around. It marks the current renderable complete, but only
        ''' if it has a stream. It also stops its replay state so the next PlayRendered rewinds to
        ''' the start.
        ''' </summary>
        Protected Sub PlayerHasLoopped()
            If Not IsNothing(ActualRenderable.RenderStream) Then ActualRenderable.HasRendered = True
            ActualRenderable.IsRenderPlaying = False
            SumSincePlay = 0
        End Sub
        ''' <summary>
        ''' Replays stored audio instead of synthesizing. The first call for a renderable rewinds
        ''' its stream to 0, and a previously playing renderable at another RenderPosition is
        ''' switched off. Example: DataLen 512 gives ReadLen 1024; if MaxReadLen is 800, the stream
        ''' grows by 224 before reading. With DataLen 0 nothing is fed, but the stream is still
        ''' created and rewound.
        ''' </summary>
        Public Sub PlayRendered(ByVal Sound As Sound.Streaming.StreamSound, ByVal DataLen As Integer)
            If Not ActualRenderable.IsRenderPlaying Then
                If Not IsNothing(ActualRenderable.RenderStream) Then
                    ActualRenderable.RenderStream.Pos = 0
                End If
                ActualRenderable.IsRenderPlaying = True
            End If

            If Not IsNothing(LastPlayingRender) AndAlso LastPlayingRender.RenderPosition <> ActualRenderable.RenderPosition Then
                LastPlayingRender.IsRenderPlaying = False
            End If

            LastPlayingRender = ActualRenderable

            If IsNothing(ActualRenderable.RenderStream) Then ActualRenderable.RenderStream = New Data.BufferStream(100)
            If ActualRenderable.RenderStream.MaxReadLen < DataLen * 2 Then
                Dim Shortfall As Integer = DataLen * 2 - ActualRenderable.RenderStream.MaxReadLen
                ActualRenderable.RenderStream.Grow(Shortfall)
            End If

            Dim ReadLen As Integer = (DataLen) * 2
            SumSincePlay += ReadLen

            If ReadLen > 0 Then
                Dim Data() As Short = ActualRenderable.RenderStream.Read(ReadLen)
                Sound.Feed(Data)
            End If
        End Sub
        ''' <summary>
        ''' Same playing-state bookkeeping as PlayRendered, for when live synthesis is used instead
        ''' of reading the stored stream.
        ''' </summary>
        Public Sub InformSynthPlaying()
            If Not ActualRenderable.IsRenderPlaying Then ActualRenderable.IsRenderPlaying = True
            If Not IsNothing(LastPlayingRender) AndAlso LastPlayingRender.RenderPosition <> ActualRenderable.RenderPosition Then
                LastPlayingRender.IsRenderPlaying = False
            End If

            LastPlayingRender = ActualRenderable
        End Sub

        ''' <summary>
        ''' Pauses, rewinds to 0 and, only when the subclass allows it and a voice exists, releases
        ''' all held voice notes.
        ''' </summary>
        Public Sub StopPlaying()
            Pause()
            PlayingPosition = 0

            If CanKillVoiceNotes AndAlso Not IsNothing(Voice) Then Voice.KillNotes()
        End Sub
    End Class
End Namespace
