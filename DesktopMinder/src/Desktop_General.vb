' Builds a general desktop page: a collapsible strip of file panes along the left edge beside a
' document area that hosts document views. InitializeComponent creates and styles the viewers,
' with the library folders styled through Library, and BuildLaunchers then wraps each viewer in a
' strip panel, attaches its menus, hooks selection events and names the tabs. The Open methods
' first make this desktop the selected tab, then ask the active view to open a typed document, and
' report any exception as a False task. ShelfFor picks a writable folder from the open panes for a
' file, falling back to the desktop folder.
Imports FenreVel

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Desktop_General
    Inherits Desktop_Base

    'Required by the Visual Basic Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Shared by the strip and by every viewer it holds, so the panes all switch translucency
    ''' together.
    ''' </summary>
    Private Const TranslucentPanes As Boolean = True
    ''' <summary>
    ''' Besides setting pane opacity, this value is the document area's bottom padding, so changing
    ''' it from 40 also moves the document area's bottom edge by the same number of pixels.
    ''' </summary>
    Private Const PaneOpacity As Integer = 40

    Friend WithEvents Panes As SlideBox
    Friend WithEvents ThisPC As DriveViewer
    Friend WithEvents PublicDesktop As FileViewer
    Friend WithEvents DesktopItems As FileViewer
    Friend WithEvents MyDocuments As FileViewer
    Friend WithEvents MyPictures As FileViewer
    Friend WithEvents MyVideos As FileViewer
    Friend WithEvents MyMusic As FileViewer
    Friend WithEvents MyDownloads As FileViewer
    Friend WithEvents WindowsSettings As FileViewer
    Friend WithEvents PIM As FileViewer
    Friend WithEvents Soundfonts As FileViewer
    Friend WithEvents DocumentArea As Panel
    Friend WithEvents Recycled As RecycleViewer

    Private ReadOnly NamedTabs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Private _DesktopFolder As System.IO.DirectoryInfo
    Dim ItemsTurn As Integer
    Private _Restored As Boolean

    Public MyDesktops As Desktop_Tabs

    Private Wallpaper As Image
    Private KeptLayout As Action
    Private ReadOnly GoneMeanwhile As New List(Of String)
    Private ReadOnly ViewList As New List(Of Document_Host)
    Private LastView As Document_Host
    Private Awake As Boolean
    Private Trickling As Boolean
    Private Warmed As Boolean, AfterWarm As Action
    Private Shared ReadOnly Living As New List(Of Desktop_General)
    Private _PendingButterfly As Butterflies.Note
    ''' <summary>
    ''' Like the other lookup tables here, its keys compare without regard to case, so "PIM" and
    ''' "pim" reach the same entry.
    ''' </summary>
    Private ReadOnly FolderPanes As New Dictionary(Of String, SlidePanel)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Looks As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Forgotten As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly FolderTints As New Dictionary(Of String, Color)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly Dice As New System.Random
    ''' <summary>
    ''' Sixteen pastel colours, public and shared across every desktop instance.
    ''' </summary>
    Public Shared ReadOnly LauncherPalette As Color() = {
        Color.FromArgb(255, 214, 214), Color.FromArgb(255, 226, 190),
        Color.FromArgb(255, 244, 180), Color.FromArgb(226, 244, 186),
        Color.FromArgb(196, 240, 208), Color.FromArgb(196, 238, 236),
        Color.FromArgb(196, 224, 248), Color.FromArgb(206, 206, 255),
        Color.FromArgb(226, 200, 255), Color.FromArgb(250, 204, 232),
        Color.FromArgb(240, 216, 200), Color.FromArgb(214, 230, 200),
        Color.FromArgb(220, 220, 236), Color.FromArgb(248, 232, 200),
        Color.FromArgb(200, 236, 224), Color.FromArgb(236, 210, 220)}
    Private Clicked As IList(Of FileItem)
    Private Stale As Boolean
    Private SubjectSource As Document_Host
    Private InspectWait As Timer
    Private InspectPane As FileViewer
    Private InspectPressed As Long
    Private Const StaysWords As String = "Items and This PC always stay on the strip."
    Private ReadOnly Kept As New List(Of String), Dropped As New List(Of String), Raised As New List(Of String)
    ''' <summary>
    ''' These strings match the Name values that InitializeComponent gives four of the library
    ''' viewers.
    ''' </summary>
    Private Shared ReadOnly Asleep As String() = {"MyDownloads", "PIM", "Soundfonts", "WindowsSettings"}
    Private Const Between As String = "|"
    Private Const OlderKeptName As String = "Desktop Minder Background"
    Public Const KeptEnding As String = ".dm"

    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Restored As Boolean
        Get
            Return _Restored
        End Get
        Set(value As Boolean)
            _Restored = value
        End Set
    End Property

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                ' Runs only on an explicit dispose, and before the base class tears the form down.
                Frame.Reclaim(Me)
            End If
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' In the Finally block so the base dispose still runs if Reclaim or the components
            ' dispose throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Panes = New SlideBox()
        ThisPC = New DriveViewer()
        PublicDesktop = New FileViewer()
        DesktopItems = New FileViewer()
        MyDocuments = New FileViewer()
        MyPictures = New FileViewer()
        MyVideos = New FileViewer()
        MyMusic = New FileViewer()
        MyDownloads = New FileViewer()
        WindowsSettings = New FileViewer()
        PIM = New FileViewer()
        Soundfonts = New FileViewer()
        DocumentArea = New Panel()
        Recycled = New RecycleViewer()
        SuspendLayout()
        ' 
        ' Panes
        ' 
        Panes.Edge = SlideBox.Edges.Left
        Panes.StripThickness = 20
        Panes.StripColor = SystemColors.Menu
        Panes.PanelExtent = 254
        Panes.AllowCollapse = True
        Panes.Name = "Panes"
        Panes.Translucent = TranslucentPanes
        Panes.Opacity = PaneOpacity
        ' 
        ' ThisPC
        ' 
        ThisPC.BackColor = Color.FromArgb(CByte(196), CByte(220), CByte(240))
        ThisPC.Dock = DockStyle.Fill
        ThisPC.MultiSelect = False
        ThisPC.Name = "ThisPC"
        ThisPC.Translucent = TranslucentPanes
        ThisPC.Opacity = PaneOpacity
        ThisPC.TabIndex = 7
        ' 
        ' PublicDesktop
        ' 
        PublicDesktop.BackColor = Color.FromArgb(CByte(255), CByte(214), CByte(214))
        PublicDesktop.Dock = DockStyle.Fill
        PublicDesktop.MultiSelect = True
        PublicDesktop.Name = "PublicDesktop"
        PublicDesktop.Translucent = TranslucentPanes
        PublicDesktop.Opacity = PaneOpacity
        PublicDesktop.TabIndex = 0
        ' 
        ' DesktopItems
        ' 
        DesktopItems.BackColor = Color.FromArgb(CByte(190), CByte(212), CByte(255))
        DesktopItems.Dock = DockStyle.Fill
        DesktopItems.MultiSelect = True
        DesktopItems.Name = "DesktopItems"
        DesktopItems.Translucent = TranslucentPanes
        DesktopItems.Opacity = PaneOpacity
        DesktopItems.TabIndex = 1
        ' 
        ' MyDocuments
        ' 
        Library(MyDocuments, "MyDocuments", Color.FromArgb(CByte(226), CByte(242), CByte(180)), 8)
        ' 
        ' MyPictures
        ' 
        Library(MyPictures, "MyPictures", Color.FromArgb(CByte(255), CByte(200), CByte(226)), 9)
        ' 
        ' MyVideos
        ' 
        Library(MyVideos, "MyVideos", Color.FromArgb(CByte(214), CByte(196), CByte(255)), 10)
        ' 
        ' MyMusic
        ' 
        Library(MyMusic, "MyMusic", Color.FromArgb(CByte(190), CByte(240), CByte(205)), 11)
        ' 
        ' MyDownloads
        ' 
        Library(MyDownloads, "MyDownloads", Color.FromArgb(CByte(196), CByte(236), CByte(232)), 12)
        ' 
        ' WindowsSettings
        ' 
        Library(WindowsSettings, "WindowsSettings", Color.FromArgb(CByte(206), CByte(224), CByte(244)), 13)
        WindowsSettings.Catalog = True
        ' 
        ' PIM
        ' 
        Library(PIM, "PIM", Color.FromArgb(CByte(236), CByte(224), CByte(200)), 14)
        PIM.Catalog = True
        ' 
        ' Soundfonts
        ' 
        Library(Soundfonts, "Soundfonts", Color.FromArgb(CByte(222), CByte(206), CByte(240)), 15)
        ' 
        ' Recycled
        ' 
        Recycled.BackColor = Color.Gainsboro
        Recycled.Dock = DockStyle.Fill
        Recycled.MultiSelect = True
        Recycled.Name = "Recycled"
        Recycled.Translucent = TranslucentPanes
        Recycled.Opacity = PaneOpacity
        Recycled.TabIndex = 6
        ' 
        ' DocumentArea
        ' 
        DocumentArea.Dock = DockStyle.Fill
        DocumentArea.Name = "DocumentArea"
        DocumentArea.Padding = New Padding(0, 0, 10, PaneOpacity)
        DocumentArea.BackColor = Color.Transparent
        Dim NewView = AddView()
        NewView.Name = "Documents"
        NewView.TabIndex = 4
        ' 
        ' Desktop_General
        ' 
        BackColor = Color.Transparent
        BackgroundImageLayout = ImageLayout.None
        Size = New Size(857, 454)
        Controls.Add(DocumentArea)
        Controls.Add(Panes)
        ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' The order of the calls below sets the order in which panels are added to the strip; the True
    ''' argument is passed on as AddPanel's second parameter.
    ''' </summary>
    Private Sub BuildLaunchers()
        SuspendLayout()
        AddPane("Items", DesktopItems)
        AddPane("File Cabinet", MyDocuments)
        AddPane("Pictures", MyPictures)
        AddPane("Videos", MyVideos)
        AddPane("Music", MyMusic)
        AddPane("Downloads", MyDownloads)
        AddPane("PIM", PIM)
        AddPane("Soundfonts", Soundfonts)
        AddPane("This PC", ThisPC, True)
        AddPane("General", PublicDesktop, True)
        AddBin("Recycle Bin", Recycled)
        AddPane("Windows Settings", WindowsSettings, True)
        ' Runs only after every pane has been added, so the selection handlers are hooked once the
        ' panes are in place.
        WatchTheSubject()
        NameTabsByContents()
        ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' If ActiveView is Nothing, the resulting exception is caught and the caller gets False
    ''' instead of an error.
    ''' </summary>
    Public Function OpenClaude() As Task(Of Boolean)
        Try
            ' The tab is switched first so that the document opens in the desktop the user is
            ' looking at.
            If MyDesktops IsNot Nothing AndAlso MyDesktops.SelectedTab IsNot Me Then
                MyDesktops.SelectedTab = Me
            End If
            ' The FileItem has no path; it only carries the "Claude" name into the document host.
            Return ActiveView.OpenDocument(New FileItem("Claude", "", Nothing, "Claude", Nothing), GetType(Document_Claude), Nothing)
        Catch Ex As Exception
            Return Task.FromResult(False)
        End Try
    End Function

    Public Function OpenHelp(Topic As String) As Task(Of Boolean)
        Try
            If MyDesktops IsNot Nothing AndAlso MyDesktops.SelectedTab IsNot Me Then
                MyDesktops.SelectedTab = Me
            End If
            Dim View As Document_Host = ActiveView
            If View Is Nothing Then
                Return Task.FromResult(False)
            End If
            ' Fallback order for an empty topic: the open document's HelpTopic, then "Desktops".
            ' For example, with no document open and Topic "", WantedTopic becomes "Desktops".
            Dim WantedTopic As String = Topic
            If String.IsNullOrEmpty(WantedTopic) Then
                WantedTopic = If(View.CurrentDocument Is Nothing, "", View.HelpTopic)
                If String.IsNullOrEmpty(WantedTopic) Then
                    WantedTopic = "Desktops"
                End If
            End If
            Dim HelpDocument = TryCast(View.CurrentDocument, Document_Help)
            If HelpDocument IsNot Nothing Then
                ' When Help is already showing, an empty Topic or "/" leaves its page as it is,
                ' but the call still returns True.
                If Topic <> "" AndAlso Topic <> "/" Then
                    HelpDocument.Show(WantedTopic)
                End If
                Return Task.FromResult(True)
            End If
            ' Set before OpenDocument because the page is handed over through a shared field, not
            ' as an argument, so the new help document must find it already there.
            Document_Help.Wanted = HelpPages.AddressOf_(WantedTopic)
            Return View.OpenDocument(New FileItem("Help", "", Nothing, "Help", Nothing), GetType(Document_Help), Nothing)
        Catch Ex As Exception
            Return Task.FromResult(False)
        End Try
    End Function

    Public Function OpenPasswords() As Task(Of Boolean)
        Try
            ' The file is ensured before the tab switch, so if no password file can be had, the
            ' selected tab stays unchanged.
            Dim PasswordFile As String = Document_Passwords.EnsureFile()
            If PasswordFile = "" Then
                Return Task.FromResult(False)
            End If
            If MyDesktops IsNot Nothing AndAlso MyDesktops.SelectedTab IsNot Me Then
                MyDesktops.SelectedTab = Me
            End If
            Return ActiveView.OpenDocument(New FileItem(PasswordFile), GetType(Document_Passwords), Nothing)
        Catch Ex As Exception
            Return Task.FromResult(False)
        End Try
    End Function

    Public Shared Function OpenPasswordsHere() As Task(Of Boolean)
        Try
            ' Uses the first open Frame; with no Frame, or when its selected tab is not a
            ' Desktop_General, the result is False.
            Dim Host As Frame = Application.OpenForms.OfType(Of Frame)().FirstOrDefault()
            Dim Here = TryCast(Host?.Desktops.SelectedTab, Desktop_General)
            If Here IsNot Nothing Then
                Return Here.OpenPasswords()
            End If
        Catch Ex As Exception
        End Try
        Return Task.FromResult(False)
    End Function

    Public Function OpenPlayer() As Task(Of Boolean)
        Try
            If MyDesktops IsNot Nothing AndAlso MyDesktops.SelectedTab IsNot Me Then
                MyDesktops.SelectedTab = Me
            End If
            ' Same pattern as OpenClaude, with a pathless FileItem named "Jukebox".
            Return ActiveView.OpenDocument(New FileItem("Jukebox", "", Nothing, "Jukebox", Nothing), GetType(Document_Player), Nothing)
        Catch Ex As Exception
            Return Task.FromResult(False)
        End Try
    End Function

#Region "Pane Library"

    Private Sub AddBin(Caption As String, Bin As RecycleViewer)
        ' The recycle bin gets the recycle-specific pane menu instead of PaneMenu.Attach, and no
        ' OnStrip value is set for it.
        Dim Added As SlidePanel = Panes.AddPanel(Caption, True)
        With Added
            .BackColor = Bin.BackColor
            .Controls.Add(Bin)
            PaneMenu.AttachRecycle(Added, Bin)
            AttachStandardMenu(Added)
        End With
    End Sub

    ''' <summary>
    ''' Styling shared by the library viewers; Order becomes the TabIndex, which runs 8 to 15 for
    ''' the eight libraries.
    ''' </summary>
    Private Sub Library(Pane As FileViewer, Named As String, Tint As Color, Order As Integer)
        With Pane
            .BackColor = Tint
            .Dock = DockStyle.Fill
            .MultiSelect = True
            .Name = Named
            .Translucent = TranslucentPanes
            .Opacity = PaneOpacity
            .TabIndex = Order
        End With
    End Sub

#End Region


#Region "Pane Frame"

    Private Sub WatchTheSubject()
        For Each Pane In AllPanes
            AddHandler Pane.SelectionChanged, AddressOf Pane_Clicked
        Next
    End Sub

    Private Sub AddPane(Caption As String, Viewer As FileViewer, Optional AtEnd As Boolean = False)
        Dim Added As SlidePanel = Panes.AddPanel(Caption, AtEnd)
        With Added
            ' Copying the viewer's tint onto the panel keeps the panel's colour consistent around
            ' the docked viewer.
            .BackColor = Viewer.BackColor
            .Controls.Add(Viewer)
            PaneMenu.Attach(Added, Viewer, Nothing, Nothing)
            ' The viewer's Name is the key passed to Born, so renaming a viewer changes what Born
            ' receives.
            .OnStrip = Born(Viewer.Name)
            AttachStandardMenu(Added)
        End With
    End Sub

#End Region

    ''' <summary>
    ''' Finds the desktop that holds a control, or Nothing.
    ''' </summary>
    Public Shared Function Owning(Who As Control) As Desktop_General
        Dim Through As Control = Who
        ' Walks up the parent chain and stops at the first Desktop_General, which can be Who
        ' itself; a Who of Nothing, or a control that is not inside a desktop, gives Nothing.
        While Not Through Is Nothing AndAlso Not TypeOf Through Is Desktop_General
            Through = Through.Parent
        End While
        Return TryCast(Through, Desktop_General)
    End Function

    Public Function ShelfFor(Sample As String) As String
        Try
            Dim Shelves As New List(Of Integer)()
            With Me.Panes
                ' The selected pane is tried first, but only if it is open; the other open panes
                ' follow in OpenIndices order. For example, SelectedIndex 3 with OpenIndices {1,
                ' 3} gives the order 3, 1.
                Dim ShelfPos = .SelectedIndex
                If .OpenIndices.Contains(ShelfPos) Then
                    Shelves.Add(ShelfPos)
                End If
                Shelves.AddRange(.OpenIndices.Where(Function(Int) Int <> ShelfPos))
            End With
            ' Without an existing sample file, Sampled stays Nothing and the first writable folder
            ' is accepted without an Accepts check.
            Dim Sampled As System.IO.FileInfo = If(Sample <> "" AndAlso System.IO.File.Exists(Sample), New System.IO.FileInfo(Sample), Nothing)
            For Each ShelfNo In Shelves
                ' Guards against indices that do not match a current panel.
                If ShelfNo >= 0 AndAlso ShelfNo < Panes.Panels.Count Then
                    For Each Shelf In Panes.Panels(ShelfNo).Controls.OfType(Of FileViewer)()
                        ' Recycle bin and drive views are skipped because they do not stand for a
                        ' folder a file can be saved into.
                        If Not TypeOf Shelf Is RecycleViewer AndAlso Not TypeOf Shelf Is DriveViewer Then
                            Dim ThisShelf = Shelf.FolderPath
                            ' The folder must be non-empty, must exist and must be modifiable
                            ' before it can be offered.
                            If Not String.IsNullOrEmpty(ThisShelf) AndAlso IO.Directory.Exists(ThisShelf) AndAlso ShellFiles.CanModify(ThisShelf) Then
                                If Sampled Is Nothing OrElse Shelf.Accepts(Sampled) Then
                                    Return ThisShelf
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Catch Ex As Exception
        End Try
        ' Fallback: the desktop folder is recreated when it is missing; failures are swallowed, so
        ' its path is returned even if creation failed.
        Try
            If _DesktopFolder Is Nothing OrElse Not IO.Directory.Exists(DesktopFolderPath) Then
                CreateFolder()
            End If
        Catch Ex As Exception
        End Try
        Return DesktopFolderPath

    End Function

End Class
