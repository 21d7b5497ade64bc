Imports Microsoft.DirectX.DirectSound

Namespace Sound
    ''' <summary>
    ''' Owns the sound device and a play loop on its own thread that updates the tracks while
    ''' ControlPlaying is set.
    ''' </summary>
    Public Class SongPlayer
        Public Device As New Device
        Public Tracks As New List(Of TrackPlayer)
        Public ControlPlaying As Boolean
        ''' <summary>
        ''' Raised from the loop's thread every few tens of milliseconds, for redrawing.
        ''' </summary>
        Public Event CasualTick()
        ''' <summary>
        ''' Raised from the loop's thread once the loop has ended.
        ''' </summary>
        Public Event LoopStopped()
        Private Running As Object

        Public Sub New(ByVal Handle As IntPtr)
            Device.SetCooperativeLevel(Handle, CooperativeLevel.Priority)
            RestartForcedStop()
        End Sub

        ''' <summary>
        ''' Starts the loop (again) on a new thread.
        ''' </summary>
        Public Sub RestartForcedStop()
            Running = New Object
            Dim LoopThread As New Threading.Thread(AddressOf PlayLoop)
            LoopThread.IsBackground = True
            LoopThread.Start(Running)
        End Sub

        ''' <summary>
        ''' Returns at once; the loop ends after its current pass and raises LoopStopped.
        ''' </summary>
        Public Sub ForcedStop()
            Running = Nothing
        End Sub

        ''' <summary>
        ''' Ends the loop as ForcedStop does, when the player is closing.
        ''' </summary>
        Public Sub StopPlayLoop()
            ForcedStop()
        End Sub

        Public Sub SetSoundQuality(ByVal Quality As SoundQuality)
            For Each Track As TrackPlayer In GetTracks()
                Track.SetSoundQuality(Quality)
            Next
        End Sub

        Private Function GetTracks() As TrackPlayer()
            SyncLock Tracks
                Return Tracks.ToArray()
            End SyncLock
        End Function

        ''' <summary>
        ''' Sleeping tracks get RestUpdate and the others PreUpdate then Update, dt being the
        ''' seconds since the last pass. A track that is not updated, or no longer in Tracks, has
        ''' its sound stopped. Each pass holds Tracks, so that whoever changes the song while the
        ''' loop runs can take that lock to be seen whole.
        ''' </summary>
        Private Sub PlayLoop(ByVal Token As Object)
            Dim Clock As Stopwatch = Stopwatch.StartNew()
            Dim Last, LastTick As Double
            Dim Updated() As TrackPlayer = {}
            Do While Running Is Token
                Dim Now As Double = Clock.Elapsed.TotalSeconds
                Dim dt As Double = Now - Last
                Last = Now
                SyncLock Tracks
                    Dim Current() As TrackPlayer = Tracks.ToArray()
                    StopSounds(Updated.Except(Current))
                    Updated = Current
                    For Each Track As TrackPlayer In Current
                        SyncLock Track
                            If Not ControlPlaying Then
                                Track.Sound.Stop()
                            ElseIf Track.IsSlepping Then
                                Track.RestUpdate(dt)
                                Track.Sound.Stop()
                            Else
                                Track.PreUpdate(dt)
                                Track.Update(dt)
                            End If
                        End SyncLock
                    Next
                End SyncLock
                If Now - LastTick >= 0.04 Then
                    LastTick = Now
                    RaiseEvent CasualTick()
                End If
                Threading.Thread.Sleep(5)
            Loop
            StopSounds(Updated)
            RaiseEvent LoopStopped()
        End Sub

        Private Sub StopSounds(ByVal Tracks As IEnumerable(Of TrackPlayer))
            For Each Track As TrackPlayer In Tracks
                SyncLock Track
                    Track.Sound.Stop()
                End SyncLock
            Next
        End Sub
    End Class
End Namespace
