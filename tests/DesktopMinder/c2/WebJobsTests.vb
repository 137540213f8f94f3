Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports DesktopMinder
Imports FenreVel
Imports Xunit

''' <summary>
''' The search drawer, bookmarks, website folders, their pages, colors and search, a page's own
''' look, and Upload, as the program does them. A website is made in a temporary folder
''' for each test: a Visual Basic web project with a Contents folder of pages.
''' </summary>
Public Class WebJobsTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder under the temporary path, deleted by Dispose.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "WebJobsTests-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' This is the website's root, holding Contents, Web.config and TrySite.vbproj.
    ''' </summary>
    Private ReadOnly Site As String = Path.Combine(Folder, "TrySite")
    Private ReadOnly Owner As New Form With {.ShowInTaskbar = False, .ClientSize = New Drawing.Size(1000, 650)}
    Private ReadOnly Host As New Document_Host With {.Dock = DockStyle.Fill}
    ''' <summary>
    ''' These are the previous values of HOME, XDG_DATA_HOME and XDG_CONFIG_HOME, restored by
    ''' Dispose. Nothing restores an unset variable as unset.
    ''' </summary>
    Private ReadOnly Kept As New Dictionary(Of String, String)
    ''' <summary>
    ''' The preferences path is saved before the constructor points it into the temporary folder.
    ''' </summary>
    Private ReadOnly WasPreferences As String = Preferences.FilePath
    Private ReadOnly WasContext As SynchronizationContext = SynchronizationContext.Current

    Public Sub New()
        ' The user's own folders are in the temporary folder.
        For Each Named In {"HOME", "XDG_DATA_HOME", "XDG_CONFIG_HOME"}
            Kept(Named) = Environment.GetEnvironmentVariable(Named)
            ' Each variable is pointed at a subfolder named after it, e.g. HOME at Folder\HOME.
            ' These folders are not created here.
            Environment.SetEnvironmentVariable(Named, Path.Combine(Folder, Named))
        Next
        Preferences.FilePath = Path.Combine(Folder, "Preferences.dmini")
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        ' Three pages are made: Home at the root of Contents, with About and News beneath it.
        Page(Path.Combine(Site, "Contents"), "Home", "Welcome to the try site.")
        Page(Path.Combine(Site, "Contents", "About"), "About", "About the gardeners of Kew.")
        Page(Path.Combine(Site, "Contents", "News"), "News", "Fresh tulips arrived today.")
        File.WriteAllText(Path.Combine(Site, "Web.config"), "<?xml version=""1.0""?>" & vbCrLf & "<configuration />" & vbCrLf)
        ' The project lists each page's Default.aspx as Content, with a backslash path relative to
        ' the site. A new page is later expected to be added in the same form.
        File.WriteAllText(Path.Combine(Site, "TrySite.vbproj"),
            "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf &
            "<Project ToolsVersion=""15.0"" xmlns=""http://schemas.microsoft.com/developer/msbuild/2003"">" & vbCrLf &
            "  <ItemGroup>" & vbCrLf &
            "    <Content Include=""Contents\Default.aspx"" />" & vbCrLf &
            "    <Content Include=""Contents\About\Default.aspx"" />" & vbCrLf &
            "    <Content Include=""Contents\News\Default.aspx"" />" & vbCrLf &
            "    <Content Include=""Web.config"" />" & vbCrLf &
            "  </ItemGroup>" & vbCrLf & "</Project>" & vbCrLf)
        Owner.Controls.Add(Host)
        Owner.Show()
        ' Every 50 ms, any visible message box is recorded in Told and answered OK, so no box can
        ' block a test, and tests can check that none appeared.
        Dim Ticks As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler Ticks.Tick,
            Sub()
                ' ToList takes a snapshot first, because setting DialogResult closes the box and
                ' changes OpenForms while it would otherwise be enumerated.
                For Each Box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(F) F.GetType().Name = "MessageBoxForm" AndAlso F.Visible).ToList()
                    ' The box's text is read from a non-public field by reflection.
                    Told.Add(CStr(Box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Box)))
                    Box.DialogResult = DialogResult.OK
                Next
            End Sub
        Ticks.Start()
        ' The timer lives as long as the form and is disposed with it.
        AddHandler Owner.Disposed, Sub() Ticks.Dispose()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The form goes first, so its documents are closed before the site's cached state is
        ' forgotten and its folder deleted.
        Owner.Dispose()
        WebSite_Basic.Forget(Site)
        Websites.Forget(Site)
        Preferences.FilePath = WasPreferences
        For Each Named In Kept
            Environment.SetEnvironmentVariable(Named.Key, Named.Value)
        Next
        ' Any failure to delete is swallowed, so files still held open do not fail teardown.
        Try : Directory.Delete(Folder, True) : Catch : End Try
        SynchronizationContext.SetSynchronizationContext(WasContext)
    End Sub

    ''' <summary>A page of the site: a folder with its Default.aspx, of the shape the site's pages have.</summary>
    Private Shared Sub Page(Where As String, Title As String, Words As String)
        ' Title and Words are placed into the page text as they are, with Title inside a quoted VB
        ' string, so neither should contain a double quote.
        Directory.CreateDirectory(Where)
        File.WriteAllText(Path.Combine(Where, "Default.aspx"),
            "<%@ Page Language=""vb"" AutoEventWireup=""false"" MasterPageFile=""~/Design/Site.Master"" CodeBehind=""~/Design/Site.Master.vb"" %>" & vbCrLf &
            "<%@ MasterType VirtualPath=""~/Design/Site.Master"" %>" & vbCrLf &
            "<script runat=""server"">" & vbCrLf & vbTab & "Public ThisPage As NorbeniaWeb.SiteMaster" & vbCrLf &
            vbTab & "Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load" & vbCrLf &
            vbTab & vbTab & "ThisPage = CType(Me.Master, NorbeniaWeb.SiteMaster)" & vbCrLf & vbTab & vbTab & "With ThisPage" & vbCrLf &
            vbTab & vbTab & vbTab & ".Properties.Title = """ & Title & """" & vbCrLf &
            vbTab & vbTab & "End With" & vbCrLf & vbTab & "End Sub" & vbCrLf & "</script>" & vbCrLf &
            "<asp:Content ContentPlaceHolderID=""MainContent"" runat=""server"">" & vbCrLf & "<p>" & Words & "</p>" & vbCrLf & "</asp:Content>" & vbCrLf)
    End Sub

    ''' <summary>What the message boxes that came up said; each is answered OK.</summary>
    Private ReadOnly Told As New List(Of String)

    ''' <summary>
    ''' Walks a menu path one caption per level. For example, ("Upload", "Page") finds Upload among
    ''' Items, then Page among Upload's DropDownItems. When a caption is missing, it fails listing
    ''' the captions present at that level. Captions must hold at least one caption, since
    ''' Captions(0) is read first.
    ''' </summary>
    Private Shared Function Item(Items As IEnumerable(Of ToolStripItem), ParamArray Captions As String()) As ToolStripMenuItem
        Dim Found As ToolStripMenuItem = Items.OfType(Of ToolStripMenuItem)().FirstOrDefault(Function(I) I.Text = Captions(0))
        Assert.True(Found IsNot Nothing, "No " & Captions(0) & " in the menu: " & String.Join(", ", Items.Select(Function(I) I.Text)))
        If Captions.Length = 1 Then Return Found
        Return Item(Found.DropDownItems.Cast(Of ToolStripItem)(), Captions.Skip(1).ToArray())
    End Function

    ''' <summary>The website, opened in a view as a folder of the desktop is.</summary>
    Private Function Opened() As Document_Website
        ' The site folder is opened as a directory item, as a desktop folder is.
        Dim Opening = Host.OpenDocument(New FileItem(New DirectoryInfo(Site)))
        Assert.True(Minder.Pumped(Function() Opening.IsCompleted) AndAlso Opening.Result, "The website did not open.")
        Dim Made = DirectCast(Host.CurrentDocument, Document_Website)
        ' The site is treated as read only when Reading is False and SiteModel is no longer
        ' Nothing.
        Assert.True(Minder.Pumped(Function() Not Made.Reading AndAlso Made.SiteModel() IsNot Nothing), "The website was not read.")
        Return Made
    End Function

    ''' <summary>The boxes of the chart's row under a box, once the box is opened.</summary>
    Private Shared Function Under(Chart As OrgChart, Box As ChartNode) As List(Of String)
        ' Opening the box is expected to fill Children. The captions come back in the chart's
        ' order.
        Chart.Open(Box)
        Assert.True(Minder.Pumped(Function() Box.Children IsNot Nothing AndAlso Box.Children.Count > 0), Box.Caption & " shows no pages.")
        Return Box.Children.Select(Function(C) C.Caption).ToList()
    End Function

    ''' <summary>Every control within a control.</summary>
    Private Shared Function Shown(Within As Control) As IEnumerable(Of Control)
        ' Returns the controls in depth-first order: each child, then everything inside it,
        ' recursively.
        Return Within.Controls.Cast(Of Control)().SelectMany(Function(C) {C}.Concat(Shown(C)))
    End Function

    <Fact>
    Public Sub TheSearchDrawerPutsTheWordsInTheEnginesAddress()
        ' An engine of the test's own among the user's, chosen as the drawer's list chooses it.
        Dim Named As String = "Try " & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim Said As String = ""
        ' Create is expected to return a non-empty string. Said is later handed to Delete in
        ' Finally.
        Assert.NotEqual("", SearchEngines.Create(Named, "https://search.example/find?q={searchTerms}", Said))
        Try
            SearchEngines.CurrentName = Named
            Dim Pane As New SearchPane(Nothing) With {.Dock = DockStyle.Fill}
            Owner.Controls.Add(Pane)
            ' The drawer starts with the words it has: none.
            Minder.Pumped(Function() False, 1)
            Assert.Equal(Named, Pane.InUse.Name)
            ' Single fails if the pane holds no text box, or more than one.
            Dim Words As TextBox = Shown(Pane).OfType(Of TextBox)().Single()
            Words.Text = "tulips & roses"
            ' Enter pressed in the box, as the box hands its key on.
            GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Words, {New KeyEventArgs(Keys.Enter)})
            ' Without a browser engine the page keeps the address it is to show.
            Assert.Equal("https://search.example/find?q=tulips%20%26%20roses",
                         GetType(SearchPane).GetField("Wanted", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Pane))
        Finally
            SearchEngines.Delete(SearchEngines.All().Single(Function(E) E.Name = Named), Said)
        End Try
    End Sub

    <Fact>
    Public Sub ABrowsersBookmarksBecomeShortcutsOnADesktop()
        ' On Unix, .NET takes LocalApplicationData from XDG_DATA_HOME, which the constructor
        ' pointed into the temporary folder.
        Dim Store As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Google", "Chrome", "User Data", "Default")
        Directory.CreateDirectory(Store)
        ' The bookmark bar holds one link and a Plants folder with one link, so two links in all.
        File.WriteAllText(Path.Combine(Store, "Bookmarks"),
            "{""roots"":{""bookmark_bar"":{""type"":""folder"",""name"":""Bookmarks bar"",""children"":[" &
            "{""type"":""url"",""name"":""Kew Gardens"",""url"":""https://www.kew.org/""}," &
            "{""type"":""folder"",""name"":""Plants"",""children"":[{""type"":""url"",""name"":""Tulips"",""url"":""https://example.org/tulips""}]}]}}}")
        ' As the Internet desktop brings them in.
        Dim Chrome = Bookmarks.Known().Single(Function(B) B.Name = "Google Chrome")
        Assert.True(Chrome.Installed)
        Dim Desktop As String = Path.Combine(Folder, "Internet")
        ' Two are written, one per link. Plants is not counted and becomes a subfolder holding
        ' Tulips.url.
        Assert.Equal(2, Bookmarks.Written(Desktop, Bookmarks.Consolidated({Chrome})))
        Dim Shortcuts = Directory.GetFiles(Desktop, "*.url", SearchOption.AllDirectories)
        Assert.Equal("https://example.org/tulips", UrlFile.Value(Shortcuts.Single(Function(F) F.EndsWith("Tulips.url")), "URL"))
        Assert.Equal("Plants", Path.GetFileName(Path.GetDirectoryName(Shortcuts.Single(Function(F) F.EndsWith("Tulips.url")))))
        ' Brought in again, nothing is written twice.
        Assert.Equal(0, Bookmarks.Written(Desktop, Bookmarks.Consolidated({Chrome})))
    End Sub

    <Fact>
    Public Sub AWebsiteShowsItsPagesAndAPageIsAddedAndMoved()
        Dim Website As Document_Website = Opened()
        ' The chart is read as the user sees it: the Contents box, then the boxes under it.
        Dim Chart = DirectCast(Website.ChartControl(), OrgChart)
        Dim Contents As ChartNode = Chart.Roots.Single(Function(R) R.Caption = "Contents")
        ' About and News are expected in that order.
        Assert.Equal({"About", "News"}, Under(Chart, Contents))
        ' New Child Page asks for the title.
        Dim WasAsking = Document_Website.Asking
        ' Asking is a Shared hook. It is replaced to answer "Our Team" without a dialog and
        ' restored in Finally even if the click throws.
        Document_Website.Asking = Function(Words, Title, Was) "Our Team"
        Try
            ' Children(0) is About, so the new page goes under About.
            Item(Website.MenuFor(Contents.Children(0)).Items.Cast(Of ToolStripItem)(), "New Child Page...").PerformClick()
        Finally
            Document_Website.Asking = WasAsking
        End Try
        ' The title "Our Team" is expected to become the folder Our_Team, with the space replaced
        ' by an underscore.
        Dim Team As String = Path.Combine(Site, "Contents", "About", "Our_Team")
        ' The wait ends when the project file names the new page, which is taken as the sign that
        ' the page was made.
        Assert.True(Minder.Pumped(Function() File.ReadAllText(Path.Combine(Site, "TrySite.vbproj")).Contains("Our_Team")), "The page was not made.")
        Assert.Contains(".Properties.Title = ""Our Team""", File.ReadAllText(Path.Combine(Team, "Default.aspx")))
        Assert.Contains("Contents\About\Our_Team\Default.aspx", File.ReadAllText(Path.Combine(Site, "TrySite.vbproj")))
        ' News is moved before About: the pages are numbered, their folders stay.
        Item(Website.MenuFor(Contents.Children.Single(Function(C) C.Caption = "News")).Items.Cast(Of ToolStripItem)(), "Move Earlier").PerformClick()
        ' Order reads the names of the page folders under Contents in the order the site model
        ' lists them.
        Dim Order As Func(Of String()) = Function() Website.SiteModel().PagesUnder(Path.Combine(Site, "Contents")).Select(Function(P) Path.GetFileName(P)).ToArray()
        ' The wait also stops as soon as a message box has appeared, so a failed move surfaces
        ' through Told without waiting out the full time.
        Minder.Pumped(Function() Order().SequenceEqual({"News", "About"}) OrElse Told.Count > 0)
        Assert.Empty(Told)
        Assert.Equal({"News", "About"}, Order())
        ' Only the order changes; the News folder keeps its name and place.
        Assert.True(Directory.Exists(Path.Combine(Site, "Contents", "News")))
    End Sub

    <Fact>
    Public Sub ASitesColorsAreWrittenAndItsPagesSearched()
        Dim Styles As String = Path.Combine(Site, "Design", "Styles")
        Directory.CreateDirectory(Styles)
        Dim Colors As String = Path.Combine(Styles, "SiteColors.css")
        Dim Palette As New Text.StringBuilder(":root {" & vbCrLf)
        ' Four slots of five shades each give twenty variables, all set to the same gray.
        For Each Slot In {"Primary", "Secondary", "Tertiary", "Complement"}
            For Shade = 0 To 4
                Palette.Append("    --" & Slot & Shade & ": #808080;" & vbCrLf)
            Next
        Next
        ' PageBack and Heading only refer to other variables, so a change of hue should leave them
        ' as references.
        Palette.Append("    --PageBack: var(--Primary4);" & vbCrLf & "    --Heading: var(--Primary0);" & vbCrLf & "}" & vbCrLf)
        File.WriteAllText(Colors, Palette.ToString())
        Dim Website As Document_Website = Opened()
        ' View > Colors brings out the site's colors; a new hue is written to its file.
        Item(Website.ViewMenu().Items.Cast(Of ToolStripItem)(), "Colors").PerformClick()
        ' The panel's type is Friend, so it is found by type name among every control on the form,
        ' and Single requires exactly one.
        Dim Panel As Control = Shown(Owner).Single(Function(C) C.GetType().Name = "ColorPanel")
        Assert.Equal(Colors, Panel.GetType().GetProperty("FilePath").GetValue(Panel))
        ' The panel is the program's own (Friend): its wheel is turned as its hue is set.
        Panel.GetType().GetMethod("SetHue").Invoke(Panel, {120.0, 0.6})
        ' Flush is called before the file is read, so the new hue is on disk when checked.
        Panel.GetType().GetMethod("Flush").Invoke(Panel, Nothing)
        Dim Written As String = File.ReadAllText(Colors)
        ' Primary0 must no longer be gray, while Heading still refers to it.
        Assert.DoesNotContain("--Primary0: #808080", Written)
        Assert.Contains("--Heading: var(--Primary0);", Written)
        ' Search finds the pages that hold the words.
        Website.OpenSearch()
        ' Only the News page holds the word "tulips", so one page is expected.
        Dim Found = Website.SearchBox.Ask(New SiteQuestion With {.Pattern = "tulips", .Places = SitePlaces.Text})
        Assert.True(Minder.Pumped(Function() Found.IsCompleted))
        Assert.Equal(1, Found.Result)
        Assert.Equal("News", Website.SearchBox.Hits.Single().Title)
        Website.SearchBox.Close()
    End Sub

    <Fact>
    Public Sub APagesBannerIsWrittenToItsCustomizeCss()
        Dim News As String = Path.Combine(Site, "Contents", "News")
        ' An 8 by 8 PNG is saved in the News folder, so the banner name refers to a file that
        ' exists.
        Using Picture As New Drawing.Bitmap(8, 8)
            Picture.Save(Path.Combine(News, "banner.png"), Drawing.Imaging.ImageFormat.Png)
        End Using
        ' What the page editor's Banner box writes for the page's folder.
        Assert.Equal("", CustomizeCss.Apply(News, CustomizeCss.Look.Banner, "banner.png"))
        Dim Sheet As String = File.ReadAllText(Path.Combine(News, CustomizeCss.SheetName))
        Assert.Contains("url('banner.png')", Sheet)
        Assert.Equal("banner.png", CustomizeCss.Named(News, CustomizeCss.Look.Banner))
        ' Cleared, the picture goes and the rest of the sheet stays.
        Assert.Equal("", CustomizeCss.Apply(News, CustomizeCss.Look.Banner, ""))
        Assert.Equal("", CustomizeCss.Named(News, CustomizeCss.Look.Banner))
    End Sub

    <Fact>
    Public Sub UploadPageSendsThePageToTheHostAccountsPlace()
        ' Web Deploy's stand-in is chosen as the helper; the host keeps its sites in a folder here.
        Preferences.HelperPath("webdeploy") = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "msdeploy.exe"))
        Dim Hosted As String = Path.Combine(Folder, "Host")
        Directory.CreateDirectory(Hosted)
        ' Server is a local folder, so what is uploaded can be checked on disk.
        Dim Account As New HostAccount(Site) With {.Server = Hosted, .SiteName = "trysite", .UserName = "gardener", .Password = "tulip-secret"}
        Assert.Equal("", Account.Save())
        ' Reading the account back for the site must report it Complete before uploading.
        Assert.True(HostAccount.Of_(Site).Complete)
        Dim About As String = Path.Combine(Site, "Contents", "About")
        ' Upload > Page is taken from the menu built for the About folder.
        Item(HostUploadVerbs.SiteItems(Site, Owner, About), "Upload", "Page").PerformClick()
        Dim Arrived As String = Path.Combine(Hosted, "trysite", "Contents", "About", "Default.aspx")
        ' The wait allows up to 60 and needs both the file in place and no upload still under way.
        Assert.True(Minder.Pumped(Function() File.Exists(Arrived) AndAlso Not HostUpload.UnderWay, 60), "The page did not reach the host's folder.")
        Assert.Equal(File.ReadAllText(Path.Combine(About, "Default.aspx")), File.ReadAllText(Arrived))
        ' Only the page went.
        Assert.False(File.Exists(Path.Combine(Hosted, "trysite", "Contents", "News", "Default.aspx")))
    End Sub

End Class
