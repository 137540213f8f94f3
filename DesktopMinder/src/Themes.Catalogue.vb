' Builds, lists, stores and reads back the style sheets used as themes. The four season themes
' come from palettes through one sheet builder and are cached, user themes are read from per-user
' .css files, and a theme can also be made from a color scheme whose settings ride along as a
' comment that SchemeIn can parse back. A theme handed to a component is wrapped between a
' name-and-fingerprint header and an end marker; ReadSheet and Detach take that wrapping apart
' again. The last theme chosen is kept per desktop when the owner sits in one, and otherwise in a
' shared field for the life of the process.
Imports System.Text
Imports System.Text.RegularExpressions
Imports FenreVel

Friend NotInheritable Class Themes

    'Built-in season themes, highlight marker tints, font stacks, and the wrapped-theme marker
    Private Sub New()
    End Sub

    Friend Const FromColorsName = "From colors"
    ''' <summary>
    ''' Paired by index with Palette.Marks, so every palette given to Build needs at least as many
    ''' marks as there are names here, seven now. Each name becomes a mark class in the sheet
    ''' </summary>
    Friend Shared ReadOnly HighlightColors As String() = New String() {"Green", "Blue", "Pink", "Orange", "Red", "Purple", "Gray"}
    ''' <summary>
    ''' Values are pasted into the css as they are, with no escaping: colors as hex text, Body and
    ''' Headings as whole font-family lists
    ''' </summary>
    Private Class Palette
        Public Page, Text, Heading, Accent, Muted, Tint, CodeBack, Link, Rule As String
        Public Body, Headings As String
        Public Mark As String
        Public Marks As String()
    End Class
    ''' <summary>
    ''' Only the marks and fonts of this palette are read, by FromScheme; its color roles stay
    ''' Nothing. They repeat the spring entry in Seasons by hand, so a change to one needs the other
    ''' </summary>
    Private Shared Function SpringPalette() As Palette
        Return New Palette With {.Mark = "#fff0a0", .Marks = New String() {"#a3d996", "#a6d3f2", "#f2a9c8", "#f8cc8f", "#f2a29b", "#cdb4ea", "#c9cfc2"}, .Body = """Segoe UI"", system-ui, sans-serif", .Headings = """Trebuchet MS"", ""Segoe UI"", sans-serif"}
    End Function

    ''' <summary>
    ''' Filled by the first call to Seasons and handed out as the same list afterwards; All copies
    ''' it before adding user themes, so the cache only ever holds the seasons
    ''' </summary>
    Private Shared Cache As List(Of Theme)

    'A comment line records the scheme a list of colors came from, so the list opens back into one and keeps it
    Private Shared ReadOnly SchemeLine As New Regex("/\*\s*scheme:\s*(?<words>[^*]*?)\s*\*/", RegexOptions.CultureInvariant)

    ''' <summary>
    ''' Nothing for a site with no colors file, a file that does not open, a file without a scheme,
    ''' or any exception along the way
    ''' </summary>
    Friend Shared Function SiteTheme(Site As String) As Theme
        Try
            Dim File = SiteColors.FileOf(Site)
            If File = "" Then Return Nothing
            Dim Have = SiteColors.Open(File)
            If Have Is Nothing OrElse Have.Scheme Is Nothing Then Return Nothing
            Return FromScheme(SiteThemeName(Site), Have.Scheme)
        Catch
            Return Nothing
        End Try
    End Function
    Friend Shared Function SiteThemeName(Site As String) As String
        ' The trailing slash is trimmed so the last folder is taken, e.g. "C:\Sites\Bakery\" gives
        ' "Bakery colors"; a null site or a name that cleans to nothing gives "Site colors".
        ' CleanName also strips parentheses, which the wrapped-theme marker cannot take in a name
        Dim Whose = "" : Try : Whose = CleanName(IO.Path.GetFileName(Site.TrimEnd("\"c, "/"c))) : Catch : End Try
        Return If(Whose = "", "Site colors", Whose & " colors")
    End Function
    Friend Shared Function SchemeComment(Scheme As ColorScheme) As String
        ' Numbers are written with the invariant culture, so the decimal sign is always a dot, and
        ' "0.####" keeps at most four places and drops trailing zeros: 120.5 gives "hue=120.5",
        ' 1/3 gives "0.3333"
        Dim Says As New Text.StringBuilder("/* scheme: " & Scheme.Kind.ToString), Dot = System.Globalization.CultureInfo.InvariantCulture
        Says.Append(" hue=").Append(Scheme.Hue.ToString("0.####", Dot))
        Says.Append(" angle=").Append(Scheme.Angle.ToString("0.####", Dot))
        Says.Append(" saturation=").Append(Scheme.Saturation.ToString("0.####", Dot))
        Says.Append(" lightness=").Append(Scheme.Lightness.ToString("0.####", Dot))
        'A custom scheme keeps its pins, so writing and reading it back give the same words
        If Scheme.Kind = SchemeKind.Custom Then
            ' Only pinned slots are written, each as its lowercased slot name, the same key
            ' SchemeIn looks up
            For Each Spot As SchemeSlot In System.Enum.GetValues(GetType(SchemeSlot))
                Dim Pinned = Scheme.BaseOf(Spot)
                If Pinned.HasValue Then Says.Append(" ").Append(Spot.ToString.ToLowerInvariant).Append("=").Append(Themes.HexOf(Pinned.Value))
            Next
        End If
        Return Says.Append(" */").ToString
    End Function
    ''' <summary>
    ''' Only the first scheme comment counts. The kind must match an enum name exactly, case
    ''' included, and all four numbers must parse, or the result is Nothing; unknown words are
    ''' skipped and a key given twice keeps its last value
    ''' </summary>
    Friend Shared Function SchemeIn(Css As String) As ColorScheme
        Try
            Dim Said = SchemeLine.Match(If(Css, ""))
            If Not Said.Success Then Return Nothing
            Dim Words = Said.Groups("words").Value.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim Kind As SchemeKind
            If Words.Length = 0 OrElse Not System.Enum.TryParse(Words(0), False, Kind) Then Return Nothing
            Dim Tagged As New Dictionary(Of String, String)(StringComparer.Ordinal)
            For Each Word In Words.Skip(1)
                ' A word with no "=", or one that starts with it, is ignored
                Dim Equals = Word.IndexOf("="c) : If Equals > 0 Then Tagged(Word.Substring(0, Equals)) = Word.Substring(Equals + 1)
            Next
            Dim Dot = System.Globalization.CultureInfo.InvariantCulture, Hue As Double, Angle As Double, Saturation As Double, Lightness As Double
            If Not Tagged.ContainsKey("hue") OrElse Not Double.TryParse(Tagged("hue"), Globalization.NumberStyles.Float, Dot, Hue) Then Return Nothing
            If Not Tagged.ContainsKey("angle") OrElse Not Double.TryParse(Tagged("angle"), Globalization.NumberStyles.Float, Dot, Angle) Then Return Nothing
            If Not Tagged.ContainsKey("saturation") OrElse Not Double.TryParse(Tagged("saturation"), Globalization.NumberStyles.Float, Dot, Saturation) Then Return Nothing
            If Not Tagged.ContainsKey("lightness") OrElse Not Double.TryParse(Tagged("lightness"), Globalization.NumberStyles.Float, Dot, Lightness) Then Return Nothing
            Dim Made As New ColorScheme(Kind, Hue, Angle) With {.Saturation = Saturation, .Lightness = Lightness}
            If Kind = SchemeKind.Custom Then
                For Each Spot As SchemeSlot In System.Enum.GetValues(GetType(SchemeSlot))
                    Dim Pinned As String = Nothing, Pure As Color
                    ' A pin that is missing or whose color does not parse leaves that slot
                    ' unpinned
                    If Tagged.TryGetValue(Spot.ToString.ToLowerInvariant, Pinned) AndAlso SiteColors.TryParseColor(Pinned, Pure) Then Made.SetBase(Spot, Pure)
                Next
            End If
            Return Made
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Seasons come first in their fixed order, then user files sorted by name. A file named like a
    ''' season, in any case, is skipped, so a built-in cannot be replaced. User themes join only
    ''' after the loop, so an error reading any file leaves just the seasons
    ''' </summary>
    Public Shared Function All() As List(Of Theme)
        Dim List As New List(Of Theme)(Seasons())
        Try
            If IO.Directory.Exists(Themes.Folder) Then
                Dim More As New List(Of Theme)
                For Each File In IO.Directory.GetFiles(Themes.Folder, "*.css")
                    Dim Named = IO.Path.GetFileNameWithoutExtension(File)
                    If Not List.Any(Function(T) String.Equals(T.Name, Named, StringComparison.OrdinalIgnoreCase)) Then More.Add(New Theme(Named, IO.File.ReadAllText(File), False))
                Next
                More.Sort(Function(A, B) String.Compare(A.Name, B.Name, StringComparison.CurrentCultureIgnoreCase))
                List.AddRange(More)
            End If
        Catch
        End Try
        Return List
    End Function
    ''' <summary>
    ''' Reads the folder again on each call; Nothing when no theme has that name, ignoring case
    ''' </summary>
    Public Shared Function Find(Name As String) As Theme
        Return All().FirstOrDefault(Function(T) String.Equals(T.Name, Name, StringComparison.OrdinalIgnoreCase))
    End Function
    'The wrapped-theme marker: "/* theme: Name (fingerprint) */" then the theme's css, closed by "/* end theme */"
    Private Shared Ran As String = ""
    ''' <summary>
    ''' Anchored at the start with leading whitespace allowed. The name cannot contain parentheses
    ''' or "*", the fingerprint is exactly eight hex digits, the css stops at the first end marker,
    ''' and everything after it is the rest
    ''' </summary>
    Private Shared ReadOnly Marker As New Regex("^\s*/\*\s*theme:\s*(?<name>[^()*]+?)\s*\((?<fp>[0-9a-fA-F]{8})\)\s*\*/(?<css>[\s\S]*?)/\*\s*end theme\s*\*/(?<rest>[\s\S]*)$", RegexOptions.CultureInvariant)

    ''' <summary>
    ''' Drops characters a file name cannot hold plus the marker's own ( ) * and /, then trims
    ''' spaces and trailing dots: "My (new) theme." gives "My new theme". Null gives ""
    ''' </summary>
    Public Shared Function CleanName(Name As String) As String
        Dim Unwanted As New HashSet(Of Char)(IO.Path.GetInvalidFileNameChars())
        For Each Ch In "()*/" : Unwanted.Add(Ch) : Next
        Dim Out As New StringBuilder
        For Each Ch In If(Name, "")
            If Not Unwanted.Contains(Ch) Then Out.Append(Ch)
        Next
        Return Out.ToString.Trim.TrimEnd("."c)
    End Function

    ''' <summary>
    ''' Built on the first call only; later calls return the same cached list
    ''' </summary>
    Private Shared Function Seasons() As List(Of Theme)
        If Cache IsNot Nothing Then Return Cache
        Dim L As New List(Of Theme)
        'Spring, summer, autumn, winter
        L.Add(New Theme("Spring", Build(New Palette With {.Page = "#eef6e6", .Text = "#2f3b2a", .Heading = "#3a8a4d", .Accent = "#e49ab9", .Muted = "#5d6b55", .Tint = "#fbeaf1", .CodeBack = "#e1eed4", .Link = "#2b7fb8", .Rule = "#c9dcb8", .Mark = "#fff0a0", .Marks = New String() {"#a3d996", "#a6d3f2", "#f2a9c8", "#f8cc8f", "#f2a29b", "#cdb4ea", "#c9cfc2"}, .Body = """Segoe UI"", system-ui, sans-serif", .Headings = """Trebuchet MS"", ""Segoe UI"", sans-serif"}), True))
        L.Add(New Theme("Summer", Build(New Palette With {.Page = "#fffbe6", .Text = "#2b2b2b", .Heading = "#d9661a", .Accent = "#1fa3d6", .Muted = "#5a5a5a", .Tint = "#e3f4fb", .CodeBack = "#fdefc2", .Link = "#0b7fb0", .Rule = "#efd99a", .Mark = "#ffdf6b", .Marks = New String() {"#a9dca0", "#9bd3f0", "#f2a3c2", "#ffc671", "#f29a90", "#c8aeee", "#d3cfbd"}, .Body = """Segoe UI"", system-ui, sans-serif", .Headings = "Verdana, ""Segoe UI"", sans-serif"}), True))
        L.Add(New Theme("Autumn", Build(New Palette With {.Page = "#f8eee0", .Text = "#3a2a1c", .Heading = "#a8481a", .Accent = "#c9822b", .Muted = "#6b5440", .Tint = "#f1dcbf", .CodeBack = "#efdfc8", .Link = "#8a3b12", .Rule = "#dcc3a0", .Mark = "#f2cf7a", .Marks = New String() {"#b9d08c", "#a9c6d6", "#e6a99d", "#ecb35e", "#e69584", "#c4a7cc", "#cfc3b2"}, .Body = "Georgia, ""Times New Roman"", serif", .Headings = "Georgia, ""Times New Roman"", serif"}), True))
        L.Add(New Theme("Winter", Build(New Palette With {.Page = "#edf1f7", .Text = "#1e2a38", .Heading = "#1c4a82", .Accent = "#7aa5d2", .Muted = "#55677c", .Tint = "#dce7f3", .CodeBack = "#e0e7ef", .Link = "#2a6db5", .Rule = "#c3d0de", .Mark = "#f9e79a", .Marks = New String() {"#a9d3b0", "#9ebfea", "#e2aac2", "#eec98e", "#eaa0a8", "#bdb0e2", "#c3ccd6"}, .Body = """Segoe UI"", system-ui, sans-serif", .Headings = "Cambria, Georgia, serif"}), True))
        Cache = L
        Return Cache
    End Function

    ''' <summary>
    ''' Writes one fixed sheet and fills only its colors and fonts from the palette, so every theme
    ''' built here has the same layout and selectors
    ''' </summary>
    Private Shared Function Build(P As Palette) As String
        Dim S As New StringBuilder
        S.AppendLine("html {") : S.AppendLine("  background: " & P.Page & ";") : S.AppendLine("}") : S.AppendLine()
        S.AppendLine("body {") : S.AppendLine("  box-sizing: border-box;") : S.AppendLine("  max-width: 52em;") : S.AppendLine("  margin: 0 auto;") : S.AppendLine("  padding: 1.5em 2em 4em;")
        S.AppendLine("  font-family: " & P.Body & ";")
        S.AppendLine("  font-size: 11pt;") : S.AppendLine("  line-height: 1.55;") : S.AppendLine("  color: " & P.Text & ";") : S.AppendLine("}") : S.AppendLine()
        S.AppendLine("p {") : S.AppendLine("  margin: 0 0 0.8em;") : S.AppendLine("}") : S.AppendLine()
        S.AppendLine("h1, h2, h3, h4, h5, h6 {") : S.AppendLine("  margin: 1.2em 0 0.4em;") : S.AppendLine("  line-height: 1.25;") : S.AppendLine("  font-weight: 600;")
        S.AppendLine("  font-family: " & P.Headings & ";")
        S.AppendLine("  color: " & P.Heading & ";") : S.AppendLine("}") : S.AppendLine()
        S.AppendLine("h1 {") : S.AppendLine("  font-size: 2em;") : S.AppendLine("  padding-bottom: 0.15em;") : S.AppendLine("  border-bottom: 3px solid " & P.Accent & ";") : S.AppendLine("}") : S.AppendLine()
        S.AppendLine("h2 { font-size: 1.5em; }") : S.AppendLine("h3 { font-size: 1.25em; }") : S.AppendLine("h4 { font-size: 1.1em; }") : S.AppendLine("h5 { font-size: 1em; }") : S.AppendLine("h6 { font-size: 0.9em; color: " & P.Muted & "; }") : S.AppendLine()
        S.AppendLine("blockquote {") : S.AppendLine("  margin: 1em 0;") : S.AppendLine("  padding: 0.1em 1em;") : S.AppendLine("  border-left: 4px solid " & P.Accent & ";") : S.AppendLine("  color: " & P.Muted & ";")
        S.AppendLine("  font-style: italic;") : S.AppendLine("}") : S.AppendLine()
        S.AppendLine("aside {") : S.AppendLine("  margin: 1em 0;") : S.AppendLine("  padding: 0.6em 1em;") : S.AppendLine("  background: " & P.Tint & ";") : S.AppendLine("  border-left: 4px solid " & P.Accent & ";") : S.AppendLine("  border-radius: 0 6px 6px 0;") : S.AppendLine("  font-size: 0.95em;") : S.AppendLine("}") : S.AppendLine()
        S.AppendLine("pre, code, kbd, samp {") : S.AppendLine("  font-family: Consolas, ""Cascadia Mono"", monospace;") : S.AppendLine("}") : S.AppendLine()
        S.AppendLine("pre {") : S.AppendLine("  margin: 0 0 0.8em;") : S.AppendLine("  padding: 0.7em 1em;") : S.AppendLine("  background: " & P.CodeBack & ";") : S.AppendLine("  border-radius: 4px;") : S.AppendLine("  white-space: pre-wrap;") : S.AppendLine("}") : S.AppendLine()
        S.AppendLine("ul, ol {") : S.AppendLine("  margin: 0 0 0.8em;") : S.AppendLine("  padding-left: 2em;") : S.AppendLine("}") : S.AppendLine()
        S.AppendLine("a {") : S.AppendLine("  color: " & P.Link & ";") : S.AppendLine("}") : S.AppendLine()
        S.AppendLine("hr {") : S.AppendLine("  margin: 1.5em 0;") : S.AppendLine("  border: 0;") : S.AppendLine("  border-top: 1px solid " & P.Rule & ";") : S.AppendLine("}") : S.AppendLine()
        S.AppendLine("img {") : S.AppendLine("  max-width: 100%;") : S.AppendLine("  height: auto;") : S.AppendLine("  border-radius: 4px;") : S.AppendLine("}") : S.AppendLine()
        S.AppendLine("table {") : S.AppendLine("  border-collapse: collapse;") : S.AppendLine("  margin: 0 0 0.8em;") : S.AppendLine("}") : S.AppendLine()
        S.AppendLine("td, th {") : S.AppendLine("  padding: 0.3em 0.6em;") : S.AppendLine("  border: 1px solid " & P.Rule & ";") : S.AppendLine("}") : S.AppendLine()
        S.AppendLine("code {") : S.AppendLine("  padding: 0.05em 0.3em;") : S.AppendLine("  background: " & P.CodeBack & ";") : S.AppendLine("  border-radius: 3px;") : S.AppendLine("  font-size: 0.95em;") : S.AppendLine("}") : S.AppendLine()
        S.AppendLine("pre code {") : S.AppendLine("  padding: 0;") : S.AppendLine("  background: none;") : S.AppendLine("  border-radius: 0;") : S.AppendLine("  font-size: inherit;") : S.AppendLine("}") : S.AppendLine()
        S.AppendLine("mark {") : S.AppendLine("  padding: 0 0.15em;") : S.AppendLine("  background: " & P.Mark & ";") : S.AppendLine("  color: inherit;") : S.AppendLine("  border-radius: 2px;") : S.AppendLine("}") : S.AppendLine()
        ' Each mark class takes the palette mark at the same index, e.g. index 2 gives "mark.Pink"
        ' the third entry of Marks
        For Color = 0 To HighlightColors.Length - 1
            S.AppendLine("mark." & HighlightColors(Color) & " { background: " & P.Marks(Color) & "; }")
        Next
        S.AppendLine()
        S.AppendLine("small {") : S.AppendLine("  font-size: 0.85em;") : S.AppendLine("}") : S.AppendLine()
        S.AppendLine("figure {") : S.AppendLine("  margin: 1em 0;") : S.AppendLine("  text-align: center;") : S.AppendLine("}") : S.AppendLine()
        S.AppendLine("figcaption {") : S.AppendLine("  margin-top: 0.4em;") : S.AppendLine("  font-size: 0.9em;") : S.AppendLine("  font-style: italic;") : S.AppendLine("  color: " & P.Muted & ";") : S.AppendLine("}") : S.AppendLine()
        S.AppendLine("caption {") : S.AppendLine("  padding: 0 0 0.4em;") : S.AppendLine("  text-align: left;") : S.AppendLine("  font-weight: 600;") : S.AppendLine("  color: " & P.Heading & ";") : S.AppendLine("}") : S.AppendLine()
        S.AppendLine("th {") : S.AppendLine("  background: " & P.Tint & ";") : S.AppendLine("  text-align: left;") : S.AppendLine("  font-weight: 600;") : S.AppendLine("}") : S.AppendLine()
        S.AppendLine("details {") : S.AppendLine("  margin: 0 0 0.8em;") : S.AppendLine("  padding: 0.4em 1em;") : S.AppendLine("  background: " & P.Tint & ";") : S.AppendLine("  border-radius: 6px;") : S.AppendLine("}") : S.AppendLine()
        S.AppendLine("summary {") : S.AppendLine("  font-weight: 600;") : S.AppendLine("  color: " & P.Heading & ";") : S.AppendLine("  cursor: pointer;") : S.AppendLine("}") : S.AppendLine()
        S.AppendLine(".Left {") : S.AppendLine("  float: left;") : S.AppendLine("  max-width: 45%;") : S.AppendLine("  margin: 0.3em 1.2em 0.6em 0;") : S.AppendLine("}") : S.AppendLine()
        S.AppendLine(".Right {") : S.AppendLine("  float: right;") : S.AppendLine("  max-width: 45%;") : S.AppendLine("  margin: 0.3em 0 0.6em 1.2em;") : S.AppendLine("}")
        ' AppendLine ends lines with the platform newline; turning it into LF and trimming gives
        ' the same form Normal makes, so fingerprints and saved files match
        Return S.ToString.Replace(vbCrLf, vbLf).Trim()
    End Function

    'A theme built from a color scheme: the color roles take their tones from it, the marks and fonts are spring's
    Public Shared Function FromScheme(Name As String, Scheme As ColorScheme) As Theme
        ' Page is a pale primary tone, and the other roles are set against it. The scheme comment
        ' leads the css, so SchemeIn can later recover the scheme from the theme itself
        If Scheme Is Nothing Then Throw New ArgumentNullException(NameOf(Scheme))
        Dim Pale = Scheme.Tone(SchemeSlot.Primary, 0.95, 0.3)
        Dim Letters = SpringPalette()
        'Headings, links and muted text are pushed as far as they need to be to read against the page
        Dim P As New Palette With {
            .Page = HexOf(Pale), .Text = HexOf(Scheme.Tone(SchemeSlot.Primary, 0.14, 0.25)),
            .Heading = HexOf(Scheme.Readable(SchemeSlot.Primary, Pale, 4.5)),
            .Accent = HexOf(Scheme.Shade(SchemeSlot.Complement, 2)),
            .Muted = HexOf(SuperColors.MakeReadable(Scheme.Tone(SchemeSlot.Primary, 0.38, 0.15), Pale, 4.5, 48)),
            .Tint = HexOf(Scheme.Tone(SchemeSlot.Secondary, 0.93, -1)),
            .CodeBack = HexOf(Scheme.Tone(SchemeSlot.Primary, 0.9, 0.25)), .Link = HexOf(Scheme.Readable(SchemeSlot.Complement, Pale, 4.5)),
            .Rule = HexOf(Scheme.Tone(SchemeSlot.Primary, 0.8, 0.25)),
            .Mark = Letters.Mark, .Marks = Letters.Marks, .Body = Letters.Body, .Headings = Letters.Headings}
        Return New Theme(Name, SchemeComment(Scheme) & vbLf & Build(P), False)
    End Function

    Private Shared Function HexOf(C As Color) As String
        Return SuperColors.ToHex(C, False).ToLowerInvariant
    End Function
    ''' <summary>
    ''' A value saved in the owner's desktop wins; an empty or missing one falls back to the shared
    ''' field
    ''' </summary>
    Public Shared Function LastUsed(Owner As Control) As String
        Dim Desk = StoreFor(Owner)
        If Desk Is Nothing Then Return Ran
        Dim Whose = Desk.Value("LastTheme")
        Return If(Whose <> "", Whose, Ran)
    End Function
    ''' <summary>
    ''' The shared field is set every time; the desktop store is written only when the owner sits in
    ''' a desktop
    ''' </summary>
    Public Shared Sub Remember(Owner As Control, Name As String)
        Ran = Name
        Dim Desk = StoreFor(Owner)
        If Desk IsNot Nothing Then Desk.Save(New Dictionary(Of String, String) From {{"LastTheme", Name}}, New Dictionary(Of String, String))
    End Sub

    'The store of the desktop the owner sits in, or Nothing when it sits in none
    Friend Shared Function StoreFor(Owner As Control) As Desktop_Store
        Dim W = Owner
        Do While W IsNot Nothing
            Dim Mine = TryCast(W, Desktop_General) : If Mine IsNot Nothing Then Return New Desktop_Store(Mine.DesktopFolderPath)
            W = W.Parent
        Loop
        Return Nothing
    End Function

    ''' <summary>
    ''' Overwrites a file of the same name, written as UTF-8 without a byte-order mark with one
    ''' final LF. A name equal to a season's is saved but then hidden by All
    ''' </summary>
    Public Shared Sub Save(Name As String, Css As String)
        IO.Directory.CreateDirectory(Themes.Folder())
        IO.File.WriteAllText(IO.Path.Combine(Themes.Folder(), Name & ".css"), Normal(Css) & vbLf, New UTF8Encoding(False))
    End Sub
    ''' <summary>
    ''' Per user, under the local application data folder
    ''' </summary>
    Public Shared Function Folder() As String
        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Norbenia", "Desktop Minder", "Themes")
    End Function
    'The ready-to-use sheet a theme hands a component to keep
    Public Shared Function Compose(Taken As Theme, Tweaks As String) As String
        Dim Sheet = "/* theme: " & Taken.Name & " (" & Taken.Fingerprint & ") */" & vbLf & Normal(Taken.Css) & vbLf & "/* end theme */" & vbLf
        If Normal(Tweaks) <> "" Then Sheet &= vbLf & Normal(Tweaks) & vbLf
        Return Sheet
    End Function
    'A wrapped sheet unwrapped: the markers go, the theme's rules and the typed ones stay. Nothing wrapped passes through
    Public Shared Function Detach(Sheet As String) As String
        Dim Use = ReadSheet(Sheet)
        If Not Use.Found Then Return Normal(Sheet)
        Return (Normal(Use.Css) & vbLf & vbLf & Normal(Use.Tweaks)).Trim() & vbLf
    End Function
    ''' <summary>
    ''' An unwrapped sheet comes back with Found false and all of its text as tweaks. The
    ''' fingerprint is lowercased but not checked against the css here; FingerprintOf gives the
    ''' value to compare
    ''' </summary>
    Public Shared Function ReadSheet(Sheet As String) As ThemeUse
        Dim R As New ThemeUse
        Dim M = Marker.Match(If(Sheet, ""))
        If Not M.Success Then
            R.Tweaks = (If(Sheet, "")).Trim
            Return R
        End If
        R.Found = True : R.Name = M.Groups("name").Value : R.Fingerprint = M.Groups("fp").Value.ToLowerInvariant : R.Css = M.Groups("css").Value.Trim : R.Tweaks = M.Groups("rest").Value.Trim
        Return R
    End Function
    Public Shared Function FingerprintOf(Css As String) As String
        ' The first eight hex digits of the SHA-1 of the normalized css, the length the marker
        ' expects; line endings and outer whitespace do not change it
        Return FenreVel.Net48.ToHexString(Security.Cryptography.SHA1.Create().ComputeHash(Encoding.UTF8.GetBytes(Normal(Css)))).Substring(0, 8).ToLowerInvariant()
    End Function
    Private Shared Function Normal(Css As String) As String
        ' Null is treated as empty
        Return If(Css, "").Replace(vbCrLf, vbLf).Trim()
    End Function

End Class
