Imports FenreVel

''' <summary>One folder's settings: a Desktop.dmini the folder keeps beside what it holds - Desktop Minder's to read and write in full. It names the kind of folder, when one has been chosen. Where desktop.ini - the standard Windows folder file - stands, the kind is also taken from its folder type, and the display name from it.</summary>
Public Class Folder_Settings

    ''' <summary>The settings file Desktop Minder reads and writes - kept beside what the folder holds.</summary>
    Private Const OurFile As String = "Desktop.dmini"

    ''' <summary>The file Windows keeps a folder's settings in - read, but never rewritten.</summary>
    Private Const WindowsFile As String = "desktop.ini"

    'The sections of the file
    Private Const FolderSection As String = "Folder"   'the kind of folder, how it looked
    Private Const ColumnsSection As String = "Columns" 'the fields a list of mail shows, in order
    Private Const WidthsSection As String = "Widths"   'the width a column was dragged to

    ''' <summary>
    ''' This holds Desktop.dmini only; desktop.ini is read through IniFile objects of its own and
    ''' never written.
    ''' </summary>
    Private ReadOnly Ours As IniFile
    Private ReadOnly Target As String

    'Values kept per item, by the item's name
    Private Const SoundEffectsSection As String = "SoundEffects"
    Private Const TablesSection As String = "Tables"
    Private Const WatchingSection As String = "Watching"

    'Only one file gets written at a time
    Private Shared ReadOnly SaveGate As New Object

    Private _FolderPath As String
    Public ReadOnly Property FolderPath As String
        Get
            Return _FolderPath
        End Get
    End Property

    Public Sub New(ByVal Folder As String)
        _FolderPath = Folder
        Target = IO.Path.Combine(Folder, OurFile)
        Ours = New IniFile(Target)
    End Sub

    ''' <summary>Whether a file's one of a folder's settings - and so turns a watch's noise off. A video folder's instructions, too, should no more call a watcher than Desktop Minder's own files.</summary>
    Public Shared Function IsSettingsFile(ByVal FullPath As String) As Boolean
        Try
            ' Only the file name is compared, so a file of that name counts in any folder.
            Return SettingsFiles.IsOurs(IO.Path.GetFileName(FullPath)) OrElse
                   String.Equals(IO.Path.GetFileName(FullPath), "Contacts.dmini", StringComparison.OrdinalIgnoreCase) OrElse
                   VideoFolder.IsInstructions(FullPath)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>The settings file in place for a folder, or nothing when there's none.</summary>
    Public Shared Function FileFor(ByVal Folder As String) As String
        Return SettingsFiles.Existing(Folder)
    End Function

    Public ReadOnly Property HasOverrides As Boolean
        Get
            ' Save treats Ours.Exists being False as nothing to keep.
            Return Ours.Exists
        End Get
    End Property

    ''' <summary>The kind of folder - chosen by hand, or taken from the "FolderType=" in desktop.ini; nothing, when it's left to its place on the desktop, as a new folder is.</summary>
    Public Function Kind() As String
        ' A kind chosen by hand wins over desktop.ini's folder type, and that over the chapters
        ' test.
        Dim Named As String = Ours.Value(FolderSection, "Kind")
        If Named <> "" Then Return Named
        'The kind given by a Windows folder type
        Dim Typed As String = WindowsFolderType()
        If Typed <> "" Then Return Typed
        'The General kind only when the folder holds chapters of a film
        If Chapters.HasChapters(FolderPath, "") Then Return "General"
        Return ""
    End Function

    ''' <summary>Sets (or, given nothing, clears) the chosen kind of folder.</summary>
    Public Sub SetKind(ByVal Value As String)
        If String.IsNullOrWhiteSpace(Value) Then
            Ours.Remove(FolderSection, "Kind")
        Else
            Ours.Value(FolderSection, "Kind") = Value
        End If
    End Sub

    ''' <summary>The kind this folder said itself to be - nothing, when it has none of its own.</summary>
    Public Function ChosenKind() As String
        ' Unlike Kind, this never looks at desktop.ini or the folder's contents.
        Return Ours.Value(FolderSection, "Kind")
    End Function

    ''' <summary>The names of the fields a list of mail shows, in the order they're shown - or nothing of its own when it follows the default.</summary>
    Public Function Columns() As List(Of String)
        ' Each name is trimmed and blanks are dropped, so "From, ,Subject" gives From and Subject;
        ' a column name can't hold a comma.
        Dim Chosen As String() = Ours.Value(ColumnsSection, "Visible").Split(",")
        If Chosen.Length = 0 Then Return New List(Of String)
        Return Chosen.Select(Function(C) C.Trim).Where(Function(C) C <> "").ToList
    End Function

    ''' <summary>Remembers the fields a list of mail is given, in the order they're shown - clearing what it was to nothing, to follow the default.</summary>
    Public Sub SetColumns(ByVal Chosen As IEnumerable(Of String))
        ' Chosen must not be Nothing; an empty list clears the setting, so the default applies.
        Dim Names As List(Of String) = Chosen.ToList
        If Names.Count = 0 Then
            Ours.Remove(ColumnsSection, "Visible")
        Else
            Ours.Value(ColumnsSection, "Visible") = String.Join(",", Names)
        End If
    End Sub

    ''' <summary>The width in pixels a column was last dragged to, or -1, when it's still its default.</summary>
    Public Function Width(ByVal Key As String) As Integer
        If String.IsNullOrWhiteSpace(Key) Then Return -1
        Dim Value As Integer
        ' A stored width that won't parse, or a negative one, reads as -1.
        If Integer.TryParse(Ours.Value(WidthsSection, Key).Trim, Value) AndAlso Value >= 0 Then Return Value
        Return -1
    End Function

    ''' <summary>Remembers the width in pixels a column has been dragged to.</summary>
    Public Sub SetWidth(ByVal Key As String, ByVal Width As Integer)
        ' A blank key or a negative width writes nothing and leaves any stored width as it was.
        If Not String.IsNullOrWhiteSpace(Key) AndAlso Width >= 0 Then Ours.Value(WidthsSection, Key) = Width.ToString
    End Sub

    ''' <summary>Whether a folder showed its hidden files; False when it was never said.</summary>
    Public Function ShowHidden() As Boolean
        Return Ours.BoolValue(FolderSection, "ShowHidden", False)
    End Function

    ''' <summary>Remembers whether a folder showed its hidden files; clearing it when it's False, as False's what it is when never said.</summary>
    Public Sub SetShowHidden(ByVal Value As Boolean)
        If Value Then
            ' Only True is written, so a folder left at its defaults has nothing here to save.
            Ours.Value(FolderSection, "ShowHidden") = Value.ToString
        Else
            Ours.Remove(FolderSection, "ShowHidden")
        End If
    End Sub

    ''' <summary>Whether a folder shows everything below it in one list; False when it was never said.</summary>
    Public Function Flattened() As Boolean
        Return Ours.BoolValue(FolderSection, "Flatten", False)
    End Function

    ''' <summary>Remembers whether a folder shows everything below it in one list; clearing it when it's False, as False's what it is when never said.</summary>
    Public Sub SetFlattened(ByVal Value As Boolean)
        If Value Then
            Ours.Value(FolderSection, "Flatten") = Value.ToString
        Else
            Ours.Remove(FolderSection, "Flatten")
        End If
    End Sub

    ''' <summary>Whether a folder's hidden everywhere round the desktop; False when it was never said.</summary>
    Public Function FolderHidden() As Boolean
        Return Ours.BoolValue(FolderSection, "FolderHidden", False)
    End Function

    ''' <summary>Remembers whether a folder's hidden everywhere round the desktop; clearing it when it's False, as False's what it is when never said.</summary>
    Public Sub SetFolderHidden(ByVal Value As Boolean)
        If Value Then
            Ours.Value(FolderSection, "FolderHidden") = Value.ToString
        Else
            Ours.Remove(FolderSection, "FolderHidden")
        End If
    End Sub

    ''' <summary>Whether a folder drops the items already watched from its list; False when it was never said.</summary>
    Public Function HideWatched() As Boolean
        Return Ours.BoolValue(FolderSection, "HideWatched", False)
    End Function

    ''' <summary>Remembers whether a folder drops the items already watched from its list.</summary>
    Public Sub SetHideWatched(ByVal Value As Boolean)
        ' False writes "All", which also clears OnlyWatched.
        SetWatchedMode(If(Value, "Hide", "All"))
    End Sub

    ''' <summary>Which items a folder lists by whether they've been watched - "Hide", just the unwatched; "Only", just the watched; "All", everything.</summary>
    Public Function WatchedMode() As String
        ' When both keys are set by hand, Hide wins.
        If Ours.BoolValue(FolderSection, "HideWatched", False) Then
            Return "Hide"
        ElseIf Ours.BoolValue(FolderSection, "OnlyWatched", False) Then
            Return "Only"
        Else
            Return "All"
        End If
    End Function

    ''' <summary>Remembers which items a folder lists by whether they've been watched, clearing what there's nothing to remember of.</summary>
    Public Sub SetWatchedMode(ByVal Mode As String)
        ' Both keys are rewritten on every call, so at most one is ever set; any mode other than
        ' Hide or Only, in any case, clears both and reads back as "All".
        If String.Equals(Mode, "Hide", StringComparison.OrdinalIgnoreCase) Then
            Ours.Value(FolderSection, "HideWatched") = "True"
        Else
            Ours.Remove(FolderSection, "HideWatched")
        End If
        If String.Equals(Mode, "Only", StringComparison.OrdinalIgnoreCase) Then
            Ours.Value(FolderSection, "OnlyWatched") = "True"
        Else
            Ours.Remove(FolderSection, "OnlyWatched")
        End If
    End Sub

    ''' <summary>Whether a folder shows its files' extensions - nothing, when it was never said and the PC's own setting holds.</summary>
    Public Function ShowExtensions() As Boolean?
        Dim Named As Boolean
        ' Boolean.TryParse takes True or False in any case; anything else reads as Nothing, so the
        ' PC's own setting applies.
        If Boolean.TryParse(Ours.Value(FolderSection, "ShowExtensions").Trim, Named) Then Return Named
        Return Nothing
    End Function

    ''' <summary>Remembers whether a folder shows its files' extensions - clearing it when given nothing at all.</summary>
    Public Sub SetShowExtensions(ByVal Value As Boolean?)
        If Value Is Nothing Then
            Ours.Remove(FolderSection, "ShowExtensions")
        Else
            Ours.Value(FolderSection, "ShowExtensions") = Value.Value.ToString
        End If
    End Sub

    ''' <summary>The view a folder is laid out in, by its name - nothing for the default (the Details table).</summary>
    Public Function LaidOut() As String
        Return Ours.Value(FolderSection, "View")
    End Function

    ''' <summary>Remembers a view a folder stays laid out in, as given - clearing it when given nothing.</summary>
    Public Sub SetLaidOutAlways(ByVal Value As String)
        ' Unlike SetLaidOut, this keeps "Details" written, so the view stays fixed whatever the
        ' default.
        If Value = "" Then
            Ours.Remove(FolderSection, "View")
        Else
            Ours.Value(FolderSection, "View") = Value
        End If
    End Sub

    ''' <summary>Remembers a view a folder's laid out in, by its name - clearing it when it's nothing or the default, Details.</summary>
    Public Sub SetLaidOut(ByVal Value As String)
        ' In VB, Nothing compares equal to "", so Nothing clears too; "Details" must match in case
        ' to be dropped.
        If Value = "" OrElse Value = "Details" Then
            Ours.Remove(FolderSection, "View")
        Else
            Ours.Value(FolderSection, "View") = Value
        End If
    End Sub

    ''' <summary>The column a folder lists its sub-folders by, or nothing when they're given no order of their own.</summary>
    Public Function SortBy() As String
        Return Ours.Value(FolderSection, "SortBy")
    End Function

    ''' <summary>Whether a folder lists its sub-folders least first; True when it was never said.</summary>
    Public Function SortAscending() As Boolean
        Return Ours.BoolValue(FolderSection, "SortAscending", True)
    End Function

    ''' <summary>Remembers how a folder lists its sub-folders - the column they're ordered by, and whether least comes first.</summary>
    Public Sub SetSort(ByVal Column As String, ByVal Ascending As Boolean)
        ' Both keys are always written, even for an empty column; unlike the other setters, this
        ' never removes them.
        Ours.Value(FolderSection, "SortBy") = Column
        Ours.Value(FolderSection, "SortAscending") = Ascending.ToString
    End Sub

    ''' <summary>The names of a folder's items in the order they were arranged by hand - empty when there's none.</summary>
    Public Function Order() As List(Of String)
        ' Names are split on "|", so an item name can't hold one.
        Return Ours.Value(FolderSection, "Order").Split({"|"c}, StringSplitOptions.RemoveEmptyEntries).ToList
    End Function

    ''' <summary>Remembers the order a folder's items were arranged in by hand - cleared when there's none.</summary>
    Public Sub SetOrder(ByVal Names As IEnumerable(Of String))
        ' Nothing is treated as an empty list.
        Dim Joined As String = String.Join("|", If(Names, Array.Empty(Of String)()))
        If Joined = "" Then
            Ours.Remove(FolderSection, "Order")
        Else
            Ours.Value(FolderSection, "Order") = Joined
        End If
    End Sub

    ''' <summary>The name of the icon kept for a folder, or nothing when it has none of its own.</summary>
    Public Function IconName() As String
        Return Ours.Value(FolderSection, "Icon")
    End Function

    ''' <summary>Remembers which icon a folder's kept for - clearing it when given none at all.</summary>
    Public Sub SetIconName(ByVal Value As String)
        If String.IsNullOrWhiteSpace(Value) Then
            Ours.Remove(FolderSection, "Icon")
        Else
            Ours.Value(FolderSection, "Icon") = Value
        End If
    End Sub

    ''' <summary>The name of the chart a folder's laid out by, or nothing.</summary>
    Public Function Chart() As String
        Return Ours.Value(FolderSection, "Chart")
    End Function

    ''' <summary>Remembers the chart a folder's laid out by - clearing it when there's none.</summary>
    Public Sub SetChart(ByVal Value As String)
        If String.IsNullOrWhiteSpace(Value) Then
            Ours.Remove(FolderSection, "Chart")
        Else
            Ours.Value(FolderSection, "Chart") = Value
        End If
    End Sub

    ''' <summary>The view of a site's folders, kept as it was left, with nothing of its own where it's left as it comes.</summary>
    Public Function SiteView() As String
        Return Ours.Value(FolderSection, "SiteView")
    End Function

    ''' <summary>The order a site's folders are sorted in, kept as it was left, with nothing of its own where it's left as it comes.</summary>
    Public Function SiteSort() As String
        Return Ours.Value(FolderSection, "SiteSort")
    End Function

    ''' <summary>Remembers the order a site's folders are sorted in - cleared when there's none.</summary>
    Public Sub SetSiteSort(ByVal Value As String)
        If String.IsNullOrWhiteSpace(Value) Then
            Ours.Remove(FolderSection, "SiteSort")
        Else
            Ours.Value(FolderSection, "SiteSort") = Value
        End If
    End Sub

    ''' <summary>Remembers the view of a site's folders - cleared when there's none.</summary>
    Public Sub SetSiteView(ByVal Value As String)
        If String.IsNullOrWhiteSpace(Value) Then
            Ours.Remove(FolderSection, "SiteView")
        Else
            Ours.Value(FolderSection, "SiteView") = Value
        End If
    End Sub

    ''' <summary>The way the branches of a site's folders are shown, kept as it was left, nothing of its own as it's built.</summary>
    Public Function SiteTree() As String
        Return Ours.Value(FolderSection, "SiteTree")
    End Function

    ''' <summary>Remembers the way the branches of a site's folders are shown - cleared when there's none.</summary>
    Public Sub SetSiteTree(ByVal Value As String)
        If String.IsNullOrWhiteSpace(Value) Then
            Ours.Remove(FolderSection, "SiteTree")
        Else
            Ours.Value(FolderSection, "SiteTree") = Value
        End If
    End Sub

    ''' <summary>The address the folder's published to. Kept as it was given, nothing of its own as none's given.</summary>
    Public Function PublishedAddress() As String
        Return Ours.Value(FolderSection, "PublishedAddress")
    End Function

    ''' <summary>Remembers the address the folder's published to - cleared when there's none.</summary>
    Public Sub SetPublishedAddress(ByVal Value As String)
        If String.IsNullOrWhiteSpace(Value) Then
            Ours.Remove(FolderSection, "PublishedAddress")
        Else
            Ours.Value(FolderSection, "PublishedAddress") = Value
        End If
    End Sub

    ''' <summary>The sound effect kept for an item, by the item's name - nothing when it has none.</summary>
    Public Function SoundEffect(ByVal ItemName As String) As String
        If String.IsNullOrWhiteSpace(ItemName) Then Return ""
        ' A blank item name reads as nothing, and the setters below ignore one.
        Return Ours.Value(SoundEffectsSection, ItemName)
    End Function

    ''' <summary>Remembers a sound effect for an item, removing it when given nothing at all.</summary>
    Public Sub SetSoundEffect(ByVal ItemName As String, ByVal Value As String)
        If String.IsNullOrWhiteSpace(ItemName) Then Return
        If String.IsNullOrWhiteSpace(Value) Then
            Ours.Remove(SoundEffectsSection, ItemName)
        Else
            Ours.Value(SoundEffectsSection, ItemName) = Value
        End If
    End Sub

    ''' <summary>The headings kept for an item's table, by the item's name.</summary>
    Public Function TableHeadings(ByVal ItemName As String) As String
        If String.IsNullOrWhiteSpace(ItemName) Then Return ""
        Return Ours.Value(TablesSection, ItemName)
    End Function

    ''' <summary>Remembers the headings for an item's table, removing them when given nothing at all.</summary>
    Public Sub SetTableHeadings(ByVal ItemName As String, ByVal Value As String)
        If String.IsNullOrWhiteSpace(ItemName) Then Return
        If String.IsNullOrWhiteSpace(Value) Then
            Ours.Remove(TablesSection, ItemName)
        Else
            Ours.Value(TablesSection, ItemName) = Value
        End If
    End Sub

    ''' <summary>What's kept for an item watching this folder, by the watching item's name.</summary>
    Public Function Watching(ByVal ItemName As String) As String
        If String.IsNullOrWhiteSpace(ItemName) Then Return ""
        Return Ours.Value(WatchingSection, ItemName)
    End Function

    ''' <summary>Remembers what's kept for an item watching this folder, removing it when given nothing at all.</summary>
    Public Sub SetWatching(ByVal ItemName As String, ByVal Value As String)
        If String.IsNullOrWhiteSpace(ItemName) Then Return
        If String.IsNullOrWhiteSpace(Value) Then
            Ours.Remove(WatchingSection, ItemName)
        Else
            Ours.Value(WatchingSection, ItemName) = Value
        End If
    End Sub

    ''' <summary>The names of the items watching this folder, in the order the file holds them.</summary>
    Public Function WatchingNames() As List(Of String)
        ' These are the keys of the Watching section, in the order the file holds them.
        Return Ours.Keys(WatchingSection)
    End Function

    ''' <summary>Saves what's been said about the folder to its Desktop.dmini - deleting the file again when nothing of its own's to be said. Saves from different folders at the same time are set down in turn.</summary>
    Public Function Save() As Boolean
        SyncLock SaveGate
            Return SavedUnderLock()
        End SyncLock
    End Function

    'Saves the file - and deletes it again when what was written holds nothing
    Private Function SavedUnderLock() As Boolean
        ' No file and nothing to keep: nothing is written, and that counts as saved.
        If Not IO.File.Exists(Target) AndAlso Not Ours.Exists Then Return True
        Dim Saved As Boolean = Ours.SaveAs(Target, True)
        ' The file just written is read back; when it holds nothing, it is deleted, and the
        ' delete's result becomes the result.
        If Saved AndAlso IO.File.Exists(Target) AndAlso Not New IniFile(Target).Exists Then Saved = Ours.Delete(Target)
        Return Saved
    End Function

    ''' <summary>The kind of folder Windows gives in desktop.ini: "Music", "Pictures", "Videos" or "Documents". Nothing when it's none of these, or there's no desktop.ini.</summary>
    Private Function WindowsFolderType() As String
        Try
            Dim WindowsSettingsFile As String = IO.Path.Combine(_FolderPath, WindowsFile)
            If Not IO.File.Exists(WindowsSettingsFile) Then Return ""
            ' The folder type is matched in any case, and "MusicIcons" also counts as Music; any
            ' failure reading it gives no kind.
            Select Case New IniFile(WindowsSettingsFile).Value("ViewState", "FolderType").ToLowerInvariant
                Case "music", "musicicons" : Return "Music"
                Case "pictures" : Return "Pictures"
                Case "videos" : Return "Videos"
                Case "documents" : Return "Documents"
                Case Else : Return ""
            End Select
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>The name given to the folder in its desktop.ini - or nothing when it has none, or only a resource reference.</summary>
    Public Function DisplayName() As String
        Try
            Dim WindowsSettingsFile As String = IO.Path.Combine(_FolderPath, WindowsFile)
            If Not IO.File.Exists(WindowsSettingsFile) Then Return ""
            Dim Named As String = New IniFile(WindowsSettingsFile).Value(".ShellClassInfo", "LocalizedResourceName")
            ' A name starting with "@" refers to a string held in a resource, which isn't read
            ' here.
            If Named.StartsWith("@") Then Return ""
            Return Named
        Catch
            Return ""
        End Try
    End Function
End Class
