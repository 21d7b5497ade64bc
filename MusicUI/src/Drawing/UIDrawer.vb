' Fills rectangles on a Graphics surface that a subclass supplies, then shades each fill with a
' vertical black gradient. DrawRectangle paints a half-pixel-shifted copy of the rectangle with a
' solid brush, then calls the private gradient helper over the unshifted rectangle.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace Drawing
    Public MustInherit Class UIDrawer
        Public MustOverride ReadOnly Property Graphics() As Graphics

#Region "Utility Methods"

        Private Sub DrawDarkGradient(ByVal Rect As Rectangle)
            DrawDarkGradient(1.0F, False, Rect)
        End Sub

        ''' <summary>
        ''' With Inverse false the gradient runs from transparent at the top to black at alpha
        ''' Alpha*60 at the bottom (Alpha 1 gives 60 of 255); Inverse true reverses the direction.
        ''' </summary>
        Private Sub DrawDarkGradient(ByVal Alpha As Single, ByVal Inverse As Boolean, ByVal Rect As Rectangle)
            Dim c1, c2, c3 As Color

            c1 = Color.FromArgb(CInt(Alpha * 60.0F), 0, 0, 0)
            c3 = Color.FromArgb(0, 0, 0, 0)

            If Inverse Then
                c2 = c3
            Else
                c2 = c1
                c1 = c3
            End If

            Dim Brush As New LinearGradientBrush(Rect, c1, c2, LinearGradientMode.Vertical)

            Graphics.FillRectangle(Brush, Rect)
            Brush.Dispose()
        End Sub

#End Region

        Public Sub DrawRectangle(ByVal Color As Color, ByVal Rect As Rectangle)

            ' The 0.5 offset shifts the fill half a pixel right and down, keeping the size.
            Dim newRect As New System.Drawing.RectangleF(Rect.X + 0.5, Rect.Y + 0.5, Rect.Width, Rect.Height)

            Dim Fill As New SolidBrush(Color)
            Graphics.FillRectangle(Fill, newRect)
            Fill.Dispose()

            DrawDarkGradient(Rect)
        End Sub

    End Class
End Namespace
