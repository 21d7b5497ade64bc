Imports StreamPlayer.Music.Notation

''' <summary>
''' Shows one staff (phrase) on a treble clef: its bars, the notes of each beat at their step and
''' the playing beat. A left click adds a note, a right click on a note removes it, and a click past
''' the last bar adds a bar.
''' </summary>
Public Class StaffControl
    Inherits UserControl

    ''' <summary>
    ''' Steps are half a line spacing apart. Step 0 (G above middle C) is the second line from the
    ''' bottom, so the five lines are steps -2, 0, 2, 4 and 6.
    ''' </summary>
    Private Const LineSpacing As Integer = 10
    Private Const BeatWidth As Integer = 40
    Private Const LeftMargin As Integer = 20

    Private WithEvents Drawer As Drawing.GraphicDrawer
    Private _Staff As Staff
    ''' <summary>
    ''' Held while the staff is edited; the program hands in the lock that its play loop holds.
    ''' </summary>
    Public SongLock As New Object

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.Opaque, True)
        Drawer = New Drawing.GraphicDrawer(Me)
    End Sub

    ''' <summary>
    ''' The staff shown; Nothing shows an empty view.
    ''' </summary>
    Public Property Staff() As Staff
        Get
            Return _Staff
        End Get
        Set(ByVal value As Staff)
            _Staff = value
            UpdateDrawing()
        End Set
    End Property

    ''' <summary>
    ''' Lays out and paints into the back buffer, then copies it onto the control once it has a
    ''' handle.
    ''' </summary>
    Public Sub UpdateDrawing()
        Drawer.Update(ClientRectangle)
        If IsHandleCreated Then Drawer.Draw()
    End Sub

    ''' <summary>
    ''' The staff is laid out anew on every drawing, so this is a redraw.
    ''' </summary>
    Public Sub UpdateAll()
        UpdateDrawing()
    End Sub

    ''' <summary>
    ''' Y of the bottom line (step -2); the staff is centred vertically.
    ''' </summary>
    Private ReadOnly Property BottomLine() As Integer
        Get
            Return (ClientSize.Height + 4 * LineSpacing) \ 2
        End Get
    End Property

    Private Function GetStepY(ByVal StaffStep As Integer) As Integer
        Return BottomLine - (StaffStep + 2) * LineSpacing \ 2
    End Function

    Private Function GetStep(ByVal Y As Integer) As Integer
        Return CInt(Math.Floor((BottomLine - Y) / (LineSpacing / 2) + 0.5)) - 2
    End Function

    ''' <summary>
    ''' Bar.DrawProps.Bounds spans the bar from the top line to the bottom line, Beat.DrawProps.Bounds
    ''' the beat over the same height, and Note.DrawProps.Bounds the note head. Returns the X where
    ''' the last bar ends.
    ''' </summary>
    Private Function LayOutBars() As Integer
        Dim X As Integer = LeftMargin
        Dim Top As Integer = GetStepY(6)
        For Each Bar As Bar In _Staff.Bars
            Bar.DrawProps.Bounds = New Rectangle(X, Top, CInt(Bar.Duration * BeatWidth), 4 * LineSpacing)
            For Each Beat As Beat In Bar.Beats
                Dim BeatX As Integer = X + CInt(Beat.Position * BeatWidth)
                Beat.DrawProps.Bounds = New Rectangle(BeatX, Top, CInt(Beat.Duration * BeatWidth), 4 * LineSpacing)
                For Each Note As Note In Beat.Notes
                    Note.DrawProps.Bounds = New Rectangle(BeatX + LineSpacing + 4, GetStepY(Note.Pitch) - LineSpacing \ 2, _
                        LineSpacing * 3 \ 2, LineSpacing)
                Next
            Next
            X = Bar.DrawProps.Bounds.Right
        Next
        Return X
    End Function

    Private Sub Drawer_GraphicsUpdate(ByVal Area As Rectangle) Handles Drawer.GraphicsUpdate
        Dim G As Graphics = Drawer.Graphics
        G.Clear(BackColor)
        If IsNothing(_Staff) Then Return
        LayOutBars()

        For Each Beat As Beat In _Staff.Beats
            If Beat.DrawProps.IsPlaying Then
                G.FillRectangle(Brushes.LightSkyBlue, Beat.DrawProps.Bounds.X + 1, 0, Beat.DrawProps.Bounds.Width - 1, Area.Height)
            End If
        Next
        For StaffStep As Integer = -2 To 6 Step 2
            G.DrawLine(Pens.Black, LeftMargin, GetStepY(StaffStep), Area.Width, GetStepY(StaffStep))
        Next
        G.DrawLine(Pens.Black, LeftMargin, GetStepY(6), LeftMargin, GetStepY(-2))

        For Each Bar As Bar In _Staff.Bars
            Dim Bounds As Rectangle = Bar.DrawProps.Bounds
            G.DrawLine(Pens.Black, Bounds.Right, Bounds.Top, Bounds.Right, Bounds.Bottom)
            For Each Beat As Beat In Bar.Beats
                DrawBeat(G, Beat)
            Next
        Next
    End Sub

    ''' <summary>
    ''' A rest is a short gray dash on the middle line.
    ''' </summary>
    Private Sub DrawBeat(ByVal G As Graphics, ByVal Beat As Beat)
        Dim Bounds As Rectangle = Beat.DrawProps.Bounds
        If Beat.Notes.Count = 0 Then
            G.FillRectangle(Brushes.Gray, Bounds.X + LineSpacing, GetStepY(2) - 2, LineSpacing, 4)
        End If

        For Each Note As Note In Beat.Notes
            Dim Head As Rectangle = Note.DrawProps.Bounds
            ' Ledger lines from the staff out to the note.
            For StaffStep As Integer = 8 To Note.Pitch Step 2
                G.DrawLine(Pens.Black, Head.X - 3, GetStepY(StaffStep), Head.Right + 3, GetStepY(StaffStep))
            Next
            For StaffStep As Integer = -4 To Note.Pitch Step -2
                G.DrawLine(Pens.Black, Head.X - 3, GetStepY(StaffStep), Head.Right + 3, GetStepY(StaffStep))
            Next
            G.FillEllipse(Brushes.Black, Head)
            DrawAccident(G, Note.Accidents, Head.X - LineSpacing, GetStepY(Note.Pitch))
        Next
    End Sub

    ''' <summary>
    ''' Draws the sign centred on Y, just left of X + 8.
    ''' </summary>
    Private Sub DrawAccident(ByVal G As Graphics, ByVal Accident As NoteAccident, ByVal X As Integer, ByVal Y As Integer)
        Select Case Accident
            Case NoteAccident.Sharp
                G.DrawString("#", Font, Brushes.Black, X - 2, Y - Font.Height \ 2)
            Case NoteAccident.Flat
                G.DrawString("b", Font, Brushes.Black, X - 1, Y - Font.Height \ 2 - 2)
            Case NoteAccident.Natural
                G.DrawLine(Pens.Black, X + 2, Y - 7, X + 2, Y + 3)
                G.DrawLine(Pens.Black, X + 6, Y - 3, X + 6, Y + 7)
                G.DrawLine(Pens.Black, X + 2, Y - 1, X + 6, Y - 3)
                G.DrawLine(Pens.Black, X + 2, Y + 3, X + 6, Y + 1)
        End Select
    End Sub

    ''' <summary>
    ''' Left: adds a note of the step under the pointer to the beat there, or appends a beat of the
    ''' bar's note value after the last beat, or past the last bar adds a bar. Right: removes the
    ''' note under the pointer.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If IsNothing(_Staff) Then Return

        If e.Button = MouseButtons.Right Then
            For Each Beat As Beat In _Staff.Beats
                For Each Note As Note In Beat.Notes
                    If Note.DrawProps.Bounds.Contains(e.Location) Then
                        SyncLock SongLock
                            Beat.Notes.Remove(Note)
                        End SyncLock
                        UpdateDrawing()
                        Return
                    End If
                Next
            Next
        ElseIf e.Button = MouseButtons.Left Then
            Dim StaffStep As Integer = GetStep(e.Y)
            For Each Bar As Bar In _Staff.Bars
                If e.X >= Bar.DrawProps.Bounds.Left AndAlso e.X < Bar.DrawProps.Bounds.Right Then
                    For Each Beat As Beat In Bar.Beats
                        If e.X >= Beat.DrawProps.Bounds.Left AndAlso e.X < Beat.DrawProps.Bounds.Right Then
                            SyncLock SongLock
                                Beat.AddNote(New Note(StaffStep))
                            End SyncLock
                            UpdateDrawing()
                            Return
                        End If
                    Next
                    SyncLock SongLock
                        Bar.AddNote(New Note(StaffStep), Bar.Time.NoteDuration)
                    End SyncLock
                    UpdateDrawing()
                    Return
                End If
            Next
            If e.X >= LayOutBars() Then
                SyncLock SongLock
                    _Staff.AddBar(New Bar)
                    _Staff.TrackDuration = 0
                End SyncLock
                UpdateDrawing()
            End If
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        UpdateDrawing()
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        UpdateDrawing()
    End Sub
End Class
