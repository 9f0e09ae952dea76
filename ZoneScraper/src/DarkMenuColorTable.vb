''' <summary>
''' Supplies a dark palette for Windows Forms menus by overriding ProfessionalColorTable colors; a
''' ToolStripProfessionalRenderer built with this table reads these properties when painting menus
''' and drop-downs, and any color left unoverridden keeps the base table's default.
''' </summary>
Public Class DarkMenuColorTable
    Inherits ProfessionalColorTable

    ''' <summary>
    ''' This navy matches the selection and separator colors, so the menu border blends with
    ''' highlighted items.
    ''' </summary>
    Public Overrides ReadOnly Property MenuBorder As Color
        Get
            Return Color.FromArgb(40, 48, 72)
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemSelected As Color
        Get
            Return Color.FromArgb(40, 48, 72)
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemBorder As Color
        Get
            ' Each channel is 20 higher than the selection fill, so a selected item's outline
            ' stays visible against it.
            Return Color.FromArgb(60, 68, 92)
        End Get
    End Property

    ''' <summary>
    ''' Begin and end match, so the selection gradient paints as a flat fill.
    ''' </summary>
    Public Overrides ReadOnly Property MenuItemSelectedGradientBegin As Color
        Get
            Return Color.FromArgb(40, 48, 72)
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemSelectedGradientEnd As Color
        Get
            Return Color.FromArgb(40, 48, 72)
        End Get
    End Property

    Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
        Get
            Return Color.FromArgb(19, 24, 37)
        End Get
    End Property

    ''' <summary>
    ''' All three image-margin stops equal the drop-down background, so the icon strip shows no
    ''' separate band.
    ''' </summary>
    Public Overrides ReadOnly Property ImageMarginGradientBegin As Color
        Get
            Return Color.FromArgb(19, 24, 37)
        End Get
    End Property

    Public Overrides ReadOnly Property ImageMarginGradientMiddle As Color
        Get
            Return Color.FromArgb(19, 24, 37)
        End Get
    End Property

    Public Overrides ReadOnly Property ImageMarginGradientEnd As Color
        Get
            Return Color.FromArgb(19, 24, 37)
        End Get
    End Property

    ''' <summary>
    ''' Dark and light separator colors match, so separators draw in one tone.
    ''' </summary>
    Public Overrides ReadOnly Property SeparatorDark As Color
        Get
            Return Color.FromArgb(40, 48, 72)
        End Get
    End Property

    Public Overrides ReadOnly Property SeparatorLight As Color
        Get
            Return Color.FromArgb(40, 48, 72)
        End Get
    End Property

End Class
