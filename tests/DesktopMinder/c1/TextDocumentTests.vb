Imports System.IO
Imports System.Windows.Forms
Imports DesktopMinder
Imports Xunit

''' <summary>
''' Plain text, its Find and Replace, and rich text, opened in a desktop's view.
''' </summary>
Public Class TextDocumentTests

    ''' <summary>
    ''' Turns a nested list from a page into rich text and then into plain text. The inner item is
    ''' expected to keep its depth as a two-space indent.
    ''' </summary>
    <Fact>
    Public Sub ANestedListKeepsItsDepthThroughRichText()
        Dim Rich = TextConversion.Convert("<ul><li>one<ul><li>two</li></ul></li></ul>", TextForm.Page, TextForm.Rich, "")
        ' Trim drops blank lines the conversion may add at either end. Inside, the lines are
        ' joined by CRLF.
        Assert.Equal("- one" & vbCrLf & "  - two", TextConversion.Convert(Rich, TextForm.Rich, TextForm.Plain, "").Trim())
    End Sub

    <Fact>
    Public Sub PlainTextIsEditedSavedOnCloseAndWrittenAsAnotherForm()
        Using Bench As New DocumentBench
            Dim Notes = Bench.Made("notes.txt", "Hello apple" & vbLf)
            Assert.IsType(Of Document_Text_Simple)(Bench.Open(Notes))
            ' Plain text opens on View; Edit must be clicked before typing.
            Assert.Equal("View", Bench.Host.TabLit)
            Assert.True(Bench.Host.ClickTab("Edit"))
            Dim Editor = Bench.Part(Of HighlightBox)()
            ' A selection of length zero at TextLength puts the caret after the final line feed,
            ' so SelectedText inserts there.
            Editor.Select(Editor.TextLength, 0)
            Editor.SelectedText = "and pie"
            Bench.Close()
            ' The saved text is the old text plus "and pie", with no line ending added after it.
            Assert.Equal("Hello apple" & vbLf & "and pie", File.ReadAllText(Notes))

            ' Convert to: the entries the Document menu offers for the file.
            Dim ToRich = FileConversions.For_(Notes).Single(Function(E) E.Caption = "Rich Text (.rtf)")
            Dim Rich = ToRich.Make(Notes)
            ' Make returns the path it wrote: beside the source, with the new extension.
            Assert.Equal(Path.Combine(Bench.Folder, "notes.rtf"), Rich)
            ' Read back as plain text, the stored line feed comes out as CRLF.
            Assert.Equal("Hello apple" & vbCrLf & "and pie", TextConversion.Convert(File.ReadAllText(Rich), TextForm.Rich, TextForm.Plain, "").Trim())
            ' A second Make leaves the first file alone and takes the next name, "notes (2).rtf".
            Assert.Equal(Path.Combine(Bench.Folder, "notes (2).rtf"), ToRich.Make(Notes))

            ' + New > Text > Plain: an empty file that opens ready to be written in.
            Dim Plain = Document_Type_Registry.Blanks().Single(Function(B) B.Caption = "Plain")
            Dim Fresh = Bench.Made(Plain.NameNow())
            Plain.Make(Fresh)
            Assert.IsType(Of Document_Text_Simple)(Bench.Open(Fresh))
            ' A fresh blank opens on Edit, unlike the existing file above.
            Assert.Equal("Edit", Bench.Host.TabLit)
        End Using
    End Sub

    <Fact>
    Public Sub ANewPlainFileTakesTheKeysOnceItsNameIsLeft()
        ' Minder runs the whole program here. Its one desktop's pane named DesktopItems holds the
        ' file tiles.
        Using Place As New Minder()
            Dim Home As Desktop_General = Place.Desktops().Single()
            ' Some panes may be Nothing, hence the check before Name.
            Dim Items As FileViewer = Home.AllPanes.First(Function(P) P IsNot Nothing AndAlso P.Name = "DesktopItems")
            ' Document > New > Text > Plain: the file opens in Edit, its tile's name offered to be typed.
            Items.AddNew(Document_Type_Registry.Blanks().Single(Function(B) B.Caption = "Plain"))
            Dim Tile As FileItemControl = Nothing
            ' Pumped runs the message loop and is expected to give True once a tile is renaming.
            ' The tile itself is caught inside the function.
            Assert.True(Minder.Pumped(Function()
                                          Tile = Items.Controls.OfType(Of FileItemControl)().FirstOrDefault(Function(T) T.IsRenaming)
                                          Return Tile IsNot Nothing
                                      End Function))
            ' Escape leaves the name as it was; the keys then go to the new file's editor.
            Tile.EndRename(False)
            ' Focus is then expected on the document's editor, a HighlightBox.
            Assert.True(Assert.IsType(Of HighlightBox)(Home.ActiveView.CurrentDocument.Display).Focused)
        End Using
    End Sub

    <Fact>
    Public Sub ReplaceAllTakesEveryWholeWordOnlyWhileEditing()
        Using Bench As New DocumentBench
            ' "pineapple" holds "apple" inside a word and "Apple" differs in case. With whole
            ' words on and case not matched, only the first and last should change.
            Dim Notes = Bench.Made("fruit.txt", "apple pie, pineapple and Apple")
            Dim Doc = Bench.Open(Notes)
            Dim Finding = CType(Doc.Toolbar, MenuStrip).Items.OfType(Of ToolStripMenuItem).First(Function(M) M.Text = "Find")
            Dim Replacing = Finding.DropDownItems.OfType(Of ToolStripMenuItem).First(Function(M) M.Text = "Replace...")
            ' Replace is disabled in View and enabled once Edit is clicked.
            Assert.False(Replacing.Enabled)
            Bench.Host.ClickTab("Edit")
            Assert.True(Replacing.Enabled)

            Replacing.PerformClick()
            ' DoEvents lets the dialog come up before it is looked for in OpenForms.
            Application.DoEvents()
            Dim Dialog = Application.OpenForms.OfType(Of FindDialog).Single()
            ' Find searches all nested containers because its second argument is True, so the
            ' fields are found by name wherever they sit.
            CType(Dialog.Controls.Find("FindWhat", True)(0), TextBox).Text = "apple"
            CType(Dialog.Controls.Find("ReplaceWith", True)(0), TextBox).Text = "pear"
            CType(Dialog.Controls.Find("chk_WholeWord", True)(0), CheckBox).Checked = True
            ' Awaited blocks until the replacing task completes.
            DocumentBench.Awaited(Dialog.ReplaceAllAsync())

            Assert.Equal("pear pie, pineapple and pear", Bench.Part(Of HighlightBox)().Text)
            ' The count is the two whole-word matches.
            Assert.Equal("Replaced 2 occurrences.", Dialog.Controls.Find("lbl_Status", True)(0).Text)
            Bench.Close()
            Assert.Equal("pear pie, pineapple and pear", File.ReadAllText(Notes))
        End Using
    End Sub

    <Fact>
    Public Sub SearchesReadWildcardsRegularExpressionsAndWholeWords()
        ' "cat" starts at 0 and "dog" at 12 on the first line; "bob@" starts the second line.
        Dim Text = "cat catalog dog" & vbLf & "bob@home a line"
        ' A wildcard stays within its line.
        Assert.Equal(2, New TextSearch("c?t", TextSearch.Reading.Wildcards, False, False).All(Text).Count)
        ' dog and bob lie on different lines, and * does not cross the line feed, so there is no
        ' hit.
        Assert.Empty(New TextSearch("dog*bob", TextSearch.Reading.Wildcards, False, False).All(Text))
        ' Whole words hold around every alternative.
        Assert.Equal(2, New TextSearch("cat|dog", TextSearch.Reading.Regular, False, True).All(Text).Count)
        ' A regular replacement takes its groups from the selection.
        Dim Mail = New TextSearch("(\w+)@", TextSearch.Reading.Regular, False, False)
        Dim Hit = Mail.All(Text).Single()
        ' The regular-expression hit fills $1 with "bob".
        Assert.Equal("bob at ", Mail.Replacement(Text, Hit, "$1 at "))
        ' A plain search does not expand $1, so the replacement is taken as it stands.
        Assert.Equal("$1", New TextSearch("bob@", TextSearch.Reading.Plain, False, False).Replacement(Text, Hit, "$1"))
        ' Looking up from the top goes round from the end.
        Dim Wrapped As Boolean
        ' Searching upward (True) from position 0 finds nothing above. It goes round from the end,
        ' finds dog at 12 and sets Wrapped.
        Assert.Equal(12, New TextSearch("dog", TextSearch.Reading.Plain, False, False).Next_(Text, 0, True, Wrapped).Value.Start)
        Assert.True(Wrapped)
        ' A lone "(" is not a valid regular expression. The search reports itself unusable instead
        ' of throwing when built.
        Assert.False(New TextSearch("(", TextSearch.Reading.Regular, False, False).Usable)
    End Sub

    <Fact>
    Public Sub BreakLongLinesWrapsTheStoredTextUnderItsIndent()
        Using Bench As New DocumentBench
            ' Sixty words, word1 to word60, make one line far longer than a wrap width, indented
            ' four spaces.
            Dim Words = String.Join(" ", Enumerable.Range(1, 60).Select(Function(N) "word" & N))
            Dim Notes = Bench.Made("long.txt", "    " & Words & vbCrLf & "short" & vbCrLf)
            Dim Doc = Bench.Open(Notes)
            Bench.Host.ClickTab("Edit")
            Dim View = CType(Doc.Toolbar, MenuStrip).Items.OfType(Of ToolStripMenuItem).First(Function(M) M.Text = "View")
            ' Break Long Lines is expected to rewrite the stored text, not only the view, so the
            ' change shows in the file after Close.
            View.DropDownItems.OfType(Of ToolStripMenuItem).First(Function(M) M.Text = "Break Long Lines").PerformClick()
            Bench.Close()

            Dim Lines = File.ReadAllText(Notes).Split({vbCrLf}, StringSplitOptions.None)
            ' More than four parts means the long line became at least three lines.
            Assert.True(Lines.Length > 4)
            ' Every broken line keeps the four-space indent.
            Assert.All(Lines.Take(Lines.Length - 2), Sub(Line) Assert.StartsWith("    word", Line))
            ' Trimmed and joined by spaces, the pieces give back the words unchanged, so no word
            ' was split or lost.
            Assert.Equal(Words, String.Join(" ", Lines.Take(Lines.Length - 2).Select(Function(L) L.Trim())))
            ' The last two parts are "short" and the empty string after the final CRLF. A short
            ' line is left alone.
            Assert.Equal({"short", ""}, Lines.Skip(Lines.Length - 2))
        End Using
    End Sub

    <Fact>
    Public Sub RichTextOpensAsAPageThatKeepsItsLooksBothWays()
        Using Bench As New DocumentBench
            ' The source has bold, italic, a colour table with red as entry 1, a hex-escaped
            ' character and two paragraphs.
            Dim Rtf = "{\rtf1\ansi{\colortbl;\red255\green0\blue0;}\pard Hello \b bold\b0  \i slanted\i0  {\cf1 red} caf\'e9\par Second\par}"
            Assert.IsType(Of Document_Text_Rich)(Bench.Open(Bench.Made("letter.rtf", Rtf)))
            ' A rich text file offers View and Edit only.
            Assert.Equal("View|Edit", Bench.Host.TabsOffered)

            ' The page the editor is given, and the rich text it saves back.
            Dim Page = TextConversion.EditorPageFromRtf(Rtf, "letter")
            ' Each look becomes markup: b, i, a span with the colour in hex, and the escaped
            ' character as a numeric reference.
            Assert.Contains("<p>Hello <b>bold</b> <i>slanted</i> <span style=""color:#FF0000"">red</span> caf&#233;</p>", Page)
            Assert.Contains("<p>Second</p>", Page)
            ' Turning the page back into RTF and then into a page again must give the same page,
            ' so nothing is lost either way.
            Assert.Equal(Page, TextConversion.EditorPageFromRtf(TextConversion.RtfFromEditorPage(Page), "letter"))
        End Using
    End Sub

End Class
