Option Strict On
Option Explicit On

Imports System.IO
Imports System.Text
Imports System.Xml.Linq

Namespace WordHtml

''' <summary>The live Word-&gt;HTML conversion.</summary>
Partial Friend NotInheritable Class HtmlWriter
    ' ===== 1. State =====
    Private ReadOnly Pkg As DocxPackage
    Private ReadOnly Side As WordSide
    Private ReadOnly Styles As StyleBook
    Private ReadOnly Numbering As NumberingBook
    Private ReadOnly ThemeBook As Theme
    Private ReadOnly Opts As WordOpenOptions
    Private ReadOnly Rels As Dictionary(Of String, Rel)
    Private ReadOnly MainPart As String

    ' ----- comments, footnotes, endnotes -----
    ' Gathered when the writer is created, used when the body is written.
    Private ReadOnly Comments As New Dictionary(Of Integer, CommentInfo)
    Private ReadOnly FootnoteEls As New Dictionary(Of Integer, XElement)
    Private ReadOnly EndnoteEls As New Dictionary(Of Integer, XElement)
    Private ReadOnly FootnoteLabels As New Dictionary(Of Integer, String)
    Private ReadOnly EndnoteLabels As New Dictionary(Of Integer, String)
    Private ReadOnly PendingFootnotes As New List(Of Integer)
    Private ReadOnly EndnoteOrder As New List(Of Integer)

    ' ----- run keys -----
    ' Each distinct look is its own unit, whose inline style travels with it.
    Private ReadOnly RunKeys As New Dictionary(Of String, String)(StringComparer.Ordinal)

    ' The binary parts already written next to this save.
    Private ReadOnly MediaWritten As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ' ----- wrapper/run state -----
    ' Set while the content of a note or a comment is written.
    Private InNote As Boolean

    ' elements that belong inside a wrapper and have no place of their own in the editor: they
    ' reappear as they were when the wrapper is reconstructed.
    Private Shared ReadOnly Strays As New HashSet(Of String) From {
        "bookmarkStart", "bookmarkEnd", "commentRangeStart", "commentRangeEnd", "permStart", "permEnd",
        "proofErr", "moveFromRangeStart", "moveFromRangeEnd", "moveToRangeStart", "moveToRangeEnd"}

    Public Sub New(pkg As DocxPackage, side As WordSide, opts As WordOpenOptions)
        Me.Pkg = pkg
        Me.Side = side
        ' A null options object is replaced by defaults, so Opts is never Nothing where
        ' ImageSource reads MediaFolder.
        Me.Opts = If(opts, New WordOpenOptions())
        MainPart = side.MainPart
        Rels = side.RelsAtOpen
        Dim stylesPath = pkg.RelatedPart(MainPart, Ox.RelStyles)
        Dim numberingPath = pkg.RelatedPart(MainPart, Ox.RelNumbering)
        Dim themePath = pkg.RelatedPart(MainPart, Ox.RelTheme)
        ' RelatedPart gives "" when the main part has no such relationship. The book is then built
        ' from Nothing rather than from a part at an empty path.
        Styles = New StyleBook(If(stylesPath <> "", pkg.Xml(stylesPath), Nothing))
        Numbering = New NumberingBook(If(numberingPath <> "", pkg.Xml(numberingPath), Nothing))
        ThemeBook = New Theme(If(themePath <> "", pkg.Xml(themePath), Nothing))
        ' Notes and comments are loaded here so that PrepareNoteLabels and the write pass can look
        ' them up by id.
        LoadNotes(pkg)
        LoadComments(pkg)
    End Sub

    ''' <summary>The document's paragraph styles, as the style book lists them.</summary>
    Public ReadOnly Property ParagraphStyles As List(Of WordStyleInfo)
        Get
            Return Styles.ParagraphStyles()
        End Get
    End Property

    ''' <summary>Translates the document.</summary>
    ''' <remarks>
    ''' The body is walked in two passes. The prepare pass numbers the notes (that numbering must run
    ''' across the document); the write pass writes the blocks, then the notes and the comments.
    ''' </remarks>
    Public Function Convert() As String
        ' The body element is assumed to exist; everything below reads from it.
        Dim main = Side.Document.Root.Element(Ox.W + "body")
        Dim sb As New StringBuilder()
        ' This must be set before PrepareNoteLabels, which counts it as the last section, and
        ' before Page reads the page size and margins from it.
        Side.FinalSectPr = main.Element(Ox.W + "sectPr")

        ' ----- prepare -----
        PrepareNoteLabels(main)

        ' ----- write -----
        Dim kids = main.Elements().Where(Function(e) e IsNot Side.FinalSectPr).ToList()
        ' Stray elements after the last top-level block are kept in BodyTail.
        Blocks(kids, sb, Side.BodyTail, True)
        ' Footnotes cited after the last level-1 heading are flushed here, before the endnotes.
        ' Comments whose markers never reached WriteCommentsAfter come last.
        FlushFootnotes(sb)
        WriteEndnotes(sb)
        WriteUnplacedComments(sb)

        Return Page(sb.ToString())
    End Function

    ' ===== page =====

    ' Page: the title from the document's own properties, the styles taken from the package, and
    ' the document's own language. The page geometry travels to the style sheet in twips.
    Private Function Page(bodyHtml As String) As String
        Dim fsp = Side.FinalSectPr
        Dim pgSz = fsp?.Element(Ox.W + "pgSz")
        Dim pgMar = fsp?.Element(Ox.W + "pgMar")

        ' With no pgSz the width is 0. With no pgMar, or an unreadable attribute, each margin is
        ' 1440 twips (one inch).
        Dim pageW = If(pgSz Is Nothing, 0, Ox.ToInt(Ox.WAttr(pgSz, "w"), 0))
        Dim marginL = If(pgMar Is Nothing, 1440, Ox.ToInt(Ox.WAttr(pgMar, "left"), 1440))
        Dim marginR = If(pgMar Is Nothing, 1440, Ox.ToInt(Ox.WAttr(pgMar, "right"), 1440))

        ' the title from the document's own properties, the file's name itself as a last resort
        Dim title = ""
        Dim core = Pkg.Xml("docProps/core.xml")
        If core IsNot Nothing Then
            ' This matches on local name only, so the title element's namespace is not checked.
            Dim t = core.Root.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "title")
            If t IsNot Nothing Then title = t.Value
        End If
        ' The file name is used when core.xml is missing or its title is empty.
        If title = "" Then title = IO.Path.GetFileNameWithoutExtension(Pkg.Path)

        ' the language from the document's own style default (rPrDefault/lang)
        Dim lang = ""
        Dim stylesDoc As XDocument = Nothing
        Dim stylesPath = Pkg.RelatedPart(MainPart, Ox.RelStyles)
        If stylesPath <> "" Then stylesDoc = Pkg.Xml(stylesPath)
        If stylesDoc IsNot Nothing Then
            Dim l = stylesDoc.Root.Element(Ox.W + "docDefaults")?.Element(Ox.W + "rPrDefault")?.Element(Ox.W + "rPr")?.Element(Ox.W + "lang")
            If l IsNot Nothing Then lang = Ox.WAttr(l, "val")
        End If

        Dim sb As New StringBuilder()
        sb.Append("<!DOCTYPE html>").Append(vbLf)
        sb.Append("<html").Append(If(lang <> "", " lang=""" & Ox.EscAttr(lang) & """", "")).Append(">").Append(vbLf)
        sb.Append("<head>").Append(vbLf)
        sb.Append("<meta charset=""utf-8"">").Append(vbLf)
        sb.Append("<title>").Append(Ox.Esc(title)).Append("</title>").Append(vbLf)
        sb.Append("<style>").Append(vbLf)
        sb.Append(Styles.Css(ThemeBook, pageW, marginL, marginR))
        sb.Append(StructureCss.Text)
        sb.Append("</style>").Append(vbLf)
        sb.Append("</head>").Append(vbLf)
        sb.Append("<body>").Append(vbLf)
        sb.Append(bodyHtml)
        sb.Append("</body>").Append(vbLf)
        sb.Append("</html>").Append(vbLf)
        Return sb.ToString()
    End Function

    ' ===== Blocks =====

    ' Takes the stray elements that wait before a block's start; the block that follows keeps them.
    Private Function TakeLead(lead As List(Of XNode)) As List(Of XNode)
        ' The list is copied before it is cleared, because the caller keeps the result while lead
        ' is reused for the next block.
        Dim result As New List(Of XNode)(lead)
        lead.Clear()
        Return result
    End Function

    ' Writes a run of elements at which a block may start. Lists become nested ol/ul; any other
    ' paragraph becomes a heading or a plain paragraph; tables and content controls get their own
    ' writers.
    Private Sub Blocks(kids As List(Of XElement), sb As StringBuilder, tail As List(Of XNode), topLevel As Boolean)
        ' Each call has its own ListState, so a list never continues across containers such as
        ' cells, notes or content controls.
        Dim lists As New ListState(Me, sb)
        Dim lead As New List(Of XNode)
        Dim i = 0
        While i < kids.Count
            Dim el = kids(i)
            If el.Name = Ox.W + "p" Then
                ' The field span is checked before classification, so a paragraph inside a
                ' multi-paragraph field is never written as a heading or list item.
                Dim span = FieldSpan(kids, i)
                If span > 0 Then
                    ' a field that crosses paragraph boundaries is one opaque block
                    lists.CloseAll()
                    OpaqueFieldBlock(kids.GetRange(i, span), sb, lead)
                    i += span
                    Continue While
                End If

                Dim info = ClassifyParagraph(el)
                If info.IsList Then
                    ' A list item does not close the open lists. Its comments wait in the
                    ' ListState until CloseAll, so no aside lands inside an ol or ul.
                    lists.Item(el, info, lead)
                Else
                    lists.CloseAll()
                    ' the footnotes cited so far are written before each top-level first heading
                    If topLevel AndAlso info.Level = 1 Then FlushFootnotes(sb)
                    Dim tag As String = If(info.Level > 0, "h" & info.Level, "p")
                    TextBlock(el, info, tag, sb, lead, False)
                    ' TextBlock leaves the element open. List items are closed by ListState
                    ' instead of here.
                    sb.Append("</").Append(tag).Append(">").Append(vbLf)
                    ' comments follow right after the paragraph that holds them
                    WriteCommentsAfter(el, sb)
                End If
            ElseIf el.Name = Ox.W + "tbl" Then
                lists.CloseAll()
                Table(el, sb, lead)
            ElseIf el.Name = Ox.W + "sdt" Then
                lists.CloseAll()
                BlockSdt(el, sb, lead)
            ElseIf el.Name.Namespace = Ox.W AndAlso Strays.Contains(el.Name.LocalName) Then
                ' A stray waits in lead and goes into the next block's Before list. Strays after
                ' the last block go to tail.
                lead.Add(el)
            Else
                ' everything not recognized comes back unchanged as an opaque block
                lists.CloseAll()
                OpaqueFieldBlock(New List(Of XElement) From {el}, sb, lead)
            End If
            i += 1
        End While
        lists.CloseAll()
        ' what still waits at the end belongs to the container's tail
        If tail IsNot Nothing Then tail.AddRange(TakeLead(lead))
    End Sub

    Private Function ClassifyParagraph(p As XElement) As ParaInfo
        Dim info As New ParaInfo
        Dim pPr = p.Element(Ox.W + "pPr")
        info.StyleId = Ox.Val(pPr?.Element(Ox.W + "pStyle"))

        ' A paragraph without a style of its own has the default style in its place.
        Dim eff As String = If(info.StyleId = "", Styles.DefaultParagraphId(), info.StyleId)
        ' A level above 0 marks a heading.
        info.Level = Styles.LevelOf(eff)
        ' a heading is never a list item
        If info.Level > 0 Then Return info

        ' the paragraph's own numbering comes first and the style's only if the paragraph is silent,
        ' in each of the two properties separately
        Dim numPr = pPr?.Element(Ox.W + "numPr")
        ' numId and ilvl each fall back to the style on their own. For example, numPr with only
        ' ilvl 2 and style numbering (5, 0) gives numId 5, ilvl 2.
        Dim numId As Integer = 0, ilvl As Integer = 0
        Dim fromStyle = Styles.StyleNumbering(eff)
        If numPr IsNot Nothing Then
            numId = If(numPr.Element(Ox.W + "numId") IsNot Nothing, Ox.ToInt(Ox.Val(numPr.Element(Ox.W + "numId")), 0), fromStyle.Item1)
            ilvl = If(numPr.Element(Ox.W + "ilvl") IsNot Nothing, Ox.ToInt(Ox.Val(numPr.Element(Ox.W + "ilvl")), 0), fromStyle.Item2)
        Else
            numId = fromStyle.Item1 : ilvl = fromStyle.Item2
        End If
        ' numId 0, or an id the numbering book does not know, makes the paragraph an ordinary one.
        If numId > 0 AndAlso Numbering.Knows(numId) Then
            info.IsList = True
            info.NumId = numId
            ' ilvl is clamped to 0..8. For example, 12 becomes 8 and -1 becomes 0.
            info.Ilvl = Math.Max(0, Math.Min(8, ilvl))
            info.ListTag = If(Numbering.LevelOf(numId, info.Ilvl).IsBullet, "ul", "ol")
        End If
        Return info
    End Function

    ' ===== Lists =====

    Private NotInheritable Class ListFrame
        Public Ilvl As Integer
        Public NumId As Integer
        Public Tag As String
    End Class

    ' The open ol/ul levels of a run of list paragraphs.
    Friend NotInheritable Class ListState
        Private ReadOnly Owner As HtmlWriter
        Private ReadOnly Sb As StringBuilder
        ''' <summary>
        ''' The top frame is the deepest open level.
        ''' </summary>
        Private ReadOnly Frames As New Stack(Of ListFrame)
        ' the list paragraphs whose comments are written once the list closes
        Private ReadOnly Waiting As New List(Of XElement)

        Public Sub New(owner As HtmlWriter, sb As StringBuilder)
            Me.Owner = owner
            Me.Sb = sb
        End Sub

        Private Sub CloseTop()
            Dim top = Frames.Pop()
            ' Closing a frame also closes that list's open li. A newline follows only when the
            ' outermost list closes.
            Sb.Append("</li>").Append(vbLf).Append("</").Append(top.Tag).Append(">")
            If Frames.Count = 0 Then Sb.Append(vbLf)
        End Sub

        Public Sub CloseAll()
            While Frames.Count > 0
                CloseTop()
            End While
            If Waiting.Count > 0 Then
                Dim paras = Waiting.ToList()
                Waiting.Clear()
                For Each p In paras
                    Owner.WriteCommentsAfter(p, Sb)
                Next
            End If
        End Sub

        Public Sub Item(p As XElement, info As ParaInfo, lead As List(Of XNode))
            ' Deeper levels close first. With levels 0, 1 and 2 open, an item at ilvl 0 closes 2
            ' and then 1.
            While Frames.Count > 0 AndAlso Frames.Peek().Ilvl > info.Ilvl
                CloseTop()
            End While
            ' Visit runs for every item so the counters stay in step. Its result is used only as
            ' the start value when a list is opened.
            Dim count = Owner.Numbering.Visit(info.NumId, info.Ilvl)
            If Frames.Count > 0 AndAlso Frames.Peek().Ilvl = info.Ilvl Then
                Dim top = Frames.Peek()
                ' The same level with a different numId or tag closes that list and opens a new
                ' one at the same level.
                If top.NumId = info.NumId AndAlso top.Tag = info.ListTag Then
                    Sb.Append("</li>").Append(vbLf)
                Else
                    CloseTop()
                    Open(info, count)
                End If
            Else
                ' A deeper item opens a nested list inside the parent's li, which is still open.
                Open(info, count)
            End If
            ' Depth is the number of lists enclosing the item, counted after any list was opened.
            Owner.TextBlock(p, info, "li", Sb, lead, True).Depth = Frames.Count
            Waiting.Add(p)
        End Sub

        Private Sub Open(info As ParaInfo, count As Integer)
            Frames.Push(New ListFrame With {.Ilvl = info.Ilvl, .NumId = info.NumId, .Tag = info.ListTag})
            Sb.Append("<").Append(info.ListTag).Append(" data-num=""").Append(info.NumId).Append("""")
            If info.ListTag = "ol" Then
                Dim listType = Owner.Numbering.TypeAttr(info.NumId, info.Ilvl)
                If listType <> "1" Then Sb.Append(" type=""").Append(listType).Append("""")
                If count <> 1 Then Sb.Append(" start=""").Append(count).Append("""")
            Else
                Sb.Append(" style=""list-style-type:").Append(Ox.EscAttr(Owner.Numbering.BulletStyle(info.NumId, info.Ilvl))).Append("""")
            End If
            Sb.Append(">").Append(vbLf)
        End Sub
    End Class
End Class
End Namespace
