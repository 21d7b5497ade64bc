''' <summary>
''' Supplies a lighter gray scheme for WinForms tool strips by overriding ProfessionalColorTable
''' properties read by the professional renderer, with GetGray building opaque neutral grays from
''' one byte. Separators, the strip border, button borders and the named highlight colors match the
''' dark table, while gradients and fills are lighter. Only tool strip and button properties are
''' overridden here, so menu, drop-down and image margin colors fall back to the base table's
''' values. Checked, pressed and selected gradients each derive from a single root property, so one
''' change spreads to several stops.
''' </summary>
Public Class LightProffesionalColors
    Inherits ProfessionalColorTable
    Private BackColor As Color
    ''' <summary>
    ''' Equal channels give a neutral gray, so GetGray(170) is RGB 170,170,170 with full alpha.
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
            ' The strip gradient runs 170, 140, 127, lighter throughout than the dark table's 51,
            ' 38, 25.
            Return GetGray(170)
        End Get
    End Property
    Public Overrides ReadOnly Property ToolStripGradientMiddle() As System.Drawing.Color
        Get
            Return GetGray(140)
        End Get
    End Property

    Public Overrides ReadOnly Property ToolStripGradientEnd() As System.Drawing.Color
        Get
            Return GetGray(127)
        End Get
    End Property

    Public Overrides ReadOnly Property ToolStripBorder() As System.Drawing.Color
        Get
            Return GetGray(73)
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonCheckedGradientBegin() As System.Drawing.Color
        Get
            ' This is the root of the checked and pressed gradients: the checked middle and end
            ' return it, and the pressed stops return those, so gray 100 fills all six.
            Return GetGray(100)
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
            ' Reads ButtonCheckedGradientMiddle, which itself returns ButtonCheckedGradientBegin,
            ' so the result is still gray 100.
            Return Me.ButtonCheckedGradientMiddle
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

    ''' <summary>
    ''' Selected and pressed borders use 25, far darker than the 178 selected fill, so a selected
    ''' button's outline contrasts with its fill.
    ''' </summary>
    Public Overrides ReadOnly Property ButtonSelectedBorder() As System.Drawing.Color
        Get
            Return GetGray(25)
        End Get
    End Property

    ''' <summary>
    ''' Gray 178 is lighter than every strip gradient stop, so selected buttons brighten against the
    ''' strip; the middle and end repeat this value.
    ''' </summary>
    Public Overrides ReadOnly Property ButtonSelectedGradientBegin() As System.Drawing.Color
        Get
            Return GetGray(178)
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
End Class
