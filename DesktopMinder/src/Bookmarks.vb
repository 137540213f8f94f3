' Finds the bookmark stores of several browsers and reads them into Bookmark records, then writes
' those bookmarks out as desktop shortcuts. Known probes each browser's data folder and fills a
' Browser with the store paths it finds. Read turns each store into Bookmarks, using
' ReadChromiumJson for JSON files or ReadFirefox for SQLite ones, and records the folder path of
' each bookmark. Consolidated merges several browsers and keeps one entry per normalised address.
' Written then recreates the folder paths under a desktop folder and skips any address that is
' already shortcut there, so running it again adds only what is new.
Imports System.IO
Imports System.Text.Json

Public NotInheritable Class Bookmarks

    ''' <summary>
    ''' The constructor is private so the class is never instanced; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    '----------------------------------------------------------------------
    ' The browsers. Chrome, Edge, Vivaldi, Brave and Opera keep the
    ' Chromium family's JSON file; Firefox keeps a SQLite database.
    '----------------------------------------------------------------------
    Public Shared Function Known() As List(Of Browser)
        ' Chromium browsers and Opera's data sit under the local application data folder, while
        ' Firefox profiles and Opera sit under the roaming one.
        Dim Local = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Dim Roaming = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        ' A browser that is not installed still gets an entry, with Present and Installed both
        ' false, so callers see the full list in this order.
        Return New List(Of Browser) From {
                    Chromium("Microsoft Edge", Path.Combine(Local, "Microsoft", "Edge", "User Data")),
                    Chromium("Google Chrome", Path.Combine(Local, "Google", "Chrome", "User Data")),
                    Mozilla("Firefox", Path.Combine(Roaming, "Mozilla", "Firefox", "Profiles")),
                    Chromium("Brave", Path.Combine(Local, "BraveSoftware", "Brave-Browser", "User Data")),
                    Chromium("Vivaldi", Path.Combine(Local, "Vivaldi", "User Data")),
                    Chromium("Opera", Path.Combine(Roaming, "Opera Software", "Opera Stable"), True)}
    End Function

    ''' <summary>
    ''' Flat is true only for Opera, whose single Bookmarks file sits straight in UserData instead
    ''' of in per-profile folders.
    ''' </summary>
    Private Shared Function Chromium(ByVal Name As String, ByVal UserData As String, Optional ByVal Flat As Boolean = False) As Browser
        Dim Found As New Browser With {.Name = Name}
        Try
            ' Opera keeps its Bookmarks file directly under its data
            ' folder; elsewhere every profile carries one of its own.
            If Directory.Exists(UserData) Then
                ' Present means the data folder exists; a browser can be Present yet have no
                ' Stores, for instance before any bookmark has been saved.
                Found.Present = True
                If Flat Then
                    Dim Store = Path.Combine(UserData, "Bookmarks")
                    If File.Exists(Store) Then Found.Stores.Add(Store)
                Else
                    For Each Profile In Directory.EnumerateDirectories(UserData)
                        Dim Leaf = Path.GetFileName(Profile)
                        ' Only "Default" and "Profile N" folders are taken as profiles, so other
                        ' folders under User Data are skipped.
                        If Not Leaf.Equals("Default", StringComparison.OrdinalIgnoreCase) AndAlso
                       Not Leaf.StartsWith("Profile ", StringComparison.OrdinalIgnoreCase) Then Continue For
                        Dim Store = Path.Combine(Profile, "Bookmarks")
                        If File.Exists(Store) Then Found.Stores.Add(Store)
                    Next
                End If
            End If
        Catch ex As Exception
        End Try
        ' Any failure while scanning is swallowed, so the Browser comes back with whatever stores
        ' were found before it.
        Return Found
    End Function

    Private Shared Function Mozilla(ByVal Name As String, ByVal Profiles As String) As Browser
        ' Firefox is set here so Read sends these stores to the SQLite reader instead of the JSON
        ' one.
        Dim Found As New Browser With {.Name = Name, .Firefox = True}
        Try
            If Directory.Exists(Profiles) Then
                Found.Present = True
                ' Every profile folder that holds a places.sqlite counts, whatever its name.
                For Each Profile In Directory.EnumerateDirectories(Profiles)
                    Dim Store = Path.Combine(Profile, "places.sqlite")
                    If File.Exists(Store) Then Found.Stores.Add(Store)
                Next
            End If
        Catch ex As Exception
        End Try
        Return Found
    End Function

    '----------------------------------------------------------------------
    ' One browser's bookmarks, with the folder each sits in.
    '----------------------------------------------------------------------
    Public Shared Function Read(ByVal Which As Browser) As List(Of Bookmark)
        Dim All As New List(Of Bookmark)
        If Which Is Nothing Then Return All
        ' A failure in one store is swallowed, so the other profiles of the same browser are still
        ' read.
        For Each Store In Which.Stores
            Try
                If Which.Firefox Then
                    All.AddRange(ReadFirefox(Store))
                Else
                    All.AddRange(ReadChromiumJson(File.ReadAllText(Store)))
                End If
            Catch ex As Exception
            End Try
        Next
        Return All
    End Function

    Public Shared Function ReadChromiumJson(ByVal Text As String) As List(Of Bookmark)
        Dim All As New List(Of Bookmark)
        ' Blank text gives an empty list without parsing; malformed JSON is left to throw to the
        ' caller, which Read catches.
        If String.IsNullOrWhiteSpace(Text) Then Return All
        Using Document = JsonDocument.Parse(Text)
            Dim Roots As JsonElement
            If Not Document.RootElement.TryGetProperty("roots", Roots) Then Return All
            For Each Root In Roots.EnumerateObject()
                ' The roots name the top folders too ("bookmark_bar",
                ' "other"); their contents simply join the list.
                If Root.Value.ValueKind <> JsonValueKind.Object Then Continue For
                ' Each root starts with an empty path, so a bookmark directly on the bookmark bar
                ' gets Folder "" and one in its "Work" subfolder gets "Work".
                Walk(Root.Value, "", All)
            Next
        End Using
        Return All
    End Function

    ''' <summary>
    ''' Walks depth first, so bookmarks are added in the order they appear in the file, each
    ''' folder's contents in place.
    ''' </summary>
    Private Shared Sub Walk(ByVal Node As JsonElement, ByVal Folder As String, ByVal Into As List(Of Bookmark))
        Dim Children As JsonElement
        If Not Node.TryGetProperty("children", Children) OrElse Children.ValueKind <> JsonValueKind.Array Then Return
        For Each Child In Children.EnumerateArray()
            Dim Kind = Said(Child, "type")
            Dim Name = Said(Child, "name")
            If Kind = "url" Then
                Dim Address = Said(Child, "url")
                ' Only http and https addresses are kept; other schemes are dropped by Web.
                If Web(Address) Then Into.Add(New Bookmark With {.Title = Name, .Url = Address, .Folder = Folder})
            ElseIf Kind = "folder" Then
                ' Each nested folder adds its name to the path through Under, so a folder whose
                ' name comes back empty adds no level.
                Walk(Child, Under(Folder, Name), Into)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Gives "" for a missing property, a non-string value or a null string, so callers compare
    ''' against "" without null checks.
    ''' </summary>
    Private Shared Function Said(ByVal Node As JsonElement, ByVal Name As String) As String
        Dim Value As JsonElement
        If Node.TryGetProperty(Name, Value) AndAlso Value.ValueKind = JsonValueKind.String Then
            Return If(Value.GetString(), "")
        End If
        Return ""
    End Function

    Public Shared Function ReadFirefox(ByVal PlacesPath As String) As List(Of Bookmark)
        Dim All As New List(Of Bookmark)
        If String.IsNullOrEmpty(PlacesPath) OrElse Not File.Exists(PlacesPath) Then Return All
        ' A fresh GUID in the temp file name keeps two reads at once from overwriting each other's
        ' copy.
        Dim Working = Path.Combine(Path.GetTempPath(), "Desktop Minder-places-" & Guid.NewGuid().ToString("N") & ".sqlite")
        Try
            ' A running Firefox keeps its database write-locked, so read a
            ' copy and open it read-only; the copy also brings the write-ahead
            ' log over, otherwise the newest bookmarks sit unread.
            File.Copy(PlacesPath, Working, True)
            Dim Log = PlacesPath & "-wal"
            If File.Exists(Log) Then File.Copy(Log, Working & "-wal", True)
            Dim Builder As New Microsoft.Data.Sqlite.SqliteConnectionStringBuilder With {.DataSource = Working, .Mode = Microsoft.Data.Sqlite.SqliteOpenMode.ReadOnly}
            Using Db As New Microsoft.Data.Sqlite.SqliteConnection(Builder.ToString())
                Db.Open()
                ' The first query loads every folder (type 2) into these maps so the second query
                ' can rebuild each bookmark's folder path without more SQL.
                Dim Parents As New Dictionary(Of Long, Long)
                Dim Names As New Dictionary(Of Long, String)
                Dim Roots As New HashSet(Of Long)
                Using Command = Db.CreateCommand()
                    Command.CommandText = "SELECT id, parent, title, guid FROM moz_bookmarks WHERE type = 2"
                    Using Reader = Command.ExecuteReader()
                        While Reader.Read()
                            Dim Id = Reader.GetInt64(0)
                            Parents(Id) = If(Reader.IsDBNull(1), 0L, Reader.GetInt64(1))
                            Names(Id) = If(Reader.IsDBNull(2), "", Reader.GetString(2))
                            Dim Key = If(Reader.IsDBNull(3), "", Reader.GetString(3))
                            ' These GUIDs mark the top-level folders, and a folder with no parent
                            ' counts as top too; PathOf stops at any of them so their names never
                            ' appear in a path.
                            If Key = "root________" OrElse Key = "menu________" OrElse
                           Key = "toolbar_____" OrElse Key = "unfiled_____" OrElse
                           Key = "mobile______" OrElse Parents(Id) = 0 Then Roots.Add(Id)
                        End While
                    End Using
                End Using
                Using Command = Db.CreateCommand()
                    ' Bookmarks (type 1) are joined to moz_places to get their address; a bookmark
                    ' with no matching place row is left out by the inner join.
                    Command.CommandText = "SELECT b.parent, b.title, p.url FROM moz_bookmarks b JOIN moz_places p ON p.id = b.fk WHERE b.type = 1"
                    Using Reader = Command.ExecuteReader()
                        While Reader.Read()
                            Dim Parent = If(Reader.IsDBNull(0), 0L, Reader.GetInt64(0))
                            Dim Name = If(Reader.IsDBNull(1), "", Reader.GetString(1))
                            Dim Address = If(Reader.IsDBNull(2), "", Reader.GetString(2))
                            ' Non-web addresses such as place: queries or javascript: links are
                            ' skipped.
                            If Not Web(Address) Then Continue While
                            All.Add(New Bookmark With {.Title = Name, .Url = Address, .Folder = PathOf(Parent, Parents, Names, Roots)})
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
        Finally
            Try
                ' Pooled connections can keep the copy open, so the pools are cleared first so the
                ' temporary files can be deleted.
                Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
                If File.Exists(Working) Then File.Delete(Working)
                If File.Exists(Working & "-wal") Then File.Delete(Working & "-wal")
            Catch ex As Exception
            End Try
        End Try
        Return All
    End Function

    ''' <summary>
    ''' Climbs from a folder to its parents and builds the path top down; for a folder 7 named
    ''' "Work" whose parent 3 is the toolbar root, the loop takes "Work", moves to 3, stops there,
    ''' and returns "Work".
    ''' </summary>
    Private Shared Function PathOf(ByVal Id As Long, ByVal Parents As Dictionary(Of Long, Long), ByVal Names As Dictionary(Of Long, String), ByVal IsRoot As HashSet(Of Long)) As String
        Dim Parts As New List(Of String)
        Dim Current As Long = Id
        Dim Guard As Integer = 0
        ' Stop at the named top folders and, where the chain tails off at
        ' a folder that could not be read, at what was still reachable.
        While Current > 0 AndAlso Not IsRoot.Contains(Current) AndAlso Names.ContainsKey(Current) AndAlso Guard < 64
            Parts.Insert(0, Names(Current))
            Current = If(Parents.ContainsKey(Current), Parents(Current), 0)
            Guard += 1
        End While
        Dim Folder As String = ""
        For Each Part In Parts
            ' Joining with Under passes each name through the same filter used for Chromium paths.
            Folder = Under(Folder, Part)
        Next
        Return Folder
    End Function

    '----------------------------------------------------------------------
    ' The bookmarks of the browsers that are chosen, one of each address.
    '----------------------------------------------------------------------
    Public Shared Function Consolidated(ByVal Chosen As IEnumerable(Of Browser)) As List(Of Bookmark)
        Dim All As New List(Of Bookmark)
        ' A null list of browsers gives an empty result.
        For Each Which In If(Chosen, Array.Empty(Of Browser)())
            All.AddRange(Read(Which))
        Next
        Return Consolidated(All)
    End Function

    Public Shared Function Consolidated(ByVal All As IEnumerable(Of Bookmark)) As List(Of Bookmark)
        Dim Seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim Marks As New List(Of Bookmark)
        ' The first bookmark seen for an address wins and the order is kept, so the order of the
        ' chosen browsers decides whose title and folder survive.
        For Each Mark In If(All, Array.Empty(Of Bookmark)())
            Dim Same = Addr(Mark.Url)
            ' Bookmarks whose address normalises to "" are dropped.
            If Same = "" OrElse Not Seen.Add(Same) Then Continue For
            Marks.Add(Mark)
        Next
        Return Marks
    End Function

    '----------------------------------------------------------------------
    ' The bookmarks written out in the desktop tree, one shortcut apiece.
    ' An address already on the desktop is passed by, so the command can
    ' be run again after bookmarks or folders are added.
    '----------------------------------------------------------------------
    Public Shared Function Written(ByVal DesktopFolder As String, ByVal Marks As IEnumerable(Of Bookmark)) As Integer
        Dim Made As Integer = 0
        If String.IsNullOrWhiteSpace(DesktopFolder) Then Return 0
        Try
            ' If the desktop folder cannot be created nothing is written and 0 is returned.
            Directory.CreateDirectory(DesktopFolder)
        Catch ex As Exception
            Return 0
        End Try
        ' Every folder is read once: the addresses it already holds are
        ' kept so a second run makes nothing over again.
        Dim Held As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
        For Each Mark In If(Marks, Array.Empty(Of Bookmark)())
            Try
                Dim Folder = DesktopFolder
                ' A Folder of "Work\Docs" becomes DesktopFolder\Work\Docs; a Folder of "" puts the
                ' shortcut in DesktopFolder itself.
                For Each Part In Mark.Folder.Split({"\"c}, StringSplitOptions.RemoveEmptyEntries)
                    Folder = Path.Combine(Folder, Part)
                Next
                Directory.CreateDirectory(Folder)
                Dim Has As HashSet(Of String) = Nothing
                If Not Held.TryGetValue(Folder, Has) Then
                    Has = AddressesIn(Folder)
                    Held(Folder) = Has
                End If
                Dim Same = Addr(Mark.Url)
                ' The check is per folder, so the same address can still be written into a
                ' different folder.
                If Same <> "" AndAlso Has.Contains(Same) Then Continue For
                ' A blank title falls back to a name built from the address by
                ' WebShortcuts.NameFor.
                Dim Title = If(Mark.Title.Trim() = "", WebShortcuts.NameFor(Mark.Url), Mark.Title)
                ' Only a non-empty result from WebShortcuts.Write counts as made, and only then is
                ' the address noted, so a later duplicate in this run is skipped too.
                If WebShortcuts.Write(Folder, Title, Mark.Url) <> "" Then
                    Made += 1
                    If Same <> "" Then Has.Add(Same)
                End If
            Catch ex As Exception
            End Try
        Next
        Return Made
    End Function

    ''' <summary>
    ''' Collects the normalised address of each .url shortcut in one folder; subfolders are not
    ''' searched.
    ''' </summary>
    Private Shared Function AddressesIn(ByVal Folder As String) As HashSet(Of String)
        Dim Has As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Try
            For Each Shortcut In Directory.EnumerateFiles(Folder, "*.url")
                Try
                    For Each Line In File.ReadLines(Shortcut)
                        ' Only the first URL= line of each file is read; the loop stops there even
                        ' if that address normalises to "".
                        If Line.StartsWith("URL=", StringComparison.OrdinalIgnoreCase) Then
                            Dim Same = Addr(Line.Substring(4))
                            If Same = "" Then Exit For
                            Has.Add(Same)
                            Exit For
                        End If
                    Next
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
        Return Has
    End Function

    Private Shared Function Web(ByVal Address As String) As Boolean
        Dim Value = If(Address, "").Trim().ToLowerInvariant()
        Return Value.StartsWith("http://") OrElse Value.StartsWith("https://")
    End Function

    Private Shared Function Addr(ByVal Address As String) As String
        Dim Value = If(Address, "").Trim()
        If Value = "" Then Return ""
        Dim Mark = Value.IndexOf("#"c)
        ' The fragment is cut only when "#" is not the first character.
        If Mark > 0 Then Value = Value.Substring(0, Mark)
        Return Value.TrimEnd("/"c).ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Appends one folder name to a backslash path after TrackNames.Filed; if Filed gives back
    ''' "Projects", Under("Work", "Projects") is "Work\Projects", and if it gives back "" the path
    ''' is unchanged.
    ''' </summary>
    Private Shared Function Under(ByVal Folder As String, ByVal Name As String) As String
        Dim Part = TrackNames.Filed(Name)
        If Part = "" Then Return Folder
        Return If(Folder = "", Part, Folder & "\" & Part)
    End Function

    '----------------------------------------------------------------------
    ' A bookmark: its title, where it points, and under which folders of
    ' the browser it sits.
    '----------------------------------------------------------------------
    Public NotInheritable Class Bookmark
        Public Title As String = ""
        Public Url As String = ""
        ''' <summary>
        ''' Folder is a backslash-separated path relative to the browser's top folders, "" meaning
        ''' directly in one of them.
        ''' </summary>
        Public Folder As String = ""
        Public Overrides Function ToString() As String
            Return (If(Folder = "", "", Folder & "\")) & Title & " -> " & Url
        End Function
    End Class

    '----------------------------------------------------------------------
    ' A browser, and its bookmark stores when it is installed.
    '----------------------------------------------------------------------
    Public NotInheritable Class Browser
        Public Name As String = ""
        Public Firefox As Boolean = False
        ''' <summary>
        ''' Filled by Chromium or Mozilla while probing; the list itself cannot be replaced.
        ''' </summary>
        Public ReadOnly Stores As New List(Of String)
        Public Present As Boolean = False
        Public ReadOnly Property Installed As Boolean
            Get
                ' Installed needs at least one store found, which is stricter than Present.
                Return Stores.Count > 0
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class
End Class
