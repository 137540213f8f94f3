Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports FenreVel

''' <summary>A site's colour scheme, held as the declarations of the custom
'''  properties of :root in its SiteColors.css, with the structure of the
'''  comment blocks above them: a Colour scheme block at the top, then the
'''  Palette block it was made from.</summary>
Public NotInheritable Class SiteColors
    Private ReadOnly Lines As New List(Of SiteColorsLine)
    Private ReadOnly Found As New List(Of ColorRole)
    ''' <summary>
    ''' Ordinal, so the custom property names match with case, as CSS reads them.
    ''' </summary>
    Private ReadOnly ByName As New Dictionary(Of String, ColorRole)(StringComparer.Ordinal)
    Private RootLine As SiteColorsLine
    Private HasBom As Boolean
    ''' <summary>
    ''' CRLF is kept for a file that holds no line break.
    ''' </summary>
    Private Ending As String = vbCrLf
    Private Indent As String = vbTab
    Private Inserted As Boolean
    Private StampTime As Date
    Private StampLength As Long

    Public ReadOnly Property Path As String

    ' The contrast a text colour must reach on its background to count as
    ' readable.
    Public Const ReadableContrast As Double = 4.5
    Private Const NeutralChroma As Double = 0.08

    Private Shared ReadOnly SchemeNames As String() = {"--scheme_Kind", "--scheme_Hue", "--scheme_Angle", "--scheme_Saturation", "--scheme_Lightness"}
    Private Shared ReadOnly TextParts As String() = {"Text", "Link", "Heading", "Accent"}
    Private Shared ReadOnly StandardMap As (Name As String, Slot As SchemeSlot, Shade As Integer)() = {
        ("Header_Background", SchemeSlot.Primary, 1),
        ("Header_Text", SchemeSlot.Primary, 4),
        ("Header_Link", SchemeSlot.Secondary, 3),
        ("Header_Accent", SchemeSlot.Complement, 3),
        ("Nav_Link", SchemeSlot.Complement, 4),
        ("Sidebar_Background", SchemeSlot.Secondary, 1),
        ("Sidebar_Text", SchemeSlot.Secondary, 4),
        ("Sidebar_Link", SchemeSlot.Primary, 4),
        ("Sidebar_Accent", SchemeSlot.Primary, 3),
        ("Sidebar_Heading", SchemeSlot.Complement, 3),
        ("Sidebar_Button", SchemeSlot.Complement, 2),
        ("Content_Heading", SchemeSlot.Primary, 3),
        ("Panel_Background", SchemeSlot.Complement, 0),
        ("Panel_Accent", SchemeSlot.Secondary, 1),
        ("Table_Background", SchemeSlot.Complement, 1)}
    ''' <summary>
    ''' The lookbehind stops a name from matching inside a longer word. The value stops at the first
    ''' semicolon or the line end, and its lazy match leaves trailing spaces outside the recorded
    ''' span.
    ''' </summary>
    Private Shared ReadOnly Declaration As New Regex("(?<![\w-])(?<name>--[A-Za-z0-9_-]+)\s*:\s*(?<value>[^;]*?)\s*(?:;|$)", RegexOptions.CultureInvariant)
    Private Shared ReadOnly SlotNames As String = "(?<slot>Primary|Secondary|Tertiary|Complement)(?<shade>[0-4])"
    ''' <summary>
    ''' Managed means exactly var(--Slot0) to var(--Slot4), with no fallback.
    ''' </summary>
    Private Shared ReadOnly ManagedValue As New Regex("^var\(\s*--" & SlotNames & "\s*\)$", RegexOptions.CultureInvariant)
    Private Shared ReadOnly VarValue As New Regex("^var\(\s*(?<name>--[A-Za-z0-9_-]+)\s*(?:,\s*(?<fallback>.+?))?\s*\)$", RegexOptions.CultureInvariant)

    Private Sub New(NewPath As String)
        _Path = NewPath
    End Sub

    ''' <summary>The SiteColors.css in a site's Design\Styles folder, or the
    ''' empty string. Any name ending SiteColors.css holds.</summary>
    Public Shared Function FileOf(Site As String) As String
        If String.IsNullOrWhiteSpace(Site) Then Return ""
        Try
            Dim Styles = IO.Path.Combine(Site, "Design", "Styles")
            If Not Directory.Exists(Styles) Then Return ""
            Dim Files = Directory.GetFiles(Styles, "*SiteColors.css")
            ' Several matches are sorted, so the file chosen does not depend on the order the
            ' folder lists them in.
            Array.Sort(Files, StringComparer.OrdinalIgnoreCase)
            Return If(Files.Length = 0, "", Files(0))
        Catch Exc As Exception
            Return ""
        End Try

    End Function

    Public Shared Function Open(Path As String) As SiteColors
        Try
            If String.IsNullOrEmpty(Path) OrElse Not File.Exists(Path) Then Return Nothing
            ' The stamp is taken before the read; a Save that finds it moved
            ' knows the file was written since.
            Dim Stamp = New FileInfo(Path)
            Stamp.Refresh()
            Dim Data = File.ReadAllBytes(Path)
            Dim This As New SiteColors(Path) With {
                .StampTime = Stamp.LastWriteTimeUtc,
                .StampLength = Stamp.Length}
            ' The byte order mark is remembered so Save writes it back as it was.
            This.HasBom = Data.Length >= 3 AndAlso Data(0) = &HEF AndAlso Data(1) = &HBB AndAlso Data(2) = &HBF
            Dim Text = Encoding.UTF8.GetString(Data, If(This.HasBom, 3, 0), Data.Length - If(This.HasBom, 3, 0))
            This.Parse(Text)
            ' A file without a :root block does not open.
            Return If(This.RootLine Is Nothing, Nothing, This)
        Catch Exc As Exception
            Return Nothing
        End Try

    End Function

    Private Sub Parse(Text As String)
        ' Each line is kept whole, down to its own ending, so a save can put
        ' only the lines that changed under new text. A declaration that has
        ' been commented out is not a colour on the site: a copy of the text
        ' is handed to the declaration reader with comments blanked to the
        ' same length, so the positions it reports are still positions in the
        ' line as it is written.
        Dim Cursor As Integer
        Dim First As Boolean = True
        Do While Cursor < Text.Length
            Dim NewLine = Text.IndexOf(ControlChars.Lf, Cursor)
            Dim Body As String
            Dim End_ As String
            If NewLine < 0 Then
                Body = Text.Substring(Cursor)
                End_ = ""
                Cursor = Text.Length
            ElseIf NewLine > Cursor AndAlso Text(NewLine - 1) = ControlChars.Cr Then
                Body = Text.Substring(Cursor, NewLine - 1 - Cursor)
                End_ = ControlChars.CrLf
                Cursor = NewLine + 1
            Else
                Body = Text.Substring(Cursor, NewLine - Cursor)
                End_ = ControlChars.Lf
                Cursor = NewLine + 1
            End If
            If First AndAlso End_ <> "" Then
                ' The file's line ending is taken from its first line break. A file with none
                ' keeps CRLF.
                Ending = End_
                First = False
            End If
            Lines.Add(New SiteColorsLine(Body, End_))
        Loop

        Dim InComment = False, OnOwnLine = False
        Dim Note As New StringBuilder
        Dim Heading = ""
        Dim InRoot = False, Finished = False
        For Each Line In Lines
            If Finished Then Exit For
            Dim Stripped As New StringBuilder(Line.Text.Length)
            Dim Position As Integer = 0
            Do While Position < Line.Text.Length
                If InComment Then
                    If Position + 1 < Line.Text.Length AndAlso
                            Line.Text(Position) = "*"c AndAlso Line.Text(Position + 1) = "/"c Then
                        InComment = False
                        ' The comment's delimiters are blanked too, two spaces for two characters.
                        Stripped.Append("  ")
                        Position += 2
                        If OnOwnLine Then Heading = HeadingOf(Note.ToString, Heading)
                        Note.Clear()
                    Else
                        Note.Append(Line.Text(Position))
                        Stripped.Append(" "c)
                        Position += 1
                    End If
                ElseIf Position + 1 < Line.Text.Length AndAlso
                        Line.Text(Position) = "/"c AndAlso Line.Text(Position + 1) = "*"c Then
                    InComment = True
                    ' Only a comment with nothing but whitespace before it on its line can name a
                    ' heading; a comment trailing a declaration cannot.
                    OnOwnLine = Line.Text.Substring(0, Position).Trim = ""
                    Stripped.Append("  ")
                    Position += 2
                Else
                    Stripped.Append(Line.Text(Position))
                    Position += 1
                End If
            Loop
            ' The line break is kept in the note so HeadingOf can tell the comment's first line
            ' from the rest.
            If InComment Then Note.Append(ControlChars.Lf)
            Dim Plain = Stripped.ToString
            If Not InRoot Then
                ' Only the first :root whose opening brace is on the same line opens the block.
                ' Declarations on that line itself are not read.
                If RootLine Is Nothing AndAlso Plain.Contains(":root") AndAlso Plain.Contains("{") Then
                    InRoot = True
                    RootLine = Line
                End If
            ElseIf Plain.TrimStart.StartsWith("}", StringComparison.Ordinal) Then
                Finished = True
            Else
                Dim Indentation = Line.Text.Substring(0, Line.Text.Length - Line.Text.TrimStart.Length)
                For Each Match As Match In Declaration.Matches(Plain)
                    Dim Value = Match.Groups("value")
                    ' An empty value, as in "--x: ;", is not a variable.
                    If Value.Length = 0 Then Continue For
                    ' The first indented declaration sets the indent that inserted lines use.
                    ' Without one, inserted lines use a tab.
                    If Found.Count = 0 AndAlso Indentation <> "" Then Indent = Indentation
                    ' The position comes from the blanked copy, but the text comes from the line
                    ' as written; the two line up because blanking keeps every length.
                    Dim Entry As New ColorRole(Me, Line, Match.Groups("name").Value, Heading, Value.Index,
                            Line.Text.Substring(Value.Index, Value.Length))
                    Found.Add(Entry)
                    ' A name declared twice stays twice in Found, but the later declaration wins
                    ' the lookup by name.
                    ByName(Entry.VariableName) = Entry
                Next
            End If
        Next
    End Sub

    Private Shared Function HeadingOf(Comment As String, Earlier As String) As String
        ' The first line of the comment holds the name of the block; a
        ' comment whose first line reads as a sentence keeps the heading of
        ' the block before it.
        For Each Piece In Comment.Split(ControlChars.Lf)
            Dim Line = Piece.Trim.Trim("*"c, "/"c, " "c, ControlChars.Tab, ControlChars.Cr)
            If Line = "" Then Continue For
            ' "PALETTE" becomes the heading. "Five shades of each hue, numbered..." is over 40
            ' characters, so the earlier heading is kept. Only the first non-empty line decides.
            If Line.Length <= 40 AndAlso Not Line.EndsWith("."c) AndAlso Not Line.Contains(": ") Then Return Line
            Return Earlier
        Next
        Return Earlier

    End Function

    Public ReadOnly Property Variables As IReadOnlyList(Of ColorRole)
        Get
            Return Found

        End Get
    End Property

    Public ReadOnly Property Roles As List(Of ColorRole)
        Get
            Return Found.Where(Function(R) R.IsRole).ToList

        End Get
    End Property

    ''' <summary>The role a name belongs to: a name with its leading dashes
    ''' is looked up as it stands, a bare one with the clr_ prefix first and
    ''' then without it.</summary>
    Public Function Role(Name As String) As ColorRole
        If String.IsNullOrEmpty(Name) Then Return Nothing
        Dim Found As ColorRole = Nothing
        If Name.StartsWith("--", StringComparison.Ordinal) Then
            ByName.TryGetValue(Name, Found)
            Return Found

        End If
        ' "Header_Text" looks up "--clr_Header_Text", then "--Header_Text".
        If ByName.TryGetValue("--clr_" & Name, Found) Then Return Found
        If ByName.TryGetValue("--" & Name, Found) Then Return Found
        Return Nothing

    End Function

    Friend Shared Function KindOf(Raw As String, ByRef Slot As SchemeSlot, ByRef Shade As Integer) As ColorRoleKind
        ' On a value that is not managed, Slot and Shade stay at their defaults.
        Slot = Nothing : Shade = Nothing
        Dim Managed = ManagedValue.Match(Raw.Trim)
        If Managed.Success Then
            Slot = CType([Enum].Parse(GetType(SchemeSlot), Managed.Groups("slot").Value), SchemeSlot)
            Shade = Integer.Parse(Managed.Groups("shade").Value, CultureInfo.InvariantCulture)
            Return ColorRoleKind.Managed

        End If
        Dim C As Color = Nothing
        If Not TryParseColor(Raw, C) Then Return ColorRoleKind.Other
        ' The channel spread is measured against 255. rgb(120,128,125) spreads 8, and 8/255 is
        ' about 0.031, so it is Neutral. A spread of 20 is still neutral; 21 (0.082) is Solid.
        ' Alpha plays no part.
        Return If((Math.Max(C.R, Math.Max(C.G, C.B)) - Math.Min(C.R, Math.Min(C.G, C.B))) / 255.0 < NeutralChroma,
            ColorRoleKind.Neutral, ColorRoleKind.Solid)

    End Function

    ''' <summary>A value that may be written to hold the colour it holds
    ''' now: a #hex, an rgb, a named colour. Not a reference to another
    ''' variable.</summary>
    Public Shared Function TryParseColor(Text As String, ByRef Result As Color) As Boolean
        Result = Color.Empty
        If Text Is Nothing Then Return False
        Dim Value = Text.Trim
        If Value = "" Then Return False
        If Value(0) = "#"c Then Return TryParseHex(Value.Substring(1), Result)
        Dim Function_ = Value.ToLowerInvariant
        If Function_.StartsWith("rgb(", StringComparison.Ordinal) OrElse Function_.StartsWith("rgba(", StringComparison.Ordinal) Then
            If Not Function_.EndsWith(")", StringComparison.Ordinal) Then Return False
            Dim Inside = Function_.Substring(Function_.IndexOf("("c) + 1, Function_.Length - Function_.IndexOf("("c) - 2)
            ' Splitting on commas, spaces and a slash accepts both "rgb(1,2,3)" and "rgb(1 2 3 /
            ' 50%)". Either form needs three or four parts.
            Dim Parts = Inside.Split({","c, " "c, "/"c}, StringSplitOptions.RemoveEmptyEntries)
            If Parts.Length < 3 OrElse Parts.Length > 4 Then Return False
            Dim Amounts(2) As Integer
            For Index = 0 To 2
                Dim Number As Double
                If Not TryNumber(Parts(Index), 255, Number) Then Return False
                ' A channel is a number from 0 to 255 or a percent of 255. CInt rounds half to
                ' even, so 50% (127.5) becomes 128.
                Amounts(Index) = ClampByte(CInt(Number))

            Next
            Dim Alpha = 1.0
            ' Alpha is a number from 0 to 1 or a percent; 50% gives 0.5, and 0.5 × 255 becomes
            ' 128.
            If Parts.Length = 4 AndAlso Not TryNumber(Parts(3), 1, Alpha) Then Return False
            Result = Color.FromArgb(ClampByte(CInt(Alpha * 255)), Amounts(0), Amounts(1), Amounts(2))
            Return True

        End If
        If Function_ = "transparent" Then
            Result = Color.FromArgb(0, 0, 0, 0)
            Return True

        End If
        If Function_ = "rebeccapurple" Then
            Result = Color.FromArgb(255, &H66, &H33, &H99)
            Return True

        End If
        ' A value holding digits, dashes or spaces is never taken for a name.
        If Not Function_.All(Function(Ch As Char) Ch >= "a"c AndAlso Not Ch > "z"c) Then Return False
        ' "lightgrey" is looked up as "lightgray". System colours are refused because they follow
        ' the Windows settings.
        Dim Named = Color.FromName(Function_.Replace("grey", "gray"))
        If Not Named.IsKnownColor OrElse Named.IsSystemColor Then Return False
        ' The colour is rebuilt from its channels, so it no longer carries the known-colour name
        ' that Color.Equals would compare.
        Result = Color.FromArgb(255, Named.R, Named.G, Named.B)
        Return True

    End Function

    Private Shared Function TryParseHex(Digits As String, ByRef Result As Color) As Boolean
        If Not Digits.All(Function(Ch As Char) Uri.IsHexDigit(Ch)) Then Return False
        Dim Full As String
        Select Case Digits.Length
            Case 3, 4
                ' Short forms double each digit: "f80" becomes "ff8800", and "f808" becomes
                ' "ff880088" with an alpha of 0x88.
                Full = String.Concat(Digits.Select(Function(Ch As Char) New String(Ch, 2)))
            Case 6, 8
                Full = Digits
            Case Else
                Return False
        End Select
        Dim R = Integer.Parse(Full.Substring(0, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture)
        Dim G = Integer.Parse(Full.Substring(2, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture)
        Dim B = Integer.Parse(Full.Substring(4, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture)
        Dim A = If(Full.Length = 8, Integer.Parse(Full.Substring(6, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture), 255)
        Result = Color.FromArgb(A, R, G, B)
        Return True

    End Function

    Private Shared Function TryNumber(Text As String, Full As Double, ByRef Value As Double) As Boolean
        Dim Percent = Text.EndsWith("%", StringComparison.Ordinal)
        If Not Double.TryParse(If(Percent, Text.Substring(0, Text.Length - 1), Text),
                NumberStyles.Float, CultureInfo.InvariantCulture, Value) Then Return False
        ' A percent is taken of Full: "50%" of 255 is 127.5. The result is clamped to 0 through
        ' Full, so a negative value becomes 0.
        If Percent Then Value = Value / 100 * Full
        Value = Math.Max(0, Math.Min(Full, Value))
        Return True

    End Function

    Private Shared Function ClampByte(Value As Integer) As Integer
        Return Math.Max(0, Math.Min(255, Value))

    End Function

    Friend Function ResolveColor(Variable As ColorRole, Depth As Integer) As Color?
        ' A value written as var(--name, fallback) is read through the
        ' variable it names, or else on its fallback. Deeper than eight hops
        ' is a loop.
        If Depth > 8 Then Return Nothing
        Dim Parsed As Color
        If TryParseColor(Variable.Raw, Parsed) Then Return Parsed
        Dim Use = VarValue.Match(Variable.Raw.Trim)
        If Not Use.Success Then Return Nothing
        Dim Other As ColorRole = Nothing
        ' The fallback is used only when the named variable is not in the file; a named variable
        ' that exists but does not resolve gives Nothing. A loop such as --a: var(--b) with --b:
        ' var(--a) stops at the depth limit.
        If ByName.TryGetValue(Use.Groups("name").Value, Other) Then Return ResolveColor(Other, Depth + 1)
        If Use.Groups("fallback").Success AndAlso TryParseColor(Use.Groups("fallback").Value, Parsed) Then Return Parsed
        Return Nothing

    End Function

    Public ReadOnly Property Scheme As ColorScheme
        Get
            Dim KindRole = Role("scheme_Kind")
            Dim HueRole = Role("scheme_Hue")
            If KindRole Is Nothing OrElse HueRole Is Nothing Then Return Nothing
            Dim Kind_ As SchemeKind
            ' Kind is read ignoring case. A kind that is not a SchemeKind means no scheme.
            If Not [Enum].TryParse(KindRole.Raw.Trim, True, Kind_) Then Return Nothing
            Dim Hue As Double
            If Not Double.TryParse(HueRole.Raw.Trim, NumberStyles.Float, CultureInfo.InvariantCulture, Hue) Then Return Nothing

            Dim Result As New ColorScheme(Kind_, Hue)
            Dim Value As Double
            Dim AngleRole = Role("scheme_Angle")
            If AngleRole IsNot Nothing AndAlso Double.TryParse(AngleRole.Raw.Trim, NumberStyles.Float, CultureInfo.InvariantCulture, Value) Then Result.Angle = Value
            If ReadFraction(Role("scheme_Saturation"), Value) Then Result.Saturation = Value
            If ReadFraction(Role("scheme_Lightness"), Value) Then Result.Lightness = Value
            If Kind_ = SchemeKind.Custom Then ReadBases(Result)
            Return Result

        End Get
    End Property

    Private Sub ReadBases(Result As ColorScheme)
        Dim BaseColor As Color = Color.Empty
        Dim Primary = Role(ColorScheme.ShadeName(SchemeSlot.Primary, 0))
        ' The primary base is set first because every other slot is compared against it.
        If Primary IsNot Nothing AndAlso TryParseColor(Primary.Raw, BaseColor) Then Result.SetBase(SchemeSlot.Primary, BaseColor)
        For Each Slot As SchemeSlot In [Enum].GetValues(GetType(SchemeSlot))
            If Slot = SchemeSlot.Primary Then Continue For
            Dim Shade As Color = Color.Empty
            Dim Variable = Role(ColorScheme.ShadeName(Slot, 0))
            If Variable IsNot Nothing AndAlso TryParseColor(Variable.Raw, Shade) Then
                ' A slot whose shade 0 matches the primary's base gets no base of its own. So does
                ' one whose shade 0 is missing or is not a colour.
                If Shade.ToArgb <> Result.Shade(SchemeSlot.Primary, 0).ToArgb() Then
                    Result.SetBase(Slot, Shade)
                    Continue For

                End If
            End If
            Result.SetBase(Slot, Nothing)

        Next
    End Sub

    Private Shared Function ReadFraction(Variable As ColorRole, ByRef Value As Double) As Boolean
        If Variable Is Nothing Then Return False
        Dim Text = Variable.Raw.Trim
        Dim Percent = Text.EndsWith("%", StringComparison.Ordinal)
        If Percent Then Text = Text.Substring(0, Text.Length - 1)
        If Not Double.TryParse(Text, NumberStyles.Float, CultureInfo.InvariantCulture, Value) Then Return False
        ' A saturation is written as 0.79 or as 79%; a bare number over one,
        ' 91 say, is a percent.
        If Percent OrElse Value > 1 Then Value /= 100
        Return True

    End Function

    Public Function Assign(RoleName As String, Slot As SchemeSlot, Shade As Integer) As Boolean
        ' Only shades 0 to 4 exist on the wheel.
        If Shade < 0 OrElse Shade > 4 Then Return False
        Dim This = Role(RoleName)
        If This Is Nothing Then Return False
        This.SetRaw("var(--" & ColorScheme.ShadeName(Slot, Shade) & ")")
        Return True

    End Function

    Public Function Pin(RoleName As String, Color As Color) As Boolean
        Dim This = Role(RoleName)
        If This Is Nothing Then Return False
        This.SetRaw(HexOf(Color))
        Return True

    End Function

    ''' <summary>Writes a colour that is not on the wheel as text: a #hex,
    ''' or an rgb that carries an alpha.</summary>
    Public Function PinText(RoleName As String, CssText As String) As Boolean
        Dim This = Role(RoleName)
        If This Is Nothing Then Return False
        Dim Text = If(CssText, "").Trim
        ' Anything with a semicolon, a brace or a line break in it would
        ' escape the value and write past the declaration it was meant to sit
        ' in.
        If Text = "" OrElse Text.IndexOfAny({";"c, "{"c, "}"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then Return False
        This.SetRaw(Text)
        Return True

    End Function

    Private Shared Function HexOf(C As Color) As String
        ' A colour that is not opaque gets its alpha as two more hex digits: 80 for an alpha of
        ' 128.
        If C.A <> 255 Then Return SuperColors.ToHex(C, False) & C.A.ToString("X2", CultureInfo.InvariantCulture)
        Return SuperColors.ToHex(C, False)

    End Function

    ''' <summary>Writes the colour scheme block, and the palette made from
    ''' it. A shade that holds the same colour under the old scheme is left
    ''' as it is written.</summary>
    Public Sub SetScheme(NewScheme As ColorScheme)
        If NewScheme Is Nothing Then Throw New ArgumentNullException(NameOf(NewScheme))
        ' The old scheme is read before anything is written, so the comparison is against the
        ' file's values.
        Dim Prior = Scheme
        Dim Body As New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)("--scheme_Kind", NewScheme.Kind.ToString),
            New KeyValuePair(Of String, String)("--scheme_Hue", Number(NewScheme.Hue)),
            New KeyValuePair(Of String, String)("--scheme_Angle", Number(NewScheme.Angle)),
            New KeyValuePair(Of String, String)("--scheme_Saturation", Number(NewScheme.Saturation * 100) & "%"),
            New KeyValuePair(Of String, String)("--scheme_Lightness", Number(NewScheme.Lightness * 100) & "%")}
        Dim Palette As New List(Of KeyValuePair(Of String, String))
        Dim [Overrides] As New HashSet(Of String)(StringComparer.Ordinal)
        For Each Slot As SchemeSlot In [Enum].GetValues(GetType(SchemeSlot))
            For Shade = 0 To 4
                Dim Name = "--" & ColorScheme.ShadeName(Slot, Shade)
                Dim Raw = NewScheme.Shade(Slot, Shade)
                Palette.Add(New KeyValuePair(Of String, String)(Name, SuperColors.ToHex(Raw, False)))
                ' A shade whose colour is the same under the old scheme is left as written, so a
                ' named or rgb form in the file survives.
                If Prior IsNot Nothing AndAlso Prior.Shade(Slot, Shade).ToArgb = Raw.ToArgb Then
                    [Overrides].Add(Name)
                End If
            Next
        Next

        SetGroup(Body, "SCHEME", Nothing,
            {"What the palette below was made from. Four hues: the primary,",
             "one at the angle from it, and the two opposite those."}, Nothing)
        SetPalette(Palette, [Overrides])
    End Sub

    Private Sub SetPalette(Palette As List(Of KeyValuePair(Of String, String)), Leave As HashSet(Of String))
        ' A palette that is not in the file yet opens under the last line of
        ' the colour scheme block.
        Dim Anchor As ColorRole = Nothing
        ' The anchor is the last name in SchemeNames order that the file has, not the last in file
        ' order.
        For Each SchemeName In SchemeNames
            Dim Found_ As ColorRole = Nothing
            If ByName.TryGetValue(SchemeName, Found_) Then Anchor = Found_
        Next
        SetGroup(Palette, "PALETTE", If(Anchor Is Nothing, Nothing, Anchor.Line),
            {"Five shades of each hue, numbered as Paletton numbers them:",
             "0 the base, 1 the lightest, 2 light, 3 dark, 4 the darkest."}, Leave)

    End Sub

    ''' <summary>Completes the palette for a file that lacks it, or lacks
    ''' some of its shades. A file with none of it gets the colour scheme
    ''' block as well.</summary>
    Public Sub EnsurePalette(Fallback As ColorScheme)
        ' The file's own wheel is the palette's first choice: the scheme
        ' passed in may be from another site altogether. It fills the gap
        ' only where the file carries no wheel, or carries one of no kind
        ' that is known.
        Dim Use = If(Scheme, Fallback)
        If Use Is Nothing Then Return

        Dim Wheel As New List(Of String)
        Dim Palette As New List(Of KeyValuePair(Of String, String))
        For Each Slot As SchemeSlot In [Enum].GetValues(GetType(SchemeSlot))
            For Shade = 0 To 4
                Dim Name = "--" & ColorScheme.ShadeName(Slot, Shade)
                Wheel.Add(Name)
                Palette.Add(New KeyValuePair(Of String, String)(Name, SuperColors.ToHex(Use.Shade(Slot, Shade), False)))
            Next
        Next

        ' A file with none of the twenty shade names gets the scheme block and the palette. A file
        ' with some of them gets only the missing names, since every name is in the set to leave;
        ' a file with all of them is not touched.
        If Not Wheel.Any(Function(N) ByName.ContainsKey(N)) Then SetScheme(Use) : Return
        If Wheel.Any(Function(N) Not ByName.ContainsKey(N)) Then SetPalette(Palette, New HashSet(Of String)(Wheel, StringComparer.Ordinal))
    End Sub

    Private Shared Function Number(Value As Double) As String
        ' Invariant culture keeps the decimal point as a period. 12.5 is written "12.5", 30 is
        ' written "30", and 12.3456 is written "12.35".
        Return Math.Round(Value, 2).ToString("0.##", CultureInfo.InvariantCulture)

    End Function

    ''' <summary>Sets a group of custom properties where they sit. A name that
    ''' is already in the file is written over in place, unless it is one to
    ''' leave. A name that is not is inserted directly under the line of the
    ''' name before it in the group, so that the Hue stays beside the other
    ''' parts of the scheme; a group that is not in the file at all is opened
    ''' with its comment block under the given line, or at the top of
    ''' :root.</summary>
    Private Sub SetGroup(Values As List(Of KeyValuePair(Of String, String)), Heading As String,
            Under As SiteColorsLine, Explanation As String(), Leave As HashSet(Of String))
        If Not Values.Any(Function(V) ByName.ContainsKey(V.Key)) Then
            AddBlock(Values, Heading, Under, Explanation)
            Return

        End If
        For Index = 0 To Values.Count - 1
            Dim Name = Values(Index).Key
            Dim Value = Values(Index).Value
            Dim Found_ As ColorRole = Nothing
            If ByName.TryGetValue(Name, Found_) Then
                ' Case is ignored, so "#ff8800" is not rewritten as "#FF8800".
                If (Leave Is Nothing OrElse Not Leave.Contains(Name)) AndAlso
                        Not String.Equals(Found_.Raw, Value, StringComparison.OrdinalIgnoreCase) Then Found_.SetRaw(Value)

            Else
                Dim Prior As ColorRole = Nothing
                ' The new name goes under the nearest earlier name of the group that is already in
                ' the file.
                For Look = Index - 1 To 0 Step -1
                    If ByName.TryGetValue(Values(Look).Key, Prior) Then Exit For
                    Prior = Nothing
                Next
                If Prior IsNot Nothing Then
                    InsertAfter(Prior.Line, Prior.Heading, Name, Value)
                Else
                    ' No name before this one is in the file yet: it goes
                    ' directly before the next name of the group that already
                    ' is, so it still lands under this block's comment rather
                    ' than in the one that went before it.
                    Dim After As ColorRole = Nothing
                    For Look = Index + 1 To Values.Count - 1
                        If ByName.TryGetValue(Values(Look).Key, After) Then Exit For
                        After = Nothing
                    Next
                    Dim Position = Lines.IndexOf(After.Line)
                    InsertLineAt(Position, After.Heading, Name, Value)
                End If
            End If
        Next
    End Sub

    Private Sub AddBlock(Values As List(Of KeyValuePair(Of String, String)), Heading As String,
            Under As SiteColorsLine, Explanation As String())
        ' The block opens under the line it is given, or at the top of
        ' :root. AddBlock takes a caller at its word and does not look around
        ' its position a second time.
        Dim Position = Lines.IndexOf(If(Under, RootLine)) + 1
        If Under IsNot Nothing AndAlso Under.Terminator = "" Then Under.Terminator = Ending
        Dim UnderBlock = Under IsNot Nothing
        Dim Stars = New String("*"c, 64)
        Dim Comment As New List(Of String) From {
            Indent & "/" & Stars,
            "        " & Heading}
        For Each Piece In Explanation
            Comment.Add("        " & Piece)
        Next
        Comment.Add("    " & Stars & "/")
        ' A block opened under another line is set off by a blank line above it; a block at the
        ' top of :root gets one below it instead.
        If UnderBlock Then Comment.Insert(0, "")
        ' A root line that ends the file holds no ending; the lines written
        ' below it would stick to it, so it is given one first.
        If RootLine.Terminator = "" Then RootLine.Terminator = Ending
        For Each Piece In Comment
            Lines.Insert(Position, New SiteColorsLine(Piece, Ending))
            Position += 1
        Next
        For Each Value In Values
            Dim Line As New SiteColorsLine(Indent & Value.Key & ": " & Value.Value & ";", Ending)
            Lines.Insert(Position, Line)
            Position += 1
            ' A line is registered as soon as it is inserted, so a later group can anchor on it.
            ' This is why SetScheme writes the scheme block before the palette.
            Register(Line, Heading)
        Next
        If Not UnderBlock Then Lines.Insert(Position, New SiteColorsLine("", Ending))
        ' Inserted lines go out through Lines, so an insertion alone makes the file dirty.
        Inserted = True
    End Sub

    Private Sub InsertAfter(Anchor As SiteColorsLine, Heading As String, Name As String, Value As String)
        InsertLineAt(Lines.IndexOf(Anchor) + 1, Heading, Name, Value)
    End Sub

    Private Sub InsertLineAt(Position As Integer, Heading As String, Name As String, Value As String)
        ' A line that ends the file holds no ending; it is given one before
        ' a line is written under it.
        If Position > 0 AndAlso Lines(Position - 1).Terminator = "" Then Lines(Position - 1).Terminator = Ending
        Dim NewLine As New SiteColorsLine(Indent & Name & ": " & Value & ";", Ending)
        Lines.Insert(Position, NewLine)
        Register(NewLine, Heading)
        Inserted = True
    End Sub

    Private Sub Register(Line As SiteColorsLine, Heading As String)
        Dim Match = Declaration.Match(Line.Text)
        Dim This As New ColorRole(Me, Line, Match.Groups("name").Value, Heading,
            Match.Groups("value").Index, Match.Groups("value").Value)
        Found.Add(This)
        ByName(This.VariableName) = This

    End Sub

    ''' <summary>Writes each standard role its shade on the wheel, then
    ''' moves text that does not read on its area to a shade that does.
    ''' Returns the number of variables changed.</summary>
    Public Function MapAutomatically() As Integer
        ' The value each variable holds before the mapping, so that the count
        ' is of the variables it changed.
        Dim Before = Found.ToDictionary(Function(R) R, Function(R) R.Raw)

        ' A colour written with transparency is kept, and a role whose value
        ' is no colour at all is left alone.
        For Each Item In StandardMap
            Dim This = Role(Item.Name)
            If This Is Nothing OrElse This.Kind = ColorRoleKind.Other Then Continue For
            Dim Written As Color = Nothing
            ' A value that parses as a colour with some transparency is kept. Any other value is
            ' set to its shade, including a var() reference and an opaque colour.
            If Not TryParseColor(This.Raw, Written) OrElse Written.A >= 255 Then Assign(Item.Name, Item.Slot, Item.Shade)
        Next

        Dim Scheme = Me.Scheme
        If Scheme IsNot Nothing Then
            ' Then the text on each area: a text colour on the wheel that
            ' does not read on its area's solid background is moved to the
            ' shade of its hue that does, or pinned to the readable colour
            ' where no shade matches.
            For Each Area In Roles.Where(Function(R) R.Part = "Background").ToList
                Dim Ground = SolidColor(Area)
                If Not Ground.HasValue Then Continue For
                For Each Part In TextParts
                    Dim Text = Role(Area.Area & "_" & Part)
                    ' Only text that is on the wheel is moved. Pinned text stays as it is, though
                    ' Trouble still reports it.
                    If Text Is Nothing OrElse Text.Kind <> ColorRoleKind.Managed Then Continue For
                    Dim Contrast = ContrastOf(Text, Ground.Value)
                    If Contrast < 0 OrElse Contrast >= ReadableContrast Then Continue For
                    Dim Readable = Scheme.Readable(Text.Slot, Ground.Value, ReadableContrast)
                    Dim Shade = -1
                    For Look = 0 To 4
                        ' The readable colour is matched to the slot's five shades by ARGB. A
                        ' match is written as a var() reference; otherwise the colour is pinned as
                        ' hex.
                        If Scheme.Shade(Text.Slot, Look).ToArgb = Readable.ToArgb Then Shade = Look : Exit For
                    Next
                    If Shade >= 0 Then
                        Assign(Text.Name, Text.Slot, Shade)
                    Else
                        Pin(Text.Name, Readable)
                    End If
                Next
            Next
        End If

        ' The count compares raw text, so a variable that is set and then set back counts as
        ' unchanged.
        Return Found.Where(Function(R) Not String.Equals(Before(R), R.Raw, StringComparison.Ordinal)).Count
    End Function

    Private Function SolidColor(Variable As ColorRole) As Color?
        ' Only an opaque colour is a ground that text can be read on.
        Dim Shown = Variable.Resolved
        ' An area whose background has any transparency gets no contrast check.
        Return If(Shown.HasValue AndAlso Shown.Value.A = 255, Shown, Nothing)

    End Function

    Private Shared Function ContrastOf(Variable As ColorRole, Ground As Color) As Double
        Dim Colour = Variable.Resolved
        If Not Colour.HasValue Then Return -1
        Dim Value = Colour.Value
        If Value.A < 255 Then
            Dim Cover = Value.A / 255.0
            ' Text with transparency is blended over the ground first. White at alpha 128 over
            ' black gives a cover of about 0.502, so R, G and B are 128.
            Value = Color.FromArgb(255, CInt(Ground.R + (CInt(Value.R) - Ground.R) * Cover),
                CInt(Ground.G + (CInt(Value.G) - Ground.G) * Cover),
                CInt(Ground.B + (CInt(Value.B) - Ground.B) * Cover))
        End If
        Return SuperColors.ContrastRatio(Value, Ground)

    End Function

    ''' <summary>The text roles that do not read on the solid background of
    ''' their area, the worst first.</summary>
    Public Function Trouble() As List(Of ColorTrouble)
        Dim Result As New List(Of ColorTrouble)
        For Each Area In Roles.Where(Function(R) R.Part = "Background")
            Dim Ground = SolidColor(Area)
            If Not Ground.HasValue Then Continue For
            For Each Part In TextParts
                Dim Text = Role(Area.Area & "_" & Part)
                If Text Is Nothing Then Continue For
                Dim Contrast = ContrastOf(Text, Ground.Value)
                If Contrast >= 0 AndAlso Contrast < ReadableContrast Then Result.Add(New ColorTrouble(Text, Area, Contrast))
            Next
        Next
        ' Ascending contrast puts the least readable first.
        Result.Sort(Function(A, B) A.Contrast.CompareTo(B.Contrast))
        Return Result

    End Function

    Public ReadOnly Property IsDirty As Boolean
        Get
            Return Inserted OrElse Found.Any(Function(R) R.Changed)

        End Get
    End Property

    ''' <summary>Writes the file. Only a variable that was changed is put down
    ''' in place: every other line goes back as it came.</summary>
    Public Function Save() As String
        ' An empty string means no error, both here and after a save.
        If Not IsDirty Then Return ""
        Try
            Dim Stamp As New FileInfo(Path)
            If Not Stamp.Exists Then Return "The colors file is gone."
            ' A file written since it was read is not written over.
            If Stamp.LastWriteTimeUtc <> StampTime OrElse Stamp.Length <> StampLength Then _
            Return "The colors file has changed since it was read; open it again."
            Dim Changes = Found.Where(Function(R) R.Changed).ToList
            For Each Variable In Changes
                Dim Line = Variable.Line
                Dim Start = Variable.ValueStart
                Dim Length = Variable.ValueLength
                Line.Text = Line.Text.Substring(0, Start) & Variable.Raw & Line.Text.Substring(Start + Length)
                Dim Delta = Variable.Raw.Length - Length
                For Each Other In Found
                    ' A change that moves a value's length also moves every value after it on the
                    ' same line. For "--a: red; --b: blue;", writing red as "#FF0000" adds 4
                    ' characters, so --b now starts 4 further on.
                    If Other.Line Is Line AndAlso Other IsNot Variable AndAlso Other.ValueStart > Start Then Other.ValueStart += Delta
                Next
                ' The span now covers the written value, so a later save splices the right
                ' characters.
                Variable.ValueLength = Variable.Raw.Length
            Next
            Dim Text_ As New StringBuilder
            For Each Line In Lines : Text_.Append(Line.Text).Append(Line.Terminator) : Next
            Dim Data = Encoding.UTF8.GetBytes(Text_.ToString)
            Dim ToWrite As Byte()
            If HasBom Then
                ' The upper bound is Data.Length + 2, so the array holds the three mark bytes plus
                ' the data.
                ToWrite = New Byte(Data.Length + 2) {}
                ToWrite(0) = &HEF : ToWrite(1) = &HBB : ToWrite(2) = &HBF
                Array.Copy(Data, 0, ToWrite, 3, Data.Length)
            Else
                ToWrite = Data
            End If
            File.WriteAllBytes(Path, ToWrite)
            For Each Variable In Changes
                ' OriginalRaw is brought level with what was just written.
                Variable.OriginalRaw = Variable.Raw
            Next
            ' The stamp is taken again after the write, so the next save from this object is not
            ' refused because of its own write.
            Dim Written As New FileInfo(Path)
            StampTime = Written.LastWriteTimeUtc
            StampLength = Written.Length
            Inserted = False
            Return ""
        Catch Exc As Exception
            Return "The colors file could not be saved: " & Exc.Message
        End Try
    End Function

End Class
