Imports System.IO
Imports DesktopMinder
Imports DocumentFormat.OpenXml.Packaging
Imports FenreVel.WordHtml
Imports Xunit
Imports W = DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' Web pages and Word letters. Their pages are drawn by WebView2, whose engine
''' cannot start here: each still opens, and what needs no drawing is done.
''' </summary>
Public Class PageDocumentTests

    ''' <summary>
    ''' Opens a page, changes its title through the Properties row, and expects closing to write the
    ''' file under a name made from the new title. It then does the same for a blank page from the
    ''' registry.
    ''' </summary>
    <Fact>
    Public Sub PageTitleTypedInPropertiesRenamesAndSavesThePage()
        Using Bench As New DocumentBench
            ' The page has a head with a title, so the host is expected to offer three tabs and to
            ' head the view with "Old Title".
            Dim Page = Bench.Open(Bench.Made("page.html", "<html><head><title>Old Title</title></head><body><p>Hi</p></body></html>"))
            Assert.IsType(Of Document_Html)(Page)
            Assert.Equal("View|Edit|Source", Bench.Host.TabsOffered)
            Assert.Equal("Old Title", Bench.Host.Headed)
            Assert.True(Bench.Host.ClickTab("Source"))

            Dim Title = Page.OwnSubject().GroupNamed("Page").Rows.Single(Function(R) R.Label = "Title")
            ' OnEdit answers with an empty string when the edit is taken. The assertions after
            ' Close show that the new title also renames the file.
            Assert.Equal("", Title.OnEdit.Invoke("New Title"))
            Bench.Close()
            ' The space in "New Title" becomes an underscore in the file name, and the old name is
            ' gone rather than copied. In the markup only the title text changes.
            Assert.False(File.Exists(Path.Combine(Bench.Folder, "page.html")))
            Assert.Equal("<html><head><title>New Title</title></head><body><p>Hi</p></body></html>",
                         File.ReadAllText(Path.Combine(Bench.Folder, "New_Title.html")))

            ' + New > Text > Full: an empty page, open for editing, given a head by its title.
            Dim Full = Document_Type_Registry.Blanks().Single(Function(B) B.Extension = ".html")
            ' NameNow gives the blank's file name, and Made turns it into a path in the bench's
            ' folder before Make writes the blank there.
            Dim Fresh = Bench.Made(Full.NameNow())
            Full.Make(Fresh)
            Dim Blank = Bench.Open(Fresh)
            ' A blank page opens on Edit rather than View.
            Assert.Equal("Edit", Bench.Host.TabLit)
            Blank.OwnSubject().GroupNamed("Page").Rows.Single(Function(R) R.Label = "Title").OnEdit.Invoke("Plans")
            Bench.Close()
            ' The blank had no head. Setting its title writes a head of three lines joined by bare
            ' line feeds, and the file takes its name "Plans.html" from the title.
            Assert.Equal("<head>" & vbLf & "<title>Plans</title>" & vbLf & "</head>" & vbLf, File.ReadAllText(Path.Combine(Bench.Folder, "Plans.html")))
        End Using
    End Sub

    ''' <summary>
    ''' Builds a two-paragraph letter with the Open XML SDK, one run bold, then checks a copy saved
    ''' as Word and a tag saved with a backup kept.
    ''' </summary>
    <Fact>
    Public Sub WordLetterIsSavedBackAsWordWithItsTagsAndAVersionKept()
        Using Bench As New DocumentBench
            Dim Letter = Bench.Made("letter.docx")
            ' The package is closed at End Using, so it is on disk before the program opens it.
            Using Doc = WordprocessingDocument.Create(Letter, DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
                Doc.AddMainDocumentPart().Document = New W.Document(New W.Body(
                    New W.Paragraph(New W.Run(New W.Text("Dear friend,"))),
                    New W.Paragraph(New W.Run(New W.RunProperties(New W.Bold()), New W.Text("Thank you.")))))
            End Using
            ' Backups go to a folder inside the bench so that ListFor finds them there. The
            ' Finally puts back the empty override even if an assertion fails.
            WordBackups.FolderOverride = Bench.Made("Backups")
            Try
                Dim Word = Assert.IsType(Of Document_Word)(Bench.Open(Letter))
                ' A Word letter offers no Source tab, unlike a web page.
                Assert.Equal("View|Edit", Bench.Host.TabsOffered)

                ' Document > Save As Word Document...
                Dim Copy = Bench.Made("letter (copy).docx")
                ' Awaited is expected to give True once the copy is written.
                Assert.True(DocumentBench.Awaited(Word.SaveCopy(Copy)))
                Using Doc = WordprocessingDocument.Open(Copy, False)
                    Dim Body = Doc.MainDocumentPart.Document.Body
                    ' Both the paragraph text and the bold property must survive the round trip
                    ' through the view.
                    Assert.Equal({"Dear friend,", "Thank you."}, Body.Elements(Of W.Paragraph).Select(Function(P) P.InnerText))
                    Assert.NotNull(Body.Descendants(Of W.Bold).SingleOrDefault())
                End Using

                ' A tag typed in the Properties drawer, its editor seen in the cell while it works, is
                ' written with the save, the letter as it was kept first.
                Dim Sheet = PropertySubjects.SheetFor(Word.SelectedItems(), Word, Function() Word)
                Dim Drawer As New PropertyView With {.Dock = Windows.Forms.DockStyle.Right, .Width = 300}
                ' The drawer is placed beside the host so it has a parent and a real size, which
                ' the height check below relies on.
                Bench.Host.Parent.Controls.Add(Drawer)
                Drawer.Present(Sheet)
                Dim Title = Sheet.GroupNamed("Tags").Rows.Single(Function(R) R.Label = "Title")
                Assert.True(Drawer.BeginEditing(Title))
                ' DoEvents lets the editor be laid out in its cell before it is measured.
                Windows.Forms.Application.DoEvents()
                Dim Field = Drawer.FieldOf(Title)
                ' The field must be at least 15 pixels tall yet fit inside its cell, so the editor
                ' can be seen while the tag is typed.
                Assert.InRange(Field.Height, 15, Field.Parent.Height)
                Field.Text = "Thanks"
                ' Committing the cell passes the typed text to the row as an edit, leaving the
                ' letter changed.
                DirectCast(Field.Parent, EditCell).Commit()
                Assert.True(Bench.Host.SaveIfDirty())
                Assert.Equal("Thanks", WordTags.QuickTitle(Letter))
                ' The single backup holds the letter as it was before the save, with no title tag,
                ' so its title reads empty.
                Assert.Equal("", WordTags.QuickTitle(WordBackups.ListFor(Letter).Single().FullName))
            Finally
                WordBackups.FolderOverride = ""
            End Try
        End Using
    End Sub

End Class
