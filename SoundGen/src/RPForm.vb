' Builds a song player with one track carrying a single RealSound filter on first activation, then
' repaints an oscilloscope of that track's left stream whenever the player raises its periodic
' tick. Painting goes through a GraphicDrawer: the tick asks it to update the panel area, and its
' GraphicsUpdate event calls back into DrawBuffer. DrawBuffer paints a background that pulses with
' the filter's beat position, then the waveform and status overlays. Closing happens in two
' phases: the first close request stops the play loop and the recording and is cancelled, and when
' the player reports the loop stopped, a flag is set and the form really closes. Checkboxes switch
' the filter's recording mode and distortion.
Imports StreamPlayer.Sound
Imports StreamPlayer.Recording
Imports System.Windows.Forms.KeyEventArgs
Imports MusicUI
Imports StreamPlayer.Sound.Loops
Imports StreamPlayer.Filters
Imports StreamPlayer.Music
Imports StreamPlayer.Sound.Instruments
Imports StreamPlayer.Synth
Imports StreamPlayer.Data
Imports MusicUI.Drawing
Imports System.Drawing
Imports StreamPlayer.Sound.Streaming
Imports System.IO
Imports System.Windows.Forms.Keys
Imports StreamPlayer.FFT
Imports MusicUI.Drawing.Choose
Imports StreamPlayer

Public Class RPForm

    Dim WithEvents Player As SongPlayer
    Dim Track As TrackPlayer

    Delegate Sub Action()

    Dim ForceClosing As Boolean

    Dim TestingFilter As RealSound

    Dim LastNoise As CircularBuffer
    Dim LastLNoise As CircularBuffer

    Dim WithEvents Gr As GraphicDrawer

    ''' <summary>
    ''' Activated fires each time the form regains focus, so the Nothing check limits the setup to
    ''' the first activation. The filter must exist before it is added to the track, and the track
    ''' is then registered with the player.
    ''' </summary>
    Private Sub Form1_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        If IsNothing(Player) Then
            Gr = New GraphicDrawer(Panel1)
            Player = New SongPlayer(Me.Handle)
            Track = New TrackPlayer(Player)
            InitFilters()
            Track.Filters.Add(TestingFilter)
            Player.Tracks.Add(Track)
            Player.ControlPlaying = True
            Track.Sound.SkipChorus = True

            Track.SetSoundQuality(SoundQuality.Hi)
        End If

    End Sub

    ''' <summary>
    ''' Until Player_LoopStopped sets ForceClosing, a close request only stops playback and
    ''' recording and is cancelled, so the form stays open until the player confirms its loop has
    ''' ended.
    ''' </summary>
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If Not ForceClosing Then
            Player.StopPlayLoop()
            TestingFilter.Recorder.StopRecording()
            e.Cancel = True
        End If
    End Sub

    Private Sub InitFilters()
        TestingFilter = New RealSound
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        TestingFilter.State = RealSoundMode.RecordMix

    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' This initial buffer is replaced on every draw by the track's left-channel stream.
    ''' </summary>
    Dim Buff As New CircularBuffer(60000)
    Dim Timer As New Stopwatch

    Dim Pressed As Boolean

    Public Sub DrawBuffer()
        Buff = Track.Sound.Stream.Left
        Dim GG As Graphics
        Dim Bright As Single
        Dim Gray As Integer
        Dim BeatFont As Font = New Font("Tahoma", 14, FontStyle.Bold)
        Dim DistorFont As Font = New Font("Tahoma", 10, FontStyle.Bold)
        Dim Beat As Single
        Dim BeatStyle As Single
        Dim PreBeat As Single
        ' Shifts the filter time back by TotalDelay divided by 1000, then wraps it once into the 0
        ' to 8 range. For example, 9.3 becomes 1.3, which gives Beat 2.6, PreBeat 1.65, NoBeat
        ' 0.6, Beat 3 and the label "1 + 3/4".
        PreBeat = CSng((TestingFilter.Time - (TestingFilter.TotalDelay / 1000)))
        BeatStyle = 8
        If PreBeat < 0 Then
            PreBeat += BeatStyle
        End If
        If PreBeat > BeatStyle Then
            PreBeat -= BeatStyle
        End If
        ' Beat runs from 0 to 4 across each 2-unit span. Its whole part plus one becomes the
        ' quarter number, and its fraction NoBeat measures how far into that quarter the time is.
        Beat = (PreBeat Mod 2) * 2
        PreBeat *= 0.5
        PreBeat += 1
        Dim NoBeat As Single
        NoBeat = CSng(Beat - Math.Floor(Beat))
        Beat = CSng(Math.Floor(Beat) + 1)

        ' The fourth power makes the flash fade quickly. The gray level is 85 at the start of a
        ' quarter and approaches 25, so NoBeat 0.6 gives Bright 0.0256 and Gray 27.
        Bright = 1 - NoBeat
        Bright *= Bright * Bright * Bright
        Gray = CInt(25 + (Bright * 60))
        If Player.Tracks.Count > 0 Then
            Dim CurrentTick As Double
            ' Measures the milliseconds since the previous draw and restarts the stopwatch for the
            ' next draw.
            CurrentTick = Timer.ElapsedTicks / Stopwatch.Frequency * 1000
            Timer.Reset()
            Timer.Start()
            GG = Gr.Graphics
            GG.Clear(Color.FromArgb(Gray, Gray, Gray))
            ' Requests OsciData.Length samples, which is 901 because the array is declared with
            ' upper bound 900.
            Buff.Peek(OsciData, OsciData.Length)

            GG.SmoothingMode = Drawing2D.SmoothingMode.None
            Dim L As Point
            Dim P As Point
            L = GetOsciPos(0, 0)
            Dim Index As Integer
            Dim TracePen As New Pen(Me.ForeColor)
            ' Each sample is joined to the previous point by a straight line, starting from the
            ' left edge at mid-height.
            For Index = 0 To OsciData.Length - 1
                P = GetOsciPos(Index Mod OsciData.Length, OsciData(Index))
                GG.DrawLine(TracePen, L, P)
                L = P
            Next
            TracePen.Dispose()
            GG.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            DrawString(GG, Math.Floor(PreBeat) & " + " & Beat & "/4", BeatFont, 0, 0)
            If CheckBox2.Checked Then
                DrawString(GG, "Distortion ON", DistorFont, 0, BeatFont.Height + 5)
            End If
            If CheckBox1.Checked Then
                Dim Siz As Single
                Dim EDis As Single
                Dim El As Rectangle
                Siz = 32
                EDis = 10
                El = New Rectangle(CInt(Panel1.Width - Siz - EDis), CInt(Panel1.Height - Siz - EDis), CInt(Siz), CInt(Siz))
                ' The alpha ranges from 100 to 255, so the indicator pulses along with the
                ' background.
                Dim Light As New SolidBrush(Color.FromArgb(CInt(Bright * 155 + 100), Color.Red))
                GG.FillEllipse(Light, El)
                Light.Dispose()

            End If

        End If
        BeatFont.Dispose()
        DistorFont.Dispose()

    End Sub

    ''' <summary>
    ''' Draws a black copy one pixel lower under the white text, which keeps the text readable on
    ''' any gray level.
    ''' </summary>
    Private Sub DrawString(ByVal G As Graphics, ByVal Text As String, ByVal Font As Font, ByVal X As Single, ByVal Y As Single)
        G.DrawString(Text, Font, Brushes.Black, X, Y + 1)
        G.DrawString(Text, Font, Brushes.White, X, Y)
    End Sub

    Private OsciData(900) As Short

    ''' <summary>
    ''' Dividing by Short.MinValue flips the sign so positive samples plot above the centre. For
    ''' example, 16384 maps to a quarter of the height from the top, -32768 maps to the bottom, and
    ''' index 900 lands just short of the right edge.
    ''' </summary>
    Private Function GetOsciPos(ByVal Index As Integer, ByVal Value As Short) As Point
        Dim X As Double
        Dim Y As Double

        X = Index / OsciData.Length * Panel1.Width
        Y = (Value / Short.MinValue * 0.5 + 0.5) * Panel1.Height
        GetOsciPos = New Point(CInt(X), CInt(Y))
    End Function

    Dim Triger As Double
    Dim TrigerValue As Integer

    Private Sub Gr_GraphicsUpdate(ByVal Area As System.Drawing.Rectangle) Handles Gr.GraphicsUpdate
        DrawBuffer()
    End Sub

    ''' <summary>
    ''' The tick can arrive off the UI thread, so the call is re-run through Invoke before the
    ''' drawer is touched.
    ''' </summary>
    Private Sub UpdateDrawing()
        If InvokeRequired Then
            Invoke(New Action(AddressOf UpdateDrawing))
        Else
            Gr.Update(Panel1.ClientRectangle)
        End If
    End Sub

    Private Sub Player_CasualTick() Handles Player.CasualTick
        UpdateDrawing()
        Gr.Draw()
    End Sub


    ''' <summary>
    ''' Pressed ignores key auto-repeat until KeyUp, so a held key maps to a note index and
    ''' frequency only once.
    ''' </summary>
    Private Sub Form1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        If Not Pressed Then
            Dim Freq As Single
            Dim Index As Integer
            Index = KeyboardController.GetNoteIndex(e.KeyCode)
            Freq = MusicHelper.CalcNoteFreq(Index)
            Pressed = True
        End If
    End Sub

    Private Sub Form1_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        Pressed = False

    End Sub
    Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Writes the first two bytes of each value's GetBytes result, in absolute buffer order.
    ''' </summary>
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim F As FileStream
        F = New FileStream("C:\NoiseBrust.bin", FileMode.Create)
        Dim Index As Integer
        For Index = 0 To LastNoise.Data.Length - 1
            F.Write(BitConverter.GetBytes(LastNoise.ReadAtAbsoluteIndex(Index)), 0, 2)
        Next
        F.Close()

    End Sub

    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' The guard covers the event firing before the first activation has created the filter.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        If Not IsNothing(TestingFilter) Then
            If CheckBox1.Checked Then
                TestingFilter.State = RealSoundMode.RecordMix
            Else
                TestingFilter.State = RealSoundMode.None
            End If
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        TestingFilter.Attenuate()
    End Sub

    Private Sub Button2_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' LoopStopped can be raised off the UI thread, so Close is marshalled through Invoke.
    ''' </summary>
    Private Sub CloseForm()
        If InvokeRequired Then
            Invoke(New Action(AddressOf CloseForm))
        Else
            Close()
        End If
    End Sub

    Private Sub Player_LoopStopped() Handles Player.LoopStopped
        ' Set before closing so that FormClosing lets this request through instead of cancelling
        ' it.
        ForceClosing = True
        CloseForm()
    End Sub

    Private Sub CheckBox2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox2.CheckedChanged
        ' Toggling the flag and then mirroring it keeps the box in step with the filter. When the
        ' two already agree, assigning Checked changes nothing and raises no further event.
        TestingFilter.Distor = Not TestingFilter.Distor
        CheckBox2.Checked = TestingFilter.Distor
    End Sub
End Class
