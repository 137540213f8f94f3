Imports FenreVel

''' <summary>
''' One colour variable inside Colors.css: its name, its current value, how it
''' is classified and where to find its line.
''' </summary>
Public NotInheritable Class ColorRole
    Private ReadOnly Owner As SiteColors
    Friend ReadOnly Line As SiteColorsLine
    ''' <summary>
    ''' ValueStart and ValueLength locate the value inside Line.Text, so a new value can be spliced
    ''' back into the line.
    ''' </summary>
    Friend ValueStart As Integer
    Friend ValueLength As Integer
    ''' <summary>
    ''' The value as read. Changed compares against it.
    ''' </summary>
    Friend OriginalRaw As String
    Private _raw As String
    Private _kind As ColorRoleKind
    Private _slot As SchemeSlot
    Private _shade As Integer

    Public ReadOnly VariableName As String
    Public ReadOnly Property Heading As String

    Friend Sub New(ByVal NewOwner As SiteColors, ByVal NewLine As SiteColorsLine, ByVal NewName As String, ByVal NewHeading As String, ByVal NewStart As Integer, ByVal NewRaw As String)
        Owner = NewOwner
        Line = NewLine
        VariableName = NewName
        _Heading = NewHeading
        ValueStart = NewStart
        ' NewRaw must not be Nothing. Its length fixes the span of the line that holds the value.
        ValueLength = NewRaw.Length
        OriginalRaw = NewRaw
        _raw = NewRaw
        ' Classify runs here, so Kind, Slot and Shade are set as soon as the role exists.
        Classify()
    End Sub

    ''' <summary>
    ''' The name without its --clr_ prefix, or without the leading -- otherwise.
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            ' "--clr_folder_active" gives "folder_active"; "--accent" gives "accent". VariableName
            ' needs at least two characters.
            If IsRole Then Return VariableName.Substring("--clr_".Length)
            Return VariableName.Substring(2)
        End Get
    End Property

    ''' <summary>
    ''' True when the variable name starts with --clr_.
    ''' </summary>
    Public ReadOnly Property IsRole As Boolean
        Get
            Return VariableName.StartsWith("--clr_", System.StringComparison.Ordinal)
        End Get
    End Property

    ''' <summary>
    ''' The part of the name before the first underscore: "folder" for folder_active,
    ''' "tags" for tags_row. Returns the whole name when there is no underscore.
    ''' </summary>
    Public ReadOnly Property Area As String
        Get
            Dim Underscore As Integer = Name.IndexOf("_"c)
            If Underscore >= 0 Then Return Name.Substring(0, Underscore)
            Return Name
        End Get
    End Property

    ''' <summary>
    ''' The part after the first underscore: "active" for folder_active. Returns an
    ''' empty string when there is no underscore.
    ''' </summary>
    Public ReadOnly Property Part As String
        Get
            Dim Underscore As Integer = Name.IndexOf("_"c)
            If Underscore >= 0 Then Return Name.Substring(Underscore + 1)
            Return ""
        End Get
    End Property

    Public ReadOnly Property Raw As String
        Get
            Return _raw
        End Get
    End Property

    Public ReadOnly Property Kind As ColorRoleKind
        Get
            Return _kind
        End Get
    End Property

    ''' <summary>
    ''' The scheme slot found when the value was classified.
    ''' </summary>
    Public ReadOnly Property Slot As SchemeSlot
        Get
            Return _slot
        End Get
    End Property

    ''' <summary>
    ''' The shade found when the value was classified.
    ''' </summary>
    Public ReadOnly Property Shade As Integer
        Get
            Return _shade
        End Get
    End Property

    ''' <summary>
    ''' True for a pinned role or a neutral role.
    ''' </summary>
    Public ReadOnly Property IsPinned As Boolean
        Get
            Return _kind = ColorRoleKind.Pinned OrElse _kind = ColorRoleKind.Neutral
        End Get
    End Property

    Public ReadOnly Property Changed As Boolean
        Get
            ' The comparison is ordinal, so a change of letter case alone counts as changed.
            Return Not String.Equals(_raw, OriginalRaw, System.StringComparison.Ordinal)
        End Get
    End Property

    ''' <summary>
    ''' What this role draws right now. Nothing when the value cannot be resolved
    ''' to a plain colour.
    ''' </summary>
    Public ReadOnly Property Resolved As Color?
        Get
            ' Resolved again on every read and never cached, so it reflects the current value.
            Return Owner.ResolveColor(Me, 0)
        End Get
    End Property

    Friend Sub SetRaw(ByVal NewRaw As String)
        ' _raw is set before Classify, so Kind, Slot and Shade always describe the new value.
        _raw = NewRaw
        Classify()
    End Sub

    Private Sub Classify()
        ' Slot and Shade are set only through this call, together with Kind.
        _kind = SiteColors.KindOf(_raw, _slot, _shade)
    End Sub

    Public Overrides Function ToString() As String
        ' Shows the current value, not OriginalRaw.
        Return VariableName & ": " & _raw
    End Function
End Class

''' <summary>
''' A pairing that may not read cleanly: a role and the surface behind it.
''' </summary>
Public NotInheritable Class ColorTrouble
    Public ReadOnly Role As ColorRole
    Public ReadOnly Background As ColorRole
    Public ReadOnly Contrast As Double

    Friend Sub New(ByVal NewRole As ColorRole, ByVal NewBackground As ColorRole, ByVal NewContrast As Double)
        Role = NewRole
        Background = NewBackground
        Contrast = NewContrast
    End Sub
End Class

''' <summary>
''' One line of Colors.css kept whole, with its terminator, so that the file can
''' be written back.
''' </summary>
Friend NotInheritable Class SiteColorsLine
    Public Text As String
    ''' <summary>
    ''' Kept per line, so each line is written back with the ending it was read with.
    ''' </summary>
    Public Terminator As String

    Public Sub New(ByVal NewText As String, ByVal NewTerminator As String)
        Text = NewText
        Terminator = NewTerminator
    End Sub
End Class
