Namespace Drawing
    ''' <summary>
    ''' Draws on a back buffer the size of its control. Update raises GraphicsUpdate for the area
    ''' to draw, and Draw copies the buffer onto the control.
    ''' </summary>
    Public Class GraphicDrawer
        Inherits UIDrawer
        Private Control As Control
        Private Back As Bitmap
        Private BackGraphics As Graphics

        Public Event GraphicsUpdate(ByVal Area As Rectangle)

        Public Sub New(ByVal Control As Control)
            Me.Control = Control
        End Sub

        ''' <summary>
        ''' The back buffer's Graphics, made anew when the control's size has changed.
        ''' </summary>
        Public Overrides ReadOnly Property Graphics() As Graphics
            Get
                Dim Size As New Size(Math.Max(Control.ClientSize.Width, 1), Math.Max(Control.ClientSize.Height, 1))
                If IsNothing(Back) OrElse Back.Size <> Size Then
                    If Not IsNothing(Back) Then
                        BackGraphics.Dispose()
                        Back.Dispose()
                    End If
                    Back = New Bitmap(Size.Width, Size.Height)
                    BackGraphics = Graphics.FromImage(Back)
                End If
                Return BackGraphics
            End Get
        End Property

        Public Sub Update(ByVal Area As Rectangle)
            RaiseEvent GraphicsUpdate(Area)
        End Sub

        ''' <summary>
        ''' Copies the back buffer onto the control, on the control's thread.
        ''' </summary>
        Public Sub Draw()
            If Control.InvokeRequired Then
                Control.Invoke(New MethodInvoker(AddressOf Draw))
            ElseIf Not IsNothing(Back) Then
                Using G As Graphics = Control.CreateGraphics()
                    G.DrawImageUnscaled(Back, 0, 0)
                End Using
            End If
        End Sub
    End Class
End Namespace
