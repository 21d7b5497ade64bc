Imports StreamPlayer.Music.Notation

''' <summary>
''' Shows the song as rows, one per StaffTrack of each VoiceTrack, with each staff (phrase) as a
''' block on a beat timeline and the play position as a vertical line. Clicking a staff selects
''' it; double clicking an empty place of a row adds a one bar phrase there.
''' </summary>
Public Class TrackControl
    Inherits UserControl

    ''' <summary>
    ''' A staff at Position 2 starts 2 * 16 = 32 pixels from the left.
    ''' </summary>
    Private Const BeatWidth As Integer = 16
    Private Const RowHeight As Integer = 32

    Private WithEvents Drawer As Drawing.GraphicDrawer
    Private _Tracks As Song
    ''' <summary>
    ''' Held while a phrase is added; the program hands in the lock that its play loop holds.
    ''' </summary>
    Public SongLock As New Object

    Public Event ActualStaffChanged(ByVal Staff As Staff)

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.Opaque, True)
        Drawer = New Drawing.GraphicDrawer(Me)
    End Sub

    ''' <summary>
    ''' The song shown; Nothing shows an empty view.
    ''' </summary>
    Public Property Tracks() As Song
        Get
            Return _Tracks
        End Get
        Set(ByVal value As Song)
            _Tracks = value
            UpdateAll()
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
    ''' The rows are laid out anew on every drawing, so a changed track list only needs a redraw.
    ''' </summary>
    Public Sub UpdateAll()
        UpdateDrawing()
    End Sub

    ''' <summary>
    ''' Puts each row into StaffTrack.DrawProps.Bounds and each block into Staff.DrawProps.Bounds,
    ''' which the mouse handlers then hit.
    ''' </summary>
    Private Sub LayOutStaffs()
        If IsNothing(_Tracks) Then Return
        Dim Row As Integer = 0
        For Each Track As VoiceTrack In _Tracks.Tracks
            For Each STrack As StaffTrack In Track.Tracks
                Dim Top As Integer = Row * RowHeight
                STrack.DrawProps.Bounds = New Rectangle(0, Top, ClientSize.Width, RowHeight)
                For Each Staff As Staff In STrack.Staffs
                    Staff.DrawProps.Bounds = New Rectangle(CInt(Staff.Position * BeatWidth), Top + 2, _
                        CInt(Staff.TrackDuration * BeatWidth), RowHeight - 4)
                Next
                Row += 1
            Next
        Next
    End Sub

    Private Sub Drawer_GraphicsUpdate(ByVal Area As Rectangle) Handles Drawer.GraphicsUpdate
        Dim G As Graphics = Drawer.Graphics
        G.Clear(BackColor)
        If IsNothing(_Tracks) Then Return
        LayOutStaffs()

        Using LinePen As New Pen(Color.FromArgb(45, 45, 45))
            ' A faint line every 4 beats.
            For X As Integer = 0 To Area.Width Step 4 * BeatWidth
                G.DrawLine(LinePen, X, 0, X, Area.Height)
            Next
            For Each Track As VoiceTrack In _Tracks.Tracks
                For Each STrack As StaffTrack In Track.Tracks
                    G.DrawLine(LinePen, 0, STrack.DrawProps.Bounds.Bottom - 1, Area.Width, STrack.DrawProps.Bounds.Bottom - 1)
                    For Each Staff As Staff In STrack.Staffs
                        Dim BlockColor As Color = Color.SteelBlue
                        If Staff.DrawProps.IsSelected Then BlockColor = Color.Orange
                        Drawer.DrawRectangle(BlockColor, Staff.DrawProps.Bounds)
                    Next
                Next
            Next
        End Using

        If _Tracks.Tracks.Count > 0 Then
            Dim PlayX As Integer = CInt(_Tracks.Tracks(0).RealtimePlayPosition * BeatWidth)
            G.DrawLine(Pens.White, PlayX, 0, PlayX, Area.Height)
        End If
    End Sub

    ''' <summary>
    ''' Returns the staff whose block holds the point, or Nothing.
    ''' </summary>
    Private Function GetStaffAt(ByVal Point As Point) As Staff
        If IsNothing(_Tracks) Then Return Nothing
        For Each Track As VoiceTrack In _Tracks.Tracks
            For Each STrack As StaffTrack In Track.Tracks
                For Each Staff As Staff In STrack.Staffs
                    If Staff.DrawProps.Bounds.Contains(Point) Then Return Staff
                Next
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Marks only this staff of the song selected and tells the listeners.
    ''' </summary>
    Private Sub SelectStaff(ByVal Selected As Staff)
        For Each Track As VoiceTrack In _Tracks.Tracks
            For Each STrack As StaffTrack In Track.Tracks
                For Each Staff As Staff In STrack.Staffs
                    Staff.DrawProps.IsSelected = Staff Is Selected
                Next
            Next
        Next
        UpdateDrawing()
        RaiseEvent ActualStaffChanged(Selected)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        Dim Staff As Staff = GetStaffAt(e.Location)
        If Not IsNothing(Staff) Then SelectStaff(Staff)
    End Sub

    ''' <summary>
    ''' On an empty place of a row, adds a 4/4 phrase of one bar in a natural key, starting at the
    ''' whole beat under the pointer.
    ''' </summary>
    Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)
        If IsNothing(_Tracks) OrElse Not IsNothing(GetStaffAt(e.Location)) Then Return
        For Each Track As VoiceTrack In _Tracks.Tracks
            For Each STrack As StaffTrack In Track.Tracks
                If STrack.DrawProps.Bounds.Contains(e.Location) Then
                    Dim Staff As New Staff
                    Staff.DefaultTime = New TimeSignature(4, 4)
                    Staff.KeySignature = New KeySignature
                    Staff.Position = e.X \ BeatWidth
                    Staff.AddBar(New Bar)
                    SyncLock SongLock
                        STrack.AddStaff(Staff)
                    End SyncLock
                    SelectStaff(Staff)
                    Return
                End If
            Next
        Next
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        UpdateDrawing()
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        UpdateDrawing()
    End Sub
End Class
