' Drives one instrument track inside a song player. Each update first advances the instrument
' player with the current tempo and tracks whether it has gone quiet. InternUpdate then fills the
' samples the sound output asks for. It either replays already rendered audio, or synthesizes a
' block, filters it and feeds it out while recording it into the active renderable.
Imports Microsoft.DirectX.DirectSound

Namespace Sound
    Public Class InstrumentTrackPlayer
        Inherits TrackPlayer
        Public InstrumentPlayer As Music.Notation.VoiceTrack
        Public Instrument As Instruments.Instrument
        Public Render As Boolean = True
        Public Equalizer As Filters.Filter = (New Filters.DSP.Effects.NewSmileEQ).ToMonoFilter
        Public VolumeFilter As New Filters.VolumeFilter
        Public MustPlayStream As Boolean
        ''' <summary>
        ''' This is the countdown before the track reports sleeping; it starts at 2 but is reset to
        ''' 4 whenever the instrument is active.
        ''' </summary>
        Private TimeToRest As Single = 2
        Private PlayingLastPlayPos As Double = 0
        Private _IsSlepping As Boolean
        Public UseEffects As Boolean = True
        Public Sub New(ByVal Player As SongPlayer, ByVal InstrumentPlayer As Instruments.InstrumentPlayer, ByVal Instrument As Instruments.Instrument)
            MyBase.New(Player)
            Me.InstrumentPlayer = InstrumentPlayer
            Me.Instrument = Instrument
        End Sub
        Public Sub Play()
            InstrumentPlayer.Play()
        End Sub
        Public Sub Pause()
            InstrumentPlayer.Pause()
        End Sub
        ''' <summary>
        ''' With TimeToRest at 4 and dt of 0.5, eight quiet updates bring it to 0 and the ninth sets
        ''' _IsSlepping; any active update clears it again.
        ''' </summary>
        Private Sub UpdateInstrument(ByVal dt As Double)
            InstrumentPlayer.Instrument = Instrument
            InstrumentPlayer.Update(Tempo, dt)
            InstrumentPlayer.PlayInstrument()
            If Not InstrumentPlayer.IsSlepping Then
                _IsSlepping = False
                TimeToRest = 4
            Else
                If TimeToRest > 0 Then
                    TimeToRest -= dt
                Else
                    _IsSlepping = True
                End If
            End If
        End Sub
        Public Overrides Sub PreUpdate(ByVal dt As Double)
            UpdateInstrument(dt)
        End Sub
        Protected Overrides Sub InternUpdate(ByVal dt As Double)
            Dim samples As Integer = Sound.GetSamplesToProcess
            ' Nothing is produced when the output needs no samples.
            If samples > 0 Then CompleteUpdate(samples)
            PlayingLastPlayPos = InstrumentPlayer.PlayingPosition
        End Sub
        Public Overrides Sub RestUpdate(ByVal dt As Double)
            UpdateInstrument(dt)
        End Sub
        Public Overrides ReadOnly Property IsSlepping() As Boolean
            Get
                Return _IsSlepping
            End Get
        End Property
        Public Overrides Sub SetSoundQuality(ByVal Quality As SoundQuality)
            MyBase.SetSoundQuality(Quality)
            UseEffects = Quality.UseEQ
        End Sub
        ''' <summary>
        ''' Pre-rendered audio is used only when a renderable exists, it has finished rendering and
        ''' Render is on; otherwise the block is synthesized.
        ''' </summary>
        Public Sub CompleteUpdate(ByVal DataLen As Integer)
            Sound.SkipChorus = Instrument.SkipChorus
            If Not IsNothing(InstrumentPlayer.ActualRenderable) AndAlso
                InstrumentPlayer.ActualRenderable.HasRendered And Render Then
                InstrumentPlayer.PlayRendered(Sound, DataLen)
                MustPlayStream = True
            Else
                MustPlayStream = False
                ' The chain order is instrument, shared filters, optional distortion, equalizer,
                ' then volume, all working on the first DataLen samples of Buffer after it is
                ' cleared.
                Buffer.ClearRange(DataLen)
                Filters.ProcessFilter(Instrument, Buffer, DataLen)
                Filters.ProcessFilters(Buffer, DataLen)
                If Not IsNothing(Instrument.Distortion) Then
                    Instrument.Distortion.Filter(Buffer, DataLen)
                End If
                Equalizer.Filter(Buffer, DataLen)
                VolumeFilter.Filter(Buffer, DataLen)
                CType(Sound, Streaming.StereoSoundPlayer).Feed(DataLen)
                ' While the player is playing, the block just fed is passed to the renderable, so
                ' it collects the synthesized output.
                If InstrumentPlayer.Playing AndAlso
                    Not IsNothing(InstrumentPlayer.ActualRenderable) Then
                    InstrumentPlayer.Render(Sound.LastFeededData)
                    InstrumentPlayer.InformSynthPlaying()
                End If
            End If
        End Sub
        ''' <summary>
        ''' True whenever the instrument player's bound position is nonzero.
        ''' </summary>
        Public Overrides ReadOnly Property LastBoundPosition() As Boolean
            Get
                Return InstrumentPlayer.LastBoundPosition <> 0
            End Get
        End Property

    End Class
End Namespace
