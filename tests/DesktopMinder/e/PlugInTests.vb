Imports System.IO
Imports System.Windows.Forms
Imports DesktopMinder
Imports Xunit

''' <summary>
''' The plug-ins: each is put in its folder under the user's Plugins folder, switched on or
''' off as Settings does, and taken in by the program's own loader (PlugIns.Added); then its part is
''' worked through its own classes. The user's folders are under a temp folder (the OneDrive variable
''' the program reads), the preferences file with them.
''' </summary>
Public Class PlugInTests : Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own temp home, named with 8
    ''' hex digits of a new Guid.
    ''' </summary>
    Private ReadOnly Home As String = Path.Combine(Path.GetTempPath(), "dm-e-" & Guid.NewGuid().ToString("N").Substring(0, 8))
    ''' <summary>
    ''' The old values are kept here so that Dispose can put them back after the test.
    ''' </summary>
    Private ReadOnly WasHome As String = Environment.GetEnvironmentVariable("OneDrive"), WasFile As String = Preferences.FilePath
    ' A main window an earlier test closed is not the desktop in front of these panes.
    Private ReadOnly WasFront As Func(Of Desktop_General) = PlugIns.DesktopInFront

    ''' <summary>
    ''' The variable is set before the preferences path is built, so that path and the plug-in
    ''' folders land under Home.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Home)
        Environment.SetEnvironmentVariable("OneDrive", Home)
        Preferences.FilePath = Path.Combine(IconLibrary.Norbenia(), Preferences.FileName)
        PlugIns.DesktopInFront = Nothing
    End Sub

    ''' <summary>
    ''' Puts back the variable, the preferences path and the desktop-in-front function.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("OneDrive", WasHome)
        Preferences.FilePath = WasFile
        PlugIns.DesktopInFront = WasFront
    End Sub

    ''' <summary>The plug-in holding Kind, put in Plugins\(its name)\(its name).dll under the user's
    ''' root, switched on or off, and handed to the loader.</summary>
    Private Shared Function Installed(Kind As Type, Enabled As Boolean) As PlugInInfo
        ' The folder and the file are named after the plug-in's assembly file. The whole assembly
        ' is copied, with any other types it holds.
        Dim Named As String = Path.GetFileNameWithoutExtension(Kind.Assembly.Location)
        Dim Dll As String = Path.Combine(PlugIns.UserRoot, Named, Named & ".dll")
        Directory.CreateDirectory(Path.GetDirectoryName(Dll))
        ' Passing True to File.Copy overwrites a copy already in place.
        File.Copy(Kind.Assembly.Location, Dll, True)
        ' The switch is stored before Added, so the loader finds it when it decides whether to
        ' start the plug-in.
        Preferences.SetPlugInEnabled(Named, Enabled, False)
        PlugIns.Added(Dll)
        ' Single throws if the loader listed the folder more than once or not at all.
        Return PlugIns.Found.Single(Function(One) One.Folder = Named)
    End Function

    Private Shared Function OutOf(Info As PlugInInfo) As List(Of SideOut)
        ' Owner is compared by reference, so only slide-outs made for this same info object count.
        Return PlugIns.SlideOuts().Where(Function(Out) Out.Owner Is Info).ToList()
    End Function

    Private Shared Function DataOf(Info As PlugInInfo) As String
        Return Path.Combine(IconLibrary.Norbenia(), "PlugInData", Info.Folder)
    End Function

    ''' <summary>
    ''' The walk is depth-first, with each control given before its children.
    ''' </summary>
    Private Shared Function Within(Outer As Control) As IEnumerable(Of Control)
        Return Outer.Controls.Cast(Of Control).SelectMany(Function(C) {C}.Concat(Within(C)))
    End Function

    ''' <summary>
    ''' Loads one plug-in switched on and one switched off, and checks that only the first starts
    ''' and gets a slide-out.
    ''' </summary>
    <Fact>
    Public Sub PlugInsAreLoadedAndOnlyThoseSwitchedOnStart()
        Dim Notes As PlugInInfo = Installed(GetType(NotesParts.NotesPlugIn), True)
        Dim Wiki As PlugInInfo = Installed(GetType(WikipediaPlugIn.WikiPlugIn), False)
        ' An empty LoadError means the plug-in loaded without trouble.
        Assert.Equal({"DM Notes", ""}, {Notes.Name, Notes.LoadError})
        Assert.True(Notes.Running)
        Assert.Equal("Notes", OutOf(Notes).Single().Caption)
        ' Switched off: listed, loadable, not started, no slide-out.
        Assert.Equal("Wikipedia", Wiki.Name)
        Assert.True(Wiki.Loadable)
        Assert.False(Wiki.Running)
        Assert.Empty(OutOf(Wiki))
    End Sub

    ''' <summary>
    ''' Checks that each failed folder is still listed, with its own reason.
    ''' </summary>
    <Fact>
    Public Sub AFolderWithoutAPlugInIsListedWithWhy()
        ' A library of code holding no IPlugIn, and a file that is no library at all.
        Dim Plain As String = Path.Combine(PlugIns.UserRoot, "Plain", "Plain.dll")
        Dim Junk As String = Path.Combine(PlugIns.UserRoot, "Junk", "Junk.dll")
        Directory.CreateDirectory(Path.GetDirectoryName(Plain))
        Directory.CreateDirectory(Path.GetDirectoryName(Junk))
        ' The xUnit assembly is a real library with no plug-in in it. Junk.dll is plain text.
        File.Copy(GetType(Xunit.FactAttribute).Assembly.Location, Plain, True)
        File.WriteAllText(Junk, "not a library")
        PlugIns.Added(Plain)
        PlugIns.Added(Junk)
        ' The two cases get different messages, and only the junk file is also marked not
        ' loadable.
        Assert.Equal("It holds no plug-in.", PlugIns.Found.Single(Function(One) One.Folder = "Plain").LoadError)
        Dim Bad As PlugInInfo = PlugIns.Found.Single(Function(One) One.Folder = "Junk")
        Assert.Equal("It is neither a plug-in nor a theme.", Bad.LoadError)
        Assert.False(Bad.Loadable)
    End Sub

    <Fact>
    Public Sub ShippedPlugInsAreOnUntilSwitchedOffAndOthersOffUntilSwitchedOn()
        ' The second argument is the answer when nothing is stored, so an unswitched name reads
        ' True or False as asked.
        Assert.True(Preferences.IsPlugInEnabled("NotesParts", True))
        Assert.False(Preferences.IsPlugInEnabled("NotesParts", False))
        Preferences.SetPlugInEnabled("NotesParts", False, True)
        Preferences.SetPlugInEnabled("Extra", True, False)
        ' The name is matched without regard to case: "notesparts" finds the entry stored for
        ' "NotesParts".
        Assert.False(Preferences.IsPlugInEnabled("notesparts", True))
        Assert.True(Preferences.IsPlugInEnabled("Extra", False))
        ' Back on, a shipped one leaves the list of those switched off.
        Preferences.SetPlugInEnabled("NotesParts", True, True)
        Assert.True(Preferences.IsPlugInEnabled("NotesParts", True))
        ' Switching back on removes the stored entry rather than writing an "on" entry, so the
        ' name leaves the file.
        Assert.DoesNotContain("NotesParts", File.ReadAllText(Preferences.FilePath))
    End Sub

    ''' <summary>
    ''' Makes a note through the New Note menu and another by pasting, then checks both files in the
    ''' plug-in's data folder.
    ''' </summary>
    <Fact>
    Public Sub NotesPaneTakesANewNoteAndPastedText()
        Dim Notes As PlugInInfo = Installed(GetType(NotesParts.NotesPlugIn), True)
        Dim Out As SideOut = OutOf(Notes).Single()
        ' The pane is on the left edge, and its control must be a NotesPane.
        Assert.Equal(PlugInEdge.Left, Out.Edge)
        Dim Pane As NotesParts.NotesPane = Assert.IsType(Of NotesParts.NotesPane)(Out.Control)
        Dim Folder As String = Path.Combine(DataOf(Notes), "Notes")
        ' New Note, Plain: the note dialog, typed into and kept.
        Using Menu As ContextMenuStrip = Pane.KindsMenu()
            Menu.Items.Cast(Of ToolStripItem).Single(Function(Item) Item.Text = "Plain").PerformClick()
        End Using
        ' Single throws unless exactly one NoteDialog is open.
        Dim Dialog As NotesParts.NoteDialog = Application.OpenForms.OfType(Of NotesParts.NoteDialog).Single()
        Dialog.Typed = "Buy milk"
        Dialog.Keep()
        ' PasteNote makes a second note from the clipboard text.
        Clipboard.SetText("Call the plumber")
        Pane.PasteNote()
        ' The contents are sorted, so the file names and their order do not matter.
        Assert.Equal({"Buy milk", "Call the plumber"}, Directory.GetFiles(Folder).Select(AddressOf File.ReadAllText).OrderBy(Function(T) T))
    End Sub

    ''' <summary>
    ''' Checks how a note name is numbered when it is taken, and that a blank note is not kept.
    ''' </summary>
    <Fact>
    Public Sub NoteDialogNumbersATakenNameAndKeepsNothingEmpty()
        Dim Folder As String = Directory.CreateDirectory(Path.Combine(Home, "Notes")).FullName
        ' Fresh builds the name from the folder and the minute given. While that name is free, it
        ' is returned plain.
        Dim Name As String = NotesParts.NoteNames.Fresh(Folder, New Date(2025, 3, 4, 5, 6, 0))
        Assert.Equal("Note 2025-03-04 05.06.txt", Path.GetFileName(Name))
        File.WriteAllText(Name, "first")
        ' Once the plain name exists, the same minute gives " (2)" before the extension.
        Assert.Equal("Note 2025-03-04 05.06 (2).txt", Path.GetFileName(NotesParts.NoteNames.Fresh(Folder, New Date(2025, 3, 4, 5, 6, 0))))
        ' Kept over a name taken since: numbered; blank: nothing.
        Dim Kept As NotesParts.NoteDialog = NotesParts.NoteDialog.Open(Nothing, Name, "", Nothing)
        Kept.Typed = "second"
        Kept.Keep()
        Dim Blank As NotesParts.NoteDialog = NotesParts.NoteDialog.Open(Nothing, Name, "", Nothing)
        Blank.Typed = "  "
        ' A note of only spaces is closed, not kept, and no file comes of it, so the folder still
        ' holds two files.
        Blank.Close()
        Assert.Equal({"Note 2025-03-04 05.06 (2).txt", "Note 2025-03-04 05.06.txt"}, Directory.GetFiles(Folder).Select(AddressOf Path.GetFileName).OrderBy(Function(N) N))
        Assert.Equal("second", File.ReadAllText(Path.Combine(Folder, "Note 2025-03-04 05.06 (2).txt")))
    End Sub

    ''' <summary>
    ''' Loads the Wikipedia plug-in, checks its slide-out, and reads back a visit saved when all
    ''' plug-ins stop.
    ''' </summary>
    <Fact>
    Public Sub WikipediaSlidesOutFromTheTopAndKeepsItsHistoryInItsDataFolder()
        Dim Wiki As PlugInInfo = Installed(GetType(WikipediaPlugIn.WikiPlugIn), True)
        Dim Out As SideOut = OutOf(Wiki).Single()
        Assert.Equal({"Wikipedia", "Top"}, {Out.Caption, Out.Edge.ToString()})
        Assert.IsType(Of WikipediaPlugIn.WikiBrowser)(Out.Control)
        ' A page read (as the browser records it), then the program closes.
        WikipediaPlugIn.WikiPlugIn.History.Visit("https://en.wikipedia.org/wiki/Albert_Einstein#Life", "Albert Einstein - Wikipedia")
        ' Stopping all plug-ins writes the history into the plug-in's data folder, where a new
        ' WikiHistory reads it back.
        PlugIns.StopAll()
        Dim Again As New WikipediaPlugIn.WikiHistory(Path.Combine(DataOf(Wiki), "Wikipedia.json"))
        ' The fragment is dropped from the stored address.
        Assert.Equal("https://en.wikipedia.org/wiki/Albert_Einstein", Again.Last)
        ' The " - Wikipedia" suffix is dropped from the stored title.
        Assert.Equal("Albert Einstein", Again.Topics.Single().Title)
        ' Its page documents are learned.
        Dim Page As String = Path.Combine(Home, WikipediaPlugIn.WikiRules.ShortcutName("Albert Einstein"))
        File.WriteAllText(Page, WikipediaPlugIn.WikiRules.ShortcutText(Again.Last))
        ' The registry hands the shortcut file to Document_Wiki, a type from the loaded plug-in.
        Assert.Equal(GetType(WikipediaPlugIn.Document_Wiki), Document_Type_Registry.OwnerFor(New FileItem(Page)))
    End Sub

    ''' <summary>
    ''' Checks that each page is kept once, newest first, that other visits leave the list alone,
    ''' and that a spoilt file starts afresh.
    ''' </summary>
    <Fact>
    Public Sub WikiHistoryKeepsArticlesOncePerPageNewestFirst()
        Dim Where As String = Path.Combine(Home, "History.json")
        Dim History As New WikipediaPlugIn.WikiHistory(Where)
        History.Visit("https://en.wikipedia.org/wiki/Cat", "Cat - Wikipedia")
        ' With an empty title, the title comes from the address, here "Hund".
        History.Visit("https://de.wikipedia.org/wiki/Hund", "")
        ' An uppercase host and a fragment still count as the page already listed. That visit
        ' moves Cat to the front with the title "Cat".
        History.Visit("https://EN.wikipedia.org/wiki/Cat#Senses", "Cat")
        ' Not an article, or not Wikipedia: the place is kept, the list is not touched.
        History.Visit("https://en.wikipedia.org/wiki/Special:Search?search=x", "")
        History.Visit("https://notwikipedia.org/wiki/Cat", "")
        ' Cat is in front because it was visited last.
        Assert.Equal({"Cat", "Hund"}, History.Topics.Select(Function(T) T.Title))
        ' Last records even a visit the list ignores.
        Assert.Equal("https://en.wikipedia.org/wiki/Special:Search?search=x", History.Last)
        Assert.True(History.Save())
        Assert.Equal(2, New WikipediaPlugIn.WikiHistory(Where).Topics.Count)
        ' A spoilt file starts afresh.
        File.WriteAllText(Where, "{ not json")
        ' A file that is not valid JSON gives an empty list rather than an exception.
        Assert.Empty(New WikipediaPlugIn.WikiHistory(Where).Topics)
    End Sub

    <Fact>
    Public Sub WikiRulesNameAndAddressPages()
        ' The slash becomes an underscore, the trailing dot is dropped, and ".wiki" is added.
        Assert.Equal("AC_DC.wiki", WikipediaPlugIn.WikiRules.ShortcutName("AC/DC."))
        ' A 90-letter title is cut to 80 letters before the extension.
        Assert.Equal(New String("a"c, 80) & ".wiki", WikipediaPlugIn.WikiRules.ShortcutName(New String("a"c, 90)))
        ' With no title given, it is taken from the address's last part, with underscores turned
        ' to spaces.
        Assert.Equal("Albert Einstein", WikipediaPlugIn.WikiRules.TitleOf("https://en.wikipedia.org/wiki/Albert_Einstein", ""))
        ' Plain text becomes a search address, with its space and ampersand percent-escaped.
        Assert.Equal("https://en.wikipedia.org/wiki/Special:Search?search=a%20%26%20b&go=Go", WikipediaPlugIn.WikiRules.AddressFor("a & b"))
        ' Text that already is an address is only trimmed.
        Assert.Equal("https://fr.wikipedia.org/wiki/Chat", WikipediaPlugIn.WikiRules.AddressFor(" https://fr.wikipedia.org/wiki/Chat "))
    End Sub

    ''' <summary>
    ''' Makes a meme from a picture through Convert to, opens its editor, and checks that a canvas
    ''' choice is saved.
    ''' </summary>
    <Fact>
    Public Sub APictureBecomesAMemeWhoseEditorKeepsTheChoices()
        Dim Meme As PlugInInfo = Installed(GetType(MemeParts.MemePlugIn), True)
        ' The meme plug-in adds no slide-out.
        Assert.Empty(OutOf(Meme))
        ' Convert to > Meme, as a picture's menu offers it.
        Dim Picture As String = Path.Combine(Home, "Sunset.png")
        Using Drawn As New Drawing.Bitmap(40, 30)
            Drawn.Save(Picture, Drawing.Imaging.ImageFormat.Png)
        End Using
        ' Make returns the folder it built, named after the picture with a .meme extension and
        ' holding the page and a copy of the picture.
        Dim Made As String = FileConversions.For_(Picture).Single(Function(One) One.Caption = "Meme").Make(Picture)
        Assert.Equal("Sunset.meme", Path.GetFileName(Made))
        Assert.True(File.Exists(Path.Combine(Made, "Meme.html")))
        Assert.True(File.Exists(Path.Combine(Made, "Original.png")))
        ' The folder is the meme editor's; a canvas chosen on its Meme panel is remembered.
        Dim Editor As Document_Base = Document_Type_Registry.CreateFor(New FileItem(Made))
        Assert.IsType(Of MemeParts.Document_Meme)(Editor)
        Dim Panel As MemeParts.MemePanel = Within(Editor.Display).OfType(Of MemeParts.MemePanel).Single()
        Dim Canvas As ComboBox = Within(Panel).OfType(Of ComboBox).Single()
        ' Setting the index at once writes the choice file, and index 2 is read back as the wide
        ' canvas.
        Canvas.SelectedIndex = 2
        Dim Choices As String = File.ReadAllText(Path.Combine(DataOf(Meme), "Choices.json"))
        Assert.Contains("""Canvas"":""wide""", Choices)
    End Sub

    ''' <summary>
    ''' Stores letters and a look, then checks what is kept and how a stored look is laid over a new
    ''' one.
    ''' </summary>
    <Fact>
    Public Sub MemeMemoryKeepsOnlySafeLettersAndLaysTheLookOver()
        MemeParts.MemeMemory.Folder = Home
        ' Forget here clears what earlier runs stored in this folder.
        MemeParts.MemeMemory.Forget()
        MemeParts.MemeMemory.RememberLetters(New Dictionary(Of String, String) From {
            {"color", "red"}, {"font-size", "40px"}, {"shadow", "x}<script>"}, {" ", "blue"}})
        MemeParts.MemeMemory.RememberLook(New MemeParts.MemeLook With {.Canvas = "picture", .Color1 = "#112233"})
        MemeParts.MemeMemory.Forget()
        ' The choices are read after the second Forget, and of the four letters given, only
        ' "color" is kept.
        Assert.Equal({"color"}, MemeParts.MemeMemory.Choices().Letters.Keys)
        Dim Look As New MemeParts.MemeLook With {.Canvas = "square"}
        ' Canvas keeps "square", which Look already held, while Color1, left unset on Look, is
        ' filled from the stored look.
        MemeParts.MemeMemory.Apply(Look, True)
        Assert.Equal({"square", "#112233"}, {Look.Canvas, Look.Color1})
    End Sub

End Class
