' Turns block-level body elements (paragraphs, fields that cross paragraphs, block content
' controls and tables) into HTML, and registers each one as a unit in Side so it can be rebuilt
' later. TextBlock writes a paragraph's opening tag and its inline content, and the caller closes
' the tag. FieldSpan decides when several body elements must be folded into one read-only block by
' OpaqueFieldBlock. BlockSdt and Table pass their content back through Blocks, with their own
' unit's Strays as the tail. Stray elements waiting in lead are handed through TakeLead to the
' next unit created, which then owns them.
Option Strict On
Option Explicit On

Imports System.Text
Imports System.Xml.Linq

Namespace WordHtml
Partial Friend NotInheritable Class HtmlWriter
' ===== Paragraphs =====

' Writes the paragraph's opening tag and its content as a block or list item; the caller closes it.
Friend Function TextBlock(p As XElement, info As ParaInfo, tag As String,
                          sb As StringBuilder, lead As List(Of XNode), isItem As Boolean) As Unit
    ' The unit is registered before anything is written, because its Key goes into the data-w
    ' attribute that links the HTML element back to the source paragraph.
    Dim u = Side.Add("p", UnitKind.Block, p)
    u.OrigTag = tag
    u.NumId = info.NumId
    u.Ilvl = info.Ilvl
    ' ListTag is set only for list items, so a plain paragraph's unit never carries an ol/ul tag.
    u.ListTag = If(isItem, info.ListTag, "")
    ' the stray elements that waited before this paragraph go with it
    If lead.Count > 0 Then u.Before.AddRange(TakeLead(lead))

    ' pPr may be Nothing. Later uses go through ?. and ParaLook.Of_ receives it as it is.
    Dim pPr = p.Element(Ox.W + "pPr")

    ' the elements without ink at both ends of the paragraph are kept aside (see IsEdge)
    Dim kids = p.Nodes().Where(Function(n) Not (TypeOf n Is XElement AndAlso CType(n, XElement).Name = Ox.W + "pPr")).ToList()
    ' Example: for children [bookmarkStart, run, proofErr, whitespace text], Lead gets
    ' bookmarkStart, and Tail is built from the end as [proofErr, whitespace]. Insert(0) keeps
    ' Tail in document order.
    While kids.Count > 0 AndAlso IsEdge(kids(0), True) : u.Lead.Add(kids(0)) : kids.RemoveAt(0) : End While
    While kids.Count > 0 AndAlso IsEdge(kids(kids.Count - 1), False) : u.Tail.Insert(0, kids(kids.Count - 1)) : kids.RemoveAt(kids.Count - 1) : End While

    Dim classes As New List(Of String)
    ' Headings get no page class. An unstyled paragraph takes the class of the default paragraph
    ' style.
    Dim pageCls = If(info.Level > 0, "", Styles.PageClass(If(info.StyleId = "", Styles.DefaultParagraphId(), info.StyleId)))
    If pageCls <> "" Then classes.Add(pageCls)
    ' A sectPr inside pPr marks this paragraph as the end of a section.
    If pPr?.Element(Ox.W + "sectPr") IsNot Nothing Then classes.Add("section-break")
    u.OrigClass = String.Join(" ", classes)

    sb.Append("<").Append(tag).Append(" data-w=""").Append(u.Key).Append("""")
    If classes.Count > 0 Then sb.Append(" class=""").Append(Ox.EscAttr(u.OrigClass)).Append("""")
    Dim css = ParaLook.Of_(pPr).Css()
    If css <> "" Then sb.Append(" style=""").Append(Ox.EscAttr(css)).Append("""")
    ' data-ilvl is written only for list items, taken from the level that ClassifyParagraph
    ' clamped to 0..8.
    If isItem Then sb.Append(" data-ilvl=""").Append(info.Ilvl).Append("""")
    sb.Append(">")
    ' Only the middle children are rendered, so the edge elements held in Lead and Tail never
    ' appear in the HTML.
    Dim html = Inlines(kids)
    ' an empty paragraph gets a break, because an element with nothing in it does not hold a caret
    sb.Append(If(html = "", "<br>", html))
    ' The unit is returned so ListState can set its Depth after the call.
    Return u
End Function

' Edge: an element without visible content: whitespace, bookmark, proofing and permission marks,
' and at the start a run whose only content is an annotation, footnote or endnote reference mark.
Private Shared Function IsEdge(n As XNode, atStart As Boolean) As Boolean
    ' Among non-element nodes, only whitespace-only text counts as an edge. Comments and
    ' processing instructions do not.
    Dim el = TryCast(n, XElement)
    If el Is Nothing Then Return TypeOf n Is XText AndAlso String.IsNullOrWhiteSpace(CType(n, XText).Value)
    Dim ln = el.Name.LocalName
    If el.Name.Namespace = Ox.W Then
        If ln = "bookmarkStart" OrElse ln = "bookmarkEnd" OrElse ln = "proofErr" OrElse
           ln = "permStart" OrElse ln = "permEnd" Then Return True
        ' The run must hold exactly one child besides rPr. A run with rPr plus annotationRef is an
        ' edge only at the start, because atStart is False at the tail.
        If atStart AndAlso ln = "r" AndAlso el.Elements().Where(Function(c) c.Name <> Ox.W + "rPr").Count() = 1 Then
            Dim c = el.Elements().First(Function(x) x.Name <> Ox.W + "rPr").Name.LocalName
            Return c = "annotationRef" OrElse c = "footnoteRef" OrElse c = "endnoteRef"
        End If
    End If
    Return False
End Function

' The number of body elements, from i on, that a field beginning in paragraph i spans up to its
' end; 0 when no field stays open at the end of that paragraph.
Private Function FieldSpan(kids As List(Of XElement), i As Integer) As Integer
    ' depth counts begins minus ends. minDepth records its lowest value, so a negative minDepth
    ' means an end that closes a field opened before paragraph i.
    Dim depth = 0, minDepth = 0
    For j = i To kids.Count - 1
        If kids(j).Name = Ox.W + "p" Then
            For Each fc In kids(j).Descendants(Ox.W + "fldChar")
                ' a fldChar of a nested paragraph belongs to that paragraph
                If NearestParagraph(fc) IsNot kids(j) Then Continue For
                Select Case Ox.WAttr(fc, "fldCharType")
                    Case "begin" : depth += 1
                    Case "end" : depth -= 1
                End Select
                If depth < minDepth Then minDepth = depth
            Next
        End If
        ' A paragraph that balances on its own returns 0, which leaves fields inside one paragraph
        ' to the inline writer.
        If j = i AndAlso depth = 0 AndAlso minDepth = 0 Then Return 0
        ' A paragraph that closes a field from before it is taken alone as a one-element span.
        If j = i AndAlso minDepth < 0 Then Return 1
        ' Example: begin in paragraph i (depth 1), no fldChar in i+1, end in i+2 (depth 0). The
        ' result is 3. A table inside the span is counted, but its fldChars are not read.
        If depth <= 0 Then Return j - i + 1
    Next
    ' A field that never closes takes every element up to the end of the list.
    Return kids.Count - i
End Function

''' <summary>
''' Walks up the ancestors to the closest w:p, or returns Nothing if there is none. This tells a
''' fldChar of kids(j) apart from one in a paragraph nested inside it.
''' </summary>
Private Shared Function NearestParagraph(e As XElement) As XElement
    Dim n = e.Parent
    While n IsNot Nothing AndAlso n.Name <> Ox.W + "p" : n = n.Parent : End While
    Return n
End Function

' Opaque block: the elements are kept in the unit and shown read-only as their plain text.
Private Sub OpaqueFieldBlock(els As List(Of XElement), sb As StringBuilder, lead As List(Of XNode))
    ' The unit has no source element of its own. The original elements are kept in Nodes so they
    ' come back unchanged.
    Dim u = Side.Add("o", UnitKind.OpaqueBlock, Nothing)
    u.Nodes = New List(Of XNode)(els)
    If lead.Count > 0 Then u.Before.AddRange(TakeLead(lead))
    sb.Append("<div class=""w-x block"" data-w=""").Append(u.Key).Append(""" contenteditable=""false"">")
    For Each el In els
        If el.Name = Ox.W + "p" Then
            ' The style is read only from pPr, with no fallback to the default style as TextBlock
            ' uses.
            Dim st = Ox.Val(el.Element(Ox.W + "pPr")?.Element(Ox.W + "pStyle"))
            Dim pageCls = If(st = "", "", Styles.PageClass(st))
            sb.Append("<p").Append(If(pageCls <> "", " class=""" & Ox.EscAttr(pageCls) & """", "")).Append(">")
            ' Only w:t text is shown, so instruction text, tabs and breaks are left out of the
            ' preview.
            Dim txt = String.Concat(el.Descendants(Ox.W + "t").Select(Function(t) t.Value))
            sb.Append(If(txt = "", "<br>", Ox.Esc(txt))).Append("</p>")
        Else
            ' A non-paragraph element, such as a table, is shown only as its bracketed local name.
            sb.Append("<p>").Append(Ox.Esc("[" & el.Name.LocalName & "]")).Append("</p>")
        End If
    Next
    sb.Append("</div>").Append(vbLf)
End Sub

Private Sub BlockSdt(sdt As XElement, sb As StringBuilder, lead As List(Of XNode))
    Dim content = sdt.Element(Ox.W + "sdtContent")
    ' docPartGallery is matched by local name anywhere under sdtPr, whatever its namespace.
    Dim gallery = sdt.Element(Ox.W + "sdtPr")?.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "docPartGallery")
    Dim galleryVal = Ox.Val(gallery)
    Dim body = If(content Is Nothing, New List(Of XElement), content.Elements().ToList())
    ' FieldSpan on a one-element list is above 0 when the paragraph leaves a field open or closes
    ' one from before. Example: a lone begin gives depth 1, and the result is 1.
    Dim hasField = body.Any(Function(p) p.Name = Ox.W + "p" AndAlso FieldSpan(New List(Of XElement) From {p}, 0) > 0)
    ' a table of contents, a control with a field that stays open, or one without content is one
    ' opaque block
    If galleryVal.IndexOf("Table of Contents", StringComparison.OrdinalIgnoreCase) >= 0 OrElse hasField OrElse content Is Nothing Then
        OpaqueFieldBlock(New List(Of XElement) From {sdt}, sb, lead)
        Return
    End If

    Dim u = Side.Add("s", UnitKind.Sdt, sdt)
    u.Before.AddRange(TakeLead(lead))
    Dim alias_ = Ox.Val(sdt.Element(Ox.W + "sdtPr")?.Element(Ox.W + "alias"))
    sb.Append("<div class=""w-sdt"" data-w=""").Append(u.Key).Append("""")
    If alias_ <> "" Then sb.Append(" data-sdt=""").Append(Ox.EscAttr(alias_)).Append("""")
    sb.Append(">").Append(vbLf)
    ' The control's children go through Blocks with topLevel False, so footnotes are never flushed
    ' inside it. Strays left at its end go to the control's unit.
    Blocks(body, sb, u.Strays, False)
    sb.Append("</div>").Append(vbLf)
End Sub

' ===== Tables =====
' The table, its rows and its cells are units; vertically merged cells become rowspans, and the
' skeleton records each row ("R") and each cell as "key/colspan x rowspan;".
Private Sub Table(tbl As XElement, sb As StringBuilder, lead As List(Of XNode))
    Dim u = Side.Add("t", UnitKind.Table, tbl)
    If lead.Count > 0 Then u.Before.AddRange(TakeLead(lead))
    u.OrigTag = "table"
    Dim classes As New List(Of String) From {"w-table"}
    Dim tblPr = tbl.Element(Ox.W + "tblPr")
    Dim styleId = Ox.Val(tblPr?.Element(Ox.W + "tblStyle"))
    If styleId <> "" Then classes.Add(Styles.PageClass(styleId))
    If HasBorders(tblPr, styleId) Then classes.Add("bordered")
    ' Drops the empty class that PageClass may return.
    classes.RemoveAll(Function(c) c = "")

    sb.Append("<table class=""").Append(Ox.EscAttr(String.Join(" ", classes))).Append(""" data-w=""").Append(u.Key).Append(""">").Append(vbLf)
    sb.Append("<tbody>").Append(vbLf)

    ' the grid column at which each cell of each row starts
    Dim rows = tbl.Elements(Ox.W + "tr").ToList()
    ' jCol(r)(c) is the grid column at which cell c of row r starts. Example: gridBefore 1 and
    ' cells with gridSpan 2 and 1 give [1, 3].
    Dim jCol(rows.Count - 1)() As Integer
    For r As Integer = 0 To rows.Count - 1
        Dim row As New List(Of Integer)
        Dim col = Ox.ToInt(Ox.Val(rows(r).Element(Ox.W + "trPr")?.Element(Ox.W + "gridBefore")), 0)
        For Each cell In rows(r).Elements(Ox.W + "tc")
            row.Add(col)
            ' Math.Max stops a zero or negative gridSpan from placing two cells in one column.
            col += Math.Max(1, Ox.ToInt(Ox.Val(cell.Element(Ox.W + "tcPr")?.Element(Ox.W + "gridSpan")), 1))
        Next
        jCol(r) = row.ToArray()
    Next

    Dim skel As New StringBuilder
    For r As Integer = 0 To rows.Count - 1
        Dim rowEl = rows(r)
        Dim rowUnit = Side.Add("r", UnitKind.Row, rowEl)
        rowUnit.RowIndex = r
        sb.Append("<tr data-w=""").Append(rowUnit.Key).Append(""">").Append(vbLf)
        skel.Append("R")
        Dim cells = rowEl.Elements(Ox.W + "tc").ToList()
        For c = 0 To cells.Count - 1
            Dim tc = cells(c)
            Dim tcPr = tc.Element(Ox.W + "tcPr")
            Dim vMerge = tcPr?.Element(Ox.W + "vMerge")
            Dim colspan = Math.Max(1, Ox.ToInt(Ox.Val(tcPr?.Element(Ox.W + "gridSpan")), 1))
            ' A continuation cell writes no td and no skeleton entry, because the restart cell's
            ' rowspan covers it.
            If vMerge IsNot Nothing AndAlso Ox.Val(vMerge) <> "restart" Then Continue For
            Dim rowspan = 1
            If vMerge IsNot Nothing Then
                For s = r + 1 To rows.Count - 1
                    ' Looks in row s for the cell that starts at the same grid column. If there is
                    ' none, the merge ends.
                    Dim b = Array.IndexOf(jCol(s), jCol(r)(c)) : If b < 0 Then Exit For
                    Dim vm = rows(s).Elements(Ox.W + "tc").ElementAt(b).Element(Ox.W + "tcPr")?.Element(Ox.W + "vMerge")
                    ' Example: a restart at column 2 in row 0, continuations there in rows 1 and
                    ' 2, and none in row 3 give a rowspan of 3.
                    If vm Is Nothing OrElse Ox.Val(vm) = "restart" Then Exit For
                    rowspan += 1
                Next
            End If
            Dim cellUnit = Side.Add("c", UnitKind.Cell, tc)
            cellUnit.RowIndex = r : cellUnit.CellIndex = c
            ' Each kept cell adds "key/colspan x rowspan;" after its row's "R". Example: "R…/2x3;"
            ' for a cell spanning two columns and three rows.
            skel.Append(cellUnit.Key).Append("/").Append(colspan).Append("x").Append(rowspan).Append(";")
            sb.Append("<td data-w=""").Append(cellUnit.Key).Append("""")
            If colspan > 1 Then sb.Append(" colspan=""").Append(colspan).Append("""")
            If rowspan > 1 Then sb.Append(" rowspan=""").Append(rowspan).Append("""")
            Dim cellStyle = CellCss(tcPr)
            If cellStyle <> "" Then sb.Append(" style=""").Append(Ox.EscAttr(cellStyle)).Append("""")
            sb.Append(">")
            Dim cellKids = tc.Elements().Where(Function(e) e.Name <> Ox.W + "tcPr").ToList()
            Blocks(cellKids, sb, cellUnit.Strays, False)
            sb.Append("</td>").Append(vbLf)
        Next
        sb.Append("</tr>").Append(vbLf)
    Next

    u.Skeleton = skel.ToString()
    sb.Append("</tbody>").Append(vbLf)
    sb.Append("</table>").Append(vbLf)
End Sub

Private Function HasBorders(tblPr As XElement, styleId As String) As Boolean
    ' The table's own tblBorders come first. The style's tblPr is read only when the table has
    ' none.
    Dim b = tblPr?.Element(Ox.W + "tblBorders")
    If b Is Nothing AndAlso styleId <> "" Then
        Dim def As StyleDef = Nothing
        If Styles.Defs.TryGetValue(styleId, def) Then b = def.Element.Element(Ox.W + "tblPr")?.Element(Ox.W + "tblBorders")
    End If
    ' At least one border side with a value other than nil, none or empty counts as bordered.
    Return b IsNot Nothing AndAlso b.Elements().Any(Function(s) Ox.Val(s) <> "nil" AndAlso Ox.Val(s) <> "none" AndAlso Ox.Val(s) <> "")
End Function

Private Shared Function CellCss(tcPr As XElement) As String
    If tcPr Is Nothing Then Return ""
    Dim a As New List(Of String)
    Dim tcW = tcPr.Element(Ox.W + "tcW")
    ' Only a width of type dxa is converted to points. Other width types add no width.
    If tcW IsNot Nothing AndAlso Ox.WAttr(tcW, "type") = "dxa" Then a.Add("width:" & Ox.Pt(Ox.ToInt(Ox.WAttr(tcW, "w"), 0)) & "pt")
    Dim sh = tcPr.Element(Ox.W + "shd")
    If sh IsNot Nothing Then
        Dim fill = Ox.WAttr(sh, "fill")
        ' The fill is lowercased, and auto is ignored so the cell keeps its default background.
        If fill <> "" AndAlso fill.ToLowerInvariant() <> "auto" Then a.Add("background-color:#" & fill.ToLowerInvariant())
    End If
    Dim v = Ox.Val(tcPr.Element(Ox.W + "vAlign"))
    ' Top and missing vAlign add nothing, which leaves the browser default.
    If v = "center" Then a.Add("vertical-align:middle")
    If v = "bottom" Then a.Add("vertical-align:bottom")
    Return String.Join(";", a)
End Function
End Class
End Namespace
