Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Xml.Linq

Namespace WordHtml
''' <summary>
''' How the converter tells the caller what happened: one line to show when something is short,
''' and two flags so the caller knows whether to offer Word or to warn about macros.
''' </summary>
Public NotInheritable Class WordConversion
    Public ReadOnly Property Succeeded As Boolean
    Public ReadOnly Property Message As String
    Public ReadOnly Property WordMissing As Boolean
    Public ReadOnly Property HasMacros As Boolean
    Friend Sub New(ok As Boolean, text As String, Optional missing As Boolean = False,
                  Optional macros As Boolean = False)
        _Succeeded = ok
        _Message = text
        _WordMissing = missing
        _HasMacros = macros
    End Sub
End Class

''' <summary>
''' What the styles.xml of a .docx is, carried as plain structure. Style names are looked up
''' without regard to case.
'''
''' A style whose class name is empty, starts with a digit, or is one of the names reserved
''' for the converter's own classes gets "s-" put in front.
''' </summary>
Friend NotInheritable Class StyleBook

    Public ReadOnly Defs As New Dictionary(Of String, StyleDef)(StringComparer.Ordinal)
    Public ReadOnly Doc As XDocument
    Public DefaultParagraph As StyleDef
    Public DefaultCharacter As StyleDef
    Private ReadOnly DocDefaultsR As XElement
    Private ReadOnly DocDefaultsP As XElement
    Private ReadOnly ByName As New Dictionary(Of String, StyleDef)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly ClassOfId As New Dictionary(Of String, String)(StringComparer.Ordinal)
    Private ReadOnly IdOfClass As New Dictionary(Of String, String)(StringComparer.Ordinal)

    Private Shared ReadOnly Reserved As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "comment", "reply", "footnote", "footnotes", "endnote", "endnotes", "highlight",
        "footnote-ref", "endnote-ref", "comment-start", "comment-end", "comment-ref",
        "tracked-insertion", "tracked-deletion", "tracked-move-from", "tracked-move-to", "w-x",
        "w-sdt", "section-break", "hidden", "page-break", "left", "right",
        "black", "blue", "cyan", "darkblue", "darkcyan", "darkgray", "darkgreen", "darkmagenta",
        "darkred", "darkyellow", "green", "lightgray", "magenta", "red", "white", "yellow",
        "field", "bookmark", "equation", "picture", "textbox"}

    ''' <summary>
    ''' A null document leaves an empty book, and every lookup then returns "" or 0. A document with
    ''' no root element is not handled here and fails on the next line.
    ''' </summary>
    Public Sub New(document As XDocument)
        Me.Doc = document
        If document Is Nothing Then Return
        Dim dd As XElement = document.Root.Element(Ox.W + "docDefaults")
        If dd IsNot Nothing Then
            DocDefaultsR = dd.Element(Ox.W + "rPrDefault")?.Element(Ox.W + "rPr")
            DocDefaultsP = dd.Element(Ox.W + "pPrDefault")?.Element(Ox.W + "pPr")
        End If
        For Each st As XElement In document.Root.Elements(Ox.W + "style")
            Dim d As New StyleDef With {
                .Id = Ox.WAttr(st, "styleId"),
                .Name = Ox.Val(st.Element(Ox.W + "name")),
                .Kind = If(Ox.WAttr(st, "type") = "", "paragraph", Ox.WAttr(st, "type")),
                .BasedOn = Ox.Val(st.Element(Ox.W + "basedOn")),
                .IsDefault = (Ox.WAttr(st, "default") = "1" OrElse Ox.WAttr(st, "default").ToLowerInvariant() = "true"),
                .QuickFormat = st.Element(Ox.W + "qFormat") IsNot Nothing,
                .Element = st}
            Dim candidate As String = d.Name.ToLowerInvariant()
            If candidate.StartsWith("heading ") AndAlso d.Kind = "paragraph" Then
                ' "heading " is 8 characters, so "heading 3" gives 3. A tail that is not a number
                ' gives 0, and "heading 7" or above gets no level.
                Dim n As Integer = Ox.ToInt(candidate.Substring(8), 0)
                If n >= 1 AndAlso n <= 6 Then d.Level = n
            End If
            ' A style without an ID is dropped everywhere: not stored, not named, and never a
            ' default.
            If d.Id <> "" Then
                Defs(d.Id) = d
                ' When names repeat, the first style with that name keeps it.
                If d.Name <> "" AndAlso Not ByName.ContainsKey(d.Name) Then ByName(d.Name) = d
                ' When several defaults are marked, the last one wins.
                If d.IsDefault AndAlso d.Kind = "paragraph" Then DefaultParagraph = d
                If d.IsDefault AndAlso d.Kind = "character" Then DefaultCharacter = d
            End If
        Next
        For Each s As StyleDef In Defs.Values
            Dim cls As String = ClassName(s.Id)
            ClassOfId(s.Id) = cls
            ' IDs that clean to the same class map back to whichever of them comes last in Defs.
            IdOfClass(cls) = s.Id
        Next
    End Sub

    Private Shared Function ClassName(id As String) As String
        Dim sb As New StringBuilder()
        For Each ch As Char In id
            ' Only ASCII letters and digits, '-' and '_' survive. Everything else, accented
            ' letters included, becomes '_'.
            If (Char.IsLetterOrDigit(ch) AndAlso AscW(ch) < 128) OrElse ch = "-"c OrElse ch = "_"c Then
                sb.Append(ch)
            Else
                sb.Append("_"c)
            End If
        Next
        Dim base As String = sb.ToString()
        ' Reserved is matched without regard to case, so "Red" becomes "s-Red", "1Col" becomes
        ' "s-1Col", and an ID with no characters becomes "s-".
        If base = "" OrElse Char.IsDigit(base(0)) OrElse Reserved.Contains(base) Then
            base = "s-" & base
        End If
        Return base
    End Function

    Public Function PageClass(styleId As String) As String
        If styleId = "" Then Return ""
        Dim d As StyleDef = Nothing
        ' An unknown ID still gets a class name, built the same way but not stored.
        If Not Defs.TryGetValue(styleId, d) Then Return ClassName(styleId)
        ' The default paragraph style and headings get no class, because Css styles them through
        ' the common rule and the h1 to h6 rules.
        If d.IsDefault AndAlso d.Kind = "paragraph" Then Return ""
        If d.Level > 0 Then Return ""
        Return ClassOfId(styleId)
    End Function

    Public Function StyleOfClass(cls As String) As String
        Dim id As String = Nothing
        Return If(IdOfClass.TryGetValue(cls, id), id, "")
    End Function

    Public Function LevelOf(styleId As String) As Integer
        Dim d As StyleDef = Nothing
        If styleId <> "" AndAlso Defs.TryGetValue(styleId, d) Then Return d.Level
        Return 0
    End Function

    Public Function HeadingId(level As Integer) As String
        Dim d As StyleDef = Nothing
        ' The name lookup ignores case, so this finds "Heading 2" as well as "heading 2".
        Return If(ByName.TryGetValue("heading " & level, d), d.Id, "")
    End Function

    ''' <summary>
    ''' The style ID that Word gave a style by its high-level name. Normal is not always 'Normal':
    ''' it can be 'Default', 'aa' or 'a0' in another language. Case is not significant.
    ''' </summary>
    Public Function IdByName(name As String) As String
        Dim d As StyleDef = Nothing
        Return If(ByName.TryGetValue(name, d), d.Id, "")
    End Function

    Public Function DefaultParagraphId() As String
        Return If(DefaultParagraph Is Nothing, "", DefaultParagraph.Id)
    End Function

    ''' <summary>
    ''' The style and the styles it is based on, most distant ancestor first.
    ''' </summary>
    Private Function Chain(styleId As String) As List(Of StyleDef)
        Dim list As New List(Of StyleDef)
        Dim seen As New HashSet(Of String)
        Dim id As String = styleId
        ' The seen set stops a basedOn cycle, and an unknown parent ends the chain there.
        ' Inserting at 0 puts the most distant ancestor first, so the nearest style is applied
        ' last.
        While id <> "" AndAlso seen.Add(id)
            Dim d As StyleDef = Nothing
            If Not Defs.TryGetValue(id, d) Then Exit While
            list.Insert(0, d)
            id = d.BasedOn
        End While
        Return list
    End Function

    ''' <summary>
    ''' The direct formatting, child elements of rPr or pPr keyed by name, gathered from the
    ''' document defaults and then from the ancestors in order. This is the whole inheritance
    ''' procedure. The caller then goes through this list and turns it into CSS with the same
    ''' code as the direct formatting itself.
    ''' </summary>
    Public Function Effective(styleId As String, wantRun As Boolean) As Dictionary(Of String, XElement)
        Dim result As New Dictionary(Of String, XElement)(StringComparer.Ordinal)
        Dim sources As New List(Of XElement)
        sources.Add(If(wantRun, DocDefaultsR, DocDefaultsP))
        For Each d As StyleDef In Chain(styleId)
            sources.Add(d.Element.Element(Ox.W + If(wantRun, "rPr", "pPr")))
        Next
        ' Sources are applied in order, so later ones override earlier ones. A later source
        ' replaces the whole child element of the same name, not single attributes: a style whose
        ' rFonts gives only hAnsi drops the ascii value of its base's rFonts.
        For Each src As XElement In sources
            If src Is Nothing Then Continue For
            For Each p As XElement In src.Elements()
                result(p.Name.LocalName) = p
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' The list number and list level that a style's paragraph properties supply, the nearest
    ''' style in the chain winning.
    ''' </summary>
    Public Function StyleNumbering(styleId As String) As Tuple(Of Integer, Integer)
        Dim n As Integer = 0
        Dim ilvl As Integer = 0
        For Each d As StyleDef In Chain(styleId)
            Dim npr As XElement = d.Element.Element(Ox.W + "pPr")?.Element(Ox.W + "numPr")
            If npr Is Nothing Then Continue For
            ' numId and ilvl are inherited separately, so a style that sets only ilvl keeps the
            ' numId of an ancestor.
            If npr.Element(Ox.W + "numId") IsNot Nothing Then n = Ox.ToInt(Ox.Val(npr.Element(Ox.W + "numId")), 0)
            If npr.Element(Ox.W + "ilvl") IsNot Nothing Then ilvl = Ox.ToInt(Ox.Val(npr.Element(Ox.W + "ilvl")), 0)
        Next
        Return Tuple.Create(n, ilvl)
    End Function

    ''' <summary>The font, size, toggles, color, highlight and shading that the inherited
    ''' direct formatting carries, as declarations. It is RunProps again, by way of its own
    ''' LookOf, because one definition of bold is enough.</summary>
    Private Function RunDecls(props As Dictionary(Of String, XElement), docTheme As Theme) As List(Of String)
        Dim l As New List(Of String)
        Dim rl As RunLook = RunProps.LookOf(New XElement(Ox.W + "rPr", props.Values), docTheme)
        If rl.Font <> "" Then l.Add("font-family:'" & rl.Font.Replace("'", "") & "'")
        ' Size is in half-points: 23 gives 11.5pt.
        If rl.Size > 0 Then l.Add("font-size:" & (rl.Size / 2).ToString("0.##",
            System.Globalization.CultureInfo.InvariantCulture) & "pt")
        If rl.Bold = 1 Then
            l.Add("font-weight:bold")
        ElseIf rl.Bold = -1 Then
            l.Add("font-weight:normal")
        End If
        If rl.Italic = 1 Then
            l.Add("font-style:italic")
        ElseIf rl.Italic = -1 Then
            l.Add("font-style:normal")
        End If
        If rl.Color <> "" Then l.Add("color:#" & rl.Color.ToLowerInvariant())
        If rl.Highlight <> "" Then l.Add("background-color:" & RunProps.HighlightCss(rl.Highlight))
        ' When both highlight and shading are set, shading comes later and wins in the browser.
        If rl.Shade <> "" Then l.Add("background-color:#" & rl.Shade.ToLowerInvariant())
        If rl.Caps = 1 Then l.Add("text-transform:uppercase")
        If rl.SmallCaps = 1 Then l.Add("font-variant:small-caps")
        Dim deco As New List(Of String)
        If rl.Underline <> "" AndAlso rl.Underline <> "none" Then deco.Add("underline")
        If rl.Strike = 1 OrElse rl.DStrike = 1 Then deco.Add("line-through")
        If deco.Count > 0 Then l.Add("text-decoration:" & String.Join(" ", deco))
        If rl.Vanish = 1 Then l.Add("display:none")
        Return l
    End Function

    Private Function ParaDecls(props As Dictionary(Of String, XElement)) As List(Of String)
        Dim l As New List(Of String)
        Dim pl As ParaLook = ParaLook.Of_(New XElement(Ox.W + "pPr", props.Values))
        ' Top and bottom margins are always written, 0 when unset, so the browser's own paragraph
        ' margins never show.
        l.Add("margin-top:" & If(pl.Before = Integer.MinValue, "0", Ox.Pt(pl.Before)) & "pt")
        l.Add("margin-bottom:" & If(pl.After = Integer.MinValue, "0", Ox.Pt(pl.After)) & "pt")
        If pl.Left <> Integer.MinValue Then l.Add("margin-left:" & Ox.Pt(pl.Left) & "pt")
        If pl.Right <> Integer.MinValue Then l.Add("margin-right:" & Ox.Pt(pl.Right) & "pt")
        If pl.First <> Integer.MinValue Then l.Add("text-indent:" & Ox.Pt(pl.First) & "pt")
        If pl.Align <> "" Then l.Add("text-align:" & pl.Align)
        If pl.Line <> Integer.MinValue Then _
            l.Add(If(pl.LineRule = "auto", "line-height:" & (pl.Line / 240).ToString("0.###",
                System.Globalization.CultureInfo.InvariantCulture),
                "line-height:" & Ox.Pt(pl.Line) & "pt"))
        If pl.Shade <> "" Then l.Add("background-color:#" & pl.Shade.ToLowerInvariant())
        Dim brd As XElement = Nothing
        If props.TryGetValue("pBdr", brd) Then
            For Each b As XElement In brd.Elements()
                Select Case b.Name.LocalName
                    Case "top", "bottom", "left", "right"
                        If Ox.Val(b) = "nil" OrElse Ox.Val(b) = "none" Then Continue For
                        Dim bc As String = Ox.WAttr(b, "color")
                        ' sz is in eighths of a point, and 4 is used when it is missing: 4 gives
                        ' 0.5pt, 12 gives 1.5pt.
                        Dim bw As Double = Ox.ToInt(Ox.WAttr(b, "sz"), 4) / 8.0
                        l.Add("border-" & b.Name.LocalName & ":" & bw.ToString("0.##",
                            System.Globalization.CultureInfo.InvariantCulture) & "pt solid " & _
                            If(bc = "" OrElse bc = "auto", "#000", "#" & bc))
                End Select
            Next
        End If
        Return l
    End Function

    ''' <summary>
    ''' The cascading style sheet for the web page. The body carries the default paragraph
    ''' style's run formatting and the text width of the page; the default paragraph style's
    ''' paragraph formatting goes to the one common line for p, li, td, th, aside, blockquote and
    ''' the headings. Every other paragraph or character style is a heading rule or a class.
    ''' </summary>
    Public Function Css(docTheme As Theme, pageWidthTwips As Integer, marginLeft As Integer,
                        marginRight As Integer) As String
        Dim b As New StringBuilder()

        Dim bodyProps As New Dictionary(Of String, XElement)(Effective(DefaultParagraphId(), True))
        Dim bodyDecls As List(Of String) = RunDecls(bodyProps, docTheme)
        ' Used when no source in the chain sets a size.
        If Not bodyDecls.Any(Function(x) x.StartsWith("font-size")) Then bodyDecls.Add("font-size:10pt")
        ' For example, 12240 - 1440 - 1440 = 9360. A width that is not positive writes no
        ' max-width.
        Dim textWidth As Integer = If(pageWidthTwips > 0, pageWidthTwips - marginLeft - marginRight, 0)
        b.AppendLine("body { " & String.Join("; ", bodyDecls) & "; " &
            If(textWidth > 0, "max-width:" & Ox.Pt(textWidth) & "pt; ", "") &
            "margin:12px auto; padding:0 12px; white-space:pre-wrap; }")

        Dim commonDecls As List(Of String) = ParaDecls(Effective(DefaultParagraphId(), False))
        b.AppendLine("p, li, td, th, aside, blockquote, h1, h2, h3, h4, h5, h6 { " &
                      String.Join("; ", commonDecls) & "; }")

        For Each s As StyleDef In Defs.Values
            ' Table and numbering styles get no rule at all.
            If s.Kind = "table" OrElse s.Kind = "numbering" Then Continue For
            If s.IsDefault AndAlso s.Kind = "paragraph" Then Continue For
            Dim decls As New List(Of String)
            If s.Kind = "paragraph" Then decls.AddRange(ParaDecls(Effective(s.Id, False)))
            decls.AddRange(RunDeclsDiff(s, docTheme))
            ' Headings are styled by element rather than by class, which matches PageClass
            ' returning "" for them.
            Dim sel As String = If(s.Level > 0, "h" & s.Level, "." & ClassOfId(s.Id))
            ' A style that yields no declaration writes no empty rule.
            If decls.Count > 0 Then b.AppendLine(sel & " { " & String.Join("; ", decls) & "; }")
        Next
        Return b.ToString()
    End Function

    ''' <summary>
    ''' Paragraph styles leave out declarations that match the body exactly, since the body already
    ''' carries them. Character styles and headings keep all of theirs. The match is on the whole text, so
    ''' font-size:11pt and font-size:12pt both differ.
    ''' </summary>
    Private Function RunDeclsDiff(d As StyleDef, docTheme As Theme) As List(Of String)
        Dim own As List(Of String) = RunDecls(Effective(d.Id, True), docTheme)
        If d.Kind <> "paragraph" OrElse d.Level > 0 Then Return own
        Dim baseline As New HashSet(Of String)(RunDecls(Effective(DefaultParagraphId(), True), docTheme))
        Return own.Where(Function(x) Not baseline.Contains(x)).ToList()
    End Function

    ''' <summary>The paragraph styles worth offering: those with a name that are marked for
    ''' quick formatting, are the default, or are headings.</summary>
    Public Function ParagraphStyles() As List(Of WordStyleInfo)
        Dim r As New List(Of WordStyleInfo)
        For Each s As StyleDef In Defs.Values
            If s.Kind <> "paragraph" Then Continue For
            If Not (s.QuickFormat OrElse s.IsDefault OrElse s.Level <> 0) Then Continue For
            If s.Name = "" Then Continue For
            r.Add(New WordStyleInfo(s.Name, If(s.Level > 0, "h" & s.Level, "p"), PageClass(s.Id)))
        Next
        Return r
    End Function
End Class
End Namespace
