' Turns the edited HTML body back into the main document XML of a docx package. Build first gives
' data-w keys back to paragraphs that lost them and numbers the note and comment ids the editor
' made up. It then walks the HTML blocks (ReadBlocks, BlockElement) and inlines (ReadInlines,
' InlineElement, RunBuilder), claiming each saved Unit from Side.Units at most once and copying it
' whole when its signature or table shape still matches. While walking, it gathers note and
' comment asides and records which notes and comments the body still refers to. RebuildComments
' and RebuildNotes then rewrite those parts, and Sweep strips body references to whatever was
' dropped; Parts collects new styles, relationships and images and is flushed last.
Imports IO = System.IO
Imports System.Text
Imports AngleSharp
Imports AngleSharp.Dom
Imports AngleSharp.Html.Dom

Namespace WordHtml

    ''' <summary>
    ''' Makes the saved, edited HTML back into Word. Keeps everything the
    ''' editor hid; understands what the user did; skips what did not change.
    ''' </summary>
    Friend NotInheritable Class HtmlReader

        ''' <summary>
        ''' Ids of the footnotes kept in the rewritten footnotes part. RebuildNotes sets it, and
        ''' Sweep then drops every body footnoteReference whose id is not in it; it stays Nothing
        ''' until RebuildNotes runs.
        ''' </summary>
        Private FinalFoot As HashSet(Of Integer)
        ''' <summary>
        ''' Same as FinalFoot, for the endnotes part and endnoteReference elements.
        ''' </summary>
        Private FinalEnd As HashSet(Of Integer)
        ''' <summary>
        ''' The docx package; existing parts are read from it directly, while every change goes
        ''' through Parts.
        ''' </summary>
        Private ReadOnly Pkg As DocxPackage
        ''' <summary>
        ''' The record of the document as it was opened: its units keyed by data-w, block order,
        ''' comments, referenced notes and diagnostics. The reader compares the HTML against it.
        ''' </summary>
        Private ReadOnly Side As WordSide
        ''' <summary>
        ''' The edited HTML. AdoptOrphans writes data-w attributes into it, and ReadBlocks creates
        ''' paragraph elements in it for loose inline content.
        ''' </summary>
        Private ReadOnly Doc As IHtmlDocument
        Private ReadOnly Opts As WordSaveOptions

        ''' <summary>The editor of the document's parts. Shared with the caller.</summary>
        Public ReadOnly Property Parts As PartEditor

        ' Note what a kept paragraph still holds, so that the notes and comments
        ' it refers to are not dropped.
        Private Sub ScanRefs(el As IElement)
            ' Every descendant key is marked as claimed, so a unit copied whole with this
            ' paragraph cannot be claimed again by a later element with the same key.
            For Each t In el.QuerySelectorAll("[data-w]")
                Claimed.Add(t.GetAttribute("data-w"))
            Next
            ' For an unchanged paragraph this does what ReadNoteRef and RestoreMarker do while
            ' rebuilding one: it records the note and comment ids the copied XML still refers to.
            ' Passing Nothing as the unit makes IdFor resolve the id through data-w or the
            ' attribute.
            For Each marker In el.QuerySelectorAll("sup.footnote-ref")
                Dim i As Integer = IdFor(marker, "data-footnote-id", NewFootIds, Nothing)
                ' References inside a note or comment body are not counted as body references, as
                ' in ReadNoteRef.
                If i >= 0 AndAlso Not InNote Then RefsFoot.Add(i)
            Next
            For Each marker In el.QuerySelectorAll("sup.endnote-ref")
                Dim i As Integer = IdFor(marker, "data-endnote-id", NewEndIds, Nothing)
                If i >= 0 AndAlso Not InNote Then RefsEnd.Add(i)
            Next
            ' A comment marker keeps a comment from being dropped.
            For Each marker In el.QuerySelectorAll("data[data-comment-id]")
                Dim i As Integer = IdFor(marker, "data-comment-id", NewCommentIds, Nothing)
                ' Comment markers are counted even while a note body is read, unlike note
                ' references.
                If i >= 0 Then MarkersNow.Add(i)
            Next
        End Sub

        ''' <summary>
        ''' Elements ReadBlocks skips, together with their content, wherever they appear among block
        ''' children.
        ''' </summary>
        Private Shared ReadOnly Ignorable As New HashSet(Of String)({"style", "script", "link", "meta", "template", "noscript", "title"})

        ' The block tags. They tell whether an element holds blocks of its own.
        Private Shared ReadOnly BlockNames As New HashSet(Of String)({
            "p", "h1", "h2", "h3", "h4", "h5", "h6", "ul", "ol", "table", "div",
            "section", "aside", "blockquote", "pre", "hr", "figure", "article",
            "header", "footer", "nav", "main", "form", "fieldset", "dl",
            "address", "details"})

#Region "Inline content"

        ''' <summary>
        ''' Converts an element's inline children into runs and other inline XML. Layout whitespace
        ''' is removed first, then a lone or closing break is handled, then WalkNodes feeds the
        ''' builder and Flush closes the last open run.
        ''' </summary>
        Private Function ReadInlines(el As IElement) As List(Of XNode)
            Dim b As New RunBuilder(ThemeBook)
            Dim ch As List(Of INode) = el.ChildNodes.ToList()
            ' A whitespace-only text node is dropped only if it holds a newline and sits at the
            ' start or end or next to a nested list. The space between <b>x</b> and <i>y</i> has
            ' no newline, so it stays.
            ch.RemoveAll(Function(n) _
                n.NodeType = NodeType.Text AndAlso
                n.TextContent.Trim().Length = 0 AndAlso
                n.TextContent.Contains(vbLf) AndAlso
                (n.PreviousSibling Is Nothing OrElse n.NextSibling Is Nothing OrElse
                 IsList(n.PreviousSibling) OrElse IsList(n.NextSibling)))

            ' A paragraph holding only a <br> is empty; a closing <br> after text is
            ' dropped, as the paragraph ends there anyway.
            If ch.Count = 1 AndAlso IsBreak(ch(0)) Then Return b.Nodes
            ' Example: "text<br>" loses its break, while "text<br><br>" keeps both, since the one
            ' before the last is also a break and the pair stands for a real empty line.
            If ch.Count > 1 AndAlso IsBreak(ch(ch.Count - 1)) AndAlso Not IsBreak(ch(ch.Count - 2)) Then ch.RemoveAt(ch.Count - 1)

            WalkNodes(ch, b)
            b.Flush()
            Return b.Nodes
        End Function

        Private Shared Function IsBreak(n As INode) As Boolean
            Dim e = TryCast(n, IElement)
            Return e IsNot Nothing AndAlso e.LocalName = "br"
        End Function

        ''' <summary>Is this a nested list? Whitespace beside it is layout, not text.</summary>
        Private Shared Function IsList(n As INode) As Boolean
            Dim e = TryCast(n, IElement)
            Return e IsNot Nothing AndAlso (e.LocalName = "ul" OrElse e.LocalName = "ol")
        End Function

        ''' <summary>
        ''' Text goes to the builder with the current look; elements dispatch through InlineElement;
        ''' comments and other node kinds are skipped.
        ''' </summary>
        Private Sub WalkNodes(nodes As IEnumerable(Of INode), b As RunBuilder)
            For Each node In nodes
                If node.NodeType = NodeType.Text Then
                    b.Text(node.TextContent)
                ElseIf node.NodeType = NodeType.Element Then
                    InlineElement(CType(node, IElement), b)
                End If
            Next
        End Sub

        ''' <summary>
        ''' The look is cloned because children change b.Look in place; Base and InDel are a
        ''' reference and a value, so plain copies are enough.
        ''' </summary>
        Private Shared Function Save_(b As RunBuilder) As Saved
            Return New Saved With {.Look = b.Look.Clone(), .[Base] = b.Base, .InDel = b.InDel}
        End Function

        ''' <summary>
        ''' Puts back the state saved by Save_, so formatting from an element ends with it and does
        ''' not leak into its following siblings.
        ''' </summary>
        Private Shared Sub Restore_(b As RunBuilder, s As Saved)
            b.Look = s.Look
            b.Base = s.Base
            b.InDel = s.InDel
        End Sub

        ''' <summary>
        ''' Handles one inline element. The first Select catches elements that stand for kept or
        ''' special content and returns; everything else falls through to formatting, which is set
        ''' on b for the element's children only and undone afterwards.
        ''' </summary>
        Private Sub InlineElement(e As IElement, b As RunBuilder)
            Dim tag As String = e.LocalName
            Dim cls As List(Of String) = ClassTokens(e)

            Select Case tag
                Case "br"
                    b.Break_()
                    Return
                Case "ul", "ol"
                    ' A nested list is read by ReadList on its own.
                    Return
                Case "img"
                    ReadImage(e, b)
                    Return
                Case "a"
                    ReadLink(e, b)
                    Return
                ' An ins or del without a tracked- class is not read as a revision: it falls
                ' through, so del turns into strikethrough and ins gets no formatting from its
                ' tag.
                Case "ins", "del"
                    If cls.Any(Function(t) t.StartsWith("tracked-")) Then ReadRevision(e, b, cls) : Return
                ' A sup without a note class is plain superscript, handled in the next Select.
                Case "sup"
                    If cls.Contains("footnote-ref") OrElse cls.Contains("endnote-ref") Then ReadNoteRef(e, b, cls.Contains("footnote-ref")) : Return
                Case "span"
                    If cls.Contains("w-x") Then RestoreInline(e, b) : Return
                Case "data"
                    ' A kept marker's children are still read as ordinary inline content, after
                    ' the marker.
                    If cls.Contains("w-x") Then
                        RestoreMarker(e, b)
                        WalkNodes(e.ChildNodes, b)
                        Return
                    End If
            End Select

            ' Taken before any change, so Restore_ undoes everything below, including data-r,
            ' character style and CSS.
            Dim state As Saved = Save_(b)
            Select Case tag
                Case "strong", "b"
                    b.Look.Bold = 1
                Case "em", "i"
                    b.Look.Italic = 1
                Case "u"
                    ' data-u carries the underline kind; when the attribute is missing the
                    ' underline is single.
                    b.Look.Underline = If(e.GetAttribute("data-u"), "single")
                Case "s", "strike", "del"
                    If e.GetAttribute("data-strike") = "double" Then
                        b.Look.DStrike = 1
                    Else
                        b.Look.Strike = 1
                    End If
                Case "sub"
                    b.Look.VertAlign = "subscript"
                Case "sup"
                    b.Look.VertAlign = "superscript"
                Case "code", "tt", "kbd", "samp"
                    b.Look.Font = "Courier New"
                Case "mark"
                    ' The first class token, other than "highlight", that
                    ' RunProps.HighlightWordName knows picks the colour; when none does, yellow is
                    ' used.
                    Dim hl As String = ""
                    For Each tok In cls
                        If tok <> "highlight" Then
                            hl = RunProps.HighlightWordName(tok)
                            If hl <> "" Then Exit For
                        End If
                    Next
                    b.Look.Highlight = If(hl = "", "yellow", hl)
                Case "font"
                    Dim face As String = e.GetAttribute("face")
                    If face IsNot Nothing Then b.Look.Font = face
                    Dim color As String = e.GetAttribute("color")
                    If color IsNot Nothing Then b.Look.Color = CssText.HexOf(color)
            End Select

            ' A data-r key that names a RunProps unit gives the saved run properties as the base
            ' RunProps.Build starts from; a key for any other kind of unit is ignored.
            Dim runKey As String = e.GetAttribute("data-r")
            If Not String.IsNullOrEmpty(runKey) Then
                Dim u As Unit = Nothing
                If Side.Units.TryGetValue(runKey, u) AndAlso u.Kind = UnitKind.RunProps Then
                    b.Base = u.Xml
                    b.Look.Key = runKey
                End If
            End If
            ' Each class naming a character style is applied in turn, so when several do, the last
            ' one wins.
            For Each tok In cls
                Dim st As String = Styles.StyleOfClass(tok)
                Dim def As StyleDef = Nothing
                If st <> "" AndAlso Styles.Defs.TryGetValue(st, def) AndAlso def.Kind = "character" Then b.Look.CharStyle = st
            Next
            ' CSS is applied last, so the inline style overrides what the tag, data-r and classes
            ' set.
            Dim css As String = e.GetAttribute("style")
            If Not String.IsNullOrEmpty(css) Then RunProps.ApplyCss(b.Look, css)
            WalkNodes(e.ChildNodes, b)
            Restore_(b, state)
        End Sub

        ''' <summary>
        ''' Gathers text into runs. Content added under the same look, base and deletion state is
        ''' joined into one w:r; a change in any of them, or a finished node added through Add or
        ''' AddRange, closes the current run first. Nodes holds the result in order.
        ''' </summary>
        Private NotInheritable Class RunBuilder

            ''' <summary>
            ''' Look, Base and InDel are the state callers set before adding content; the Cur fields
            ''' below hold the state of the run being gathered.
            ''' </summary>
            Public Look As New RunLook
            Public [Base] As XElement
            Public InDel As Boolean

            Public ReadOnly Nodes As New List(Of XNode)
            ''' <summary>
            ''' Children of the run being gathered (text, tab, break and hyphen elements); empty
            ''' whenever no run is open.
            ''' </summary>
            Private ReadOnly Content As New List(Of XElement)

            ' The look of the run being gathered; text joins it while the look stays the same.
            Private CurLook As RunLook
            Private CurBase As XElement
            Private CurDel As Boolean

            Private ReadOnly Theme As Theme    ' the document's theme, for its colours and fonts

            Public Sub New(theme As Theme)
                Me.Theme = theme
            End Sub

            ''' <summary>
            ''' A new builder for nested content such as a link or revision: it starts with the same
            ''' formatting but its own empty output, which the caller wraps.
            ''' </summary>
            Public Function Copy() As RunBuilder
                Dim c As New RunBuilder(Me.Theme) With {.Look = Look.Clone(), .[Base] = [Base], .InDel = InDel}
                Return c
            End Function

            ''' <summary>
            ''' Base is compared by reference, so two equal-looking property elements from different
            ''' units still start separate runs.
            ''' </summary>
            Private Sub Begin() 'Nếu đoạn nội dung sắp ghi khác kiểu với đoạn nội dung trước đó,
                'thì lưu đoạn nội dung trước đó vào tập run mới
                If Content.Count > 0 AndAlso
                   (Not CurLook.SameAs(Look) OrElse Not ReferenceEquals(CurBase, [Base]) OrElse CurDel <> InDel) Then Flush()
                ' The look is cloned so later changes to Look do not alter the run already being
                ' gathered.
                If Content.Count = 0 Then CurLook = Look.Clone() : CurBase = [Base] : CurDel = InDel
            End Sub

            ' Adds the gathered text, joined to a text element just before it.
            Private Sub AddText(sb As StringBuilder)
                If sb.Length = 0 Then Return
                ' Deleted text must sit in w:delText rather than w:t; the choice follows the state
                ' of the current run.
                Dim tag As XName = W + If(CurDel, "delText", "t")
                Dim s As String = sb.ToString()
                sb.Clear()
                Dim last As XElement = If(Content.Count > 0, Content(Content.Count - 1), Nothing)
                ' Joins with a text element of the same name just before it, so "ab" added in two
                ' calls becomes one element; after a tab or break nothing is joined.
                If last IsNot Nothing AndAlso last.Name = tag Then s = last.Value + s : Content.RemoveAt(Content.Count - 1)
                Dim el As New XElement(tag, s)
                ' Leading or trailing spaces need xml:space="preserve" or they are lost on
                ' reading. Example: " a" gets the attribute, "a b" does not.
                If s <> s.Trim() Then el.SetAttributeValue(XmlNs + "space", "preserve")
                Content.Add(el)
            End Sub

            Public Sub Text(s As String)  'Thêm một đoạn nội dung với kiểu giống đoạn nội dung trước
                ' đó vào tập run mới
                If String.IsNullOrEmpty(s) Then Return
                Begin()
                Dim sb As New StringBuilder

                ' Splits the string at characters that have their own elements in a run, flushing
                ' the gathered text before each one so the order is kept.
                For i As Integer = 0 To s.Length - 1
                    Select Case s(i)
                        Case ControlChars.Tab : AddText(sb) : Content.Add(New XElement(W + "tab"))
                        ' CR followed by LF is skipped so the LF alone makes one break: "a\r\nb"
                        ' gives t "a", br, t "b". A lone CR is a break too.
                        Case ControlChars.Cr
                            If i + 1 < s.Length AndAlso s(i + 1) = ControlChars.Lf Then 'Thay CRLF bằng thẻ break
                            Else
                                AddText(sb) : Content.Add(New XElement(W + "br"))
                            End If
                        Case ControlChars.Lf : AddText(sb) : Content.Add(New XElement(W + "br"))
                        Case ChrW(&H2011) : AddText(sb) : Content.Add(New XElement(W + "noBreakHyphen")) ' thay `‑` bằng thẻ noBreakHyphen
                        Case ChrW(&HAD) : AddText(sb) : Content.Add(New XElement(W + "softHyphen")) ' thay `­` bằng thẻ softHyphen
                        ' Vertical tab and form feed are dropped without any element.
                        Case ChrW(11), ChrW(12)

                        Case Else
                            'Giữ cặp thay thế; bỏ ký tự trái phép
                            Dim c As Char = s(i)
                            ' XmlConvert.IsXmlChar is false for surrogate halves and for
                            ' characters XML cannot hold, so a surrogate is kept only when its
                            ' partner is beside it; a lone half is left out like any other illegal
                            ' character.
                            If System.Xml.XmlConvert.IsXmlChar(c) OrElse
                               (Char.IsHighSurrogate(c) AndAlso i + 1 < s.Length AndAlso Char.IsLowSurrogate(s(i + 1))) OrElse
                               (Char.IsLowSurrogate(c) AndAlso i > 0 AndAlso Char.IsHighSurrogate(s(i - 1))) Then sb.Append(c)
                    End Select
                Next

                AddText(sb)
            End Sub

            ''' <summary>
            ''' The break joins the current run, closing the previous one first if the look has
            ''' changed.
            ''' </summary>
            Public Sub Break_()
                Begin()
                Content.Add(New XElement(W + "br"))
            End Sub

            ''' <summary>
            ''' Wraps the gathered content in a w:r; when RunProps.Build returns Nothing the run has
            ''' no rPr.
            ''' </summary>
            Public Sub Flush()
                If Content.Count = 0 Then Return
                Dim run As New XElement(W + "r")
                Dim rPr As XElement = RunProps.Build(CurLook, CurBase, Theme)
                If rPr IsNot Nothing Then run.Add(rPr)
                For Each c In Content
                    run.Add(c)
                Next
                Nodes.Add(run)   'Tạo run từ tập dữ liệu và thêm nó vào đoạn nội dung
                Content.Clear()
            End Sub

            ''' <summary>
            ''' Add and AddRange close the open run first, so text before and after a finished node
            ''' such as a hyperlink keeps its order.
            ''' </summary>
            Public Sub Add(n As XNode)
                Flush()
                Nodes.Add(n)
            End Sub

            Public Sub AddRange(items As IEnumerable(Of XNode))
                Flush()
                Nodes.AddRange(items)
            End Sub
        End Class

        Private NotInheritable Class Saved
            Public Look As RunLook
            Public [Base] As XElement
            Public InDel As Boolean
        End Class

#End Region

#Region "Inline pieces kept from the document"

        ''' <summary>
        ''' Puts back inline XML kept from the document exactly as it was; an unclaimed or
        ''' wrong-kind element yields nothing.
        ''' </summary>
        Private Sub RestoreInline(e As IElement, b As RunBuilder)
            Dim u As Unit = Claim(e, UnitKind.Inline)
            If u Is Nothing Then Return
            b.AddRange(Clones(u.Nodes))
            NoteMarkersIn(u.Nodes)
        End Sub

        ''' <summary>
        ''' Writes a note reference. IdFor takes the claimed unit's id first, then the id the
        ''' element carries; an id that cannot be resolved drops the reference.
        ''' </summary>
        Private Sub ReadNoteRef(e As IElement, b As RunBuilder, isFoot As Boolean)
            Dim u As Unit = Claim(e, UnitKind.Inline)
            Dim id As Integer = IdFor(e, If(isFoot, "data-footnote-id", "data-endnote-id"),
                                      If(isFoot, NewFootIds, NewEndIds), u)
            If id < 0 Then Return

            ' A reference inside a note or comment does not count as one from the body.
            If Not InNote Then
                If isFoot Then RefsFoot.Add(id) Else RefsEnd.Add(id)
            End If

            ' A claimed reference is copied with its original run and formatting.
            If u IsNot Nothing Then
                b.AddRange(Clones(u.Nodes))
                Return
            End If
            ' Otherwise a new run with the reference character style; EnsureStyle may return an
            ' empty string, and then the run carries no style.
            Dim vSt As String = Parts.EnsureStyle(If(isFoot, "FootnoteReference", "EndnoteReference"))
            Dim rPr As New XElement(W + "rPr")
            If vSt <> "" Then rPr.Add(New XElement(W + "rStyle", New XAttribute(W + "val", vSt)))
            b.Add(New XElement(W + "r", rPr,
                               New XElement(W + If(isFoot, "footnoteReference", "endnoteReference"),
                                            New XAttribute(W + "id", id))))
        End Sub

        ' A comment marker is put back as it was when claimed; otherwise it is
        ' written afresh from its id and its classes.
        Private Sub RestoreMarker(e As IElement, b As RunBuilder)
            Dim cid As String = e.GetAttribute("data-comment-id")

            Dim u As Unit = Claim(e, UnitKind.Marker)
            If u IsNot Nothing Then
                b.Add(New XElement(u.Xml))
                ' The id is recorded only for range marks and for runs holding a commentReference;
                ' other kept elements add nothing to MarkersNow.
                Dim x As Integer = ToInt(WAttr(u.Xml, "id"), -1)
                If u.Xml.Name = Ox.W + "commentRangeStart" OrElse u.Xml.Name = Ox.W + "commentRangeEnd" Then MarkersNow.Add(x)
                If u.Xml.Name = Ox.W + "r" AndAlso
                   u.Xml.Element(Ox.W + "commentReference") IsNot Nothing Then MarkersNow.Add(ToInt(WAttr(u.Xml.Element(Ox.W + "commentReference"), "id"), -1))
            ElseIf Not String.IsNullOrEmpty(cid) Then
                ' No claimed one: make it, so a remark is not lost.
                Dim x As Integer = IdOf(cid, NewCommentIds)
                If x < 0 Then Return
                MarkersNow.Add(x)
                Dim cls As List(Of String) = ClassTokens(e)
                ' One element can stand for several marks: its comment-start, comment-end and
                ' comment-ref classes each add their own, in that order.
                If cls.Contains("comment-start") Then
                    b.Add(New XElement(W + "commentRangeStart", New XAttribute(W + "id", x)))
                End If
                If cls.Contains("comment-end") Then
                    b.Add(New XElement(W + "commentRangeEnd", New XAttribute(W + "id", x)))
                End If
                If cls.Contains("comment-ref") Then
                    b.Add(New XElement(W + "r",
                        New XElement(W + "rPr", New XElement(W + "rStyle", New XAttribute(W + "val", Parts.EnsureStyle("CommentReference")))),
                        New XElement(W + "commentReference", New XAttribute(W + "id", x))))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds a hyperlink around its content, read with a copy of the current builder so the
        ''' surrounding formatting carries into the link.
        ''' </summary>
        Private Sub ReadLink(e As IElement, b As RunBuilder)
            Dim u As Unit = Claim(e, UnitKind.Link)
            Dim href As String = If(e.GetAttribute("href"), "")
            Dim inner As RunBuilder = b.Copy()
            ' Only a new link gets the Hyperlink character style; a kept link keeps whatever
            ' formatting its runs already had.
            If u Is Nothing Then inner.Look.CharStyle = Parts.EnsureStyle("Hyperlink")
            WalkNodes(e.ChildNodes, inner) : inner.Flush()

            Dim h As New XElement(W + "hyperlink")
            If u IsNot Nothing Then
                ' When the href is unchanged every attribute is kept; when it changed, the old
                ' r:id and w:anchor are left out so the new target set below replaces them.
                For Each attr As XAttribute In u.Xml.Attributes()
                    ' Keep the old id and anchor unless the target has changed.
                    If u.Src = href OrElse
                       (attr.Name <> Ox.R + "id" AndAlso attr.Name <> W + "anchor") Then h.Add(New XAttribute(attr))
                Next
            End If
            If u Is Nothing OrElse u.Src <> href Then
                ' Example: "#intro" becomes w:anchor="intro"; any other non-empty href adds a
                ' relationship through Parts.AddHyperlink and stores its id; an empty href gives a
                ' link without a target.
                If href.StartsWith("#") Then
                    h.SetAttributeValue(W + "anchor", href.Substring(1))
                ElseIf href <> "" Then
                    h.SetAttributeValue(Ox.R + "id", Parts.AddHyperlink(href))
                End If
                ' A new or retargeted link is marked with w:history unless the kept attributes
                ' already carry it.
                If h.Attribute(W + "history") Is Nothing Then h.SetAttributeValue(W + "history", "1")
            End If
            h.Add(inner.Nodes)
            b.Add(h)
        End Sub

        ''' <summary>
        ''' Rebuilds an insertion, deletion or move. The content is read in a builder copy with
        ''' InDel set for deletions and moves-from, so its text lands in w:delText.
        ''' </summary>
        Private Sub ReadRevision(e As IElement, b As RunBuilder, tokens As List(Of String))
            Dim u As Unit = Claim(e, UnitKind.Revision)
            Dim deleted As Boolean = tokens.Contains("tracked-deletion") OrElse tokens.Contains("tracked-move-from")
            Dim inner As RunBuilder = b.Copy()
            inner.InDel = deleted
            WalkNodes(e.ChildNodes, inner)
            inner.Flush()

            Dim rev As XElement
            If u IsNot Nothing Then
                ' A claimed revision keeps its element name and attributes, including its id,
                ' author and date; only its content is new.
                rev = New XElement(u.Xml.Name, u.Xml.Attributes())
            Else
                ' Example: class "tracked-deletion" gives w:del, "tracked-move-to" gives w:moveTo,
                ' and any other tracked- class gives w:ins.
                Dim kind As String = If(tokens.Contains("tracked-move-from"), "moveFrom",
                                        If(tokens.Contains("tracked-move-to"), "moveTo",
                                           If(deleted, "del", "ins")))
                Dim author As String = If(e.GetAttribute("data-author"), "")
                If author = "" Then author = Opts.AuthorName
                Dim d As String = If(e.GetAttribute("data-date"), "")
                ' A missing date is the current time in UTC, in the ISO form used by OOXML date
                ' attributes.
                If d = "" Then d = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ", Globalization.CultureInfo.InvariantCulture)
                rev = New XElement(W + kind, New XAttribute(W + "id", Parts.NextRevisionId()),
                                   New XAttribute(W + "author", author), New XAttribute(W + "date", d))
            End If
            rev.Add(inner.Nodes)
            b.Add(rev)
        End Sub

        ' A picture kept from the document is put back, resized if its size was
        ' changed; a new one is read from its address and added to the package.
        Private Sub ReadImage(e As IElement, b As RunBuilder)
            Dim u As Unit = Claim(e, UnitKind.Picture)
            Dim src As String = If(e.GetAttribute("src"), "")
            Dim width As Integer = ToInt(e.GetAttribute("width"), 0)
            Dim height As Integer = ToInt(e.GetAttribute("height"), 0)

            ' A kept picture is reused only when src is unchanged; a changed src is read as a new
            ' picture, though the unit stays claimed.
            If u IsNot Nothing AndAlso u.Src = src Then
                Dim nodes As List(Of XNode) = Clones(u.Nodes).ToList()
                ' A missing or zero size falls back to the kept one, so changing only the width to
                ' 200 resizes to 200 by the saved height.
                If width > 0 AndAlso width <> u.PxW OrElse height > 0 AndAlso height <> u.PxH Then
                    For Each n In nodes
                        Dim drawing As XElement = TryCast(n, XElement)
                        If drawing IsNot Nothing Then Resize(drawing, If(width > 0, width, u.PxW), If(height > 0, height, u.PxH))
                    Next
                End If
                b.AddRange(nodes)
                Return
            End If

            Dim ext As String = ""
            Dim data As Byte() = LoadPicture(src, ext)
            If data Is Nothing Then
                ' The address is cut to 60 characters so a long data address does not fill the
                ' message.
                Side.Diagnostics.Add("A picture could not be read from its address and was left out: " & If(src.Length > 60, src.Substring(0, 60) & "...", src))
                Return
            End If
            Dim size As Size_ = ImageSize.Of_(data)
            ' Missing sizes come from the picture itself and keep its proportions: a 600x400
            ' picture given width 300 gets height 300*400/600 = 200. Math.Max guards against a
            ' zero dimension.
            If width <= 0 AndAlso height <= 0 Then
                width = size.W
                height = size.H
            ElseIf width <= 0 Then
                width = CInt(height * size.W / Math.Max(1, size.H))
            ElseIf height <= 0 Then
                height = CInt(width * size.H / Math.Max(1, size.W))
            End If
            Dim rid As String = Parts.AddImage(data, ext)
            b.Add(PictureRun(rid, width, height, If(e.GetAttribute("alt"), ""), Parts.NextDrawingId()))
        End Sub

        ''' <summary>
        ''' Sets the size in EMU at 9525 per pixel: 100 px gives 952500. Every wp:extent and each
        ''' a:ext that has cx are updated, so the frame and the picture's transform agree.
        ''' </summary>
        Private Shared Sub Resize(drawing As XElement, pxW As Integer, pxH As Integer)
            Dim cx As String = (pxW * 9525L).ToString(Globalization.CultureInfo.InvariantCulture)
            Dim cy As String = (pxH * 9525L).ToString(Globalization.CultureInfo.InvariantCulture)
            For Each ext In drawing.Descendants(WP + "extent")
                ext.SetAttributeValue("cx", cx)
                ext.SetAttributeValue("cy", cy)
            Next
            For Each ext In drawing.Descendants(A + "ext")
                If ext.Attribute("cx") IsNot Nothing Then
                    ext.SetAttributeValue("cx", cx)
                    ext.SetAttributeValue("cy", cy)
                End If
            Next
        End Sub

        ' Reads a picture from a base64 data address or a local file inside the
        ' base folder. Web addresses are not fetched.
        Private Function LoadPicture(src As String, ByRef ext As String) As Byte()
            ' Any failure, such as bad base64, a malformed file URI or an IO error, yields Nothing
            ' so the picture is left out instead of the save failing.
            Try
                If src.StartsWith("data:", StringComparison.OrdinalIgnoreCase) Then
                    Dim comma As Integer = src.IndexOf(","c)
                    If comma < 0 Then Return Nothing
                    ' Example: "data:image/png;base64,..." gives the head "image/png;base64" and
                    ' ext "png"; a data address without ";base64" or of an unsupported type gives
                    ' Nothing.
                    Dim head As String = src.Substring(5, comma - 5).ToLowerInvariant()
                    If Not head.Contains(";base64") Then Return Nothing
                    ext = ExtOfMime(head.Split({";"c}, StringSplitOptions.None)(0))
                    If ext = "" Then Return Nothing
                    Return Convert.FromBase64String(src.Substring(comma + 1))
                End If
                If src.StartsWith("http:", StringComparison.OrdinalIgnoreCase) OrElse src.StartsWith("https:", StringComparison.OrdinalIgnoreCase) Then Return Nothing

                ' A plain path is unescaped, so "my%20pic.png" names "my pic.png"; a file: URI is
                ' turned into its local path instead.
                Dim fullPath As String = Uri.UnescapeDataString(src)
                If src.StartsWith("file:", StringComparison.OrdinalIgnoreCase) Then
                    fullPath = New Uri(src).LocalPath
                End If
                If String.IsNullOrEmpty(Opts.BaseFolder) Then Return Nothing
                Dim baseDir As String = IO.Path.GetFullPath(Opts.BaseFolder)
                ' A relative path is taken from the base folder; a rooted one replaces it in
                ' Path.Combine, and GetFullPath resolves ".." segments before the containment
                ' check.
                fullPath = IO.Path.GetFullPath(IO.Path.Combine(baseDir, fullPath))
                If Not IsInsideFolder(baseDir, fullPath) Then Return Nothing
                If Not IO.File.Exists(fullPath) Then Return Nothing
                ext = IO.Path.GetExtension(fullPath).TrimStart("."c).ToLowerInvariant()
                If ext = "jpg" Then ext = "jpeg"
                ' Only png, jpeg, gif and bmp are accepted, the same types ExtOfMime maps.
                If ext <> "png" AndAlso ext <> "jpeg" AndAlso ext <> "gif" AndAlso ext <> "bmp" Then Return Nothing
                Return IO.File.ReadAllBytes(fullPath)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Checks by text, ignoring case, that fullPath lies under baseDir. Example: base C:\docs
        ''' and C:\docs\img\a.png give rel "img\a.png", inside; C:\docsX\a.png does not start with
        ''' "C:\docs\", so rel becomes ".." and it is outside.
        ''' </summary>
        Private Shared Function IsInsideFolder(baseDir As String, fullPath As String) As Boolean
            Dim root As String = baseDir.TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
            Dim rel As String = If(fullPath.StartsWith(root, StringComparison.OrdinalIgnoreCase), fullPath.Substring(root.Length), "..")
            If rel = ".." OrElse IO.Path.IsPathRooted(rel) Then Return False
            Return Not (rel.StartsWith(".." & IO.Path.DirectorySeparatorChar) OrElse rel.StartsWith(".." & IO.Path.AltDirectorySeparatorChar))
        End Function

        ''' <summary>
        ''' Maps a MIME type, lower-cased by the caller, to the package extension; "" means the type
        ''' is not supported.
        ''' </summary>
        Private Shared Function ExtOfMime(mime As String) As String
            Select Case mime
                Case "image/png"
                    Return "png"
                Case "image/jpeg", "image/jpg"
                    Return "jpeg"
                Case "image/gif"
                    Return "gif"
                Case "image/bmp"
                    Return "bmp"
                Case Else
                    Return ""
            End Select
        End Function

        ''' <summary>
        ''' Builds a new inline picture run: docPr carries the drawing id, a name from it and the
        ''' alt text as descr, and the blip embeds the image by relationship id rid. Sizes use 9525
        ''' EMU per pixel, as in Resize.
        ''' </summary>
        Private Shared Function PictureRun(rid As String, pxW As Integer, pxH As Integer, alt As String, drawingId As Integer) As XElement
            Dim cx As String = (pxW * 9525L).ToString(Globalization.CultureInfo.InvariantCulture)
            Dim cy As String = (pxH * 9525L).ToString(Globalization.CultureInfo.InvariantCulture)
            Return New XElement(W + "r",
                New XElement(W + "drawing",
                    New XElement(WP + "inline",
                        New XAttribute("distT", "0"), New XAttribute("distB", "0"), New XAttribute("distL", "0"), New XAttribute("distR", "0"),
                        New XElement(WP + "extent", New XAttribute("cx", cx), New XAttribute("cy", cy)),
                        New XElement(WP + "effectExtent", New XAttribute("l", "0"), New XAttribute("t", "0"), New XAttribute("r", "0"), New XAttribute("b", "0")),
                        New XElement(WP + "docPr", New XAttribute("id", drawingId), New XAttribute("name", "Picture " & drawingId), New XAttribute("descr", alt)),
                        New XElement(WP + "cNvGraphicFramePr", New XElement(A + "graphicFrameLocks", New XAttribute("noChangeAspect", "1"))),
                        New XElement(A + "graphic",
                            New XElement(A + "graphicData",
                                New XAttribute("uri", "http://schemas.openxmlformats.org/drawingml/2006/picture"),
                                New XElement(PIC + "pic",
                                    New XElement(PIC + "nvPicPr",
                                        New XElement(PIC + "cNvPr", New XAttribute("id", "0"), New XAttribute("name", "Picture " & drawingId)),
                                        New XElement(PIC + "cNvPicPr")),
                                    New XElement(PIC + "blipFill",
                                        New XElement(A + "blip", New XAttribute(Ox.R + "embed", rid)),
                                        New XElement(A + "stretch", New XElement(A + "fillRect"))),
                                    New XElement(PIC + "spPr",
                                        New XElement(A + "xfrm",
                                            New XElement(A + "off", New XAttribute("x", "0"), New XAttribute("y", "0")),
                                            New XElement(A + "ext", New XAttribute("cx", cx), New XAttribute("cy", cy))),
                                        New XElement(A + "prstGeom", New XAttribute("prst", "rect"), New XElement(A + "avLst")))))))))
        End Function

#End Region

#Region "Ids, construction and building"

        ''' <summary>
        ''' Resolves a note or comment number. A claimed unit's id wins, then the id of the unit
        ''' named by data-w, then the element's attribute through IdOf; -1 means no id could be
        ''' found.
        ''' </summary>
        Private Function IdFor(el As IElement, attr As String, newIds As Dictionary(Of String, Integer), unit As Unit) As Integer
            If unit IsNot Nothing AndAlso unit.Id <> "" Then Return ToInt(unit.Id, -1)

            ' An element that still names a unit keeps that unit's id.
            Dim d As String = el.GetAttribute("data-w")
            Dim u As Unit = Nothing
            If Not String.IsNullOrEmpty(d) AndAlso Side.Units.TryGetValue(d, u) AndAlso u.Id <> "" Then Return ToInt(u.Id, -1)

            ' Otherwise the id written on the element.
            Return IdOf(el.GetAttribute(attr), newIds)
        End Function

        ''' <summary>
        ''' Opts may be Nothing, and then defaults are used. The style, numbering and theme books
        ''' are built from the part editor's documents here, before anything is read.
        ''' </summary>
        Public Sub New(pkg As DocxPackage, side As WordSide, doc As IHtmlDocument, opts As WordSaveOptions)
            Me.Pkg = pkg
            Me.Side = side
            Me.Doc = doc
            Me.Opts = If(opts, New WordSaveOptions())
            Me._Parts = New PartEditor(pkg, side.MainPart)
            Styles = New StyleBook(Parts.StylesDoc)
            Numbering = New NumberingBook(Parts.NumberingDoc)
            ThemeBook = New Theme(Parts.ThemeDoc)
        End Sub

        Private ReadOnly Property Force As Boolean
            Get
                Return Opts.ForceRebuild
            End Get
        End Property

        Private ReadOnly Styles As StyleBook
        Private ReadOnly Numbering As NumberingBook
        Private ReadOnly ThemeBook As Theme
        ''' <summary>
        ''' Keys of units already used; Claim adds to it so each unit is placed at most once.
        ''' </summary>
        Private ReadOnly Claimed As New HashSet(Of String)(StringComparer.Ordinal)
        ''' <summary>
        ''' Footnote ids referenced from the body as read; RebuildNotes keeps and adds notes by
        ''' them. RefsEnd does the same for endnotes.
        ''' </summary>
        Private ReadOnly RefsFoot As New HashSet(Of Integer)
        Private ReadOnly RefsEnd As New HashSet(Of Integer)
        ''' <summary>
        ''' Comment ids whose markers remain; a comment whose markers existed at opening and are all
        ''' gone now is removed.
        ''' </summary>
        Private ReadOnly MarkersNow As New HashSet(Of Integer)
        ''' <summary>
        ''' Asides found while reading blocks; they write nothing into the body and are read later
        ''' by RebuildNotes and RebuildComments.
        ''' </summary>
        Private ReadOnly NoteAsides As New List(Of IElement)
        Private ReadOnly CommentAsides As New List(Of IElement)
        ' Ids for notes and comments the editor made, which carry no number of Word's.
        Private ReadOnly NewFootIds As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        Private ReadOnly NewEndIds As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        Private ReadOnly NewCommentIds As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        ' True while a note or comment body is read.
        Private InNote As Boolean

        ''' <summary>
        ''' Builds the new main document. AdoptOrphans and PreScan must run before the body is read
        ''' so orphan paragraphs can claim their units and made-up ids have numbers. Reading the
        ''' body fills the asides and reference sets the rebuilds need; the rebuilds produce the
        ''' removed ids and FinalFoot and FinalEnd that Sweep uses; Parts.Flush comes last.
        ''' </summary>
        Public Function Build() As XDocument
            AdoptOrphans()
            PreScan()
            Dim root As XElement = Side.Document.Root
            Dim body As XElement = root.Element(W + "body")
            Dim blocks As List(Of XNode) = ReadBlocks(Doc.Body)
            ' A new body with the old attributes: the read blocks, then the kept tail, then the
            ' final section properties, which stay last as OOXML requires.
            Dim newBody As New XElement(body.Name, body.Attributes())
            newBody.Add(blocks)
            newBody.Add(Side.BodyTail.Select(Function(n) CloneNode(n)))
            If Side.FinalSectPr IsNot Nothing Then newBody.Add(New XElement(Side.FinalSectPr))

            ' Comments, footnotes and endnotes are rewritten before Sweep, which needs the results
            ' of all three.
            Dim removed As HashSet(Of Integer) = RebuildComments()
            RebuildNotes(True)
            RebuildNotes(False)
            Sweep(newBody, removed)

            ' Every other child of the root is copied; only the body element is replaced.
            Dim newRoot As New XElement(root.Name, root.Attributes())
            For Each n In root.Nodes()
                If n Is body Then
                    newRoot.Add(newBody)
                Else
                    newRoot.Add(CloneNode(n))
                End If
            Next
            Parts.Flush()
            Return New XDocument(Side.Document.Declaration, newRoot)
        End Function

        ''' <summary>
        ''' Copies elements, text and comments; other node kinds are returned as they are, not
        ''' copied.
        ''' </summary>
        Private Shared Function CloneNode(n As XNode) As XNode
            Dim el As XElement = TryCast(n, XElement)
            If el IsNot Nothing Then Return New XElement(el)
            Dim t As XText = TryCast(n, XText)
            If t IsNot Nothing Then Return New XText(t)
            Dim c As XComment = TryCast(n, XComment)
            If c IsNot Nothing Then Return New XComment(c)
            Return n
        End Function

        ''' <summary>
        ''' ToList makes the copies once, so enumerating the result twice does not copy again.
        ''' </summary>
        Private Shared Function Clones(nodes As IEnumerable(Of XNode)) As IEnumerable(Of XNode)
            Return nodes.Select(Function(n) CloneNode(n)).ToList()
        End Function

#End Region

#Region "Tables, lists and paragraphs"

        ''' <summary>
        ''' Rows directly in the table and in tbody, thead or tfoot, in document order; only
        ''' children are looked at, so rows of nested tables are not included.
        ''' </summary>
        Private Shared Function RowsOf(table As IElement) As List(Of IElement)
            Dim L As New List(Of IElement)
            For Each ch In table.Children
                If ch.LocalName = "tr" Then
                    L.Add(ch)
                ElseIf ch.LocalName = "tbody" OrElse ch.LocalName = "thead" OrElse ch.LocalName = "tfoot" Then
                    L.AddRange(ch.Children.Where(Function(r) r.LocalName = "tr"))
                End If
            Next
            Return L
        End Function

        Private Shared Function CellsOf(row As IElement) As List(Of IElement)
            Return row.Children.Where(Function(c) c.LocalName = "td" OrElse c.LocalName = "th").ToList()
        End Function

        ''' <summary>
        ''' A missing, unparsable or non-positive span counts as 1.
        ''' </summary>
        Private Shared Function SpanOf(cell As IElement, attr As String) As Integer
            Return Math.Max(1, ToInt(cell.GetAttribute(attr), 1))
        End Function

        ''' <summary>
        ''' A text fingerprint of rows, cell keys and spans. Example: two rows with one cell each,
        ''' keyed c1 and c2, give "Rc1/1x1;Rc2/1x1;". ReadTable keeps the table XML only when this
        ''' equals the saved Skeleton.
        ''' </summary>
        Private Shared Function ShapeOf(rows As List(Of IElement)) As String
            Dim b As New StringBuilder
            For Each row In rows
                b.Append("R")
                For Each c In CellsOf(row)
                    b.Append(If(c.GetAttribute("data-w"), "")).Append("/").Append(SpanOf(c, "colspan")).Append("x").Append(SpanOf(c, "rowspan")).Append(";")
                Next
            Next
            Return b.ToString()
        End Function

        Private Sub ReadList(list As IElement, depth As Integer, out As List(Of XNode))  '  Vẽ lại list xml, và thay đoạn xml của từng đoạn nội dung.
            ' Each li becomes one paragraph at the given depth, and a list directly under it
            ' follows that paragraph at depth + 1.
            Dim ordered As Boolean = list.LocalName = "ol"
            Dim num As Integer = 0
            ' The list's data-num is kept when that numbering exists and its first level matches
            ' ul or ol; otherwise the default numbering of the kind is used, so an ol changed to a
            ' ul gets bullets.
            Integer.TryParse(If(list.GetAttribute("data-num"), ""), num)
            If num <= 0 OrElse Not Numbering.Knows(num) OrElse Numbering.IsOrdered(num, 0) <> ordered Then
                num = Parts.DefaultNumbering(ordered)
            End If
            For Each li In list.Children
                If li.LocalName = "li" Then
                    ParagraphTo(li, out, New ListInfo With {.NumId = num, .Depth = depth})
                    For Each [sub] In li.Children
                        If [sub].LocalName = "ul" OrElse [sub].LocalName = "ol" Then
                            ReadList([sub], depth + 1, out)
                        End If
                    Next
                End If
            Next
        End Sub

        Private NotInheritable Class ListInfo
            Public NumId As Integer
            Public Depth As Integer
        End Class

        Private Sub ParagraphTo(el As IElement, out As List(Of XNode), list As ListInfo)
            ' Writes one paragraph. A claimed unit's Before nodes come first, whether the
            ' paragraph is copied or rebuilt.
            Dim u As Unit = Claim(el, UnitKind.Block)
            If u IsNot Nothing Then out.AddRange(Clones(u.Before))

            ' A paragraph the editor has not touched is put back as it was.
            If u IsNot Nothing AndAlso Not Force AndAlso u.Sig <> "" AndAlso HtmlCanon.SigOf(el) = u.Sig Then
                out.Add(New XElement(u.Xml))
                ScanRefs(el)
                Return
            End If

            Dim p As New XElement(W + "p")
            If u IsNot Nothing Then
                For Each attr In u.Xml.Attributes()
                    If attr.Name <> W14 + "textId" Then p.Add(New XAttribute(attr)) ' the id would no longer be true
                Next
            End If
            Dim ppr As XElement = BuildPPr(el, u, list)
            If ppr IsNot Nothing AndAlso (ppr.HasElements OrElse ppr.HasAttributes) Then p.Add(ppr)
            ' Lead and Tail are what the editor did not show before and after the inline content;
            ' they stay at their ends of the paragraph.
            If u IsNot Nothing Then p.Add(Clones(u.Lead))
            p.Add(ReadInlines(el))
            If u IsNot Nothing Then p.Add(Clones(u.Tail))
            out.Add(p)
        End Sub

        ' Claims the unit an element names, once only and only of the kind asked for.
        Private Function Claim(el As IElement, kind As UnitKind) As Unit
            Dim key As String = el.GetAttribute("data-w")
            If String.IsNullOrEmpty(key) Then Return Nothing
            Dim u As Unit = Nothing
            If Not Side.Units.TryGetValue(key, u) OrElse u.Kind <> kind Then Return Nothing
            ' A second element with the same key, such as a pasted copy, gets Nothing and is
            ' treated as new content.
            If Not Claimed.Add(key) Then Return Nothing
            Return u
        End Function

        ' Opaque content is put back whole and unedited; the comment marks inside it are noted.
        Private Sub RestoreOpaqueBlock(el As IElement, out As List(Of XNode))
            ' An unclaimed opaque block writes nothing, since there is no XML to put back.
            Dim u As Unit = Claim(el, UnitKind.OpaqueBlock)
            If u Is Nothing Then Return
            out.AddRange(Clones(u.Before))
            out.AddRange(Clones(u.Nodes))
            NoteMarkersIn(u.Nodes)
        End Sub

        ' Records the comment marks in kept content, so their comments are not dropped.
        Private Sub NoteMarkersIn(nodes As IEnumerable(Of XNode))
            For Each n In nodes
                Dim el As XElement = TryCast(n, XElement)
                If el Is Nothing Then Continue For
                ' DescendantsAndSelf finds marks nested at any depth as well as a node that is
                ' itself a mark.
                For Each m As XElement In el.DescendantsAndSelf()
                    If m.Name = W + "commentRangeStart" OrElse m.Name = W + "commentRangeEnd" OrElse m.Name = W + "commentReference" Then
                        MarkersNow.Add(ToInt(WAttr(m, "id"), -1))
                    End If
                Next
            Next
        End Sub

        ' A content control keeps its own properties; only its content is read again.
        Private Sub ReadSdt(el As IElement, out As List(Of XNode))
            Dim u As Unit = Claim(el, UnitKind.Sdt)
            Dim content As List(Of XNode) = ReadBlocks(el)
            ' Without a unit the content is written without a content control around it.
            If u Is Nothing Then
                out.AddRange(content)
                Return
            End If

            out.AddRange(Clones(u.Before))
            ' Every child but sdtContent is copied, so the control's properties stay; the strays
            ' follow the new content inside sdtContent.
            Dim s As New XElement(u.Xml.Name, u.Xml.Attributes())
            For Each c In u.Xml.Elements()
                If c.Name <> W + "sdtContent" Then s.Add(New XElement(c))
            Next
            Dim sc As New XElement(W + "sdtContent")
            sc.Add(content)
            sc.Add(Clones(u.Strays))
            s.Add(sc)
            out.Add(s)
        End Sub

        ' A table whose shape is unchanged keeps its XML and only its cells are
        ' refilled; otherwise it is rebuilt.
        Private Sub ReadTable(el As IElement, out As List(Of XNode))
            Dim u As Unit = Claim(el, UnitKind.Table)
            Dim rows As List(Of IElement) = RowsOf(el)
            If u IsNot Nothing Then out.AddRange(Clones(u.Before))
            If u IsNot Nothing AndAlso ShapeOf(rows) = u.Skeleton Then out.Add(SwapCells(u, rows)) : Return
            out.Add(RebuildTable(u, rows))
        End Sub

        ''' <summary>
        ''' Copies the table and refills each claimed cell in place, found by the row and cell index
        ''' saved in its unit. Rows are claimed so they are not reused, and a cell that cannot be
        ''' claimed keeps its original content.
        ''' </summary>
        Private Function SwapCells(u As Unit, rows As List(Of IElement)) As XElement  '  Mã XML của bảng được giữ và sửa đổi các đoạn nội dung trong ô
            Dim t As New XElement(u.Xml)
            Dim xrows As List(Of XElement) = t.Elements(W + "tr").ToList()
            For Each row In rows
                Claim(row, UnitKind.Row)
                For Each cell In CellsOf(row)
                    Dim cu As Unit = Claim(cell, UnitKind.Cell)
                    If cu Is Nothing Then Continue For
                    FillCell(xrows(cu.RowIndex).Elements(W + "tc").ElementAt(cu.CellIndex), cell, cu)
                Next
            Next
            Return t
        End Function

        ''' <summary>
        ''' Replaces a cell's content while keeping its tcPr; ToList lets nodes be removed while
        ''' iterating.
        ''' </summary>
        Private Sub FillCell(tc As XElement, td As IElement, cu As Unit)
            Dim out As List(Of XNode) = ReadBlocks(td)
            ' What the editor did not show of the cell is kept in cu.Strays and put back here.
            If cu IsNot Nothing Then out.AddRange(Clones(cu.Strays))
            For Each n In tc.Nodes().Where(Function(x) Not (TypeOf x Is XElement AndAlso CType(x, XElement).Name = W + "tcPr")).ToList()
                n.Remove()
            Next
            tc.Add(out)
            Dim lastBlock As XElement = tc.Elements().LastOrDefault()
            ' A cell must end with a paragraph in OOXML, so one is added when the content is empty
            ' or ends with a table.
            If lastBlock Is Nothing OrElse lastBlock.Name <> W + "p" Then tc.Add(New XElement(W + "p"))
        End Sub

        Private Shared ReadOnly TcOrder As String() = {"cnfStyle", "tcW", "gridSpan", "hMerge",
                                                       "vMerge", "tcBorders", "shd", "noWrap",
                                                       "tcMar", "textDirection", "tcFitText", "vAlign", "hideMark"}

        Private Shared Function OrderedTcPr(pr As XElement) As XElement
            ' OrderBy is stable, so elements with the same position keep their order; a name not
            ' in TcOrder gets -1 and moves to the front.
            Dim kids As List(Of XElement) = pr.Elements().OrderBy(Function(k) Array.IndexOf(TcOrder, k.Name.LocalName)).ToList()
            Dim t As New XElement(pr.Name, pr.Attributes())
            For Each kid In kids
                t.Add(kid)
            Next
            Return t
        End Function

        ''' <summary>
        ''' Builds a table from the HTML rows, reusing the old table, row and cell properties where
        ''' units are claimed, and laying cells on a grid that accounts for colspan and rowspan.
        ''' </summary>
        Private Function RebuildTable(u As Unit, rows As List(Of IElement)) As XElement
            Dim t As New XElement(W + "tbl")
            Dim tblPr As XElement = If(u IsNot Nothing, u.Xml.Element(W + "tblPr"), Nothing)
            t.Add(If(tblPr IsNot Nothing, New XElement(tblPr),
                     New XElement(W + "tblPr",
                          New XElement(W + "tblW", New XAttribute(W + "w", "0"), New XAttribute(W + "type", "auto")))))
            ' The grid is as wide as the widest row counted in colspans, and at least 1.
            Dim maxCols As Integer = 1
            For Each row In rows
                maxCols = Math.Max(maxCols, CellsOf(row).Sum(Function(c) SpanOf(c, "colspan")))
            Next
            Dim widths As New List(Of Integer)
            Dim grid As XElement = If(u IsNot Nothing, u.Xml.Element(W + "tblGrid"), Nothing)
            ' Old column widths are reused only when the old grid has exactly that many columns;
            ' otherwise 9000 is split evenly, so 4 columns get 9000 \ 4 = 2250 each.
            If grid IsNot Nothing AndAlso grid.Elements(W + "gridCol").Count() = maxCols Then
                widths.AddRange(grid.Elements(W + "gridCol").Select(Function(g) ToInt(WAttr(g, "w"), 1000)))
            Else
                Dim share As Integer = 9000 \ maxCols
                For c As Integer = 1 To maxCols : widths.Add(share) : Next
            End If
            Dim newGrid As New XElement(W + "tblGrid")
            For Each width In widths
                newGrid.Add(New XElement(W + "gridCol", New XAttribute(W + "w", width)))
            Next
            t.Add(newGrid)

            ' pending maps a starting column to how many more rows a rowspan still covers; penSpan
            ' maps it to that cell's column span.
            Dim pending As New Dictionary(Of Integer, Integer)
            Dim penSpan As New Dictionary(Of Integer, Integer)
            For Each row In rows
                Dim rowUnit As Unit = Claim(row, UnitKind.Row)
                Dim tr As New XElement(W + "tr")
                If rowUnit IsNot Nothing Then
                    For Each attr As XAttribute In rowUnit.Xml.Attributes() : tr.Add(New XAttribute(attr)) : Next
                    For Each child In rowUnit.Xml.Elements()
                        If child.Name <> W + "tc" Then tr.Add(New XElement(child))
                    Next
                End If
                Dim cells As List(Of IElement) = CellsOf(row)
                Dim col As Integer = 0, ci As Integer = 0
                ' Example: a cell with rowspan 3 at column 0 sets pending(0) = 2; each of the next
                ' two rows gets a vMerge continuation cell at column 0 before its own cells, and
                ' the entry goes after the second.
                While col < maxCols AndAlso (ci < cells.Count OrElse pending.ContainsKey(col))
                    If pending.ContainsKey(col) Then
                        Dim span As Integer = penSpan(col)
                        Dim tc As New XElement(W + "tc",
                            New XElement(W + "tcPr",
                                New XElement(W + "tcW", New XAttribute(W + "w", WidthOf(widths, col, span)),
                                             New XAttribute(W + "type", "dxa")),
                                If(span > 1, New XElement(W + "gridSpan", New XAttribute(W + "val", span)), Nothing),
                                New XElement(W + "vMerge")),
                            New XElement(W + "p"))
                        tr.Add(OrderedTcCell(tc))
                        pending(col) -= 1
                        If pending(col) <= 0 Then pending.Remove(col) : penSpan.Remove(col)
                        col += span
                    Else
                        Dim cell As IElement = cells(ci) : ci += 1
                        ' A colspan is cut to the columns left: colspan 5 at column 2 of 4 gives
                        ' 2.
                        Dim span As Integer = Math.Min(SpanOf(cell, "colspan"), maxCols - col)
                        Dim rowspan As Integer = SpanOf(cell, "rowspan")
                        Dim cu As Unit = Claim(cell, UnitKind.Cell)
                        Dim tcPr As XElement = If(cu IsNot Nothing AndAlso cu.Xml.Element(W + "tcPr") IsNot Nothing, New XElement(cu.Xml.Element(W + "tcPr")), New XElement(W + "tcPr"))
                        ' Width, span and merge are removed from kept properties and written again
                        ' for the cell's new grid position.
                        tcPr.Elements(W + "tcW").Remove() : tcPr.Elements(W + "gridSpan").Remove() : tcPr.Elements(W + "vMerge").Remove()
                        tcPr.Add(New XElement(W + "tcW", New XAttribute(W + "w", WidthOf(widths, col, span)), New XAttribute(W + "type", "dxa")))
                        If span > 1 Then tcPr.Add(New XElement(W + "gridSpan", New XAttribute(W + "val", span)))
                        If rowspan > 1 Then tcPr.Add(New XElement(W + "vMerge", New XAttribute(W + "val", "restart")))
                        Dim tc As New XElement(W + "tc", OrderedTcPr(tcPr))
                        FillCell(tc, cell, cu)
                        tr.Add(tc)
                        If rowspan > 1 Then pending(col) = rowspan - 1 : penSpan(col) = span
                        col += span
                    End If
                End While
                ' A row with no cells gets one empty cell, so every row holds at least one.
                If tr.Elements(W + "tc").Count() = 0 Then tr.Add(New XElement(W + "tc", New XElement(W + "p")))
                t.Add(tr)
            Next
            Return t
        End Function

        ''' <summary>
        ''' Puts the children of a cell's tcPr in the order the OOXML schema requires.
        ''' </summary>
        Private Shared Function OrderedTcCell(tc As XElement) As XElement
            Dim tcPr As XElement = tc.Element(W + "tcPr")
            If tcPr Is Nothing Then Return tc
            tcPr.ReplaceWith(OrderedTcPr(tcPr))
            Return tc
        End Function

        ''' <summary>
        ''' Sums the widths of the covered columns, clipped at the grid's end and never below 1.
        ''' Example: widths 2000, 3000, 4000 with col 1 and span 2 give 7000; col 2 with span 3
        ''' gives 4000.
        ''' </summary>
        Private Shared Function WidthOf(widths As List(Of Integer), col As Integer, span As Integer) As Integer
            Dim sum As Integer = 0
            For i As Integer = col To Math.Min(widths.Count - 1, col + span - 1) : sum += widths(i) : Next
            Return Math.Max(sum, 1)
        End Function

#End Region

#Region "Comments and notes"

        ' Writes the comments back: drops those the editor deleted, adds those it made,
        ' and returns the ids of the dropped ones.
        Private Function RebuildComments() As HashSet(Of Integer)
            Dim removed As New HashSet(Of Integer)

            ' Text of each comment by id; only the first aside read for an id is used, and a later
            ' one with the same id is skipped.
            Dim texts As New Dictionary(Of Integer, XElement)
            For Each aside In CommentAsides
                Dim u As Unit = Claim(aside, UnitKind.Comment)
                Dim id As Integer = IdFor(aside, "data-comment-id", NewCommentIds, u)
                If id < 0 OrElse texts.ContainsKey(id) Then Continue For
                ' InNote is set while a comment body is read, so note references inside it do not
                ' count as body references; the old value is then restored.
                Dim wasInNote As Boolean = InNote : InNote = True
                Dim body As List(Of XNode) = ReadBlocks(aside)
                InNote = wasInNote
                Dim c As XElement
                If u IsNot Nothing Then
                    c = New XElement(u.Xml.Name, u.Xml.Attributes())
                    c.Add(body) : c.Add(Clones(u.Strays))
                Else
                    Dim author As String = If(aside.GetAttribute("data-author"), "")
                    If author = "" Then author = Opts.AuthorName
                    Dim initials As String = If(aside.GetAttribute("data-initials"), "")
                    Dim d As String = If(aside.GetAttribute("data-date"), "")
                    If d = "" Then d = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ", Globalization.CultureInfo.InvariantCulture)
                    c = New XElement(W + "comment", New XAttribute(W + "id", id), New XAttribute(W + "author", author),
                                     New XAttribute(W + "date", d), New XAttribute(W + "initials", initials))
                    ' A new comment gets its annotation mark run and the comment text style in its
                    ' first paragraph.
                    c.Add(body) : EnsureMarkRun(c, "annotationRef", "CommentReference", "CommentText")
                End If
                texts(id) = c
            Next

            ' A comment is gone when its text is gone, or when it had markers and none is left.
            For Each id In Side.CommentsAtOpen.Keys
                Dim gone As Boolean = Not texts.ContainsKey(id)
                Dim markersGone As Boolean = Side.HadMarkers.Contains(id) AndAlso Not MarkersNow.Contains(id)
                If gone OrElse markersGone Then removed.Add(id)
            Next

            ' Replies go with the comment they answer.
            Dim changed As Boolean = True
            ' Passes repeat until nothing changes, so a whole chain goes: if A is removed, B
            ' answers A and C answers B, then B and C are removed too.
            While changed
                changed = False
                For Each info In Side.CommentsAtOpen.Values
                    If removed.Contains(info.Id) OrElse info.ParentParaId = "" Then Continue For
                    Dim parent As CommentInfo = Side.CommentsAtOpen.Values.FirstOrDefault(Function(x) x.ParaId = info.ParentParaId)
                    If parent IsNot Nothing AndAlso removed.Contains(parent.Id) Then removed.Add(info.Id) : changed = True
                Next
            End While

            Dim partName As String = Pkg.RelatedPart(Side.MainPart, RelComments)
            ' New comments are ids not known at opening that still have a marker; a new comment
            ' without any marker is not written. Sorting gives a stable order.
            Dim fresh As List(Of Integer) = texts.Keys.Where(Function(k) Not Side.CommentsAtOpen.ContainsKey(k) AndAlso MarkersNow.Contains(k)) _
                .OrderBy(Function(k) k).ToList()
            ' Without a comments part, one is created only when there are new comments to put in
            ' it.
            If partName = "" Then
                If fresh.Count = 0 Then Return removed
                partName = Parts.CreateCommentsPart()
            End If

            Dim src As XDocument = If(Pkg.Has(partName), Pkg.Xml(partName), Parts.NewCommentsDoc())
            Dim root As New XElement(src.Root.Name, src.Root.Attributes())
            For Each el In src.Root.Elements()
                If el.Name = W + "comment" Then
                    Dim id As Integer = ToInt(WAttr(el, "id"), -1)
                    If removed.Contains(id) Then Continue For
                    ' An existing comment is replaced by its edited text, or copied as it was when
                    ' no aside for it was read.
                    root.Add(If(texts.ContainsKey(id), texts(id), New XElement(el)))
                Else
                    root.Add(New XElement(el))
                End If
            Next

            For Each id In fresh : root.Add(texts(id)) : Next

            Parts.SetXml(partName, New XDocument(src.Declaration, root))

            ' Records kept by paragraph id for the removed comments are dropped too; a removed
            ' comment without a paragraph id adds none.
            Parts.DropCommentRecords(removed.Select(Function(i) Side.CommentsAtOpen(i).ParaId).Where(Function(p) p <> "").ToList())
            Return removed
        End Function

        ''' <summary>
        ''' Puts the mark run (annotationRef, footnoteRef or endnoteRef) at the start of the first
        ''' paragraph of a new note or comment and gives that paragraph the text style if it has
        ''' none; an empty note gets a paragraph to hold it.
        ''' </summary>
        Private Sub EnsureMarkRun(note As XElement, markName As String, markStyle As String, paraStyle As String)
            Dim p As XElement = note.Elements(W + "p").FirstOrDefault()
            If p Is Nothing Then p = New XElement(W + "p") : note.Add(p)
            Dim markSt As String = Parts.EnsureStyle(markStyle)
            Dim rPr As New XElement(W + "rPr")
            If markSt <> "" Then rPr.Add(New XElement(W + "rStyle", New XAttribute(W + "val", markSt)))
            Dim m As New XElement(W + "r", rPr, New XElement(W + markName))
            Dim ppr As XElement = p.Element(W + "pPr")
            If ppr Is Nothing Then ppr = New XElement(W + "pPr") : p.AddFirst(ppr)
            If ppr.Element(W + "pStyle") Is Nothing Then
                Dim st As String = Parts.EnsureStyle(paraStyle)
                If st <> "" Then ppr.AddFirst(New XElement(W + "pStyle", New XAttribute(W + "val", st)))
            End If
            ' Placing the run right after pPr makes it the paragraph's first run.
            ppr.AddAfterSelf(m)
            ' As Word does, a space opens the note text after the mark.
            If markName = "footnoteRef" OrElse markName = "endnoteRef" Then m.AddAfterSelf(New XElement(W + "r", New XElement(W + "t", New XAttribute(XmlNs + "space", "preserve"), " ")))
        End Sub

        ''' <summary>
        ''' Rewrites the footnotes or endnotes part. Note asides are read into new note XML, then
        ''' the existing part is copied with notes no longer referenced left out, edited notes
        ''' replaced and new referenced notes added; the kept ids go to FinalFoot or FinalEnd for
        ''' Sweep.
        ''' </summary>
        Private Sub RebuildNotes(isFoot As Boolean)

            Dim relType As String = If(isFoot, RelFootnotes,
                                    RelEndnotes)
            Dim tag As XName = W + If(isFoot, "footnote", "endnote")
            Dim word As String = If(isFoot, "footnote", "endnote")
            Dim attrib As String = If(isFoot, "data-footnote-id", "data-endnote-id")
            Dim newIds As Dictionary(Of String, Integer) = If(isFoot, NewFootIds, NewEndIds)
            Dim refs As HashSet(Of Integer) = If(isFoot, RefsFoot, RefsEnd)
            ' Ids the body referred to at opening; a note among them that is no longer referenced
            ' is dropped.
            Dim here As HashSet(Of Integer) = If(isFoot, Side.FootnotesReferenced, Side.EndnotesReferenced)
            Dim kept As New HashSet(Of Integer)
            ' The same set object is filled below, so Sweep sees its final contents; if the method
            ' returns early it stays empty, and Sweep then removes every reference of that kind.
            If isFoot Then FinalFoot = kept Else FinalEnd = kept

            Dim texts As New Dictionary(Of Integer, XElement)
            For Each aside In NoteAsides
                If Not aside.ClassList.Contains(word) Then Continue For
                Dim u As Unit = Claim(aside, UnitKind.Note)
                Dim id As Integer = IdFor(aside, attrib, newIds, u)
                If id < 0 OrElse texts.ContainsKey(id) Then Continue For
                Dim wasInNote As Boolean = InNote : InNote = True
                Dim body As List(Of XNode) = ReadBlocks(aside)
                InNote = wasInNote
                Dim n As XElement
                If u IsNot Nothing Then
                    n = New XElement(u.Xml.Name, u.Xml.Attributes())
                    n.Add(body) : n.Add(Clones(u.Strays))
                Else
                    n = New XElement(tag, New XAttribute(W + "id", id))
                    n.Add(body) : EnsureMarkRun(n, If(isFoot, "footnoteRef", "endnoteRef"), If(isFoot, "FootnoteReference", "EndnoteReference"), If(isFoot, "FootnoteText", "EndnoteText"))
                End If
                texts(id) = n
            Next

            Dim partName As String = Pkg.RelatedPart(Side.MainPart, relType)
            ' Notes with text whose id the body still references; a note read from an aside but
            ' not referenced is not added as new.
            Dim fresh As List(Of Integer) = texts.Keys.Where(Function(k) refs.Contains(k)).OrderBy(Function(k) k).ToList()
            If partName = "" Then
                ' There is no notes part; one is made only when a referenced note needs it.
                If fresh.Count = 0 Then
                    ' With no references there is nothing to do; with references but no note text
                    ' a message is logged, and Sweep later removes those references.
                    If refs.Count <= 0 Then Return
                    Side.Diagnostics.Add("A " & word & " reference names a note the document does not have; the reference was dropped.")
                    Return
                End If
                partName = Parts.CreateNotesPart(isFoot)
            End If

            Dim src As XDocument = If(Pkg.Has(partName), Pkg.Xml(partName), Parts.NewNotesDoc(isFoot))
            Dim newRoot As New XElement(src.Root.Name, src.Root.Attributes())
            Dim sawNote As New HashSet(Of Integer)

            ' Separators and other special notes are copied; a normal note is kept
            ' while the body still refers to it, or when it was never referred to.
            For Each el In src.Root.Elements()
                If el.Name <> tag Then
                    newRoot.Add(New XElement(el))
                Else
                    ' A missing or unparsable id becomes -999, so it matches no reference.
                    Dim id As Integer = ToInt(WAttr(el, "id"), -999)
                    sawNote.Add(id)
                    ' Notes whose type is set and not normal, such as separators, are always
                    ' copied.
                    If WAttr(el, "type") <> "" AndAlso WAttr(el, "type") <> "normal" Then
                        newRoot.Add(New XElement(el))
                    ElseIf Not here.Contains(id) OrElse refs.Contains(id) Then
                        kept.Add(id)
                        newRoot.Add(If(texts.ContainsKey(id), texts(id), New XElement(el)))
                    End If
                End If
            Next

            For Each id In fresh
                ' A referenced note already in the part was handled in the loop above; only ones
                ' not seen there are appended.
                If Not sawNote.Contains(id) Then kept.Add(id) : newRoot.Add(texts(id))
            Next

            Parts.SetXml(partName, New XDocument(src.Declaration, newRoot))
        End Sub

#End Region

#Region "Clean-up of the body"

        ''' <summary>
        ''' Removes from the new body the marks and reference runs of comments and notes that were
        ''' dropped, then bookmark halves left without a partner.
        ''' </summary>
        Private Sub Sweep(body As XElement, removedComments As HashSet(Of Integer))

            ' Drop the marks and references of removed comments and notes.
            For Each m As XElement In body.Descendants().ToList()
                ' The list was taken before any removal, so an element already detached is
                ' skipped.
                If m.Parent Is Nothing Then Continue For
                Select Case m.Name
                    Case W + "commentRangeStart", W + "commentRangeEnd"
                        If removedComments.Contains(ToInt(WAttr(m, "id"), -1)) Then m.Remove()
                    Case W + "commentReference"
                        If removedComments.Contains(ToInt(WAttr(m, "id"), -1)) Then RemoveRunOf(m)
                    Case W + "footnoteReference"
                        If FinalFoot IsNot Nothing AndAlso Not FinalFoot.Contains(ToInt(WAttr(m, "id"), -1)) Then RemoveRunOf(m)
                    Case W + "endnoteReference"
                        If FinalEnd IsNot Nothing AndAlso Not FinalEnd.Contains(ToInt(WAttr(m, "id"), -1)) Then RemoveRunOf(m)
                End Select
            Next

            ' A bookmark whose start or end was deleted loses its other half too.
            Dim startNames = New HashSet(Of String)(body.Descendants(W + "bookmarkStart").Select(Function(b) WAttr(b, "id")))
            Dim endNames = New HashSet(Of String)(body.Descendants(W + "bookmarkEnd").Select(Function(b) WAttr(b, "id")))
            ' Both id sets are taken before anything is removed, so each half is judged against
            ' the body as built. Example: a bookmarkEnd with id 5 and no bookmarkStart 5 is
            ' removed.
            For Each e In body.Descendants(W + "bookmarkEnd").ToList()
                If Not startNames.Contains(WAttr(e, "id")) Then e.Remove()
            Next

            For Each s In body.Descendants(W + "bookmarkStart").ToList()
                If Not endNames.Contains(WAttr(s, "id")) Then s.Remove()
            Next
        End Sub

        Private Shared Sub RemoveRunOf(e As XElement)
            Dim run As XElement = e.Parent
            ' The whole run goes when the reference is its only child besides rPr, so no empty run
            ' is left; otherwise only the reference element is removed.
            If run IsNot Nothing AndAlso run.Name = W + "r" AndAlso run.Elements().Count(Function(c) c.Name <> W + "rPr") = 1 Then run.Remove() : Return
            e.Remove()
        End Sub

#End Region

#Region "Blocks"

#Region "Reading blocks"

        ''' <summary>
        ''' Dispatches a block element by tag. Note and comment asides are collected and write
        ''' nothing here; containers with block children are read as blocks, and other elements as
        ''' one paragraph.
        ''' </summary>
        Private Sub BlockElement(el As IElement, out As List(Of XNode))
            Dim tag As String = el.LocalName
            Dim cls As String() = If(el.GetAttribute("class"), "").Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Select Case tag

                Case "p", "h1", "h2", "h3", "h4", "h5", "h6"
                    ParagraphTo(el, out, Nothing)

                Case "pre"
                    ParagraphTo(el, out, Nothing)

                Case "ul", "ol"
                    ' A top-level list starts at depth 1, which SetNumbering writes as level 0.
                    ReadList(el, 1, out)

                Case "table"
                    ReadTable(el, out)

                Case "hr"
                    out.Add(RuleParagraph())

                Case "section"
                    ' A notes section contributes only its footnote and endnote asides, which
                    ' RebuildNotes reads later; nothing from it goes into the body.
                    If cls.Contains("footnotes") OrElse cls.Contains("endnotes") Then
                        For Each note In el.QuerySelectorAll("aside")
                            If note.ClassList.Contains("footnote") OrElse note.ClassList.Contains("endnote") Then NoteAsides.Add(note)
                        Next      '  The notes are written to the notes part later.
                    Else
                        out.AddRange(ReadBlocks(el))
                    End If

                Case "aside"
                    If cls.Contains("comment") Then
                        CommentAsides.Add(el)
                    ElseIf cls.Contains("footnote") OrElse cls.Contains("endnote") Then
                        NoteAsides.Add(el)
                    ElseIf HasBlockChildren(el) Then
                        out.AddRange(ReadBlocks(el))
                    Else
                        ParagraphTo(el, out, Nothing)
                    End If

                Case "div"
                    ' A w-x div is opaque content put back whole; a w-sdt div is a content control
                    ' whose content is read again.
                    If cls.Contains("w-x") Then
                        RestoreOpaqueBlock(el, out)
                    ElseIf cls.Contains("w-sdt") Then
                        ReadSdt(el, out)
                    ElseIf HasBlockChildren(el) Then
                        out.AddRange(ReadBlocks(el))
                    Else
                        ParagraphTo(el, out, Nothing)
                    End If

                Case "blockquote"
                    If HasBlockChildren(el) Then out.AddRange(ReadBlocks(el)) Else ParagraphTo(el, out, Nothing)

                Case Else
                    If HasBlockChildren(el) Then out.AddRange(ReadBlocks(el)) Else ParagraphTo(el, out, Nothing)
            End Select
        End Sub

        Private Shared Function RuleParagraph() As XElement
            ' An hr becomes an empty paragraph with a single bottom border.
            Return New XElement(W + "p",
                New XElement(W + "pPr",
                    New XElement(W + "pBdr",
                        New XElement(W + "bottom", New XAttribute(W + "val", "single"), New XAttribute(W + "sz", "6"),
                                     New XAttribute(W + "space", "1"), New XAttribute(W + "color", "auto")))))
        End Function

        ' An element with blocks inside it is read as blocks; one without is a paragraph.
        Private Shared Function HasBlockChildren(el As IElement) As Boolean
            Return el.Children.Any(Function(c) BlockNames.Contains(c.LocalName))
        End Function

        ''' <summary>Reads the blocks of an element back into Word content.</summary>
        Private Function ReadBlocks(container As IElement) As List(Of XNode)
            ' Inline nodes and text outside any block are gathered in loose and turned into one
            ' paragraph when a block or the end of the container is reached.
            Dim out As New List(Of XNode)
            Dim loose As New List(Of INode)
            Dim flush As Action = Sub()
                                      ' Trailing whitespace text is dropped before the paragraph
                                      ' is made.
                                      While loose.Count > 0 AndAlso loose(loose.Count - 1).NodeType = NodeType.Text AndAlso loose(loose.Count - 1).TextContent.Trim().Length = 0
                                          loose.RemoveAt(loose.Count - 1)
                                      End While
                                      If loose.Count = 0 Then Return
                                      ' The new p has no data-w, so ParagraphTo builds it as new
                                      ' content; nodes are deep-cloned so they stay in the
                                      ' container being walked.
                                      Dim p As IElement = Doc.CreateElement("p")
                                      For Each n In loose : p.AppendChild(n.Clone(True)) : Next
                                      loose.Clear()
                                      ParagraphTo(p, out, Nothing)
                                  End Sub

            For Each n As INode In container.ChildNodes
                Dim e As IElement = TryCast(n, IElement)
                If e Is Nothing Then
                    ' Whitespace-only text starts nothing, but once content is gathered it is
                    ' kept, so the space between <b>a</b> and <i>b</i> survives.
                    If n.NodeType = NodeType.Text AndAlso (n.TextContent.Trim().Length > 0 OrElse loose.Count > 0) Then loose.Add(n)
                    Continue For
                End If

                If Ignorable.Contains(e.LocalName) Then Continue For

                If BlockNames.Contains(e.LocalName) Then
                    flush() : BlockElement(e, out)
                Else
                    loose.Add(n) ' inline content outside a paragraph is gathered into one
                End If
            Next
            flush()
            Return out
        End Function

        Private Function ClassTokens(el As IElement) As List(Of String)
            ' Splits the class attribute on whitespace; a missing attribute gives an empty list.
            Dim cls As String = el.GetAttribute("class")
            If cls Is Nothing Then Return New List(Of String)
            Return cls.Split({" "c, ControlChars.Tab, ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries).ToList()
        End Function

        ''' <summary>
        ''' The first class token that maps to a paragraph style; tokens mapping to character styles
        ''' are skipped.
        ''' </summary>
        Private Function StyleFromClasses(tokens As List(Of String)) As String
            For Each tok In tokens
                Dim st As String = Styles.StyleOfClass(tok)
                If st <> "" Then
                    Dim def As StyleDef = Nothing
                    If Styles.Defs.TryGetValue(st, def) AndAlso def.Kind = "paragraph" Then Return st
                End If
            Next
            Return ""
        End Function

        Private Function StyleForTag(tag As String, tokens As List(Of String)) As String
            ' A tag of h and one digit always gets the heading style for that level, whatever its
            ' classes.
            If tag.Length = 2 AndAlso tag(0) = "h"c AndAlso Char.IsDigit(tag(1)) Then Return Parts.EnsureHeadingStyle(ToInt(tag.Substring(1), 0))
            Dim st As String = StyleFromClasses(tokens)
            If st <> "" Then Return st
            If tag = "blockquote" Then Return Parts.EnsureStyle("Quote")
            Return ""
        End Function

        ' The paragraph style is kept while the tag and the style class are the
        ' same as at opening; a p and an li count as the same.
        Private Function BuildPPr(el As IElement, u As Unit, list As ListInfo) As XElement
            ' A kept paragraph starts from a copy of its old pPr, so properties the editor never
            ' showed are preserved.
            Dim old As XElement = If(u IsNot Nothing, u.Xml.Element(W + "pPr"), Nothing)
            Dim ppr As XElement = If(old Is Nothing, New XElement(W + "pPr"), New XElement(old))
            Dim tag As String = el.LocalName
            Dim tokens As List(Of String) = ClassTokens(el)
            Dim keepStyle As Boolean = False
            If u IsNot Nothing Then
                Dim origTokens As List(Of String) = u.OrigClass.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).ToList()
                ' Example: a paragraph opened as an li with the class for style X and now a p with
                ' the same class keeps its pStyle; turning it into an h2 replaces the style.
                Dim sameKind As Boolean = tag = u.OrigTag OrElse
                                          (tag = "p" AndAlso u.OrigTag = "li") OrElse
                                          (tag = "li" AndAlso u.OrigTag = "p")
                keepStyle = sameKind AndAlso StyleFromClasses(tokens) = StyleFromClasses(origTokens)
            End If
            If Not keepStyle Then
                Dim st As String = StyleForTag(tag, tokens)
                ppr.Elements(W + "pStyle").Remove()
                ' The default paragraph style is left implicit rather than written.
                If st <> "" AndAlso st <> Styles.DefaultParagraphId() Then ppr.AddFirst(New XElement(W + "pStyle", New XAttribute(W + "val", st)))
            End If
            Dim look As ParaLook = ParaLook.FromCss(el.GetAttribute("style"))
            ppr = ParaLook.Apply(ppr, look)
            SetNumbering(ppr, u, list)
            Return ParaLook.Reordered(ppr)
        End Function

        ' A paragraph taken out of a list cancels the numbering its style would give;
        ' a list item gets the list's numbering and level.
        Private Sub SetNumbering(pPr As XElement, u As Unit, list As ListInfo)
            ' Example: an item lifted out of a list loses its numPr; if its style numbers
            ' paragraphs, numId 0 is written to turn that numbering off.
            If list Is Nothing Then
                If u IsNot Nothing AndAlso u.NumId > 0 Then
                    pPr.Elements(W + "numPr").Remove()
                    Dim st As String = Ox.Val(pPr.Element(W + "pStyle"))
                    If Styles.StyleNumbering(If(st = "", Styles.DefaultParagraphId(), st)).Item1 > 0 Then
                        pPr.Add(New XElement(W + "numPr",
                                             New XElement(W + "ilvl", New XAttribute(W + "val", "0")),
                                             New XElement(W + "numId", New XAttribute(W + "val", "0"))))
                    End If
                End If
            ElseIf u Is Nothing OrElse u.NumId <> list.NumId OrElse u.Depth <> list.Depth Then
                ' A list item gets a new numPr when it is new or its numbering or depth changed;
                ' otherwise its kept numPr is left. Depth 1 becomes level 0, clamped to 0 to 8.
                pPr.Elements(W + "numPr").Remove()
                pPr.Add(New XElement(W + "numPr",
                                     New XElement(W + "ilvl", New XAttribute(W + "val", Math.Max(0, Math.Min(8, list.Depth - 1)))),
                                     New XElement(W + "numId", New XAttribute(W + "val", list.NumId))))
            End If
        End Sub

#End Region

#Region "Matching blocks back"

        ' Paragraphs that lost their data-w in the editor are matched back to the
        ' missing units between their neighbours, by text or, if one of each is left, by place.
        Private Sub AdoptOrphans()

            ' Candidates are paragraphs, headings and list items anywhere in the body, in document
            ' order.
            Dim blocks As List(Of IElement) = Doc.Body.QuerySelectorAll("p,h1,h2,h3,h4,h5,h6,li").ToList()
            Dim pos As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
            For i As Integer = 0 To Side.BlockOrder.Count - 1 : pos(Side.BlockOrder(i)) = i : Next
            Dim present As New HashSet(Of String)(StringComparer.Ordinal)
            For Each b In blocks
                Dim k As String = b.GetAttribute("data-w")
                ' Keys still present in the HTML; only units missing from it may be adopted.
                If k IsNot Nothing AndAlso pos.ContainsKey(k) Then present.Add(k)
            Next
            ' i0 walks the blocks; last is the saved position of the previous block with a known
            ' key, -1 before any.
            Dim i0 As Integer = 0, last As Integer = -1

            While i0 < blocks.Count
                Dim d As String = blocks(i0).GetAttribute("data-w")
                If d IsNot Nothing AndAlso pos.ContainsKey(d) Then
                    last = pos(d)
                    i0 += 1
                Else
                    ' A stretch of blocks without a known key reaches to the next keyed block; the
                    ' candidates are the units saved between last and that block's position that
                    ' no block carries now.
                    Dim j As Integer = i0
                    While j < blocks.Count AndAlso (blocks(j).GetAttribute("data-w") Is Nothing OrElse Not pos.ContainsKey(blocks(j).GetAttribute("data-w")))
                        j += 1
                    End While
                    Dim nextPos As Integer = If(j < blocks.Count, pos(blocks(j).GetAttribute("data-w")), Side.BlockOrder.Count)
                    Dim missing As New List(Of String)
                    For k As Integer = last + 1 To nextPos - 1
                        If Not present.Contains(Side.BlockOrder(k)) Then missing.Add(Side.BlockOrder(k))
                    Next
                    ' Only blocks with no data-w at all can adopt; blocks with an unknown key are
                    ' left as they are.
                    Dim stray As List(Of IElement) = blocks.GetRange(i0, j - i0).Where(Function(b) b.GetAttribute("data-w") Is Nothing).ToList()

                    ' Example: saved order a, b, c, d and HTML a, x, y, d, where x's text equals
                    ' c's. x takes c by text; then y is the only stray and b the only missing
                    ' unit, so y takes b by place.
                    For Each b In stray.ToList()
                        Dim text As String = HtmlCanon.OwnText(b)
                        ' Text must match exactly, and the first missing unit with that text wins.
                        Dim match As String = missing.FirstOrDefault(Function(c) Side.Units(c).Text = text)
                        If match IsNot Nothing Then
                            b.SetAttribute("data-w", match)
                            missing.Remove(match)
                            stray.Remove(b)
                        End If
                    Next

                    If stray.Count = 1 AndAlso missing.Count = 1 Then stray(0).SetAttribute("data-w", missing(0))
                    i0 = j
                End If
            End While
        End Sub

#End Region

#End Region

#Region "Note and comment ids"

        ' Numbered ids stay as Word gave them; an id the editor made up gets the
        ' next number after the highest in its part.
        Private Sub PreScan()
            ' Highest ids already in each part, the base for numbering made-up ids.
            Dim fMax As Integer = Parts.MaxId(RelFootnotes, "footnote")
            Dim eMax As Integer = Parts.MaxId(RelEndnotes, "endnote")
            Dim cMax As Integer = Parts.MaxId(RelComments, "comment")

            For Each el In Doc.QuerySelectorAll("[data-footnote-id]")
                Assign(el.GetAttribute("data-footnote-id"), NewFootIds, fMax, Side.Units, el)
            Next
            For Each el In Doc.QuerySelectorAll("[data-endnote-id]")
                Assign(el.GetAttribute("data-endnote-id"), NewEndIds, eMax, Side.Units, el)
            Next
            For Each el In Doc.QuerySelectorAll("[data-comment-id]")
                Assign(el.GetAttribute("data-comment-id"), NewCommentIds, cMax, Side.Units, el)
            Next
        End Sub

        ''' <summary>
        ''' A numeric id is left as it is; a non-numeric one is mapped once to the next number.
        ''' Example: with max 3, "new-a" gets 4, "new-b" 5, and "new-a" seen again keeps 4.
        ''' </summary>
        Private Shared Sub Assign(id As String, map As Dictionary(Of String, Integer), ByRef max As Integer, units As Dictionary(Of String, Unit), el As IElement)
            Dim keep As Integer
            '  The value that Word gave the item stays.
            If Not Integer.TryParse(id, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, keep) AndAlso Not map.ContainsKey(id) Then
                max += 1
                map(id) = max
            End If
        End Sub

        ''' <summary>
        ''' A number is used as it is; otherwise the map from PreScan gives it; anything else,
        ''' Nothing included, gives -1.
        ''' </summary>
        Private Shared Function IdOf(raw As String, map As Dictionary(Of String, Integer)) As Integer
            Dim v As Integer
            If Integer.TryParse(raw, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, v) Then Return v
            Dim j As Integer = 0
            If map.TryGetValue(If(raw, ""), j) Then Return j Else Return -1
        End Function

#End Region

    End Class

End Namespace
