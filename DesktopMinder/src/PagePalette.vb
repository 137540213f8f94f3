Imports FenreVel

''' <summary>
''' The colors a page wears: the site's answered colors when a colors file has
''' them all, else the scheme the theme sheet names, else none at all.
''' </summary>
Friend NotInheritable Class PagePalette

    ''' <summary>The scheme a page's colors come from.</summary>
    Public ReadOnly Scheme As ColorScheme

    ''' <summary>Whether the colors come straight from the site's colors file.</summary>
    Public ReadOnly FromSite As Boolean

    ''' <summary>A name, not a value, standing for each color, a CSS variable - 'var(--accent02)'.</summary>
    Public ReadOnly UsesVariables As Boolean

    ''' <summary>The site's colors, when a colors file answered.</summary>
    Private ReadOnly Colors As SiteColors

    ''' <summary>The palette from a scheme and, when there is one, the site's colors.</summary>
    Private Sub New(NewScheme As ColorScheme, NewColors As SiteColors, AsVariables As Boolean)
        Scheme = NewScheme
        Colors = NewColors
        FromSite = NewColors IsNot Nothing
        ' Variables are used only when a colors file defines them, so a palette taken from the
        ' sheet always writes literal colors.
        UsesVariables = FromSite AndAlso AsVariables
    End Sub

    ''' <summary>The palette: the site's colors first, else the theme sheet's scheme, else Nothing.</summary>
    Public Shared Function Of_(ColorsFile As String, Sheet As String, AsVariables As Boolean) As PagePalette
        ' Any failure reading the colors file or the sheet gives Nothing, the same as finding no
        ' scheme.
        Try
            If Not String.IsNullOrEmpty(ColorsFile) Then
                Dim Asked As SiteColors = SiteColors.Open(ColorsFile)
                ' Site colors are used only when every shade of every slot resolves. A colors file
                ' with no Scheme then falls back to a Triad at 210.
                If Asked IsNot Nothing AndAlso HasPalette(Asked) Then Return New PagePalette(If(Asked.Scheme, New ColorScheme(SchemeKind.Triadic, 210)), Asked, AsVariables)
            End If
            Dim FromSheet As ColorScheme = Themes.SchemeIn(Themes.ReadSheet(Sheet).Css)
            If FromSheet IsNot Nothing Then Return New PagePalette(FromSheet, Nothing, False)
        Catch Ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>Whether the site's colors resolve every shade of every slot.</summary>
    Private Shared Function HasPalette(Opened As SiteColors) As Boolean
        For Each Piece As SchemeSlot In [Enum].GetValues(GetType(SchemeSlot))
            ' Each slot is checked at five shades, 0 to 4; one missing or unresolved shade rejects
            ' the whole file.
            For Step_ As Integer = 0 To 4
                Dim Role As ColorRole = Opened.Role(ColorScheme.ShadeName(Piece, Step_))
                If Role Is Nothing OrElse Not Role.Resolved.HasValue Then Return False
            Next
        Next
        Return True
    End Function

    ''' <summary>The color of a slot's shade, the site's when it has one, else the scheme's.</summary>
    Public Function ColorOf(Slot As SchemeSlot, Shade As Integer) As Color
        If Colors IsNot Nothing Then
            Dim Role As ColorRole = Colors.Role(ColorScheme.ShadeName(Slot, Shade))
            ' A missing role and an unresolved one both fall back to the scheme's shade.
            Dim Resolved As Color? = If(Role Is Nothing, CType(Nothing, Color?), Role.Resolved)
            If Resolved.HasValue Then Return Resolved.Value
        End If
        Return Scheme.Shade(Slot, Shade)
    End Function

    ''' <summary>Whether the scheme holds a slot as its own.</summary>
    Public Function IsOwn(Slot As SchemeSlot) As Boolean
        Return Scheme.IsOwn(Slot)
    End Function

    ''' <summary>A value the page writes - a variable standing for its color, else the color itself.</summary>
    Public Function CssOf(Slot As SchemeSlot, Shade As Integer) As String
        ' UsesVariables is true only after HasPalette passed, so every shade from 0 to 4 has its
        ' variable defined.
        If UsesVariables Then Return "var(--" & ColorScheme.ShadeName(Slot, Shade) & ")"
        Dim Colored As Color = ColorOf(Slot, Shade)
        ' Alpha is dropped and the hex is lowercase: R=18, G=52, B=86 gives "#123456".
        Return "#" & Colored.R.ToString("x2") & Colored.G.ToString("x2") & Colored.B.ToString("x2")
    End Function

End Class
