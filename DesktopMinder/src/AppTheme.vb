Imports System.IO

''' <summary>
''' The program's look as a theme plug-in carries it: a library of icons named for the roles the program speaks of, and a small
''' text naming the theme and the colours it asks for. Themes sit side by side among the plug-ins and one at most is worn; with
''' none worn the program keeps its own look.
''' </summary>
Public NotInheritable Class AppTheme

    ''' <summary>The name of the look the program goes by with no theme worn.</summary>
    Public Const DefaultName As String = "Gingerbread"

    Private _LibraryPath As String
    Private _Name As String

    ''' <summary>The theme's name.</summary>
    Public ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    ''' <summary>The dll of icons, where the theme is carrying one.</summary>
    Public ReadOnly Property LibraryPath As String
        Get
            Return _LibraryPath
        End Get
    End Property

    ''' <summary>The colours the theme asks for, under the names the desktop colours go by.</summary>
    Private ReadOnly Colors As Dictionary(Of String, String)

    ''' <summary>When the theme's library was last written, so a changed library has its pictures drawn afresh.</summary>
    Private ReadOnly Stamp As DateTime

    ''' <summary>
    ''' With no stamp, the default Date is used. Only the program's own look is built that way, and
    ''' it has no library.
    ''' </summary>
    Private Sub New(ByVal NewName As String, ByVal NewLibrary As String, ByVal NewColors As Dictionary(Of String, String), Optional ByVal NewStamp As Date = Nothing)
        _Name = NewName
        _LibraryPath = NewLibrary
        Colors = NewColors
        Stamp = NewStamp
    End Sub

    ''' <summary>What the theme asks the named colour to be, or empty where it says nothing of it.</summary>
    Public Function ColorOf(ByVal ColorName As String) As String
        Dim Found As String = ""
        Return If(Colors.TryGetValue(ColorName, Found), Found, "")
    End Function

    ''' <summary>The pictures already drawn, so the same icon need not be read from the library again.</summary>
    Private Shared ReadOnly Drawn As New Dictionary(Of String, Bitmap)

    ''' <summary>Pictures looked for and not found, and when, so the library is not asked again for a while.</summary>
    Private Shared ReadOnly Absent As New Dictionary(Of String, DateTime)
    Private Shared ReadOnly AbsentFor As TimeSpan = TimeSpan.FromMinutes(1)

    ''' <summary>How many drawn or missing pictures are kept before the store is cleared.</summary>
    Private Const DrawnLimit As Integer = 160

    ''' <summary>The theme's picture for a role at the given size, drawn once and handed out as a copy; Nothing where the library has none.</summary>
    Public Function Picture(ByVal Role As String, ByVal Side As Integer) As Bitmap
        ' The program's own look has no library, so it never supplies a picture.
        If LibraryPath = "" OrElse Role = "" Then Return Nothing
        ' The library's write time is part of the key, so a rewritten library misses every old
        ' entry. Each size is drawn and kept separately.
        Dim Key As String = LibraryPath & "|" & CStr(Stamp.Ticks) & "|" & Role & "|" & CStr(Side)
        ' The lock is not held during the load, so a slow library does not block other lookups.
        ' Two threads may therefore load the same key at once.
        SyncLock Drawn
            Dim Kept As Bitmap = Nothing
            If Drawn.TryGetValue(Key, Kept) Then Return Copied(Kept)
            Dim Since As DateTime
            ' A miss is trusted for AbsentFor, which is one minute. After that the library is
            ' asked again.
            If Absent.TryGetValue(Key, Since) AndAlso DateTime.UtcNow - Since < AbsentFor Then Return Nothing
        End SyncLock
        Dim Loaded As Bitmap = IconDll.Load(LibraryPath, Role, Side)
        SyncLock Drawn
            Dim Already As Bitmap = Nothing
            ' Another thread stored this key while the load ran. The fresh picture is disposed so
            ' only one is ever kept per key.
            If Drawn.TryGetValue(Key, Already) Then
                Loaded?.Dispose()
                Return Copied(Already)
            End If
            If Loaded Is Nothing Then
                ' The miss list is cleared whole at the limit, not trimmed oldest first.
                If Absent.Count >= DrawnLimit Then Absent.Clear()
                Absent(Key) = DateTime.UtcNow
                Return Nothing
            End If
            ' At the limit every kept picture is disposed. This is possible only because the kept
            ' pictures never leave the store.
            If Drawn.Count >= DrawnLimit Then Forgotten()
            Drawn(Key) = Loaded
            Return Copied(Loaded)
        End SyncLock
    End Function

    ''' <summary>A copy of a kept picture, so the one kept is never handed out.</summary>
    Private Shared Function Copied(ByVal Kept As Bitmap) As Bitmap
        If Kept Is Nothing Then Return Nothing
        ' The caller owns the copy and must dispose of it.
        Return CType(Kept.Clone(), Bitmap)
    End Function

    ''' <summary>Lets go of every picture drawn and every one found missing.</summary>
    Private Shared Sub Forgotten()
        SyncLock Drawn
            For Each Kept As Bitmap In Drawn.Values
                Kept?.Dispose()
            Next
            Drawn.Clear()
            Absent.Clear()
        End SyncLock
    End Sub

    ''' <summary>The roles the program speaks of for which the theme's dll offers no icon by name. A theme with no dll misses nothing.</summary>
    Public Function Missing() As List(Of String)
        Dim Named As New List(Of String)
        If LibraryPath = "" Then Return Named
        ' Nothing means the library could not be read, so every role counts as missing.
        Dim Names As SortedDictionary(Of String, Integer) = IconDll.Names(LibraryPath)
        For Each Role As AppTheme.ThemeRole In Roles
            If Names Is Nothing OrElse Not Names.Keys.Any(Function(K As String) String.Equals(K, Role.Name, StringComparison.OrdinalIgnoreCase)) Then Named.Add(Role.Name)
        Next
        Return Named
    End Function

    ''' <summary>Raised once a theme has been applied.</summary>
    Public Shared Event Changed()

    ''' <summary>All the looks there are: the program's own first, then every enabled theme plug-in whose name is not already taken.</summary>
    Public Shared Function Available() As List(Of AppTheme)
        ' The program's own look goes first, so a theme named "Gingerbread", in any case, is never
        ' listed.
        Dim Found As New List(Of AppTheme) From {New AppTheme(DefaultName, "", New Dictionary(Of String, String))}
        For Each PlugIn As PlugInInfo In PlugIns.Found
            If PlugIn.IsTheme AndAlso PlugIn.Enabled Then
                ' From_ keeps each library by path and write time, so rebuilding this list does
                ' not reread unchanged libraries.
                Dim Theme As AppTheme = From_(PlugIn.LibraryPath)
                If Not Theme Is Nothing AndAlso Not Found.Any(Function(T As AppTheme) String.Equals(T.Name, Theme.Name, StringComparison.OrdinalIgnoreCase)) Then Found.Add(Theme)
            End If
        Next
        Return Found
    End Function

    ''' <summary>The theme of any given name, else Nothing.</summary>
    Public Shared Function Named(ByVal Called As String) As AppTheme
        Return Available().FirstOrDefault(Function(ByVal T As AppTheme) String.Equals(T.Name, Called, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>The name of the worn theme, once read from the preferences.</summary>
    Private Shared ActiveName_ As String = Nothing

    ''' <summary>The worn theme, or the program's own look where none is named or the named one is gone.</summary>
    Public Shared Function Active() As AppTheme
        ' Nothing means the preference is not yet read, while "" means it was read and no theme is
        ' worn. Reset returns to Nothing so the preference is read again.
        If ActiveName_ Is Nothing Then ActiveName_ = Preferences.ThemeName
        If ActiveName_ = "" OrElse String.Equals(ActiveName_, DefaultName, StringComparison.OrdinalIgnoreCase) Then Return Named(DefaultName)
        ' A named theme that is gone falls back to the program's look, and the preference is left
        ' as it was.
        Return If(Named(ActiveName_), Named(DefaultName))
    End Function

    ''' <summary>Wears the chosen theme: remembers it, sets each desktop colour it names and resets the rest, and says so.</summary>
    Public Shared Sub Apply(ByVal Chosen As AppTheme)
        If Chosen Is Nothing Then Return
        ActiveName_ = Chosen.Name
        ' The program's own look is stored as "", never by its name.
        Preferences.ThemeName = If(String.Equals(Chosen.Name, DefaultName, StringComparison.OrdinalIgnoreCase), "", Chosen.Name)
        For Each Name As String In DesktopColors.Names
            Dim Spoke As String = Chosen.ColorOf(Name)
            Dim Shade As System.Drawing.Color
            ' A colour the theme does not name, or names unreadably, is reset. Because of this, no
            ' colour from an earlier theme survives a switch.
            If Not Spoke = "" AndAlso DesktopColors.Parsed(Spoke, Shade) Then DesktopColors.Change(Name, Shade) Else DesktopColors.Reset(Name)
        Next
        RaiseEvent Changed()
    End Sub

    ''' <summary>Forgets every theme read and picture drawn, so all is read afresh.</summary>
    Public Shared Sub Reset()
        SyncLock Made
            Made.Clear()
        End SyncLock
        Forgotten()
        ActiveName_ = Nothing
    End Sub

    ''' <summary>
    ''' The role a program icon plays, else the icon's own name.
    ''' </summary>
    Public Shared Function RoleOf(ByVal ProgramIcon As String) As String
        For Each Role As ThemeRole In Roles
            ' This maps the shipped name to the role, for example "Emailbox" to "Mailbox" and
            ' "DesktopMinderSettings" to "Settings".
            If String.Equals(Role.Shipped, ProgramIcon, StringComparison.OrdinalIgnoreCase) Then Return Role.Name
        Next
        Return ProgramIcon
    End Function

    ''' <summary>
    ''' The worn theme's picture for a program icon at the given size, or Nothing where the theme has none. It will not raise.
    ''' </summary>
    Public Shared Function IconPicture(ByVal ProgramIcon As String, ByVal Side As Integer) As Bitmap
        Try
            Dim TheTheme As AppTheme = Active()
            If TheTheme Is Nothing Then Return Nothing
            Return TheTheme.Picture(RoleOf(ProgramIcon), Side)
        Catch Ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>The themes read so far, each with the time its library was last written.</summary>
    Private Shared ReadOnly Made As New Dictionary(Of String, (WhenMade As DateTime, Theme As AppTheme))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Reads a theme from its library: its name and colours from the theme text, the name falling back to the file's. A library without icons is no theme.</summary>
    Private Shared Function From_(ByVal Dll As String) As AppTheme
        Try
            If Not File.Exists(Dll) Then Return Nothing
            Dim WhenMade As DateTime = File.GetLastWriteTimeUtc(Dll)
            Dim Found As (WhenMade As DateTime, Theme As AppTheme)
            SyncLock Made
                ' The cached theme is reused only while the library's write time is unchanged.
                ' Otherwise the library is read again.
                If Made.TryGetValue(Dll, Found) AndAlso Date.Compare(Found.WhenMade, WhenMade) = 0 Then Return Found.Theme
            End SyncLock
            ' A library whose icon names cannot be read is no theme.
            If IconDll.Names(Dll) Is Nothing Then Return Nothing
            Dim NewName As String = ""
            Dim Colors As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim Section As String = ""
            ' Any line ending splits the text, and lines starting with ";" or "#" are skipped.
            ' Lines before the first [section] belong to no section and are ignored.
            For Each Line As String In IconDll.ThemeText(Dll).Split(New String() {ControlChars.CrLf, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                Dim Said As String = Line.Trim()
                If Said = "" OrElse Said.StartsWith(";") OrElse Said.StartsWith("#") Then Continue For
                If Said.StartsWith("[") AndAlso Said.EndsWith("]") Then
                    Section = Said.Substring(1, Said.Length - 2).Trim()
                    Continue For
                End If
                Dim Place As Integer = Said.IndexOf("="c)
                ' Lines with no "=", or with nothing before it, are skipped.
                If Place <= 0 Then Continue For
                Dim What As String = Said.Substring(0, Place).Trim()
                Dim Value As String = Said.Substring(Place + 1).Trim()
                ' Name is taken only under [Theme], and a later line wins. Colour names ignore
                ' case, and a repeated colour takes its last value.
                If Section.Equals("Theme", StringComparison.OrdinalIgnoreCase) AndAlso What.Equals("Name", StringComparison.OrdinalIgnoreCase) Then
                    NewName = Value
                ElseIf Section.Equals("Colors", StringComparison.OrdinalIgnoreCase) Then
                    Colors(What) = Value
                End If
            Next
            ' With no name given, "Autumn.dll" is called "Autumn".
            If NewName = "" Then NewName = Path.GetFileNameWithoutExtension(Dll)
            Dim Built As New AppTheme(NewName, Dll, Colors, WhenMade)
            SyncLock Made
                Made(Dll) = (WhenMade, Built)
            End SyncLock
            Return Built
        Catch Ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>The name of the theme in a library, or empty where it holds none.</summary>
    Public Shared Function NameIn(ByVal Dll As String) As String
        Dim It_ As AppTheme = From_(Dll)
        ' This returns "" where the file is missing, unreadable, or carries no icons.
        Return If(It_ Is Nothing, "", It_.Name)
    End Function

    ''' <summary>A kind of folder or item worth an icon of its own, and what it is.</summary>
    Public NotInheritable Class ThemeRole

        ''' <summary>The role's name, as a theme's icons are named.</summary>
        Public ReadOnly Name As String

        ''' <summary>The name of the program's own icon for the role.</summary>
        Public ReadOnly Shipped As String

        ''' <summary>Whether it is a folder, an item, or the program itself.</summary>
        Public ReadOnly Kind As RoleKind

        ''' <summary>What the role stands for.</summary>
        Public ReadOnly Meaning As String

        Friend Sub New(ByVal RoleName As String, ByVal ShippedName As String, ByVal RoleKind As RoleKind, ByVal RoleMeaning As String)
            Name = RoleName
            Shipped = ShippedName
            Kind = RoleKind
            Meaning = RoleMeaning
        End Sub
    End Class

    ''' <summary>What sort of thing a role is.</summary>
    Public Enum RoleKind
        Folder
        Item
        App
    End Enum

    ''' <summary>The roles the program speaks of, each with an icon of its own.</summary>
    Public Shared ReadOnly Roles As IReadOnlyList(Of AppTheme.ThemeRole) = New List(Of AppTheme.ThemeRole) From {
        New AppTheme.ThemeRole("Mailbox", "Emailbox", AppTheme.RoleKind.Folder, "The account itself: the place all mail lives."),
        New AppTheme.ThemeRole("Planner", "Planner", AppTheme.RoleKind.Folder, "The PIM folder: mail, contacts and calendar kept together."),
        New AppTheme.ThemeRole("Mail", "Mail", AppTheme.RoleKind.Folder, "The Mail folder: where the mailboxes, one to an account, are kept."),
        New AppTheme.ThemeRole("Contacts", "Contacts", AppTheme.RoleKind.Folder, "A book of contacts: the Contacts folder, and any other folder that is one."),
        New AppTheme.ThemeRole("Calendars", "Calendars", AppTheme.RoleKind.Folder, "The folder the calendars are kept in."),
        New AppTheme.ThemeRole("Inbox", "Inbox", AppTheme.RoleKind.Folder, "Mail arriving."),
        New AppTheme.ThemeRole("Unknown", "Unknown", AppTheme.RoleKind.Folder, "Unknown Senders, and a message from a stranger in it."),
        New AppTheme.ThemeRole("Newsletters", "Newsletters", AppTheme.RoleKind.Folder, "The collection of subscriptions."),
        New AppTheme.ThemeRole("Spam", "Spam", AppTheme.RoleKind.Folder, "The Spam folder: the tin of it."),
        New AppTheme.ThemeRole("Sent", "Sent", AppTheme.RoleKind.Folder, "Mail that has gone."),
        New AppTheme.ThemeRole("Outbox", "Outbox", AppTheme.RoleKind.Folder, "Mail waiting to go."),
        New AppTheme.ThemeRole("Drafts", "Drafts", AppTheme.RoleKind.Folder, "Unfinished writing."),
        New AppTheme.ThemeRole("Message", "Message", AppTheme.RoleKind.Item, "One email."),
        New AppTheme.ThemeRole("Newsletter", "Newsletter", AppTheme.RoleKind.Item, "One issue of a subscription."),
        New AppTheme.ThemeRole("Slice", "Slice", AppTheme.RoleKind.Item, "One piece of Spam: a message in the Spam folder."),
        New AppTheme.ThemeRole("Settings", "DesktopMinderSettings", AppTheme.RoleKind.App,
                               "Desktop Minder's own settings.")}

End Class
