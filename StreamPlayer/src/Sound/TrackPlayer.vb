Namespace Sound
    ''' <summary>
    ''' One track of a SongPlayer: each update writes the frames its sound asks for into Buffer,
    ''' runs Filters over them and feeds them.
    ''' </summary>
    Public Class TrackPlayer
        Public Player As SongPlayer
        Public Sound As Streaming.StreamSound
        Public Filters As New Filters.FilterManger(44100)
        ''' <summary>
        ''' Beats per minute.
        ''' </summary>
        Public Tempo As Double = 120

        Public Sub New(ByVal Player As SongPlayer)
            Me.Player = Player
            Sound = New Streaming.StereoSoundPlayer(Player.Device, False)
        End Sub

        Public ReadOnly Property Buffer() As Data.StereoBuffer
            Get
                Return Sound.Stream
            End Get
        End Property

        Public Sub Update(ByVal dt As Double)
            InternUpdate(dt)
        End Sub

        Protected Overridable Sub InternUpdate(ByVal dt As Double)
            Dim Samples As Integer = Sound.GetSamplesToProcess
            If Samples > 0 Then
                Buffer.ClearRange(Samples)
                Filters.ProcessFilters(Buffer, Samples)
                CType(Sound, Streaming.StereoSoundPlayer).Feed(Samples)
            End If
        End Sub

        Public Overridable Sub PreUpdate(ByVal dt As Double)
        End Sub

        ''' <summary>
        ''' Takes the place of PreUpdate and Update while the track sleeps.
        ''' </summary>
        Public Overridable Sub RestUpdate(ByVal dt As Double)
        End Sub

        Public Overridable ReadOnly Property IsSlepping() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overridable ReadOnly Property LastBoundPosition() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Makes the sound anew, in hardware or in software as Quality says.
        ''' </summary>
        Public Overridable Sub SetSoundQuality(ByVal Quality As SoundQuality)
            SyncLock Me
                Dim SkipChorus As Boolean = Sound.SkipChorus
                Sound.Stop()
                Sound = New Streaming.StereoSoundPlayer(Player.Device, Quality.LocateInHardware)
                Sound.SkipChorus = SkipChorus
            End SyncLock
        End Sub
    End Class
End Namespace
