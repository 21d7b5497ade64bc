Imports System.Windows.Forms
Imports SoundGen
Imports StreamPlayer.Recording
Imports Xunit

Public Class SoundGenTests
    Private Shared Function OpenForm(Of T As Form)() As T
        ' Gives the first open form of type T, or Nothing when none is open.
        Return Application.OpenForms.OfType(Of T)().FirstOrDefault()
    End Function

    ''' <summary>
    ''' Does what the window system does for a key press or an activation (Xvfb has no window
    ''' manager to activate windows).
    ''' </summary>
    Private Shared Sub Raise(ByVal Form As Form, ByVal Handler As String, ByVal e As EventArgs)
        ' The method is looked up on Form itself. Invoke on that virtual method still runs the
        ' derived form's override.
        GetType(Form).GetMethod(Handler, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Form, {e})
    End Sub

    <Fact>
    Public Sub TheSplashOpensTheSongwriterOrWithF8TheDiagnostics()
        Dim Splash As New SplashScreen
        Splash.Show()
        ' Without a key press, the splash is expected to close itself and open the songwriter
        ' window.
        Assert.True(WaitFor(Function() Splash.IsDisposed AndAlso OpenForm(Of TrackMan)() IsNot Nothing))
        Dim Window As TrackMan = OpenForm(Of TrackMan)()
        Window.Close()
        Assert.True(WaitFor(Function() Window.IsDisposed))

        Splash = New SplashScreen
        Splash.Show()
        ' F8 must instead open the diagnostics dialog, and no TrackMan.
        Raise(Splash, "OnKeyDown", New KeyEventArgs(Keys.F8))
        Assert.True(WaitFor(Function() Splash.IsDisposed AndAlso OpenForm(Of CompDialog)() IsNot Nothing))
        Assert.Null(OpenForm(Of TrackMan)())
        Dim Lines As ListBox.ObjectCollection = AllIn(OpenForm(Of CompDialog)()).OfType(Of ListBox)().Single().Items
        Dim Last As String = "Create buffer LocateInHardware: True ControlVolume: True Pan: True ControlEffects: True"
        ' The diagnostics fill the dialog's single list box over time. The test allows up to 120 s
        ' for the last line to appear, then checks the first line and one line in between.
        Assert.True(WaitFor(Function() Lines.Contains(Last), 120))
        Assert.Equal("Release testing...", Lines(0))
        Assert.Contains("Device test...", Lines.Cast(Of String))
        OpenForm(Of CompDialog)().Close()
    End Sub

    <Fact>
    Public Sub TheSongwriterSavesStartsNewSongsAndOpensThem()
        ' The output path is set before the window is made, so the window's device writes to this
        ' file.
        Dim Output As String = NewOutput()
        Dim Window As New TrackMan
        Window.Show()
        Raise(Window, "OnActivated", EventArgs.Empty)
        Dim Manager As MusicUI.TrackManagerControl = AllIn(Window).OfType(Of MusicUI.TrackManagerControl)().Single()
        ' The player is only created after activation, so the test waits for it before touching
        ' the song.
        Assert.True(WaitFor(Function() Manager.Player IsNot Nothing))
        Dim Song As StreamPlayer.Music.Notation.Song = Manager.Tracks
        Song.AddTrack(MakeTrack("Piano", 1, 2))
        Dim Path As String = IO.Path.GetTempFileName()
        Window.LastFile = Path
        ClickItem(Window, "Save")
        ' Save writes to LastFile, so setting LastFile skips the save dialog.
        Assert.Contains("<Instrument>Piano</Instrument>", IO.File.ReadAllText(Path))

        ClickItem(Window, "New")
        ' New is expected to empty the same Song object in place (checked with Assert.Same) and to
        ' reset the title to " - TrackManForm".
        Assert.True(WaitFor(Function() Song.Tracks.Count = 0 AndAlso Window.Text = " - TrackManForm"))
        Assert.Same(Song, Manager.Tracks)

        ' A file that can't be read is reported, and the player runs again for the next open.
        Dim Malformed As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(Malformed, "<Song><Track><Instrument>Piano</Instrument><Voice><Phrase><Position>x</Position>")
        OpenFile(Window, Malformed)
        Dim Reported As Boolean
        ' This handler is set up after OpenFile returns, which happens only once the modal file
        ' dialog has closed. So the next modal form is the error report, and the test recognises
        ' it by the window's title.
        WhenDialog(Sub(Dialog)
                       Reported = (Dialog.Text = Window.Text)
                       Dialog.Close()
                   End Sub)
        Assert.True(WaitFor(Function() Reported))

        OpenFile(Window, Path)
        Assert.True(WaitFor(Function() Song.Tracks.Count = 1))
        Assert.Equal(IO.Path.GetFileNameWithoutExtension(Path) & " - TrackManForm", Window.Text)
        ' The saved track had steps 1 and 2, so its one bar must come back with two beats.
        Assert.Equal(2, Song.Tracks(0).Tracks(0).Staffs(0).Bars(0).Beats.Count)
        ' The player runs again and plays the opened song (A 440, the piano's carrier at 220 Hz).
        Dim Played As Integer = FramesIn(Output)
        ClickItem(Window, "Play")
        WaitFor(Function() False, 1)
        ' Frames written before Play are skipped. The test then takes frames from 0.4 s after Play
        ' (17640 frames) and reads 0.4 s of them, 17640 frames or four 4410-frame chunks for Tone.
        Dim Notes() As Double = ReadLeft(Output, Played + 17640, 17640)
        Assert.True(Tone(Notes, 220) > 4 * Tone(Notes, 300))

        Window.Close()
        Assert.True(WaitFor(Function() Window.IsDisposed))
    End Sub

    ''' <summary>
    ''' Opens the file through the Open item and its file dialog.
    ''' </summary>
    Private Shared Sub OpenFile(ByVal Window As TrackMan, ByVal Path As String)
        ' The handler must be set up before the click because the file dialog is modal: ClickItem
        ' does not return until the dialog closes, and the dialog's own loop runs the timer.
        WhenDialog(Sub(Dialog)
                       ' The file name goes into the dialog's editable combo box (DropDown style),
                       ' and then Open is pressed.
                       AllIn(Dialog).OfType(Of ComboBox)().First(Function(C) C.DropDownStyle = ComboBoxStyle.DropDown).Text = Path
                       AllIn(Dialog).OfType(Of Button)().First(Function(B) B.Text = "Open").PerformClick()
                   End Sub)
        ClickItem(Window, "Open")
    End Sub

    <Fact>
    Public Sub RecAndPlayLoopsTheCaptureInputWithItsMetronome()
        Dim Capture As String = IO.Path.GetTempFileName()
        ' Three seconds of a 330 Hz sine wave at amplitude 8000, in mono, become the stub's
        ' capture input.
        Dim Tone330() As Short = Enumerable.Range(0, 3 * 44100).Select(Function(I) CShort(8000 * Math.Sin(2 * Math.PI * 330 * I / 44100))).ToArray()
        IO.File.WriteAllBytes(Capture, WavBytes(1, Tone330))
        ' The capture variable and the output path are set before RPForm is made, because the stub
        ' buffers read them when they are constructed.
        Environment.SetEnvironmentVariable("DIRECTSOUND_CAPTURE", Capture)
        Dim Output As String = NewOutput()
        Dim Form As New RPForm
        Form.Show()
        Raise(Form, "OnActivated", EventArgs.Empty)
        WaitFor(Function() False, 1.5)
        ' TestingFilter is a private field, so it is read by reflection.
        Dim Recorder As RealSound = GetType(RPForm).GetField("TestingFilter", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Form)
        ' The first second of the loop holds the captured tone, and the metronome clicks.
        Dim Recorded() As Double = Recorder.Data.Items.Take(44100).Select(Function(V) CDbl(V)).ToArray()
        Assert.True(Tone(Recorded, 330) > 4 * Tone(Recorded, 250))
        ' The captured tone peaks at 8000, so a left sample above that shows something more was
        ' mixed into the output.
        Assert.True(ReadLeft(Output, 0, 44100).Max() > 8000)
        ' This takes 4410 recorded values from index 22050 on. After Attenuate, each must equal
        ' half the old value converted by CShort, which rounds half to even (3 * 0.5 = 1.5 gives
        ' 2).
        Dim Before() As Short = Recorder.Data.Items.Skip(22050).Take(4410).ToArray()
        AllIn(Form).OfType(Of Button)().Single(Function(B) B.Text = "Attenuate").PerformClick()
        Assert.Equal(Before.Select(Function(V) CShort(V * 0.5F)), Recorder.Data.Items.Skip(22050).Take(4410))
        AllIn(Form).OfType(Of Button)().Single(Function(B) B.Text = "Close").PerformClick()
        Assert.True(WaitFor(Function() Form.IsDisposed))
    End Sub

    <Fact>
    Public Sub TheMenuAddsATrackSetsTheQualityAndShowsAboutAndHelp()
        Dim Window As New TrackMan
        Window.Show()
        Raise(Window, "OnActivated", EventArgs.Empty)
        Dim Manager As MusicUI.TrackManagerControl = AllIn(Window).OfType(Of MusicUI.TrackManagerControl)().Single()
        ' A group picks its first instrument.
        WhenDialog(Sub(Dialog)
                       Dim Tree As TreeView = AllIn(Dialog).OfType(Of TreeView)().Single()
                       Tree.SelectedNode = Tree.Nodes(0)
                       AllIn(Dialog).OfType(Of Button)().Single(Function(B) B.Text = "OK").PerformClick()
                   End Sub)
        ClickItem(Manager, "Add")
        ' Taking the first node of the tree is expected to give a Piano track, both in the song
        ' and as one track player.
        Assert.Equal("Piano", Manager.Tracks.Tracks.Single().Instrument.Name)
        Dim Track As StreamPlayer.Sound.InstrumentTrackPlayer = Manager.Player.Tracks.Single()
        Dim OldSound As StreamPlayer.Sound.Streaming.StreamSound = Track.Sound
        ' UseEffects is turned off first, so only the Quality High item can turn it back on. The
        ' item must also replace the track's sound object.
        Track.UseEffects = False
        ClickItem(Window, "Quality High")
        Assert.True(WaitFor(Function() Track.Sound IsNot OldSound AndAlso Track.UseEffects))
        Dim Ticks As Integer
        ' The test waits for at least one CallUpdateDrawing event from the manager.
        AddHandler Manager.CallUpdateDrawing, Sub() Ticks += 1
        Assert.True(WaitFor(Function() Ticks > 0))

        Dim About As String = Nothing
        WhenDialog(Sub(Dialog)
                       About = AllIn(Dialog).OfType(Of Label)().Single().Text
                       Dialog.Close()
                   End Sub)
        ' About opens a modal dialog, so its single label is read by the WhenDialog handler and
        ' the dialog is closed there.
        ClickItem(Window, "About")
        Assert.Equal("ELDENIA Songwriter 0.9", About)
        ClickItem(Window, "Help")
        ' Help is found right after ClickItem returns, so it must open without blocking. Its text
        ' box must start with the guide's title.
        Dim Help As HelpDialog = OpenForm(Of HelpDialog)()
        Assert.StartsWith("ELDENIA Songwriter - starting guide", AllIn(Help).OfType(Of TextBox)().Single().Text)
        Help.Close()
        Window.Close()
        Assert.True(WaitFor(Function() Window.IsDisposed))
    End Sub
End Class
