''' <summary>
''' Supplies a dark, mostly gray color scheme for WinForms tool strips and menus by overriding
''' ProfessionalColorTable properties, which the professional renderer reads when painting. GetGray
''' builds each neutral gray from a single byte. Many properties return another property instead of
''' a literal, so changing one root value such as ButtonCheckedGradientBegin also changes every
''' property that chains to it. The tool strip gradient darkens from 51 to 25, and selected items
''' lift to 108. Highlight properties use named colors rather than grays.
''' </summary>
Public Class DarkProffesionalColors
    Inherits ProfessionalColorTable
    Private BackColor As Color
    ''' <summary>
    ''' Color.FromArgb with three arguments gives an opaque color, and equal red, green and blue
    ''' make a neutral gray, so GetGray(76) yields RGB 76,76,76; the Byte parameter keeps each value
    ''' within 0 to 255.
    ''' </summary>
    Private Function GetGray(ByVal Value As Byte) As Color
        Return Color.FromArgb(Value, Value, Value)
    End Function
    Public Overrides ReadOnly Property SeparatorDark() As System.Drawing.Color
        Get
            Return GetGray(76)
        End Get
    End Property
    Public Overrides ReadOnly Property SeparatorLight() As System.Drawing.Color
        Get
            Return GetGray(153)
        End Get
    End Property
    Public Overrides ReadOnly Property ToolStripGradientBegin() As System.Drawing.Color
        Get
            ' The tool strip gradient darkens from 51 here through 38 at the middle to 25 at the
            ' end; menu strip, drop-down and image margin colors read these properties, so editing
            ' them restyles those areas too.
            Return GetGray(51)
        End Get
    End Property
    Public Overrides ReadOnly Property ToolStripGradientMiddle() As System.Drawing.Color
        Get
            Return GetGray(38)
        End Get
    End Property

    Public Overrides ReadOnly Property ToolStripGradientEnd() As System.Drawing.Color
        Get
            Return GetGray(25)
        End Get
    End Property

    Public Overrides ReadOnly Property ToolStripBorder() As System.Drawing.Color
        Get
            Return GetGray(73)
        End Get
    End Property

    ''' <summary>
    ''' This is the root value for the checked gradient: middle and end return this property, and
    ''' the pressed stops return the checked ones, so gray 23 flows into six button stops and three
    ''' menu-item pressed stops.
    ''' </summary>
    Public Overrides ReadOnly Property ButtonCheckedGradientBegin() As System.Drawing.Color
        Get
            Return GetGray(23)
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonCheckedGradientMiddle() As System.Drawing.Color
        Get
            Return Me.ButtonCheckedGradientBegin
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonCheckedGradientEnd() As System.Drawing.Color
        Get
            Return Me.ButtonCheckedGradientBegin
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonCheckedHighlight() As System.Drawing.Color
        Get
            ' Checked, pressed and selected highlights and their borders use saturated named
            ' colors rather than grays, so they stand out against the dark gradients.
            Return Color.Blue
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonCheckedHighlightBorder() As System.Drawing.Color
        Get
            Return Color.Cyan
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonPressedBorder() As System.Drawing.Color
        Get
            Return GetGray(25)
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonPressedGradientBegin() As System.Drawing.Color
        Get
            Return Me.ButtonCheckedGradientBegin
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonPressedGradientMiddle() As System.Drawing.Color
        Get
            Return Me.ButtonCheckedGradientMiddle
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonPressedGradientEnd() As System.Drawing.Color
        Get
            Return Me.ButtonCheckedGradientEnd
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonPressedHighlight() As System.Drawing.Color
        Get
            Return Color.Red
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonPressedHighlightBorder() As System.Drawing.Color
        Get
            Return Color.Yellow
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonSelectedBorder() As System.Drawing.Color
        Get
            Return GetGray(25)
        End Get
    End Property

    ''' <summary>
    ''' Selected buttons use 108, lighter than any strip gradient stop, and the selected middle, end
    ''' and every selected menu-item color return this value through property calls.
    ''' </summary>
    Public Overrides ReadOnly Property ButtonSelectedGradientBegin() As System.Drawing.Color
        Get
            Return GetGray(108)
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonSelectedGradientMiddle() As System.Drawing.Color
        Get
            Return Me.ButtonSelectedGradientBegin
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonSelectedGradientEnd() As System.Drawing.Color
        Get
            Return Me.ButtonSelectedGradientBegin
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonSelectedHighlight() As System.Drawing.Color
        Get
            Return Color.Green
        End Get
    End Property
    Public Overrides ReadOnly Property ButtonSelectedHighlightBorder() As System.Drawing.Color
        Get
            Return Color.LightBlue
        End Get
    End Property

    ''' <summary>
    ''' Menu borders are pure black, darker than any gray used in this table.
    ''' </summary>
    Public Overrides ReadOnly Property MenuBorder() As System.Drawing.Color
        Get
            Return Color.Black
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemBorder() As System.Drawing.Color
        Get
            Return Color.Black
        End Get
    End Property

    Public Overrides ReadOnly Property MenuStripGradientBegin() As System.Drawing.Color
        Get
            Return Me.ToolStripGradientBegin
        End Get
    End Property

    Public Overrides ReadOnly Property MenuStripGradientEnd() As System.Drawing.Color
        Get
            Return Me.ToolStripGradientEnd
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemPressedGradientBegin() As System.Drawing.Color
        Get
            Return Me.ButtonPressedGradientBegin
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemPressedGradientEnd() As System.Drawing.Color
        Get
            Return Me.ButtonPressedGradientEnd
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemPressedGradientMiddle() As System.Drawing.Color
        Get
            Return Me.ButtonPressedGradientMiddle
        End Get
    End Property

    ''' <summary>
    ''' Resolves through two property calls, first ButtonSelectedGradientMiddle and then
    ''' ButtonSelectedGradientBegin, and ends at gray 108.
    ''' </summary>
    Public Overrides ReadOnly Property MenuItemSelected() As System.Drawing.Color
        Get
            Return Me.ButtonSelectedGradientMiddle
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemSelectedGradientBegin() As System.Drawing.Color
        Get
            Return Me.ButtonSelectedGradientBegin
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemSelectedGradientEnd() As System.Drawing.Color
        Get
            Return Me.ButtonSelectedGradientEnd
        End Get
    End Property

    Public Overrides ReadOnly Property ToolStripDropDownBackground() As System.Drawing.Color
        Get
            ' Goes through MenuStripGradientBegin to ToolStripGradientBegin, so drop-down menus
            ' fill with gray 51.
            Return Me.MenuStripGradientBegin
        End Get
    End Property

    Public Overrides ReadOnly Property ImageMarginGradientBegin() As System.Drawing.Color
        Get
            Return Me.ToolStripGradientBegin
        End Get
    End Property

    Public Overrides ReadOnly Property ImageMarginGradientMiddle() As System.Drawing.Color
        Get
            Return Me.ToolStripGradientMiddle
        End Get
    End Property

    ''' <summary>
    ''' Returns ToolStripGradientMiddle rather than the end value, so both the middle and end image
    ''' margin stops are gray 38.
    ''' </summary>
    Public Overrides ReadOnly Property ImageMarginGradientEnd() As System.Drawing.Color
        Get
            Return Me.ToolStripGradientMiddle
        End Get
    End Property

End Class
