Imports System.Windows.Forms
Imports SoundGen
Imports Xunit

Public Class SoundGenTests
    Private Shared Function OpenForm(Of T As Form)() As T
        Return Application.OpenForms.OfType(Of T)().FirstOrDefault()
    End Function

    ''' <summary>
    ''' Does what the window system does for a key press or an activation (Xvfb has no window
    ''' manager to activate windows).
    ''' </summary>
    Private Shared Sub Raise(ByVal Form As Form, ByVal Handler As String, ByVal e As EventArgs)
        GetType(Form).GetMethod(Handler, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Form, {e})
    End Sub

    <Fact>
    Public Sub TheSplashOpensTheSongwriterOrWithF8TheDiagnostics()
        Dim Splash As New SplashScreen
        Splash.Show()
        Assert.True(WaitFor(Function() Splash.IsDisposed AndAlso OpenForm(Of TrackMan)() IsNot Nothing))
        Dim Window As TrackMan = OpenForm(Of TrackMan)()
        Window.Close()
        Assert.True(WaitFor(Function() Window.IsDisposed))

        Splash = New SplashScreen
        Splash.Show()
        Raise(Splash, "OnKeyDown", New KeyEventArgs(Keys.F8))
        Assert.True(WaitFor(Function() Splash.IsDisposed AndAlso OpenForm(Of CompDialog)() IsNot Nothing))
        Assert.Null(OpenForm(Of TrackMan)())
        Dim Lines As ListBox.ObjectCollection = AllIn(OpenForm(Of CompDialog)()).OfType(Of ListBox)().Single().Items
        Dim Last As String = "Create buffer LocateInHardware: True ControlVolume: True Pan: True ControlEffects: True"
        Assert.True(WaitFor(Function() Lines.Contains(Last), 120))
        Assert.Equal("Release testing...", Lines(0))
        Assert.Contains("Device test...", Lines.Cast(Of String))
        OpenForm(Of CompDialog)().Close()
    End Sub

    <Fact>
    Public Sub TheSongwriterSavesStartsNewSongsAndOpensThem()
        Dim Output As String = NewOutput()
        Dim Window As New TrackMan
        Window.Show()
        Raise(Window, "OnActivated", EventArgs.Empty)
        Dim Manager As MusicUI.TrackManagerControl = AllIn(Window).OfType(Of MusicUI.TrackManagerControl)().Single()
        Assert.True(WaitFor(Function() Manager.Player IsNot Nothing))
        Dim Song As StreamPlayer.Music.Notation.Song = Manager.Tracks
        Song.AddTrack(MakeTrack("Piano", 1, 2))
        Dim Path As String = IO.Path.GetTempFileName()
        Window.LastFile = Path
        ClickItem(Window, "Save")
        Assert.Contains("<Instrument>Piano</Instrument>", IO.File.ReadAllText(Path))

        ClickItem(Window, "New")
        Assert.True(WaitFor(Function() Song.Tracks.Count = 0 AndAlso Window.Text = " - TrackManForm"))
        Assert.Same(Song, Manager.Tracks)

        WhenDialog(Sub(Dialog)
                       AllIn(Dialog).OfType(Of ComboBox)().First(Function(C) C.DropDownStyle = ComboBoxStyle.DropDown).Text = Path
                       AllIn(Dialog).OfType(Of Button)().First(Function(B) B.Text = "Open").PerformClick()
                   End Sub)
        ClickItem(Window, "Open")
        Assert.True(WaitFor(Function() Song.Tracks.Count = 1))
        Assert.Equal(IO.Path.GetFileNameWithoutExtension(Path) & " - TrackManForm", Window.Text)
        Assert.Equal(2, Song.Tracks(0).Tracks(0).Staffs(0).Bars(0).Beats.Count)
        ' The player runs again and plays the opened song (A 440, the piano's carrier at 220 Hz).
        Dim Played As Integer = FramesIn(Output)
        ClickItem(Window, "Play")
        WaitFor(Function() False, 1)
        Dim Notes() As Double = ReadLeft(Output, Played + 17640, 17640)
        Assert.True(Tone(Notes, 220) > 4 * Tone(Notes, 300))

        Window.Close()
        Assert.True(WaitFor(Function() Window.IsDisposed))
    End Sub
End Class
