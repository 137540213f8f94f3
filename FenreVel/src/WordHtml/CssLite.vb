Imports Math = System.Math
Imports DocumentFormat.OpenXml
Imports System.Globalization
Imports System.Xml.Linq

Namespace WordHtml
''' <summary>
''' Mutable snapshot of the paragraph properties the converter handles; a field left at its default
''' means the property is absent, which lets Apply tell unset from a real zero.
''' </summary>
Friend NotInheritable Class ParaLook
    ''' <summary>
    ''' One of "left", "center", "right", "justify", or "" when unset; both Of_ and FromCss fold
    ''' synonyms into these four.
    ''' </summary>
    Public Align As String = ""
    ' Indents in twips; Integer.MinValue: no member in the style
    Public Left As Integer = Integer.MinValue
    Public Right As Integer = Integer.MinValue
    Public First As Integer = Integer.MinValue
    Public Before As Integer = Integer.MinValue
    Public After As Integer = Integer.MinValue
    ''' <summary>
    ''' Of_ and FromCss fill LineRule only together with Line; with rule "auto" Line counts 240ths
    ''' of a line.
    ''' </summary>
    Public Line As Integer = Integer.MinValue
    Public LineRule As String = ""
    ''' <summary>
    ''' Six upper-case hex digits with no "#", or "" for none; an "auto" fill reads as none.
    ''' </summary>
    Public Shade As String = ""

    ''' <summary>
    ''' True when a numeric field holds a real value rather than the Integer.MinValue marker.
    ''' </summary>
    Private Shared Function Has(ByVal v As Integer) As Boolean
        Return v <> Integer.MinValue
    End Function
    ''' <summary> pPr → look </summary>
    Public Shared Function Of_(ByVal pPr As XElement) As ParaLook
        Dim look As New ParaLook()
        ' A null pPr yields an all-unset look, so Apply can compare against a paragraph that has
        ' no properties yet.
        If pPr Is Nothing Then Return look
        Dim jc = pPr.Element(Ox.W + "jc")
        If jc IsNot Nothing Then
            ' A jc value outside the listed synonyms leaves Align empty, as if jc were absent.
            Select Case Ox.Val(jc)
                Case "left", "start" : look.Align = "left"
                Case "center" : look.Align = "center"
                Case "right", "end" : look.Align = "right"
                Case "both", "justify", "distribute" : look.Align = "justify"
            End Select
        End If
        Dim ind = pPr.Element(Ox.W + "ind")
        If ind IsNot Nothing Then
            ' left/start and right/end are the same thing; normalise to the
            ' explicit attribute actually present
            Dim l = If(Ox.WAttr(ind, "left") <> "", Ox.WAttr(ind, "left"), Ox.WAttr(ind, "start"))
            Dim r = If(Ox.WAttr(ind, "right") <> "", Ox.WAttr(ind, "right"), Ox.WAttr(ind, "end"))
            ' When both left and start exist, left wins; an absent pair leaves the field unset
            ' rather than zero.
            If l <> "" Then look.Left = Ox.ToInt(l, 0)
            If r <> "" Then look.Right = Ox.ToInt(r, 0)
            ' Hanging is read after firstLine, so firstLine=720 with hanging=360 ends as
            ' First=-360; a negative First means a hanging indent.
            If Ox.WAttr(ind, "firstLine") <> "" Then look.First = Ox.ToInt(Ox.WAttr(ind, "firstLine"), 0)
            ' hanging _and_ firstLine collapse to one first-line offset
            If Ox.WAttr(ind, "hanging") <> "" Then look.First = -Ox.ToInt(Ox.WAttr(ind, "hanging"), 0)
        End If
        Dim sp = pPr.Element(Ox.W + "spacing")
        If sp IsNot Nothing Then
            If Ox.WAttr(sp, "before") <> "" Then look.Before = Ox.ToInt(Ox.WAttr(sp, "before"), 0)
            If Ox.WAttr(sp, "after") <> "" Then look.After = Ox.ToInt(Ox.WAttr(sp, "after"), 0)
            ' lineRule is consulted only when line itself is present; a lone lineRule leaves both
            ' fields unset.
            If Ox.WAttr(sp, "line") <> "" Then
                look.Line = Ox.ToInt(Ox.WAttr(sp, "line"), 0)
                ' the default rule when only the value is present
                look.LineRule = If(Ox.WAttr(sp, "lineRule") = "", "auto", Ox.WAttr(sp, "lineRule"))
            End If
        End If
        Dim shd = pPr.Element(Ox.W + "shd")
        If shd IsNot Nothing Then
            Dim fill = Ox.WAttr(shd, "fill")
            ' Upper-casing lets "ff0000" and "FF0000" give the same Shade, so SameAs and Apply
            ' compare them as equal.
            If fill <> "" AndAlso fill.ToLowerInvariant <> "auto" Then look.Shade = fill.ToUpperInvariant
        End If
        Return look
    End Function
    ''' <summary>
    ''' Equality over all nine fields; a null argument throws.
    ''' </summary>
    Public Function SameAs(ByVal o As ParaLook) As Boolean
        Return Align = o.Align AndAlso Left = o.Left AndAlso Right = o.Right AndAlso
            First = o.First AndAlso Before = o.Before AndAlso After = o.After AndAlso
            Line = o.Line AndAlso LineRule = o.LineRule AndAlso Shade = o.Shade
    End Function

#Region "CSS form"
    ''' <summary> The look expressed as an inline CSS declaration list </summary>
    Public Function Css() As String
        ' Only set fields produce declarations, in a fixed order; an all-unset look yields "", and
        ' joining adds no trailing semicolon.
        Dim out As New List(Of String)()
        If Align <> "" Then out.Add("text-align:" & Align)
        If Has(Left) Then out.Add("margin-left:" & Ox.Pt(Left) & "pt")
        If Has(Right) Then out.Add("margin-right:" & Ox.Pt(Right) & "pt")
        ' A negative First becomes a negative text-indent, the CSS form of a hanging first line.
        If Has(First) Then out.Add("text-indent:" & Ox.Pt(First) & "pt")
        If Has(Before) Then out.Add("margin-top:" & Ox.Pt(Before) & "pt")
        If Has(After) Then out.Add("margin-bottom:" & Ox.Pt(After) & "pt")
        ' Example: Line=360 with rule auto gives line-height:1.5; with any other rule the same 360
        ' is written with a pt unit.
        If Has(Line) Then
            If LineRule = "auto" Then
                ' a multiple of the line: 240ths collapse to a bare factor
                out.Add("line-height:" & (Line / 240.0).ToString("0.###", CultureInfo.InvariantCulture))
            Else
                out.Add("line-height:" & Ox.Pt(Line) & "pt")
            End If
        End If
        ' Shade is lower-cased for CSS; HexOf upper-cases it on the way back, so the round trip
        ' keeps SameAs true.
        If Shade <> "" Then out.Add("background-color:#" & Shade.ToLowerInvariant)
        Return String.Join(";", out)
    End Function
    ''' <summary> Inverse of Css: element style → look </summary>
    Public Shared Function FromCss(ByVal style As String) As ParaLook
        ' Starts all-unset; only declarations present in the style set fields, and a later
        ' duplicate overwrites an earlier one.
        Dim look As New ParaLook()
        For Each d In CssText.Parse(style)
            ' Values are lower-cased here because Parse keeps their case; keys already arrive
            ' lower-cased.
            Dim v = d.Value.ToLowerInvariant
            Select Case d.Key
                Case "text-align"
                    If v = "left" OrElse v = "start" Then look.Align = "left"
                    If v = "center" Then look.Align = "center"
                    If v = "right" OrElse v = "end" Then look.Align = "right"
                    If v = "justify" Then look.Align = "justify"
                ' Twips keeps the previous value when the length does not parse, so
                ' "margin-left:auto" changes nothing, while "0.5in" gives 36pt, i.e. 720 twips.
                Case "margin-left" : look.Left = Twips(v, look.Left)
                Case "margin-right" : look.Right = Twips(v, look.Right)
                Case "text-indent" : look.First = Twips(v, look.First)
                Case "margin-top" : look.Before = Twips(v, look.Before)
                Case "margin-bottom" : look.After = Twips(v, look.After)
                Case "line-height"
                    ' pt and px heights become an exact rule: "18pt" gives 360 twips, and "24px"
                    ' is 18pt, also 360.
                    If v.EndsWith("pt") OrElse v.EndsWith("px") Then
                        look.Line = Twips(v, look.Line) : look.LineRule = "exact"
                    Else
                        ' A unitless number is a line multiple, mirroring Css: "1.5" gives 1.5*240
                        ' = 360 with rule auto; a value that does not parse leaves Line untouched.
                        Dim f As Double
                        If Double.TryParse(v, NumberStyles.Float, CultureInfo.InvariantCulture, f) Then
                            look.Line = CInt(f * 240.0) : look.LineRule = "auto"
                        End If
                    End If
                Case "background-color", "background"
                    ' HexOf answers "" for anything it cannot turn into six hex digits, so such a
                    ' declaration clears a Shade set earlier in the same style.
                    look.Shade = CssText.HexOf(v)
            End Select
        Next
        Return look
    End Function

    ''' <summary>
    ''' Converts points to twips at 20 per point, rounded by CInt; NaN returns the caller's current
    ''' value unchanged.
    ''' </summary>
    Private Shared Function Twips(ByVal v As String, ByVal fallback As Integer) As Integer
        Dim pt = CssText.Points(v)
        Return If(Double.IsNaN(pt), fallback, CInt(pt * 20.0))
    End Function
#End Region

#Region "Ordering"
    ' pPr children are kept in the schema's CT_PPrBase order. When a class is
    ' grafted onto a paragraph whose pPr has children of our own, they slot
    ' in at the same schema position.
    Private Shared ReadOnly Order As String() = {
        "pStyle", "keepNext", "keepLines", "pageBreakBefore", "framePr", "widowControl",
        "numPr", "suppressLineNumbers", "pBdr", "shd", "tabs", "suppressAutoHyphens", "kinsoku",
        "wordWrap", "overflowPunct", "topLinePunct", "autoSpaceDE", "autoSpaceDN", "bidi",
        "adjustRightInd", "snapToGrid", "spacing", "ind", "contextualSpacing", "mirrorIndents",
        "suppressOverlap", "jc", "textDirection", "textAlignment", "textboxTightWrap",
        "outlineLvl", "divId", "cnfStyle", "rPr", "sectPr", "pPrChange"}

    ''' <summary> Schema rank of a pPr child; unknown ones rank with sectPr, ahead of pPrChange </summary>
    Public Shared Function RankOf(ByVal local As String) As Integer
        ' Order.Length - 2 is the index of sectPr itself, so unknown names sort beside it and stay
        ' ahead of pPrChange.
        Dim i = Array.IndexOf(Order, local)
        Return If(i >= 0, i, Order.Length - 2)
    End Function

    ''' <summary> Graft the class look onto a pPr (or a fresh one), dropping the
    ''' properties the class no longer sets and keeping every other property
    ''' where it belongs </summary>
    Public Shared Function Apply(ByVal basePPr As XElement, ByVal want As ParaLook) As XElement
        ' The current look is read from the untouched input, so each property below is rewritten
        ' only when want differs from it; unchanged properties keep their existing XML, start/end
        ' spellings included.
        Dim had As ParaLook = ParaLook.Of_(basePPr)
        ' XElement's copy constructor leaves the caller's pPr unchanged; a null base starts from
        ' an empty pPr.
        Dim p As XElement = If(basePPr Is Nothing, New XElement(Ox.W + "pPr"), New XElement(basePPr))
        If want.Align <> had.Align Then
            ' Removing every jc before adding one keeps at most one; an empty wanted Align just
            ' drops it.
            p.Elements(Ox.W + "jc").Remove()
            If want.Align <> "" Then
                ' WordML writes justify as "both"
                p.Add(New XElement(Ox.W + "jc", New XAttribute(Ox.W + "val",
                      If(want.Align = "justify", "both", want.Align))))
            End If
        End If
        ' ind is touched only when one of its three values changes; new elements are appended at
        ' the end and moved into place by Reordered.
        If want.Left <> had.Left OrElse want.Right <> had.Right OrElse want.First <> had.First Then
            Dim ind = p.Element(Ox.W + "ind")
            If ind Is Nothing Then
                ind = New XElement(Ox.W + "ind")
                p.Add(ind)
            End If
            ' left/right always travel as the explicit attribute; start/end are
            ' never written, or the re-read look would not match
            SetOrDrop(ind, "left", want.Left, had.Left, Function(i) i.ToString(CultureInfo.InvariantCulture))
            ' start/end are cleared only when Left or Right itself changed.
            If want.Left <> had.Left Then ind.SetAttributeValue(Ox.W + "start", Nothing)
            SetOrDrop(ind, "right", want.Right, had.Right, Function(i) i.ToString(CultureInfo.InvariantCulture))
            If want.Right <> had.Right Then ind.SetAttributeValue(Ox.W + "end", Nothing)
            ' Example: First=-360 writes hanging="360" and no firstLine, First=0 writes
            ' firstLine="0", and an unset First leaves neither.
            If want.First <> had.First Then
                ' hanging is the only way down, firstLine the only way up
                ind.SetAttributeValue(Ox.W + "firstLine", Nothing)
                ind.SetAttributeValue(Ox.W + "hanging", Nothing)
                If Has(want.First) Then
                    If want.First >= 0 Then
                        ind.SetAttributeValue(Ox.W + "firstLine", want.First)
                    Else
                        ind.SetAttributeValue(Ox.W + "hanging", -want.First)
                    End If
                End If
            End If
            ' An ind left with no attributes is removed rather than kept as an empty element.
            If Not ind.HasAttributes Then ind.Remove()
        End If
        If want.Before <> had.Before OrElse want.After <> had.After OrElse
           want.Line <> had.Line OrElse want.LineRule <> had.LineRule Then
            Dim sp = p.Element(Ox.W + "spacing")
            If sp Is Nothing Then
                sp = New XElement(Ox.W + "spacing")
                p.Add(sp)
            End If
            SetOrDrop(sp, "before", want.Before, had.Before, Function(i) i.ToString(CultureInfo.InvariantCulture))
            SetOrDrop(sp, "after", want.After, had.After, Function(i) i.ToString(CultureInfo.InvariantCulture))
            ' line and lineRule are replaced together so a stale rule never pairs with a new
            ' value; a missing rule is written as auto, which is how Of_ reads it back.
            If want.Line <> had.Line OrElse want.LineRule <> had.LineRule Then
                sp.SetAttributeValue(Ox.W + "line", Nothing)
                sp.SetAttributeValue(Ox.W + "lineRule", Nothing)
                If Has(want.Line) Then
                    sp.SetAttributeValue(Ox.W + "line", want.Line)
                    sp.SetAttributeValue(Ox.W + "lineRule", If(want.LineRule = "", "auto", want.LineRule))
                End If
            End If
            If Not sp.HasAttributes Then sp.Remove()
        End If
        If want.Shade <> had.Shade Then
            p.Elements(Ox.W + "shd").Remove()
            ' The written shd pairs the fill with val=clear and color=auto; Of_ reads only the
            ' fill back.
            If want.Shade <> "" Then
                p.Add(New XElement(Ox.W + "shd",
                    New XAttribute(Ox.W + "val", "clear"),
                    New XAttribute(Ox.W + "color", "auto"),
                    New XAttribute(Ox.W + "fill", want.Shade)))
            End If
        End If
        ' Moves the appended children into schema position and returns a new element.
        Return ParaLook.Reordered(p)
    End Function
    ''' <summary>
    ''' Equal values leave the attribute as it was; an unset want removes it, because
    ''' SetAttributeValue with Nothing deletes the attribute.
    ''' </summary>
    Private Shared Sub SetOrDrop(ByVal el As XElement, ByVal name As String,
                                 ByVal want As Integer, ByVal had As Integer,
                                 ByVal fmt As Func(Of Integer, String))
        If want <> had Then el.SetAttributeValue(Ox.W + name,
            If(Has(want), fmt(want), Nothing))
    End Sub

    ''' <summary> A pPr with its children in schema order </summary>
    Public Shared Function Reordered(ByVal pPr As XElement) As XElement
        ' Each child is tagged with its original index so ThenBy keeps equal-rank children, such
        ' as several unknown ones, in document order.
        Dim kids = pPr.Elements.ToList
        Dim ranked = kids.Select(Function(k, i) New With {.K = k, .I = i}).
            OrderBy(Function(x) RankOf(x.K.Name.LocalName)).
            ThenBy(Function(x) x.I).Select(Function(x) x.K).ToList
        Dim r As New XElement(pPr.Name)
        For Each a As XAttribute In pPr.Attributes
            r.SetAttributeValue(a.Name, a.Value)
        Next
        ' Children still attached to pPr are cloned by Add, so the input keeps its own children.
        For Each k In ranked
            r.Add(k)
        Next
        Return r
    End Function
#End Region
End Class

''' <summary> Inline styles as CSS declaration lists </summary>
Friend NotInheritable Class CssText
    ''' <summary>
    ''' Keys are trimmed and lower-cased, values only trimmed; a declaration with no colon or a
    ''' leading colon is skipped. Example: " Color : Red " gives ("color", "Red").
    ''' </summary>
    Public Shared Function Parse(ByVal style As String) As List(Of KeyValuePair(Of String, String))
        Dim out As New List(Of KeyValuePair(Of String, String))()
        If String.IsNullOrWhiteSpace(style) Then Return out
        For Each d In SplitDeclarations(style)
            Dim i = d.IndexOf(":"c)
            If i > 0 Then out.Add(New KeyValuePair(Of String, String)(
                                  d.Substring(0, i).Trim.ToLowerInvariant, d.Substring(i + 1).Trim))
        Next
        Return out
    End Function
    ''' <summary> Split on ';' but not inside url(...) or quoted strings </summary>
    Private Shared Function SplitDeclarations(ByVal style As String) As List(Of String)
        Dim out As New List(Of String)()
        ' depth counts open parentheses and quote holds the open quote character, with ChrW(0)
        ' meaning none; a semicolon splits only when neither is open.
        Dim depth As Integer = 0, quote As Char = ChrW(0)
        Dim cur As New Text.StringBuilder()
        For Each c In style
            If quote <> ChrW(0) Then
                ' Inside quotes only the matching quote matters, so a semicolon or parenthesis
                ' there neither splits nor changes depth.
                If c = quote Then quote = ChrW(0)
            ElseIf c = "'"c OrElse c = """"c Then
                quote = c
            ElseIf c = "("c Then
                depth += 1
            ElseIf c = ")"c Then
                depth -= 1
            ElseIf c = ";"c AndAlso depth <= 0 Then
                out.Add(cur.ToString) : cur.Clear() : Continue For
            End If
            cur.Append(c)
        Next
        ' A last declaration without a final semicolon is still returned; a trailing semicolon
        ' adds no empty entry.
        If cur.Length > 0 Then out.Add(cur.ToString)
        Return out
    End Function
    ''' <summary> A length in points; NaN if unparseable.
    ''' Only "0" may go without a unit. </summary>
    Public Shared Function Points(ByVal v As String) As Double
        v = v.Trim.ToLowerInvariant
        ' Factors convert to points: px 0.75, in 72, cm 72/2.54 (so 2.54cm gives 72), em a fixed
        ' 12.
        Dim unit As Double = 1.0
        Dim num = v
        If v.EndsWith("pt") Then
            num = v.Substring(0, v.Length - 2)
        ElseIf v.EndsWith("px") Then
            num = v.Substring(0, v.Length - 2) : unit = 0.75
        ElseIf v.EndsWith("in") Then
            num = v.Substring(0, v.Length - 2) : unit = 72.0
        ElseIf v.EndsWith("cm") Then
            num = v.Substring(0, v.Length - 2) : unit = 72.0 / 2.54
        ElseIf v.EndsWith("em") Then
            num = v.Substring(0, v.Length - 2) : unit = 12.0
        ElseIf v = "0" Then
            Return 0
        Else
            Return Double.NaN
        End If
        Dim n As Double
        ' The unit is stripped before parsing, so "12px" parses "12" and returns 9.
        Return If(Double.TryParse(num, NumberStyles.Float, CultureInfo.InvariantCulture, n), n * unit, Double.NaN)
    End Function
    ''' <summary> A CSS colour in WordML's six hex digits, "" if it is none
    ''' representable (keywords, transparent, color functions) </summary>
    Public Shared Function HexOf(ByVal v As String) As String
        ' Example: "#abc" doubles each digit to "AABBCC"; other lengths or non-hex digits give "".
        v = v.Trim.ToLowerInvariant
        If v.StartsWith("#") Then
            Dim h = v.Substring(1)
            If h.Length = 3 Then h = "" & h(0) & h(0) & h(1) & h(1) & h(2) & h(2)
            If h.Length = 6 AndAlso h.All(Function(c) Uri.IsHexDigit(c)) Then Return h.ToUpperInvariant
        ElseIf v.StartsWith("rgb") Then
            Dim o = v.IndexOf("("c), cl = v.IndexOf(")"c)
            If o > 0 AndAlso cl > o Then
                ' Commas, spaces and slashes all separate, so "rgb(255, 0, 0)" and "rgb(255 0 0 /
                ' 0.5)" both work; parts after the third, such as alpha, are ignored.
                Dim parts = v.Substring(o + 1, cl - o - 1).
                    Split(New Char() {","c, " "c, "/"c}, StringSplitOptions.RemoveEmptyEntries)
                If parts.Length >= 3 Then
                    Dim sb As New Text.StringBuilder()
                    For i = 0 To 2
                        Dim b As Integer
                        ' A channel that is not an integer abandons the whole colour; parsed
                        ' channels are clamped, so 300 becomes FF.
                        If Not Integer.TryParse(parts(i), NumberStyles.Integer, CultureInfo.InvariantCulture, b) Then Return ""
                        sb.Append(Math.Max(0, Math.Min(255, b)).ToString("X2"))
                    Next
                    Return sb.ToString
                End If
            End If
        End If
        Return ""
    End Function
    ''' <summary> The first family name of a font stack, dequoted;
    ''' generics have no face to look up, so they answer "" </summary>
    Public Shared Function FirstFont(ByVal v As String) As String
        ' Example: "'Times New Roman', serif" gives "Times New Roman", while a stack led by
        ' "serif" gives "".
        Dim f = v.Split(","c)(0).Trim().Trim("'"c, """"c)
        Return If(f = "serif" OrElse f = "sans-serif" OrElse f = "monospace" OrElse
                  f = "cursive" OrElse f = "fantasy", "", f)
    End Function
End Class
End Namespace
