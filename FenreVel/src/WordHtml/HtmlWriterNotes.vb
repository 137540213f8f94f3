' Loads the document's footnotes, endnotes and comments when the writer is built, numbers note
' references before the body is written, and writes notes and comment threads as aside elements.
' PrepareNoteLabels runs before Blocks so that NoteRefHtml finds its labels. NoteRefHtml queues
' footnote ids in PendingFootnotes, which FlushFootnotes drains at top-level headings and at the
' end, and endnote ids in EndnoteOrder, which WriteEndnotes writes last. InNote is raised while
' note or comment content is written, so references there are not queued and comments are not
' written from inside them. Each comment's Emitted flag lets its thread be written once, after a
' paragraph, after a list, or at the end.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Text
Imports System.Xml.Linq

Namespace WordHtml
Partial Friend NotInheritable Class HtmlWriter

' ===== Comments and notes =====

' The footnotes and endnotes of the document; separators and continuation notices are skipped.
Private Sub LoadNotes(pkg As DocxPackage)
    Dim footnotesPath = pkg.RelatedPart(MainPart, Ox.RelFootnotes)
    Dim endnotesPath = pkg.RelatedPart(MainPart, Ox.RelEndnotes)
    If footnotesPath <> "" Then
        For Each note In pkg.Xml(footnotesPath).Root.Elements(Ox.W + "footnote")
            ' Only notes with no type or type normal are kept. A missing or unparsable id becomes
            ' 0, and a repeated id keeps the last note.
            If Ox.WAttr(note, "type") = "" OrElse Ox.WAttr(note, "type") = "normal" Then
                FootnoteEls(Ox.ToInt(Ox.WAttr(note, "id"), 0)) = note
            End If
        Next
    End If
    If endnotesPath <> "" Then
        For Each note In pkg.Xml(endnotesPath).Root.Elements(Ox.W + "endnote")
            If Ox.WAttr(note, "type") = "" OrElse Ox.WAttr(note, "type") = "normal" Then
                EndnoteEls(Ox.ToInt(Ox.WAttr(note, "id"), 0)) = note
            End If
        Next
    End If
End Sub

' The comments, with their reply links and done state from the commentsExtended part.
Private Sub LoadComments(pkg As DocxPackage)
    Dim commentsPath = pkg.RelatedPart(MainPart, Ox.RelComments)
    ' Without a comments part, Comments stays empty and WriteCommentsAfter returns at once.
    If commentsPath = "" Then Return
    Dim cdoc = pkg.Xml(commentsPath)
    Dim ext As New Dictionary(Of String, Tuple(Of String, Boolean)) ' paraId -> (parent, done)
    For Each r As Rel In pkg.RelsOf(MainPart).Values
        ' The extension part is found by the suffix of its relationship type and must be internal.
        ' A part that does not load is skipped.
        If r.Type.EndsWith("/commentsExtended") AndAlso Not r.External Then
            Dim x = pkg.Xml(DocxPackage.Resolve(MainPart, r.Target))
            If x IsNot Nothing Then
                For Each ce In x.Root.Elements(Ox.W15 + "commentEx")
                    Dim para = CStr(ce.Attribute(Ox.W15 + "paraId")), parent = CStr(ce.Attribute(Ox.W15 + "paraIdParent")), done = CStr(ce.Attribute(Ox.W15 + "done"))
                    ' Entries without a paraId are skipped. A missing parent becomes "", and done
                    ' holds only when the attribute is exactly "1".
                    If para IsNot Nothing Then ext(para) = Tuple.Create(If(parent, ""), done = "1")
                Next
            End If
        End If
    Next
    For Each c In cdoc.Root.Elements(Ox.W + "comment")
        ' A missing or unparsable id becomes -1. A comment with a repeated id replaces the earlier
        ' one in both dictionaries.
        Dim info As New CommentInfo With {.Id = Ox.ToInt(Ox.WAttr(c, "id"), -1), .Element = c,
                                          .Author = Ox.WAttr(c, "author"), .Initials = Ox.WAttr(c, "initials"), .Date_ = Ox.WAttr(c, "date")}
        ' a reply is linked to its parent through the paraId of the comment's last paragraph
        Dim lastPara = c.Elements(Ox.W + "p").LastOrDefault()
        ' The paraId of the comment's last paragraph is the key that commentEx entries refer to.
        If lastPara IsNot Nothing AndAlso lastPara.Attribute(Ox.W14 + "paraId") IsNot Nothing Then info.ParaId = lastPara.Attribute(Ox.W14 + "paraId").Value
        Dim link As Tuple(Of String, Boolean) = Nothing
        If info.ParaId <> "" AndAlso ext.TryGetValue(info.ParaId, link) Then info.ParentParaId = link.Item1 : info.Done = link.Item2
        Comments(info.Id) = info
        Side.CommentsAtOpen(info.Id) = info
    Next
End Sub

' Numbers the footnote and endnote references across the whole body, section by section, with
' the format, start and restart rule of the section or else of the settings.
Private Sub PrepareNoteLabels(body As XElement)
    Dim settings As XDocument = Nothing
    Dim settingsPath = Pkg.RelatedPart(MainPart, Ox.RelSettings)
    If settingsPath <> "" Then settings = Pkg.Xml(settingsPath)

    ' the section properties in document order; the body's own comes last
    Dim sections As New List(Of XElement)
    ' Descendants also finds sectPr in nested paragraphs, in document order.
    For Each p In body.Descendants(Ox.W + "p")
        Dim sect = p.Element(Ox.W + "pPr")?.Element(Ox.W + "sectPr")
        If sect IsNot Nothing Then sections.Add(sect)
    Next
    ' Convert sets FinalSectPr before calling this, so the body's closing section properties come
    ' last.
    If Side.FinalSectPr IsNot Nothing Then sections.Add(Side.FinalSectPr)

    Dim section = 0, fn = 0, en = 0
    Dim fnSection = -1, enSection = -1
    For Each p In body.Descendants(Ox.W + "p")
        ' A reference counts only for its nearest paragraph, so a reference in a nested paragraph
        ' is numbered once, when that paragraph is visited.
        For Each ref In p.Descendants().Where(Function(x) (x.Name = Ox.W + "footnoteReference" OrElse x.Name = Ox.W + "endnoteReference") AndAlso x.Ancestors(Ox.W + "p").FirstOrDefault() Is p)
            Dim isFoot = ref.Name = Ox.W + "footnoteReference", id = Ox.ToInt(Ox.WAttr(ref, "id"), 0)
            ' The section index is capped at the last section. With no sections at all, only the
            ' settings and defaults apply.
            Dim sect = If(sections.Count = 0, Nothing, sections(Math.Min(section, sections.Count - 1)))
            Dim secPr = sect?.Element(Ox.W + If(isFoot, "footnotePr", "endnotePr"))
            Dim setPr = settings?.Root.Element(Ox.W + If(isFoot, "footnotePr", "endnotePr"))
            ' The section's value wins over the settings, then the default: decimal for footnotes,
            ' lowerRoman for endnotes.
            Dim nfm = FirstVal(secPr, setPr, "numFmt", If(isFoot, "decimal", "lowerRoman"))
            Dim start = Ox.ToInt(FirstVal(secPr, setPr, "numStart", "1"), 1)
            Dim restart = FirstVal(secPr, setPr, "numRestart", "continuous")
            If isFoot Then
                ' The counter resets at the first reference, and with eachSect when the section
                ' changes. Example: numStart 1 and eachSect give 1, 2 in section 0, then 1 again
                ' in section 1.
                If fnSection < 0 OrElse (restart = "eachSect" AndAlso fnSection <> section) Then fn = start - 1
                fnSection = section
                fn += 1
                ' A note cited twice keeps the label of its first citation, although the counter
                ' still advances.
                If Not FootnoteLabels.ContainsKey(id) Then FootnoteLabels(id) = NumberingBook.FormatNumber_(fn, nfm)
            Else
                If enSection < 0 OrElse (restart = "eachSect" AndAlso enSection <> section) Then en = start - 1
                enSection = section
                en += 1
                If Not EndnoteLabels.ContainsKey(id) Then EndnoteLabels(id) = NumberingBook.FormatNumber_(en, nfm)
            End If
        Next
        ' a paragraph with section properties ends its section
        If p.Element(Ox.W + "pPr")?.Element(Ox.W + "sectPr") IsNot Nothing Then section += 1
    Next
End Sub

''' <summary>
''' Reads a from the section first, then b from the settings. An empty value counts as missing, and
''' the fallback is used last.
''' </summary>
Private Shared Function FirstVal(a As XElement, b As XElement, name As String, fallback As String) As String
    Dim v = Ox.Val(a?.Element(Ox.W + name))
    If v <> "" Then Return v
    v = Ox.Val(b?.Element(Ox.W + name))
    Return If(v <> "", v, fallback)
End Function

' A note reference in a run
Private Function NoteRefHtml(r As XElement, c As XElement, isFoot As Boolean) As String
    Dim id = Ox.ToInt(Ox.WAttr(c, "id"), 0)
    Dim u = Side.Add("x", UnitKind.Inline, Nothing)
    u.Nodes = New List(Of XNode) From {SingleChildRun(r, c)}
    u.Id = id.ToString()
    Dim label As String = Nothing
    ' A reference with no prepared label is shown as "*".
    If Not (If(isFoot, FootnoteLabels, EndnoteLabels)).TryGetValue(id, label) Then label = "*"
    ' References inside a note or comment are neither recorded nor queued, so they never cause a
    ' second copy of a note.
    If Not InNote Then
        If isFoot Then
            Side.FootnotesReferenced.Add(id)
            ' PendingFootnotes may hold an id twice. FlushFootnotes removes the duplicates.
            ' EndnoteOrder keeps each id once, in order of first citation.
            PendingFootnotes.Add(id)
        Else
            Side.EndnotesReferenced.Add(id)
            If Not EndnoteOrder.Contains(id) Then EndnoteOrder.Add(id)
        End If
    End If
    Dim refClass = If(isFoot, "footnote-ref", "endnote-ref"), idAttr = If(isFoot, "data-footnote-id", "data-endnote-id")
    Return "<sup class=""" & refClass & """ data-w=""" & u.Key & """ " & idAttr & "=""" & id & """ contenteditable=""false"">" & Ox.Esc(label) & "</sup>"
End Function

Private Function CommentRefHtml(r As XElement, c As XElement) As String
    Dim id = Ox.ToInt(Ox.WAttr(c, "id"), -1)
    ' The marker unit holds a run with only the reference inside, and HadMarkers records the
    ' comment id.
    Dim u = Side.Add("m", UnitKind.Marker, SingleChildRun(r, c))
    Side.HadMarkers.Add(id)
    Return "<data class=""w-x comment-ref"" data-w=""" & u.Key & """ data-comment-id=""" & id & """></data>"
End Function

' Writes the footnotes cited since the last flush, each once.
Private Sub FlushFootnotes(sb As StringBuilder)
    If PendingFootnotes.Count = 0 Then Return
    sb.Append("<section class=""footnotes"">").Append(vbLf)
    ' Distinct keeps the order of first citation. An id with no loaded note is passed over, but
    ' the section is still written.
    For Each id In PendingFootnotes.Distinct().ToList()
        Dim el As XElement = Nothing
        If FootnoteEls.TryGetValue(id, el) Then WriteNote(el, id, FootnoteLabels, "footnote", sb)
    Next
    sb.Append("</section>").Append(vbLf)
    ' Clearing the queue means the next flush writes only footnotes cited after this point.
    PendingFootnotes.Clear()
End Sub

Private Sub WriteEndnotes(sb As StringBuilder)
    If EndnoteOrder.Count = 0 Then Return
    sb.Append("<section class=""endnotes"">").Append(vbLf)
    ' Endnotes are written once at the end of the body, in order of first citation.
    For Each id In EndnoteOrder
        Dim el As XElement = Nothing
        If EndnoteEls.TryGetValue(id, el) Then WriteNote(el, id, EndnoteLabels, "endnote", sb)
    Next
    sb.Append("</section>").Append(vbLf)
End Sub

Private Sub WriteNote(el As XElement, id As Integer, labels As Dictionary(Of Integer, String), kind As String, sb As StringBuilder)
    Dim u = Side.Add("f", UnitKind.Note, el)
    u.Id = id.ToString()
    Dim label As String = Nothing
    If Not labels.TryGetValue(id, label) Then label = "*"
    sb.Append("<aside class=""").Append(kind).Append(""" data-w=""").Append(u.Key).Append("""")
    sb.Append(" data-").Append(kind).Append("-id=""").Append(id).Append("""")
    sb.Append(" data-label=""").Append(Ox.EscAttr(label)).Append(""">").Append(vbLf)
    ' The previous InNote is restored afterwards, not simply cleared, so nested writing keeps the
    ' outer state.
    Dim prevInNote = InNote
    InNote = True
    Blocks(el.Elements().ToList(), sb, u.Strays, False)
    InNote = prevInNote
    sb.Append("</aside>").Append(vbLf)
End Sub

' Comments: written after the paragraph that starts or references them, thread by thread.
Friend Sub WriteCommentsAfter(p As XElement, sb As StringBuilder)
    ' Inside a note or comment no comments are written. WriteComment raises InNote, so a comment's
    ' own paragraphs never start another thread.
    If InNote OrElse Comments.Count = 0 Then Return
    Dim ids As New List(Of Integer)
    ' Ids come from range starts and then from references. Repeats do no harm, because Emitted is
    ' checked before writing.
    For Each c In p.Descendants(Ox.W + "commentRangeStart") : ids.Add(Ox.ToInt(Ox.WAttr(c, "id"), -1)) : Next
    For Each c In p.Descendants(Ox.W + "commentReference") : ids.Add(Ox.ToInt(Ox.WAttr(c, "id"), -1)) : Next
    For Each id In ids
        Dim info As CommentInfo = Nothing
        ' The thread is always written from its root, so a reply's paragraph brings out the whole
        ' conversation.
        If Comments.TryGetValue(id, info) AndAlso Not info.Emitted Then WriteThread(RootOf(info), sb)
    Next
End Sub

Private Function RootOf(info As CommentInfo) As CommentInfo
    ' At most 50 parent steps are taken, so a cycle of parent links still ends. Example: a chain
    ' C→B→A returns A.
    For i = 0 To 49
        If info.ParentParaId = "" Then Exit For
        Dim parentInfo = Comments.Values.FirstOrDefault(Function(c) c.ParaId = info.ParentParaId)
        If parentInfo Is Nothing Then Exit For
        info = parentInfo
    Next
    Return info
End Function

Private Sub WriteThread(root As CommentInfo, sb As StringBuilder)
    If root.Emitted Then Return
    WriteComment(root, sb, Nothing)
    ' All replies in the root's thread are written here, ordered by id.
    For Each reply In Comments.Values.Where(Function(c) c IsNot root AndAlso c.ParentParaId <> "" AndAlso RootOf(c) Is root).OrderBy(Function(c) c.Id).ToList()
        If reply.Emitted Then Continue For
        ' A reply's parent is the comment whose ParaId matches its ParentParaId, or the root when
        ' none matches.
        WriteComment(reply, sb, If(Comments.Values.FirstOrDefault(Function(c) c.ParaId = reply.ParentParaId), root))
    Next
End Sub

Private Sub WriteComment(info As CommentInfo, sb As StringBuilder, parent As CommentInfo)
    ' Emitted is set before any content is written, so no later path writes this comment again.
    info.Emitted = True
    Dim u = Side.Add("c", UnitKind.Comment, info.Element)
    u.Id = info.Id.ToString()
    sb.Append("<aside class=""comment").Append(If(parent IsNot Nothing, " reply", "")).Append(""" data-w=""").Append(u.Key).Append("""")
    sb.Append(" data-comment-id=""").Append(info.Id).Append("""")
    sb.Append(" data-author=""").Append(Ox.EscAttr(info.Author)).Append("""")
    sb.Append(" data-initials=""").Append(Ox.EscAttr(info.Initials)).Append("""")
    sb.Append(" data-date=""").Append(Ox.EscAttr(info.Date_)).Append("""")
    If parent IsNot Nothing Then sb.Append(" data-parent-id=""").Append(parent.Id).Append("""")
    If info.Done Then sb.Append(" data-done=""1""")
    sb.Append(">").Append(vbLf)
    Dim prevInNote = InNote
    InNote = True
    ' The comment's paragraphs go through Blocks with the comment's Strays as their tail.
    Blocks(info.Element.Elements().ToList(), sb, u.Strays, False)
    InNote = prevInNote
    sb.Append("</aside>").Append(vbLf)
End Sub

Private Sub WriteUnplacedComments(sb As StringBuilder)
    ' Comments not yet written because no body paragraph placed them are written here by id, each
    ' whole thread once.
    For Each info In Comments.Values.OrderBy(Function(c) c.Id).ToList()
        If Not info.Emitted Then WriteThread(RootOf(info), sb)
    Next
End Sub

End Class
End Namespace
