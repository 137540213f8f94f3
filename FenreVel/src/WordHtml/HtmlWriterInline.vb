Option Strict On
Option Explicit On

Imports System.Text
Imports System.Xml.Linq

Namespace WordHtml
' ===== 3. Inlines and run keys =====
' The inline writer admits runs, breaks and images, the common inline fields and opaque elements.
' Each distinct direct run look is a unit of its own, and its inline style is written with it.
Partial Friend NotInheritable Class HtmlWriter

    Private NotInheritable Class InlineItem
        Public IsText As Boolean
        Public Look As RunLook
        Public Html As String = ""
    End Class

    Private NotInheritable Class Wrapper
        Public Open As String
        Public Close As String
    End Class

    Private Function Inlines(nodes As IEnumerable(Of XNode)) As String
        Dim items As New List(Of InlineItem)
        Collect(nodes.ToList(), items)
        Return Render(items)
    End Function

    ' group of XNode to inline items
    Private Sub Collect(list As List(Of XNode), items As List(Of InlineItem))
        Dim i = 0
        While i < list.Count
            Dim el = TryCast(list(i), XElement)
            If el Is Nothing Then
                i += 1
                Continue While
            End If
            If el.Name.Namespace = Ox.W Then
                Select Case el.Name.LocalName
                    Case "pPr", "rPr", "proofErr"

                    Case "r"
                        ' a field that begins in this run takes all runs up to its end as one opaque item
                        If IsFieldBegin(el) Then
                            Dim last = FieldEnd(list, i)
                            FieldItem(list.GetRange(i, last - i + 1), items)
                            i = last
                        ElseIf HasCustomMark(el) AndAlso i + 1 < list.Count Then
                            ' a note reference with a custom mark takes the following run with it
                            OpaqueItem(New List(Of XNode) From {list(i), list(i + 1)}, "note-ref", "*", items)
                            i += 1
                        Else
                            ' normal run
                            RunItems(el, items)
                        End If
                    Case "hyperlink" : items.Add(RawItem(LinkHtml(el)))
                    ' Revision content goes through Inlines again, so its runs get their own
                    ' wrappers, closed inside the ins or del.
                    Case "ins", "del", "moveFrom", "moveTo" : items.Add(RawItem(RevisionHtml(el)))
                    Case "fldSimple"
                        OpaqueItem(New List(Of XNode) From {el}, "field", String.Concat(el.Descendants(Ox.W + "t").Select(Function(t) t.Value)),
                                   items, FieldName(Ox.WAttr(el, "instr")))
                    Case "bookmarkStart", "bookmarkEnd", "commentRangeStart", "commentRangeEnd",
                         "permStart", "permEnd", "moveFromRangeStart", "moveFromRangeEnd", "moveToRangeStart", "moveToRangeEnd"
                        items.Add(RawItem(MarkerHtml(el)))
                    Case "sdt"  ' inline content control, directly in the paragraph
                        OpaqueItem(New List(Of XNode) From {el}, "content-control", String.Concat(el.Descendants(Ox.W + "t").Select(Function(t) t.Value)), items)
                    Case "smartTag", "customXml", "dir", "bdo"
                        ' These containers are not kept. Their children are collected in place as
                        ' if they were direct content.
                        Collect(el.Nodes().ToList(), items)
                    Case Else
                        ' An unknown element becomes a read-only label, and its source is kept in
                        ' the unit.
                        OpaqueItem(New List(Of XNode) From {el}, "unknown", "[" & el.Name.LocalName & "]", items)
                End Select
            ElseIf el.Name.Namespace = Ox.M Then
                ' Elements in the math namespace become equations.
                OpaqueItem(New List(Of XNode) From {el}, "equation", Preview(el, "equation"), items)
            Else
                OpaqueItem(New List(Of XNode) From {el}, "unknown", "[" & el.Name.LocalName & "]", items)
            End If
            i += 1
        End While
    End Sub

    ' I. raw item
    Private Shared Function RawItem(html As String) As InlineItem
        Return New InlineItem With {.Html = html}
    End Function

    ' II. text item
    Private Shared Function TextItem(look As RunLook, html As String) As InlineItem
        Return New InlineItem With {.IsText = True, .Look = look, .Html = html}
    End Function

    ' III. a short text preview of an element, for labels
    Private Shared Function Preview(e As XElement, fallback As String) As String
        Dim s = String.Concat(e.Descendants().Where(Function(d As XElement) d.Name.LocalName = "t" OrElse d.Name.LocalName = "delText").Select(Function(t) t.Value))
        ' Previews are cut at 40 characters. A 50-character text shows its first 40 plus "…"; an
        ' empty text shows "[fallback]".
        If s.Length > 40 Then s = s.Substring(0, 40) & "…"
        Return If(s <> "", s, "[" & fallback & "]")
    End Function

    ' IV. the look of a run; a run whose properties the look cannot rebuild gets a key of its own
    Private Function LookOfRun(rPr As XElement) As RunLook
        ' The look is rebuilt into an rPr and compared with the source. Only a run whose rPr the
        ' look cannot reproduce gets a unit key, and that unit keeps the original rPr.
        Dim look = RunProps.LookOf(rPr, ThemeBook)
        If rPr Is Nothing Then Return look
        Dim build = RunProps.Build(look, Nothing, ThemeBook)
        ' When Build gives Nothing, an empty rPr is compared instead.
        If build Is Nothing Then build = New XElement(Ox.W + "rPr")
        If Not Xc.Same(build, rPr, True) Then
            Dim key = Xc.Canon(rPr, True)
            Dim unitKey As String = Nothing
            ' RunKeys is keyed by the canonical form, so identical rPr share one unit.
            If Not RunKeys.TryGetValue(key, unitKey) Then unitKey = Side.Add("r", UnitKind.RunProps, rPr).Key : RunKeys(key) = unitKey
            look.Key = unitKey
        End If
        Return look
    End Function

    Private Sub RunItems(r As XElement, items As List(Of InlineItem))
        Dim rPr = r.Element(Ox.W + "rPr")
        ' The look is worked out only when the first item is issued, because a run whose content
        ' produces nothing needs no look.
        Dim look As RunLook = Nothing
        Dim kids = r.Elements().Where(Function(c) c.Name <> Ox.W + "rPr").ToList()
        For Each el In kids
            Select Case el.Name.LocalName
                Case "t", "delText"
                    If el.Value = "" Then Continue For
                    ' If only evaluates its second operand when look is Nothing, so LookOfRunOnce
                    ' runs at most once per run. Skipping empty text means an empty run creates no
                    ' unit key.
                    items.Add(TextItem(If(look, LookOfRunOnce(rPr, look)), Ox.Esc(el.Value)))
                Case "tab"
                    items.Add(TextItem(If(look, LookOfRunOnce(rPr, look)), vbTab))
                Case "br", "cr"
                    Dim t = Ox.WAttr(el, "type")
                    ' page and column breaks
                    If el.Name.LocalName = "br" AndAlso (t = "page" OrElse t = "column") Then
                        ' A zero-width space gives the read-only span content. The break is
                        ' isolated in its own run with the run's properties.
                        OpaqueItem(New List(Of XNode) From {SingleChildRun(r, el)}, If(t = "page", "page-break", "column-break"), ChrW(&H200B), items)
                    Else
                        ' ordinary line break
                        items.Add(TextItem(If(look, LookOfRunOnce(rPr, look)), "<br>"))
                    End If
                ' special characters
                Case "noBreakHyphen"
                    items.Add(TextItem(If(look, LookOfRunOnce(rPr, look)), "‑"))
                Case "softHyphen"
                    items.Add(TextItem(If(look, LookOfRunOnce(rPr, look)), ChrW(&HAD)))

                ' marks that produce nothing
                Case "lastRenderedPageBreak", "annotationRef", "footnoteRef", "endnoteRef"
                ' references
                Case "footnoteReference", "endnoteReference"
                    items.Add(RawItem(NoteRefHtml(r, el, el.Name.LocalName = "footnoteReference")))
                Case "commentReference"
                    items.Add(RawItem(CommentRefHtml(r, el)))
                Case "drawing", "pict", "object"
                    items.Add(RawItem(ObjectHtml(r, el)))
                Case Else
                    If el.Name = Ox.MC + "AlternateContent" Then items.Add(RawItem(ObjectHtml(r, el))) Else OpaqueItem(New List(Of XNode) From {SingleChildRun(r, el)}, "unknown", "[" & el.Name.LocalName & "]", items)
            End Select
        Next
    End Sub

    ' Works out the run's look and keeps it, so it is worked out once per run.
    Private Function LookOfRunOnce(rPr As XElement, ByRef look As RunLook) As RunLook
        look = LookOfRun(rPr)
        Return look
    End Function

    ' Returns a run with only the given child inside (and the run's properties)
    Private Shared Function SingleChildRun(r As XElement, c As XElement) As XElement
        ' When the given child is the run's only content, the run itself is returned rather than a
        ' copy.
        If r.Elements().Where(Function(x) x.Name <> Ox.W + "rPr").Count() = 1 Then Return r
        Dim result = New XElement(r.Name, r.Attributes())
        Dim rPr = r.Element(Ox.W + "rPr")
        If rPr IsNot Nothing Then result.Add(New XElement(rPr))
        result.Add(New XElement(c))
        Return result
    End Function

    ' The chain of wrappers a run's look needs: the span with the run's key, class and inline style
    ' first, then one tag per formatting property. A change of one property closes only the wrappers
    ' from that point on.
    Private Function ChainFor(look As RunLook) As List(Of Wrapper)
        ' The order is fixed: key span, mark, u, s, sup or sub, i, b. Render keeps the common
        ' prefix open, so a later property changes cheaply. For example, bold-italic followed by
        ' italic closes only </b>.
        Dim chain As New List(Of Wrapper)

        Dim unitAttr As New StringBuilder()
        If look.Key <> "" Then unitAttr.Append(" data-r=""").Append(look.Key).Append("""")
        Dim charStyle As String = If(look.CharStyle <> "", Styles.PageClass(look.CharStyle), "")
        If charStyle.Length > 0 Then
            unitAttr.Append(" class=""").Append(Ox.EscAttr(charStyle)).Append("""")
        End If
        Dim style As String = RunProps.Css(look)
        If style.Length > 0 Then
            unitAttr.Append(" style=""").Append(Ox.EscAttr(style)).Append("""")
        End If
        ' No span is written when there is no key, class or inline style.
        If unitAttr.Length > 0 Then chain.Add(New Wrapper With {.Open = "<span" & unitAttr.ToString() & ">", .Close = "</span>"})

        If look.Highlight <> "" Then
            chain.Add(New Wrapper With {.Open = "<mark class=""highlight " & look.Highlight.ToLowerInvariant() & """>", .Close = "</mark>"})
        End If

        ' An underline value of "none" or "" gives no u. Kinds other than single are kept in
        ' data-u.
        If look.Underline <> "" AndAlso look.Underline <> "none" Then
            chain.Add(New Wrapper With {.Open = If(look.Underline = "single", "<u>", "<u data-u=""" & Ox.EscAttr(look.Underline) & """>"), .Close = "</u>"})
        End If

        If look.Strike = 1 Then chain.Add(New Wrapper With {.Open = "<s>", .Close = "</s>"})
        If look.DStrike = 1 Then chain.Add(New Wrapper With {.Open = "<s data-strike=""double"">", .Close = "</s>"})

        If look.VertAlign = "superscript" Then chain.Add(New Wrapper With {.Open = "<sup>", .Close = "</sup>"})
        If look.VertAlign = "subscript" Then chain.Add(New Wrapper With {.Open = "<sub>", .Close = "</sub>"})

        If look.Italic = 1 Then chain.Add(New Wrapper With {.Open = "<i>", .Close = "</i>"})
        If look.Bold = 1 Then chain.Add(New Wrapper With {.Open = "<b>", .Close = "</b>"})
        Return chain
    End Function

    ' Renders the items, keeping open the wrappers that consecutive text items share; a raw item
    ' closes all of them.
    Private Function Render(items As List(Of InlineItem)) As String
        Dim sb As New StringBuilder()
        Dim open As New List(Of Wrapper)
        Dim CloseDown As Action(Of Integer) = Sub(keep)
                                                  While open.Count > keep
                                                      sb.Append(open(open.Count - 1).Close) : open.RemoveAt(open.Count - 1)
                                                  End While
                                              End Sub
        For Each it In items
            If Not it.IsText Then
                ' A raw item closes every wrapper, so links, revisions and opaque spans never sit
                ' inside the previous text's formatting.
                CloseDown(0) : sb.Append(it.Html) : Continue For
            End If
            Dim chain = ChainFor(it.Look)
            ' longest common prefix between the wrappers that are open and the ones this run needs
            Dim common = 0
            ' Wrappers count as equal when their opening tags match exactly, including key, class
            ' and style.
            While common < open.Count AndAlso common < chain.Count AndAlso open(common).Open = chain(common).Open
                common += 1
            End While
            CloseDown(common)
            For k = common To chain.Count - 1 : sb.Append(chain(k).Open) : open.Add(chain(k)) : Next
            sb.Append(it.Html)
        Next
        CloseDown(0)
        Return sb.ToString()
    End Function

    ' V. links, revisions, markers, fields
    ' A hyperlink points either at an external target through its relationship or at a bookmark.
    Private Function LinkHtml(e As XElement) As String
        ' The unit is created first, and its Src is set once the target is known.
        Dim u = Side.Add("x", UnitKind.Link, e)
        Dim target = ""
        Dim anchor = Ox.WAttr(e, "id")
        Dim tip = Ox.WAttr(e, "tooltip")

        ' r:id takes precedence over anchor. An id missing from Rels leaves the target empty.
        If e.Attribute(Ox.R + "id") IsNot Nothing Then
            Dim relation As Rel = Nothing
            If Rels.TryGetValue(e.Attribute(Ox.R + "id").Value, relation) Then target = relation.Target
        ElseIf Ox.WAttr(e, "anchor") <> "" Then
            target = "#" & Ox.WAttr(e, "anchor")
        End If
        u.Src = target

        ' the tooltip becomes the title
        Dim sb As New StringBuilder()
        ' Only href is blanked for a script scheme. Src keeps the target as it was.
        Dim href = If(IsScriptUrl(target), "", target)
        sb.Append("<a href=""").Append(Ox.EscAttr(href)).Append(""" data-w=""").Append(u.Key).Append("""")
        If tip <> "" Then sb.Append(" title=""").Append(Ox.EscAttr(tip)).Append("""")
        sb.Append(">").Append(Inlines(e.Nodes())).Append("</a>")
        Return sb.ToString()
    End Function

    ' True when the target's scheme makes the browser run code instead of following a link. Browsers
    ' ignore whitespace and control characters in a scheme, so they are left out before the check.
    Private Shared Function IsScriptUrl(target As String) As Boolean
        Dim s As New StringBuilder()
        For Each ch In target
            ' Every character at or below space is dropped. For example, " java\tscript:x" becomes
            ' "javascript:x".
            If ch > " "c Then s.Append(ch)
        Next
        Dim text = s.ToString()
        Dim colon = text.IndexOf(":"c)
        ' A leading colon, or no colon at all, means there is no scheme.
        If colon <= 0 Then Return False
        Dim scheme = text.Substring(0, colon).ToLowerInvariant()
        Return scheme = "javascript" OrElse scheme = "vbscript" OrElse scheme = "data"
    End Function

    Private Function RevisionHtml(e As XElement) As String
        Dim u = Side.Add("x", UnitKind.Revision, e)
        Dim k = e.Name.LocalName
        ' moveTo is shown as ins and moveFrom as del.
        Dim tag = If(k = "ins" OrElse k = "moveTo", "ins", "del")
        Dim cls = Select_(k)
        Dim sb As New StringBuilder()
        sb.Append("<").Append(tag).Append(" class=""").Append(cls).Append(""" data-w=""").Append(u.Key).Append("""")
        sb.Append(" data-change-id=""").Append(Ox.EscAttr(Ox.WAttr(e, "id"))).Append("""")
        sb.Append(" data-author=""").Append(Ox.EscAttr(Ox.WAttr(e, "author"))).Append("""")
        sb.Append(" data-date=""").Append(Ox.EscAttr(Ox.WAttr(e, "date"))).Append(""">")
        sb.Append(Inlines(e.Nodes())).Append("</").Append(tag).Append(">")
        Return sb.ToString()
    End Function

    Private Shared Function Select_(name As String) As String
        Select Case name
            Case "ins" : Return "tracked-insertion"
            Case "del" : Return "tracked-deletion"
            Case "moveFrom" : Return "tracked-move-from"
            Case Else : Return "tracked-move-to"
        End Select
    End Function

    ' A marker (bookmark, comment range, permission or move range) becomes an empty data element;
    ' comment markers carry the comment's id, a bookmark start its name.
    Private Function MarkerHtml(e As XElement) As String
        Dim u = Side.Add("m", UnitKind.Marker, e)
        Dim k = e.Name.LocalName
        Dim cls As String
        Select Case k
            Case "bookmarkStart" : cls = "bookmark-start"
            Case "bookmarkEnd" : cls = "bookmark-end"
            Case "commentRangeStart" : cls = "comment-start"
            Case "commentRangeEnd" : cls = "comment-end"
            Case Else : cls = "range"
        End Select
        Dim sb As New StringBuilder()
        sb.Append("<data class=""w-x ").Append(cls).Append(""" data-w=""").Append(u.Key).Append("""")
        ' This covers commentRangeStart and commentRangeEnd. A missing id gives -1.
        If k.StartsWith("comment") Then
            Dim cid = Ox.ToInt(Ox.WAttr(e, "id"), -1)
            sb.Append(" data-comment-id=""").Append(cid).Append("""")
            Side.HadMarkers.Add(cid)
        ElseIf k = "bookmarkStart" Then
            sb.Append(" value=""").Append(Ox.EscAttr(Ox.WAttr(e, "name"))).Append("""")
        End If
        sb.Append("></data>")
        Return sb.ToString()
    End Function

    ' Opaque element: the source nodes are kept in the unit; the host shows a read-only label, and
    ' fields carry their name.
    Private Sub OpaqueItem(nodes As List(Of XNode), kind As String, label As String, items As List(Of InlineItem), Optional fieldName As String = "")
        Dim u = Side.Add("x", UnitKind.Inline, Nothing)
        u.Nodes = nodes
        Dim sb As New StringBuilder()
        sb.Append("<span class=""w-x ").Append(kind).Append(""" data-w=""").Append(u.Key).Append("""")
        If fieldName <> "" Then sb.Append(" data-field=""").Append(Ox.EscAttr(fieldName)).Append("""")
        ' An empty label falls back to "[kind]".
        sb.Append(" contenteditable=""false"">").Append(Ox.Esc(If(label = "", "[" & kind & "]", label))).Append("</span>")
        items.Add(RawItem(sb.ToString()))
    End Sub

    Private Shared Function IsFieldBegin(r As XElement) As Boolean
        Return r.Elements(Ox.W + "fldChar").Any(Function(f) Ox.WAttr(f, "fldCharType") = "begin")
    End Function

    ' The index of the run holding the fldChar end that matches the begin at i, counting nesting;
    ' if it is not found, the last element of the list.
    Private Shared Function FieldEnd(list As List(Of XNode), i As Integer) As Integer
        ' Only fldChar elements in w:r count. For example, begin, begin, end, end in four runs
        ' returns the fourth run.
        Dim depth As Integer = 0
        For j = i To list.Count - 1
            Dim r = TryCast(list(j), XElement)
            If r Is Nothing OrElse r.Name <> Ox.W + "r" Then Continue For
            For Each fc In r.Elements(Ox.W + "fldChar")
                Select Case Ox.WAttr(fc, "fldCharType")
                    Case "begin" : depth += 1
                    Case "end" : depth -= 1
                End Select
            Next
            If depth <= 0 Then Return j
        Next
        Return list.Count - 1
    End Function

    Private Shared Function FieldName(instr As String) As String
        Dim text = instr.Trim()
        Dim sp = text.IndexOf(" "c)
        ' The first word is upper-cased. " hyperlink x" gives "HYPERLINK", and an empty
        ' instruction gives "".
        Return (If(sp < 0, text, text.Substring(0, sp))).ToUpperInvariant()
    End Function

    Private Sub FieldItem(group As List(Of XNode), items As List(Of InlineItem))
        Dim instr As New StringBuilder()
        Dim result As New StringBuilder()
        Dim inResult = False
        Dim depth = 0
        For Each n In group
            Dim r = TryCast(n, XElement)
            If r Is Nothing OrElse r.Name <> Ox.W + "r" Then Continue For
            For Each el In r.Elements()
                Select Case el.Name.LocalName
                    Case "fldChar"
                        Select Case Ox.WAttr(el, "fldCharType")
                            Case "begin" : depth += 1
                            ' Only the outer field's separate starts the result. Instructions of
                            ' nested fields are ignored, but their result text is kept.
                            Case "separate" : If depth = 1 Then inResult = True
                            Case "end" : depth -= 1
                        End Select
                    Case "instrText"
                        If depth = 1 AndAlso Not inResult Then instr.Append(el.Value)
                    Case "t"
                        If inResult Then result.Append(el.Value)
                End Select
            Next
        Next
        Dim name = FieldName(instr.ToString())
        Dim text = result.ToString()
        ' With no result text the label is "{NAME}".
        If text = "" Then text = "{" & name & "}"
        OpaqueItem(group, "field", text, items, name)
    End Sub

    Private Shared Function HasCustomMark(r As XElement) As Boolean
        Return r.Elements().Any(Function(c) (c.Name = Ox.W + "footnoteReference" OrElse c.Name = Ox.W + "endnoteReference") AndAlso Ox.WAttr(c, "customMarkFollows") = "1")
    End Function

    ' Object elements (drawing, pict, object, alternate content): an embedded picture becomes an
    ' img; anything else (text box, chart, diagram, embedded object) becomes a labelled opaque item.
    Private Function ObjectHtml(r As XElement, c As XElement) As String
        Dim ownRun = SingleChildRun(r, c)
        Dim drawing As XElement = c
        If c.Name = Ox.MC + "AlternateContent" Then
            ' The Choice drawing is preferred. Otherwise any drawing in the element is used.
            drawing = If(c.Element(Ox.MC + "Choice")?.Descendants(Ox.W + "drawing").FirstOrDefault(),
                         c.Descendants(Ox.W + "drawing").FirstOrDefault())
        End If
        Dim blip = If(drawing Is Nothing, Nothing, drawing.Descendants(Ox.A + "blip").FirstOrDefault())
        Dim src = "", alt = ""
        Dim pxW = 0, pxH = 0, floating = False
        If blip IsNot Nothing AndAlso blip.Attribute(Ox.R + "embed") IsNot Nothing Then
            src = ImageSource(blip.Attribute(Ox.R + "embed").Value)
            ' the size comes from the inline or anchored placement, in EMU
            Dim placement = drawing.Element(Ox.WP + "inline")
            ' An anchored placement marks the picture as floating.
            If placement Is Nothing Then placement = drawing.Element(Ox.WP + "anchor") : floating = placement IsNot Nothing
            If placement IsNot Nothing Then
                Dim ext = placement.Element(Ox.WP + "extent")
                If ext IsNot Nothing Then
                    ' An extent of 9525 EMU is one pixel at 96 dpi. For example, cx 1905000 gives
                    ' 200. A missing extent leaves 0 and no width or height attribute.
                    pxW = CInt(Ox.ToInt(CStr(ext.Attribute("cx")), 0) / 9525.0)
                    pxH = CInt(Ox.ToInt(CStr(ext.Attribute("cy")), 0) / 9525.0)
                End If
                alt = CStr(placement.Element(Ox.WP + "docPr")?.Attribute("descr"))
            End If
        ElseIf c.Name = Ox.W + "pict" Then
            Dim data = c.Descendants(Ox.V + "imagedata").FirstOrDefault()
            If data IsNot Nothing AndAlso data.Attribute(Ox.R + "id") IsNot Nothing Then src = ImageSource(data.Attribute(Ox.R + "id").Value)
        End If
        ' The unit is an Image only when a source was produced. Unsupported formats fall through
        ' to a labelled object.
        Dim u = Side.Add("x", If(src <> "", UnitKind.Picture, UnitKind.Inline), Nothing)
        u.Nodes = New List(Of XNode) From {ownRun}
        Dim sb As New StringBuilder()
        If src <> "" Then
            u.Src = src
            u.PxW = pxW
            u.PxH = pxH
            sb.Append("<img class=""w-x picture").Append(If(floating, " floating", "")).Append(""" data-w=""").Append(u.Key).Append(""" src=""").Append(Ox.EscAttr(src)).Append("""")
            sb.Append(" alt=""").Append(Ox.EscAttr(If(alt, ""))).Append("""")
            If pxW > 0 Then sb.Append(" width=""").Append(pxW).Append("""")
            If pxH > 0 Then sb.Append(" height=""").Append(pxH).Append("""")
            sb.Append(">")
            Return sb.ToString()
        End If
        ' an object without an image becomes an opaque item with a label
        Dim cls = "picture", label = "[picture]"
        ' The first match wins: text box, then chart, then diagram, then embedded object.
        If c.Descendants().Any(Function(d) d.Name.LocalName = "txbxContent") Then
            cls = "textbox" : label = "[text box: " & Preview(c, "text box") & "]"
        ElseIf c.Descendants().Any(Function(d) d.Name.LocalName = "chart") Then
            cls = "chart" : label = "[chart]"
        ElseIf c.Descendants().Any(Function(d) d.Name.LocalName = "relIds") Then
            cls = "diagram" : label = "[diagram]"
        ElseIf c.Name = Ox.W + "object" Then
            cls = "object" : label = "[embedded object]"
        End If
        sb.Append("<span class=""w-x ").Append(cls).Append(""" data-w=""").Append(u.Key).Append(""" contenteditable=""false"">").Append(Ox.Esc(label)).Append("</span>")
        Return sb.ToString()
    End Function

    ' The source of an embedded image: a data URL, or, when a media folder is set, a file written
    ' once into its media subfolder. External links and unknown formats give no source.
    Private Function ImageSource(rid As String) As String
        Dim relation As Rel = Nothing
        ' An external or unknown relationship gives "", and the object is then shown as a label.
        If Not Rels.TryGetValue(rid, relation) OrElse relation.External Then Return ""
        Dim path = DocxPackage.Resolve(MainPart, relation.Target)
        Dim bytes = Pkg.Bytes(path)
        If bytes Is Nothing Then Return ""
        Dim mime As String
        ' The MIME type comes from the extension alone.
        Select Case IO.Path.GetExtension(path).ToLowerInvariant()
            Case ".png" : mime = "image/png"
            Case ".jpg", ".jpeg" : mime = "image/jpeg"
            Case ".gif" : mime = "image/gif"
            Case ".bmp" : mime = "image/bmp"
            Case ".svg" : mime = "image/svg+xml"
            Case ".webp" : mime = "image/webp"
            Case Else : Return ""
        End Select
        ' With no media folder set, the image is inlined as a data URL.
        If Opts.MediaFolder = "" Then Return "data:" & mime & ";base64," & System.Convert.ToBase64String(bytes)
        Dim file = IO.Path.GetFileName(path)
        Dim outPath = IO.Path.Combine(Opts.MediaFolder, "media", file)
        ' MediaWritten compares paths case-insensitively, so each output path is written once per
        ' writer.
        If MediaWritten.Add(outPath) Then
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(outPath))
            IO.File.WriteAllBytes(outPath, bytes)
        End If
        ' The returned path is relative to the media folder, with the file name URL-escaped.
        Return "media/" & Uri.EscapeDataString(file)
    End Function
End Class
End Namespace
