Imports System.IO
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports FenreVel
Imports FenreVel.WordHtml
Imports Xunit
Imports A = DocumentFormat.OpenXml.Drawing
Imports DW = DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports PIC = DocumentFormat.OpenXml.Drawing.Pictures
Imports X = DocumentFormat.OpenXml.Spreadsheet

''' <summary>
''' The Word side of FenreVel: a .docx read as HTML and written back, and its tags.
''' </summary>
Public Class WordTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own folder under the temp directory, made unique by a GUID in its "N"
    ''' form, so files from one test never meet those of another; xUnit builds a new instance for
    ''' every test, so this runs once per test.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "wordtests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        ' The folder must exist before MakeDocx or any Save writes into it; the field initializer
        ' has already set the path by the time this runs.
        Directory.CreateDirectory(Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Any failure to delete, such as a file still held open, is swallowed so that cleanup
        ' never fails a test that passed.
        Try : Directory.Delete(Folder, True) : Catch : End Try
    End Sub

    ' A 1x1 PNG.
    Private Shared ReadOnly Dot As Byte() = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mP8z8DwHwAFBQIAX8jx0gAAAABJRU5ErkJggg==")

    ''' <summary>A .docx with a heading, a numbered list, a table, a footnote and a picture.</summary>
    Private Function MakeDocx(name As String) As String
        ' Tests give different names (a, n, s, r, v, t, old) so that one test can keep several
        ' files side by side in the same folder.
        Dim file = Path.Combine(Folder, name)
        ' The package is written and closed when this Using ends, before the path is returned, so
        ' every later Open sees a complete file.
        Using doc = WordprocessingDocument.Create(file, WordprocessingDocumentType.Document)
            Dim main = doc.AddMainDocumentPart()
            Dim styles = main.AddNewPart(Of StyleDefinitionsPart)()
            ' A default Normal style and "heading 1" based on it; the heading paragraph refers to
            ' the style id Heading1, which the first test expects to come out as an h1.
            styles.Styles = New Styles(
                New Style(New StyleName With {.Val = "Normal"}) With {.Type = StyleValues.Paragraph, .StyleId = "Normal", .Default = True},
                New Style(New StyleName With {.Val = "heading 1"}, New BasedOn With {.Val = "Normal"}) With {.Type = StyleValues.Paragraph, .StyleId = "Heading1"})
            Dim numbering = main.AddNewPart(Of NumberingDefinitionsPart)()
            ' One abstract definition (id 1, level 0, decimal, "%1.", starting at 1) and instance
            ' 1 pointing at it; the list items refer to instance 1 at level 0, which the HTML
            ' shows as data-num="1".
            numbering.Numbering = New Numbering(
                New AbstractNum(New Level(New StartNumberingValue With {.Val = 1}, New NumberingFormat With {.Val = NumberFormatValues.Decimal}, New LevelText With {.Val = "%1."}) With {.LevelIndex = 0}) With {.AbstractNumberId = 1},
                New NumberingInstance(New AbstractNumId With {.Val = 1}) With {.NumberID = 1})
            Dim notes = main.AddNewPart(Of FootnotesPart)()
            ' Ids -1 and 0 are the separator and continuation notes, so only id 1 is a real note,
            ' the one the body refers to. Its text keeps a leading space, so TextOf reads it as "
            ' The note.".
            notes.Footnotes = New Footnotes(
                New Footnote(New Paragraph(New Run(New SeparatorMark()))) With {.Type = FootnoteEndnoteValues.Separator, .Id = -1},
                New Footnote(New Paragraph(New Run(New ContinuationSeparatorMark()))) With {.Type = FootnoteEndnoteValues.ContinuationSeparator, .Id = 0},
                New Footnote(New Paragraph(New Run(New FootnoteReferenceMark()), New Run(New Text(" The note.") With {.Space = SpaceProcessingModeValues.Preserve}))) With {.Id = 1})
            ' The PNG bytes go into an image part; its relationship id is passed to PictureOf so
            ' that the drawing's blip points at this part.
            Dim picture = main.AddImagePart(ImagePartType.Png)
            Using s As New MemoryStream(Dot) : picture.FeedData(s) : End Using
            ' Builds a list paragraph: numbering level 0 of instance 1 plus one run of text.
            Dim item As Func(Of String, Paragraph) = Function(t) New Paragraph(New ParagraphProperties(New NumberingProperties(New NumberingLevelReference With {.Val = 0}, New NumberingId With {.Val = 1})), New Run(New Text(t)))
            ' Body order: heading, text with the footnote reference between two runs, two list
            ' items, a 2x2 table, the picture and a closing paragraph. The later tests edit this
            ' closing paragraph by its text and by the data-w the HTML gives it.
            main.Document = New Document(New Body(
                New Paragraph(New ParagraphProperties(New ParagraphStyleId With {.Val = "Heading1"}), New Run(New Text("The Heading"))),
                New Paragraph(New Run(New Text("Body text")), New Run(New FootnoteReference With {.Id = 1}), New Run(New Text(" goes on.") With {.Space = SpaceProcessingModeValues.Preserve})),
                item("First point"), item("Second point"),
                New Table(New TableGrid(New GridColumn With {.Width = "2000"}, New GridColumn With {.Width = "2000"}),
                    New TableRow(New TableCell(New Paragraph(New Run(New Text("A1")))), New TableCell(New Paragraph(New Run(New Text("B1"))))),
                    New TableRow(New TableCell(New Paragraph(New Run(New Text("A2")))), New TableCell(New Paragraph(New Run(New Text("B2")))))),
                New Paragraph(New Run(New Drawing(PictureOf(main.GetIdOfPart(picture))))),
                New Paragraph(New Run(New Text("The end.")))))
        End Using
        ' The file is complete here because the Using above has already closed the package.
        Return file
    End Function

    ''' <summary>
    ''' Builds an inline drawing 9525 by 9525 EMUs, which is one pixel at 96 DPI (914400 EMUs per
    ''' inch divided by 96). It matches the one-pixel PNG.
    ''' </summary>
    Private Shared Function PictureOf(rid As String) As DW.Inline
        ' The GraphicData URI names the picture namespace, which tells a reader that the graphic
        ' holds a pic:pic element; the Transform2D extents repeat the size given in the inline
        ' Extent.
        Return New DW.Inline(
            New DW.Extent With {.Cx = 9525, .Cy = 9525},
            New DW.DocProperties With {.Id = 1UI, .Name = "Dot"},
            New A.Graphic(New A.GraphicData(
                New PIC.Picture(
                    New PIC.NonVisualPictureProperties(New PIC.NonVisualDrawingProperties With {.Id = 0UI, .Name = "dot.png"}, New PIC.NonVisualPictureDrawingProperties()),
                    New PIC.BlipFill(New A.Blip With {.Embed = rid}, New A.Stretch(New A.FillRectangle())),
                    New PIC.ShapeProperties(New A.Transform2D(New A.Offset With {.X = 0, .Y = 0}, New A.Extents With {.Cx = 9525, .Cy = 9525}), New A.PresetGeometry With {.Preset = A.ShapeTypeValues.Rectangle}))) With {.Uri = "http://schemas.openxmlformats.org/drawingml/2006/picture"}))
    End Function

    ''' <summary>The text of the body and of the footnotes, paragraph by paragraph.</summary>
    Private Shared Function TextOf(file As String) As String
        ' The file is opened read-only, so comparing texts never changes the file being checked.
        Using doc = WordprocessingDocument.Open(file, False)
            Dim main = doc.MainDocumentPart
            ' Descendants, not Elements, so that paragraphs inside table cells count too, in
            ' document order; the picture paragraph has no text and adds an empty entry.
            Dim paras = main.Document.Body.Descendants(Of Paragraph)().Select(Function(p) p.InnerText).ToList()
            ' The footnotes come after the body, including the two separator notes, whose
            ' paragraphs are empty. For MakeDocx the result ends "...|B2||The end.||| The note.",
            ' so "The end." is followed by "|".
            If main.FootnotesPart IsNot Nothing Then paras.AddRange(main.FootnotesPart.Footnotes.Descendants(Of Paragraph)().Select(Function(p) p.InnerText))
            ' Joining with "|" keeps paragraph boundaries, so text moved from one paragraph into
            ' another makes the comparison fail.
            Return String.Join("|", paras)
        End Using
    End Function

    ''' <summary>
    ''' The round trip: read as HTML, save with one edit, then save again with every paragraph
    ''' rebuilt.
    ''' </summary>
    <Fact>
    Public Sub DocxBecomesHtmlAndSavesBackWithTheSameText()
        Dim file = MakeDocx("a.docx")
        Dim media = Path.Combine(Folder, "media")
        ' Open writes the picture into this media folder, and the HTML refers to it by a src that
        ' starts with "media/".
        Dim doc = WordHtmlDocument.Open(file, New WordOpenOptions With {.MediaFolder = media})
        Assert.Contains("<h1 data-w=""p1"">The Heading</h1>", doc.Html)
        Assert.Contains("<ol data-num=""1"">", doc.Html)
        Assert.Contains("<td data-w=", doc.Html)
        Assert.Contains("<aside class=""footnote""", doc.Html)
        Assert.Contains("src=""media/", doc.Html)
        ' A document with content is expected not to be reported as blank.
        Assert.False(doc.IsBlank)

        ' One item edited; everything else is kept as it was, the picture included.
        Dim copy = Path.Combine(Folder, "b.docx")
        ' This writes to a new path, so the original stays as the baseline for TextOf. BaseFolder
        ' is the same media folder Open wrote into.
        Dim result = doc.Save(doc.Html.Replace("First point", "First changed point"), copy, New WordSaveOptions With {.BaseFolder = media})
        Assert.True(result.Succeeded, result.Message)
        ' The expected text comes from the original by the same replacement, so any other
        ' paragraph that changed, moved or was lost fails here.
        Assert.Equal(TextOf(file).Replace("First point", "First changed point"), TextOf(copy))
        Using saved = WordprocessingDocument.Open(copy, False)
            ' Exactly one image part and one drawing: the picture is neither lost nor duplicated
            ' by the save.
            Assert.Single(saved.MainDocumentPart.ImageParts)
            Assert.Single(saved.MainDocumentPart.Document.Body.Descendants(Of Drawing)())
        End Using

        ' Every paragraph written anew from the HTML still reads the same.
        Dim rebuilt = Path.Combine(Folder, "c.docx")
        ' With ForceRebuild every paragraph is written again from the unedited HTML. The text must
        ' still match the original exactly, footnotes included.
        Assert.True(doc.Save(doc.Html, rebuilt, New WordSaveOptions With {.BaseFolder = media, .ForceRebuild = True}).Succeeded)
        Assert.Equal(TextOf(file), TextOf(rebuilt))
    End Sub

    <Fact>
    Public Sub NotesAndCommentsMadeInTheEditorAreWritten()
        Dim file = MakeDocx("n.docx")
        Dim doc = WordHtmlDocument.Open(file)
        ' The marks the editor puts in for a new footnote and a new comment.
        Dim html = doc.Html.Replace("<p data-w=""p19"">The end.</p>",
            "<p data-w=""p19"">The <data class=""w-x comment-start"" data-comment-id=""new1""></data>end<data class=""w-x comment-end"" data-comment-id=""new1""></data>" &
            "<data class=""w-x comment-ref"" data-comment-id=""new1""></data>.<sup class=""footnote-ref"" data-footnote-id=""new2"" contenteditable=""false"">*</sup></p>" &
            "<aside class=""comment"" data-comment-id=""new1"" data-author=""Ann Lee"" data-initials=""AL"" data-date=""2024-01-02T03:04:05Z""><p>A remark.</p></aside>")
        ' This relies on the last aside being followed by a line feed and </section>, exactly as
        ' the HTML is written. If the pattern is not found, Replace changes nothing and the check
        ' at the second footnote fails.
        html = html.Replace("</aside>" & vbLf & "</section>", "</aside><aside class=""footnote"" data-footnote-id=""new2""><p>Second note.</p></aside></section>")
        ' No path other than the file itself, so the save writes over the document it was opened
        ' from.
        Assert.True(doc.Save(html, file).Succeeded)

        Using saved = WordprocessingDocument.Open(file, False)
            Dim main = saved.MainDocumentPart
            ' Single: the new remark is the only comment in the new comments part.
            Dim remark = main.WordprocessingCommentsPart.Comments.Elements(Of Comment)().Single()
            Assert.Equal("A remark.", remark.InnerText)
            Assert.Equal("Ann Lee", remark.Author.Value)
            ' Walks the siblings after the range start until the range end; exactly one element,
            ' with the text "end", must lie between them. The comment therefore covers that word
            ' alone, not the paragraph.
            Assert.Equal("end", main.Document.Body.Descendants(Of CommentRangeStart)().Single().ElementsAfter().TakeWhile(Function(e) Not TypeOf e Is CommentRangeEnd).Single().InnerText)
            ' Two references in document order: the original note's, then the new one, which sits
            ' in the last paragraph; refs(1) is therefore the new note's id.
            Dim refs = main.Document.Body.Descendants(Of FootnoteReference)().Select(Function(r) r.Id.Value).ToList()
            Assert.Equal(2, refs.Count)
            ' The expected text starts with a space, the same form as " The note." in the footnote
            ' MakeDocx built.
            Assert.Equal(" Second note.", main.FootnotesPart.Footnotes.Elements(Of Footnote)().Single(Function(f) f.Id.Value = refs(1)).InnerText)
        End Using
        Dim again = WordHtmlDocument.Open(file)
        ' Reopened, the HTML labels a footnote "2", the new note numbered after the original one.
        Assert.Contains("data-label=""2""", again.Html)
    End Sub

    ''' <summary>
    ''' A bare span with no data attributes splits the run text but must not lose it.
    ''' </summary>
    <Fact>
    Public Sub TextSplitByAPlainSpanIsSaved()
        Dim file = MakeDocx("s.docx")
        Dim doc = WordHtmlDocument.Open(file)
        ' The text ">The end.<" occurs only in the closing paragraph, so the span is added there
        ' alone.
        Dim result = doc.Save(doc.Html.Replace(">The end.<", ">The <span>very</span> end.<"), file)
        Assert.True(result.Succeeded, result.Message)
        ' The pipes on both sides prove the whole paragraph reads exactly this; the trailing pipe
        ' comes from the empty separator note that TextOf adds after the body.
        Assert.Contains("|The very end.|", TextOf(file))
    End Sub

    ''' <summary>
    ''' A chain of three comments, each one a reply to the one before, must all survive a save.
    ''' </summary>
    <Fact>
    Public Sub AReplyToAReplyIsKeptOnSave()
        Dim file = MakeDocx("r.docx")
        ' Opened writable so the comment parts can be added; they are saved when the Using ends,
        ' before WordHtmlDocument opens the file.
        Using doc = WordprocessingDocument.Open(file, True)
            Dim main = doc.MainDocumentPart
            ' Each comment's paragraph carries a paraId; the CommentsEx entries refer to these ids
            ' to say which comment answers which.
            Dim note = Function(id As String, para As String) New Comment(New Paragraph(New Run(New Text("Remark " & id))) With {.ParagraphId = para}) With {.Id = id, .Author = "Ann"}
            main.AddNewPart(Of WordprocessingCommentsPart)().Comments = New Comments(note("0", "00000001"), note("1", "00000002"), note("2", "00000003"))
            ' 00000002 answers 00000001 and 00000003 answers 00000002, so the last one is a reply
            ' to a reply.
            main.AddNewPart(Of WordprocessingCommentsExPart)().CommentsEx = New DocumentFormat.OpenXml.Office2013.Word.CommentsEx(
                New DocumentFormat.OpenXml.Office2013.Word.CommentEx With {.ParaId = "00000001"},
                New DocumentFormat.OpenXml.Office2013.Word.CommentEx With {.ParaId = "00000002", .ParaIdParent = "00000001"},
                New DocumentFormat.OpenXml.Office2013.Word.CommentEx With {.ParaId = "00000003", .ParaIdParent = "00000002"})
            ' The closing paragraph takes the references; Last works because the body holds only
            ' paragraphs and one table.
            Dim last = main.Document.Body.Elements(Of Paragraph)().Last()
            ' One reference run per comment id, so every comment is anchored in the body.
            For Each id In {"0", "1", "2"} : last.AppendChild(New Run(New CommentReference With {.Id = id})) : Next
        End Using
        Dim opened = WordHtmlDocument.Open(file)
        ' The edit touches only a table cell; it exists to make Save write, since the comments
        ' themselves are not edited.
        Assert.True(opened.Save(opened.Html.Replace("A1", "A-one"), file).Succeeded)
        Using saved = WordprocessingDocument.Open(file, False)
            ' All three comments remain, the reply to the reply included.
            Assert.Equal(3, saved.MainDocumentPart.WordprocessingCommentsPart.Comments.Elements(Of Comment)().Count())
        End Using
    End Sub

    ''' <summary>
    ''' Backups, tags carried through saves, restoring, and refusing to write over a file changed
    ''' since it was opened.
    ''' </summary>
    <Fact>
    Public Sub SavingOverTheDocumentKeepsItsVersions()
        Dim file = MakeDocx("v.docx")
        ' The original text, kept to compare against after the restore and after the refused save.
        Dim before = TextOf(file)
        Dim doc = WordHtmlDocument.Open(file)
        ' FolderOverride is shared state, and WordBackups.Folder is read on the next line, so it
        ' is set first and cleared in Finally even if an assertion throws.
        WordBackups.FolderOverride = Path.Combine(Folder, "versions")
        Try
            Dim edited = doc.Html.Replace("The end.", "The very end.")
            ' The first save over the file asks for a backup and sets the title tag in the same
            ' write.
            Dim first = doc.Save(edited, file, New WordSaveOptions With {.BackupFolder = WordBackups.Folder, .TagChanges = {New WordTag With {.Key = "title", .Value = "Kept"}}})
            Assert.True(first.Succeeded, first.Message)
            ' BackupPath names the copy made before writing; it must exist on disk.
            Assert.True(IO.File.Exists(first.BackupPath))
            ' QuickTitle reads the title straight from the saved file.
            Assert.Equal("Kept", WordTags.QuickTitle(file))

            ' The same page again has nothing to write; a later save still carries the tag.
            Assert.True(doc.Save(edited, file).Unchanged)
            ' This save passes no TagChanges, yet the title written earlier must still be in the
            ' file.
            Assert.True(doc.Save(edited.Replace("A1", "A-one"), file).Succeeded)
            Assert.Equal("Kept", WordTags.QuickTitle(file))

            ' Restoring the version puts the original back, and keeps the one it replaces.
            Dim versions = WordBackups.ListFor(file)
            ' After these saves exactly one version is listed for the file.
            Assert.Single(versions)
            ' Restoring the only version must put the text from before the first save back.
            Dim restored = WordBackups.Restore(file, versions(0))
            Assert.True(restored.Succeeded, restored.Message)
            Assert.Equal(before, TextOf(file))
            ' Restoring adds a version holding the file it replaced, so there are now two.
            Assert.Equal(2, WordBackups.ListFor(file).Count)

            ' The document changed behind this one's back is not written over.
            Dim stale = doc.Save(edited.Replace("B2", "B-two"), file)
            ' The restore changed the file after doc was opened, so this save must fail rather
            ' than overwrite it.
            Assert.False(stale.Succeeded)
            ' The refused save left the restored text in place.
            Assert.Equal(before, TextOf(file))
        Finally
            ' Emptied again so that later tests see the default backup folder.
            WordBackups.FolderOverride = ""
        End Try
    End Sub

    ''' <summary>
    ''' Built-in and custom tags of every kind, written, read back, left alone when unchanged,
    ''' emptied and removed.
    ''' </summary>
    <Fact>
    Public Sub TagsWrittenAreReadBack()
        Dim file = MakeDocx("t.docx")
        ' The last argument, with StampPolicy.WordLike, shows up as the "Last modified by" fact
        ' checked below.
        Dim result = WordTags.Write(file, {
            New WordTag With {.Key = "title", .Value = "Report"},
            New WordTag With {.Key = "company", .Value = "Acme"},
            WordTag.Custom("Client", TagKind.Text, "Ann"),
            WordTag.Custom("Copies", TagKind.Number, "3"),
            WordTag.Custom("Weight", TagKind.Number, "2.5"),
            WordTag.Custom("Signed", TagKind.YesNo, "yes"),
            WordTag.Custom("Due", TagKind.Date, "2024-05-06T07:08:09Z")}, StampPolicy.WordLike, "Bo")
        Assert.True(result.Succeeded, result.Message)

        Dim tags = WordTags.Read(file)
        ' The lambda captures the variable tags, not its value, so after tags is read again below
        ' it looks in the new list.
        Dim value = Function(key As String) tags.Tags.Single(Function(t) t.Key = key).Value
        Assert.Equal("Report", value("title"))
        Assert.Equal("Acme", value("company"))
        ' Custom tags are read back under the key prefix "custom:".
        Assert.Equal("Ann", value("custom:Client"))
        Assert.Equal("3", value("custom:Copies"))
        Assert.Equal("2.5", value("custom:Weight"))
        ' A YesNo tag written as "yes" is read back as "true".
        Assert.Equal("true", value("custom:Signed"))
        Assert.Equal("2024-05-06T07:08:09Z", value("custom:Due"))
        ' The Date kind survives the round trip, not only the text of the value.
        Assert.Equal(TagKind.Date, tags.Tags.Single(Function(t) t.Key = "custom:Due").Kind)
        Assert.Equal("Bo", tags.Facts.Single(Function(f) f.Caption = "Last modified by").Value)

        ' The same values again change nothing; an emptied tag and a removed one are gone.
        Assert.True(WordTags.Write(file, {New WordTag With {.Key = "title", .Value = "Report"}}).Unchanged)
        ' An empty value keeps the tag with no text, while Remove deletes a custom tag outright.
        Assert.True(WordTags.Write(file, {New WordTag With {.Key = "title", .Value = ""}, New WordTag With {.Key = "custom:Client", .Remove = True}}).Succeeded)
        tags = WordTags.Read(file)
        ' The title is still listed, now with an empty value; Single inside the lambda would throw
        ' if it were gone.
        Assert.Equal("", value("title"))
        Assert.DoesNotContain(tags.Tags, Function(t) t.Key = "custom:Client")
        ' A custom tag not named in the write keeps its value.
        Assert.Equal("3", value("custom:Copies"))
    End Sub

    ''' <summary>
    ''' A .doc read and saved through Word, then tagged and read back in its own format.
    ''' </summary>
    <Fact>
    Public Sub OldWordDocumentOpensAndSavesThroughWord()
        Dim doc = Path.Combine(Folder, "old.doc")
        ' The file keeps its .docx content under a .doc name; the test relies on Word to open it.
        IO.File.Move(MakeDocx("old.docx"), doc)
        ' The test asserts that Word is present, so it fails, rather than being skipped, on a
        ' machine without it.
        Assert.True(WordDoc.IsWordAvailable)
        Dim problem As String = Nothing
        Dim failure As LegacyFailure
        ' TryOpen returns Nothing on failure and fills problem and failure instead of throwing.
        Using older = LegacyWordDocument.TryOpen(doc, problem, failure)
            Assert.True(older IsNot Nothing, problem)
            ' No path is given, so the save goes over the same .doc, with a backup in the bak
            ' folder.
            Dim result = older.Save(older.Html.Replace("Second point", "Second changed point"), New WordSaveOptions With {.BackupFolder = Path.Combine(Folder, "bak")})
            Assert.True(result.Succeeded, result.Message)
            Assert.True(IO.File.Exists(result.BackupPath))
        End Using
        ' The text is read back through Word, which proves the saved file still opens there.
        Assert.Contains("Second changed point", WordDoc.TextWithWord(doc, problem))

        Assert.True(WordTags.Write(doc, {New WordTag With {.Key = "title", .Value = "Old one"}, WordTag.Custom("Copies", TagKind.Number, "4")}).Succeeded)
        Dim tags = WordTags.Read(doc)
        ' Tags on this file are reported with the format "doc".
        Assert.Equal("doc", tags.Format)
        Assert.Equal("Old one", tags.Tags.Single(Function(t) t.Key = "title").Value)
        Assert.Equal("4", tags.Tags.Single(Function(t) t.Key = "custom:Copies").Value)
    End Sub

    <Fact>
    Public Sub AFileThatIsNoWordDocumentIsRefused()
        Dim doc = Path.Combine(Folder, "plain.doc")
        IO.File.WriteAllText(doc, "just text")
        Dim problem As String = Nothing
        Dim failure As LegacyFailure
        ' Nothing is returned; the reason goes back through the ByRef arguments.
        Assert.Null(LegacyWordDocument.TryOpen(doc, problem, failure))
        ' Text that is not a Word file falls under the failure kind Other.
        Assert.Equal(LegacyFailure.Other, failure)
        ' The problem text names the file so the message can say which one was refused.
        Assert.Contains("plain.doc", problem)
        ' The docx opener throws instead of returning Nothing.
        Assert.ThrowsAny(Of Exception)(Function() WordHtmlDocument.Open(doc))
    End Sub
End Class

''' <summary>
''' The workbook back end: an .xlsx changed through Workbook_Basic reads back with its values
''' shown through their number formats.
''' </summary>
Public Class WorkbookTests
    Implements IDisposable

    ''' <summary>
    ''' A separate temp folder for each workbook test, made unique by a GUID.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "booktests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deletion errors are swallowed, as in the Word tests.
        Try : Directory.Delete(Folder, True) : Catch : End Try
    End Sub

    ''' <summary>A sheet whose first row is styled: A1 a date (built-in 14), B1 a percentage, C1
    ''' thousands with two places, D1 text ("@").</summary>
    Private Function MakeXlsx() As String
        Dim file = Path.Combine(Folder, "book.xlsx")
        ' Workbook_Basic makes the file first; the styles and the first row are then put into its
        ' first sheet.
        Workbook_Basic.Create(file)
        Using doc = SpreadsheetDocument.Open(file, True)
            Dim book = doc.WorkbookPart
            ' Custom format ids start at 164 because lower ids are the built-in formats. Cell
            ' format indexes 0 to 4 are what the cells' StyleIndex values refer to.
            book.WorkbookStylesPart.Stylesheet = New X.Stylesheet(
                New X.NumberingFormats(New X.NumberingFormat With {.NumberFormatId = 164UI, .FormatCode = "0.0%"}) With {.Count = 1UI},
                New X.Fonts(New Spreadsheet.Font()) With {.Count = 1UI},
                New X.Fills(New X.Fill(New X.PatternFill With {.PatternType = X.PatternValues.None}), New X.Fill(New X.PatternFill With {.PatternType = X.PatternValues.Gray125})) With {.Count = 2UI},
                New X.Borders(New X.Border()) With {.Count = 1UI},
                New X.CellFormats(
                    New X.CellFormat With {.NumberFormatId = 0UI},
                    New X.CellFormat With {.NumberFormatId = 14UI, .ApplyNumberFormat = True},
                    New X.CellFormat With {.NumberFormatId = 164UI, .ApplyNumberFormat = True},
                    New X.CellFormat With {.NumberFormatId = 4UI, .ApplyNumberFormat = True},
                    New X.CellFormat With {.NumberFormatId = 49UI, .ApplyNumberFormat = True}) With {.Count = 5UI})
            ' The first worksheet's SheetData; this takes for granted that Create made a sheet
            ' with one.
            Dim data = book.WorksheetParts.First().Worksheet.GetFirstChild(Of X.SheetData)()
            ' Row 1 holds four empty cells that carry only a style; their values come from the
            ' Write in the test.
            data.AppendChild(New X.Row(
                New X.Cell With {.CellReference = "A1", .StyleIndex = 1UI},
                New X.Cell With {.CellReference = "B1", .StyleIndex = 2UI},
                New X.Cell With {.CellReference = "C1", .StyleIndex = 3UI},
                New X.Cell With {.CellReference = "D1", .StyleIndex = 4UI}) With {.RowIndex = 1UI})
        End Using
        Return file
    End Function

    <Fact>
    Public Sub WrittenWorkbookReadsBackWithValuesAndFormats()
        Dim file = MakeXlsx()
        Dim book = Workbook_Basic.Read(file)
        Assert.Equal("Sheet1", book.Sheets.Single().Name)
        ' The date is written as the current culture's short date, so the test holds in any
        ' culture.
        Dim day = New Date(2024, 3, 5).ToString("d", Globalization.CultureInfo.CurrentCulture)
        ' A clone, so the edits below do not change the Held of the sheet that was read.
        Dim held = book.Sheets(0).Held.Clone()
        held(0, 0) = day
        held(0, 1) = "0.125"
        held(0, 2) = "1234.5"
        held(0, 3) = "007"
        held(1, 0) = "=C1*2"
        held(1, 1) = "TRUE"
        held(1, 2) = "'42"
        ' True means Write found something to write.
        Assert.True(Workbook_Basic.Write(file, book.Sheets, {held}))

        Dim sheet = Workbook_Basic.Read(file).Sheets(0)
        ' The date is held and shown as the same short-date text.
        Assert.Equal(day, sheet.Held(0, 0))
        Assert.Equal(day, sheet.Shown(0, 0))
        ' 0.125 under "0.0%" is 0.125 × 100 = 12.5, formatted "0.0" in the current culture,
        ' followed by "%".
        Assert.Equal((12.5).ToString("0.0", Globalization.CultureInfo.CurrentCulture) & "%", sheet.Shown(0, 1))
        ' 1234.5 under format 4 shows two places and group separators, "1,234.50" in English.
        Assert.Equal((1234.5).ToString("#,##0.00", Globalization.CultureInfo.CurrentCulture), sheet.Shown(0, 2))
        ' Numbers are aligned right.
        Assert.Equal(SheetAlignment.Right, sheet.Alignment(0, 2))
        ' Text stays text: in a text-styled cell, and behind an apostrophe.
        Assert.Equal("007", sheet.Shown(0, 3))
        ' The apostrophe stays in the held text and the value is kept as text, so it is aligned
        ' left.
        Assert.Equal("'42", sheet.Held(1, 2))
        Assert.Equal(SheetAlignment.Left, sheet.Alignment(1, 2))
        Assert.Equal("=C1*2", sheet.Held(1, 0))
        ' The formula is held with its "=" and marked as a formula.
        Assert.True(sheet.IsFormula(1, 0))
        Assert.Equal("TRUE", sheet.Shown(1, 1))
        ' TRUE is stored as a boolean, which is centred.
        Assert.Equal(SheetAlignment.Center, sheet.Alignment(1, 1))
        ' Held text read back as it was written changes nothing.
        Assert.False(Workbook_Basic.Write(file, {sheet}, {sheet.Held.Clone()}))

        ' Where the comma is the decimal mark, a formula from the file is held as it is typed
        ' there, so editing it keeps its argument commas.
        held = sheet.Held.Clone()
        ' Written with a comma between arguments, the form used where the decimal mark is a point.
        held(1, 0) = "=ROUND(C1,2)"
        Assert.True(Workbook_Basic.Write(file, {sheet}, {held}))
        Dim Was = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE uses the comma as its decimal mark, so formula arguments are separated by ";"
        ' there.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            sheet = Workbook_Basic.Read(file).Sheets(0)
            ' Read under de-DE, the comma in the file shows as ";".
            Assert.Equal("=ROUND(C1;2)", sheet.Held(1, 0))
            held = sheet.Held.Clone()
            ' The edit keeps the ";" form typed under de-DE.
            held(1, 0) = sheet.Held(1, 0) & "+1"
            Assert.True(Workbook_Basic.Write(file, {sheet}, {held}))
        Finally
            ' The culture is set back even if an assertion fails, so later tests are not run in
            ' German.
            Threading.Thread.CurrentThread.CurrentCulture = Was
        End Try
        ' The file stores the comma form again, with the edit kept.
        Assert.Equal("=ROUND(C1,2)+1", Workbook_Basic.Read(file).Sheets(0).Held(1, 0))
    End Sub
End Class

''' <summary>
''' Table_Basic's delimited files: what is written reads back the same, in the same form.
''' </summary>
Public Class TableTests
    Implements IDisposable

    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "tabletests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try : Directory.Delete(Folder, True) : Catch : End Try
    End Sub

    <Fact>
    Public Sub CsvWrittenReadsBackTheSame()
        ' A table grows to fit the cells that are set: three rows of two.
        Dim table As New Table_Basic()
        table(0, 0) = "Name" : table(0, 1) = "Note"
        ' A comma and double quotes, both of which force quoting.
        table(1, 0) = "Smith, Ann" : table(1, 1) = "said ""hi"""
        ' A line feed inside a cell, with an empty cell after it.
        table(2, 0) = "Two" & vbLf & "lines" : table(2, 1) = ""
        Dim file = Path.Combine(Folder, "t.csv")
        ' The format is chosen from the .csv extension; the line end and final line break are then
        ' set by hand.
        Dim format = TableFileFormat.ForPath(file)
        format.LineEnd = vbLf
        format.EndsWithLine = False
        Table_Basic.WriteFile(file, table, format)
        ' Fields with commas, quotes or line breaks are quoted and inner quotes doubled: said "hi"
        ' becomes "said ""hi""". The last field is empty and no line end follows it.
        Assert.Equal("Name,Note" & vbLf & """Smith, Ann"",""said """"hi""""""" & vbLf & """Two" & vbLf & "lines"",", IO.File.ReadAllText(file))

        Dim read = Table_Basic.ReadFile(file)
        ' SameAs compares every cell, the embedded line feed included.
        Assert.True(read.Table.SameAs(table))
        Assert.Equal(","c, read.Format.Delimiter)
        Assert.Equal(vbLf, read.Format.LineEnd)
        Assert.False(read.Format.EndsWithLine)
        ' The detected format matches what was written: comma, LF, no final line end, UTF-8.
        Assert.Equal(TableEncoding.Utf8, read.Format.Encoding)
    End Sub

    <Fact>
    Public Sub TsvKeepsItsEncoding()
        ' Bytes that are not UTF-8 are read as Windows-1252 and written back the same way.
        Dim file = Path.Combine(Folder, "t.tsv")
        ' These bytes are not valid UTF-8, so the reader falls back to Windows-1252.
        IO.File.WriteAllBytes(file, New Byte() {&H63, &H61, &H66, &HE9, 9, &H31, 13, 10})
        Dim read = Table_Basic.ReadFile(file)
        Assert.Equal("caf" & ChrW(&HE9), read.Table(0, 0))
        Assert.Equal("1", read.Table(0, 1))
        Assert.Equal(TableEncoding.Windows1252, read.Format.Encoding)
        ' Written back with the format that was read, the bytes come out unchanged.
        Table_Basic.WriteFile(file, read.Table, read.Format)
        Assert.Equal(New Byte() {&H63, &H61, &H66, &HE9, 9, &H31, 13, 10}, IO.File.ReadAllBytes(file))

        ' A character 1252 cannot hold turns the file into UTF-8 with a byte order mark.
        read.Table(0, 1) = ChrW(&H2713)
        ' WriteFile changes the Encoding of the format object it is given, which is why
        ' read.Format is checked next.
        Table_Basic.WriteFile(file, read.Table, read.Format)
        Assert.Equal(TableEncoding.Utf8Bom, read.Format.Encoding)
        Dim again = Table_Basic.ReadFile(file)
        Assert.Equal(ChrW(&H2713).ToString(), again.Table(0, 1))
        ' Read again, the byte order mark is found and the check mark survives.
        Assert.Equal(TableEncoding.Utf8Bom, again.Format.Encoding)
    End Sub
End Class
