Namespace WordHtml
''' <summary>Reads a run's XML <c>w:rPr</c> into one flattened <see cref="RunLook"/>
''' (<see cref="LookOf"/>). Writes a look back as a valid <c>w:rPr</c>
''' (<see cref="Build"/>), carrying over whatever the editor does not manage.
''' <see cref="Css"/> and <see cref="ApplyCss"/> convert between a look and the styles
''' panel's inline-CSS value.</summary>
Friend NotInheritable Class RunProps
    ' The canonical emission order of the CT_RPr children. Names not listed sort
    ' with the last entry.
    Private Shared ReadOnly Order As String() = New String() {"rStyle", "rFonts", "b", "bCs", "i",
        "iCs", "caps", "smallCaps", "strike", "dstrike", "outline", "shadow", "emboss",
        "imprint", "noProof", "snapToGrid", "vanish", "webHidden", "color", "spacing", "w",
        "kern", "position", "sz", "szCs", "highlight", "u", "effect", "bdr", "shd", "fitText",
        "vertAlign", "rtl", "cs", "em", "lang", "eastAsianLayout", "specVanish", "oMath",
        "rPrChange"}
    ' The highlighting color vocabulary; HighlightCss maps each to its hex rendering.
    Public Shared ReadOnly HighlightNames As String() = {"black", "blue", "cyan",
        "darkBlue", "darkCyan", "darkGray", "darkGreen", "darkMagenta", "darkRed",
        "darkYellow", "green", "lightGray", "magenta", "red", "white", "yellow"}
    ''' <summary>The CSS for a named highlight color, "" when the name is unknown.</summary>
    Public Shared Function HighlightCss(name As String) As String
        ' The lookup is case-insensitive, and an unknown name gives "".
        Select Case name.ToLowerInvariant
            Case "black" : Return "#000000"
            Case "blue" : Return "#0000ff"
            Case "cyan" : Return "#00ffff"
            Case "darkblue" : Return "#000080"
            Case "darkcyan" : Return "#008080"
            Case "darkgray" : Return "#808080"
            Case "darkgreen" : Return "#008000"
            Case "darkmagenta" : Return "#800080"
            Case "darkred" : Return "#800000"
            Case "darkyellow" : Return "#808000"
            Case "green" : Return "#00ff00"
            Case "lightgray" : Return "#c0c0c0"
            Case "magenta" : Return "#ff00ff"
            Case "red" : Return "#ff0000"
            Case "white" : Return "#ffffff"
            Case "yellow" : Return "#ffff00"
            Case Else : Return ""
        End Select
    End Function
    ''' <summary>The canonical spelling of a named <c>w:highlight</c> color; "" when the
    ''' name is not in <see cref="HighlightNames"/>.</summary>
    Public Shared Function HighlightWordName(lower As String) As String
        For Each n As String In HighlightNames
            ' This returns the schema spelling, for example "darkblue" gives "darkBlue".
            If n.Equals(lower, StringComparison.OrdinalIgnoreCase) Then Return n
        Next
        Return ""
    End Function

    ''' <summary>Reads the editor's editable properties directly out of one rPr. A missing
    ''' rPr reads as the default look. <paramref name="theme"/> resolves the theme
    ''' font/color references. When an element occurs more than once, the last one read
    ''' wins. What the editor does not manage stays in the XML, which <see cref="Build"/>
    ''' carries over.</summary>
    Public Shared Function LookOf(rPr As XElement, theme As Theme) As RunLook
        Dim look As New RunLook
        If rPr Is Nothing Then Return look
        For Each el In rPr.Elements
            Select Case el.Name.LocalName
                Case "rStyle" : look.CharStyle = Ox.Val(el)
                Case "b" : look.Bold = Ox.Toggle(el)
                Case "i" : look.Italic = Ox.Toggle(el)
                ' Unlike Bold and Italic, these toggles clamp an explicit off (-1) to 0, so
                ' w:val="0" reads the same as absent. An explicit off element in the base is then
                ' never rewritten by Build.
                Case "caps" : look.Caps = Math.Max(0, Ox.Toggle(el))
                Case "smallCaps" : look.SmallCaps = Math.Max(0, Ox.Toggle(el))
                Case "strike" : look.Strike = Math.Max(0, Ox.Toggle(el))
                Case "dstrike" : look.DStrike = Math.Max(0, Ox.Toggle(el))
                Case "vanish" : look.Vanish = Math.Max(0, Ox.Toggle(el))
                Case "u"
                    Dim v = Ox.Val(el)
                    ' A <w:u/> without w:val reads as single.
                    look.Underline = If(v = "", "single", v)
                Case "vertAlign"
                    Dim v = Ox.Val(el)
                    ' Any other value, baseline included, reads as no vertical alignment.
                    look.VertAlign = If(v = "superscript" OrElse v = "subscript", v, "")
                Case "color"
                    Dim tc = Ox.WAttr(el, "themeColor")
                    Dim v = Ox.Val(el)
                    If tc <> "" Then
                        ' themeColor wins over val
                        look.Color = theme.Color(tc)
                    ElseIf v = "" OrElse v.ToLowerInvariant = "auto" Then
                        ' an absent or automatic color defines no color
                    Else
                        ' Hex is upper-cased so that comparisons in Build are consistent.
                        look.Color = v.ToUpperInvariant
                    End If
                ' An unparseable size reads as 0, which means no size.
                Case "sz" : look.Size = Ox.ToInt(Ox.Val(el), 0)
                Case "rFonts"
                    Dim f = Ox.WAttr(el, "ascii")
                    ' Fallback order is ascii, then the resolved asciiTheme, then hAnsi. cs and
                    ' eastAsia are never read.
                    If f = "" Then
                        Dim t = Ox.WAttr(el, "asciiTheme")
                        If t <> "" Then f = theme.Font(t)
                    End If
                    If f = "" Then f = Ox.WAttr(el, "hAnsi")
                    look.Font = f
                Case "highlight"
                    Dim v = Ox.Val(el)
                    ' "none" reads as no highlight, so Build removes the element rather than
                    ' writing val="none".
                    look.Highlight = If(v.ToLowerInvariant = "none", "", v)
                Case "shd"
                    Dim fill = Ox.WAttr(el, "fill")
                    ' Only the fill is read; an auto or absent fill leaves Shade empty.
                    If fill <> "" AndAlso fill.ToLowerInvariant <> "auto" Then look.Shade = fill.ToUpperInvariant
            End Select
        Next
        Return look
    End Function

    ''' <summary>Writes a look as a valid <c>w:rPr</c> over <paramref name="base"/> — the rPr
    ''' the run carried in, its children cloned — diffing the look against that base's own
    ''' look and touching only the properties that changed; the rest of
    ''' <paramref name="base"/> copies through unchanged. Null on a run left with no look
    ''' and no base markup.</summary>
    Public Shared Function Build(look As RunLook, base As XElement, theme As Theme) As XElement
        ' Diffing against the base's own look keeps markup the look cannot express, such as a
        ' themeColor or extra rFonts attributes, for every property that did not change.
        Dim has = LookOf(base, theme)
        Dim nb As New List(Of XElement)
        If base IsNot Nothing Then
            ' Children are cloned so the caller's base element is never modified.
            For Each ob In base.Elements : nb.Add(New XElement(ob)) : Next
        End If

        ' This removes every element of the given names, so duplicates in the base go too.
        Dim strip As Action(Of String()) = Sub(names) nb.RemoveAll(Function(k) names.Contains(k.Name.LocalName))
        ' Toggle values: 1 writes a bare element, -1 writes w:val="0", and 0 only strips so the
        ' run inherits.
        Dim sets As Action(Of String, Integer, Integer) = Sub(name, want, had)
                                                              If want = had Then Return
                                                              ' a changed toggle replaces any existing element of that name
                                                              strip({name})
                                                              If want = 1 Then nb.Add(New XElement(Ox.W + name))
                                                              If want = -1 Then nb.Add(New XElement(Ox.W + name, New XAttribute(Ox.W + "val", "0")))
                                                          End Sub

        If look.CharStyle <> has.CharStyle Then
            strip({"rStyle"})
            If look.CharStyle <> "" Then nb.Add(New XElement(Ox.W + "rStyle", New XAttribute(Ox.W + "val", look.CharStyle)))
        End If
        ' The font is written into ascii, hAnsi and cs alike.
        If Not String.Equals(look.Font, has.Font, StringComparison.OrdinalIgnoreCase) Then
            ' The whole rFonts is replaced, so its other attributes, such as eastAsia or
            ' asciiTheme, are dropped when the font changes.
            strip({"rFonts"})
            If look.Font <> "" Then nb.Add(New XElement(Ox.W + "rFonts",
                New XAttribute(Ox.W + "ascii", look.Font),
                New XAttribute(Ox.W + "hAnsi", look.Font),
                New XAttribute(Ox.W + "cs", look.Font)))
        End If
        sets("b", look.Bold, has.Bold)
        sets("i", look.Italic, has.Italic)
        sets("caps", look.Caps, has.Caps)
        sets("smallCaps", look.SmallCaps, has.SmallCaps)
        sets("strike", look.Strike, has.Strike)
        sets("dstrike", look.DStrike, has.DStrike)
        sets("vanish", look.Vanish, has.Vanish)
        If look.Color <> has.Color Then
            strip({"color"})
            If look.Color <> "" Then nb.Add(New XElement(Ox.W + "color", New XAttribute(Ox.W + "val", look.Color)))
        End If
        If look.Size <> has.Size Then
            ' Size is in half-points and goes to sz and szCs together; 24 means 12pt. A size of 0
            ' leaves both absent.
            strip({"sz", "szCs"})
            If look.Size > 0 Then
                nb.Add(New XElement(Ox.W + "sz", New XAttribute(Ox.W + "val", look.Size)))
                nb.Add(New XElement(Ox.W + "szCs", New XAttribute(Ox.W + "val", look.Size)))
            End If
        End If
        If look.Highlight <> has.Highlight Then
            strip({"highlight"})
            If look.Highlight <> "" Then nb.Add(New XElement(Ox.W + "highlight", New XAttribute(Ox.W + "val", look.Highlight)))
        End If
        If look.Underline <> has.Underline Then
            strip({"u"})
            If look.Underline <> "" Then nb.Add(New XElement(Ox.W + "u", New XAttribute(Ox.W + "val", look.Underline)))
        End If
        If look.Shade <> has.Shade Then
            strip({"shd"})
            ' the background is written as a clear pattern with the fill color
            If look.Shade <> "" Then nb.Add(New XElement(Ox.W + "shd",
                New XAttribute(Ox.W + "val", "clear"), New XAttribute(Ox.W + "color", "auto"),
                New XAttribute(Ox.W + "fill", look.Shade)))
        End If
        If look.VertAlign <> has.VertAlign Then
            strip({"vertAlign"})
            If look.VertAlign <> "" Then nb.Add(New XElement(Ox.W + "vertAlign", New XAttribute(Ox.W + "val", look.VertAlign)))
        End If
        ' Callers get Nothing rather than an empty rPr.
        If nb.Count = 0 Then Return Nothing
        ' The children sort into schema order; the sort is stable, so elements of equal
        ' rank keep their original order.
        Dim ordered = nb.Select(Function(k, i) New With {.K = k, .I = i}).
                         OrderBy(Function(x) RankOf(x.K.Name.LocalName)).
                         ThenBy(Function(x) x.I).Select(Function(x) x.K)
        Dim np As New XElement(Ox.W + "rPr")
        If base IsNot Nothing Then
            ' Attributes on the base rPr carry over to the rebuilt element.
            For Each a As XAttribute In base.Attributes : np.SetAttributeValue(a.Name, a.Value) : Next
        End If
        For Each el In ordered : np.Add(el) : Next
        Return np
    End Function

    ''' <summary>The position of an element name in <see cref="Order"/>; unknown names rank
    ''' with the last entry.</summary>
    Private Shared Function RankOf(local As String) As Integer
        Dim idx = Array.IndexOf(Order, local)
        If idx >= 0 Then Return idx
        ' Unknown names tie with rPrChange and keep their original relative order through the
        ' index tie-break.
        Return Order.Length - 1
    End Function

    ''' <summary>Renders a look as the inline CSS that displays it, in document order.</summary>
    Public Shared Function Css(look As RunLook) As String
        Dim p As New List(Of String)
        ' Only an explicit off is rendered for Bold and Italic; a value of 1 adds nothing here.
        If look.Bold = -1 Then p.Add("font-weight:normal")
        If look.Italic = -1 Then p.Add("font-style:normal")
        ' All hex colors show lower-case, however authored.
        If look.Color <> "" Then p.Add("color:#" & look.Color.ToLowerInvariant)
        ' Half-points to points, for example 21 gives "10.5pt".
        If look.Size > 0 Then p.Add("font-size:" & (look.Size / 2.0).ToString("0.##", System.Globalization.CultureInfo.InvariantCulture) & "pt")
        If look.Font <> "" Then p.Add("font-family:'" & look.Font.Replace("'", "") & "'")
        If look.Shade <> "" Then p.Add("background-color:#" & look.Shade.ToLowerInvariant)
        If look.Caps = 1 Then p.Add("text-transform:uppercase")
        If look.SmallCaps = 1 Then p.Add("font-variant:small-caps")
        If look.Vanish = 1 Then p.Add("display:none")
        ' Only the "none" underline is rendered; other underline styles add no CSS.
        If look.Underline = "none" Then p.Add("text-decoration:none")
        Return String.Join(";", p)
    End Function

    ''' <summary>The inline-CSS edit path onto a look, the inverse of <see cref="Css"/>.</summary>
    Public Shared Sub ApplyCss(look As RunLook, style As String)
        For Each d In CssText.Parse(style)
            Dim v = d.Value.ToLowerInvariant
            Select Case d.Key
                ' Weights 400 and normal turn bold off; 600, 700 and bold turn it on. Any other
                ' weight leaves Bold as it was.
                Case "font-weight" : If v = "normal" OrElse v = "400" Then look.Bold = -1
                    If v = "bold" OrElse v = "700" OrElse v = "600" Then look.Bold = 1
                Case "font-style" : If v = "normal" Then look.Italic = -1
                    If v = "italic" OrElse v = "oblique" Then look.Italic = 1
                ' Color is assigned whatever HexOf returns, whereas a background keeps its old
                ' shade when HexOf gives "".
                Case "color" : look.Color = CssText.HexOf(v)
                Case "font-size"
                    Dim pt = CssText.Points(v)
                    ' Points to half-points; CInt rounds half to even, so 10.25pt gives 20 and
                    ' 10.75pt gives 22.
                    If pt > 0 Then look.Size = CInt(pt * 2)
                ' The raw value is used so the font name keeps its case.
                Case "font-family" : look.Font = CssText.FirstFont(d.Value)
                Case "background-color", "background"
                    Dim h = CssText.HexOf(v)
                    If h <> "" Then look.Shade = h
                Case "text-transform" : If v = "uppercase" Then look.Caps = 1
                Case "font-variant", "font-variant-caps" : If v.Contains("small-caps") Then look.SmallCaps = 1
                Case "text-decoration", "text-decoration-line"
                    ' These only fill an unset property. They never clear one or replace an
                    ' existing underline style such as double.
                    If v.Contains("underline") AndAlso look.Underline = "" Then look.Underline = "single"
                    If v = "none" AndAlso look.Underline = "" Then look.Underline = "none"
                    If v.Contains("line-through") AndAlso look.Strike = 0 Then look.Strike = 1
                Case "display" : If v = "none" Then look.Vanish = 1
            End Select
        Next
    End Sub
End Class
End Namespace
