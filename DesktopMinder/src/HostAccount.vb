Imports System.Globalization
Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.SecurityElement
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' One Web Deploy host account - the server, IIS app, user name, and password behind one of a site's publish
''' profiles (*.pubxml). The profile taken is the first one, sorted by name, that holds
''' "<WebPublishMethod>MSDeploy</WebPublishMethod>" in a "My Project\PublishProfiles" or "Properties\PublishProfiles"
''' folder of the site. Save writes a minimal *.pubxml when there is none yet, naming it after the site name.
''' The password goes into the *.pubxml.user beside the profile, encrypted for the current Windows user. The
''' FromBookAsync and ToBookAsync functions carry the password to and from the password book (WebLogins), and
''' LastUploaded and NoteUploaded keep in that *.user file when the site was last uploaded.
''' </summary>
Public NotInheritable Class HostAccount
    Public ReadOnly Property Site As String
    Public Property Server As String = ""      ' "https://host:8172/msdeploy.axd"
    Public Property SiteName As String = ""    ' the IIS site's path - "DeployIisAppPath"
    Public Property UserName As String = ""    ' "DOMAIN\user"
    Public Property Password As String = ""    ' empty when not saved
    Public Property SavePassword As Boolean = True   ' save into the *.pubxml.user
    Public Property DestinationUrl As String = ""    ' where the site lives - "SiteUrlToLaunchAfterPublish"
    Public Property OpenAfter As Boolean = False     ' open in a browser after a publish - "LaunchSiteAfterPublish"

    Public Sub New(Folder As String)
        _Site = Folder
    End Sub

    ' The four parts an unattended "msdeploy" command needs - server, IIS app, user name, and password
    Public ReadOnly Property Complete As Boolean
        Get
            ' Only emptiness is checked, so a value of blanks counts as given.
            Return Server <> "" AndAlso SiteName <> "" AndAlso UserName <> "" AndAlso Password <> ""
        End Get
    End Property

    ' Which part from Complete is missing - what Save puts at the status line
    Public ReadOnly Property Missing As String
        Get
            If Server = "" Then Return "the server"
            If SiteName = "" Then Return "the site name"
            If UserName = "" Then Return "the user name"
            If Password = "" Then Return "the password"
            Return ""
        End Get
    End Property

    ' Where a publish profile may be - "My Project" for a Visual Basic project, "Properties" for a C# one
    Private Shared ReadOnly ProfileFolders As String() = {"My Project\PublishProfiles", "Properties\PublishProfiles"}

    ' Where the web host's Web Deploy profile lives - the first *.pubxml, sorted by name, whose publish method is
    ' "MSDeploy" - or "" when there is none yet.
    Public Shared Function Profile(Site As String) As String
        ' Any IO or read failure here gives "", the same as having no profile.
        Try
            For Each Folder In ProfileFolders
                Dim Spot = IO.Path.Combine(Site, Folder)
                If IO.Directory.Exists(Spot) Then
                    ' Sorting makes the choice stable. "My Project" is searched before
                    ' "Properties", and the first match in either one wins.
                    For Each File In IO.Directory.GetFiles(Spot, "*.pubxml").OrderBy(Function(Name) Name, StringComparer.OrdinalIgnoreCase)
                        If Regex.IsMatch(IO.File.ReadAllText(File), "<WebPublishMethod>\s*MSDeploy\s*</WebPublishMethod>", RegexOptions.IgnoreCase) Then Return File
                    Next
                End If
            Next
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ' The location a new *.pubxml is put to when none is found - "Properties\PublishProfiles" when the site holds
    ' a *.csproj, "My Project\PublishProfiles" otherwise - with a file name drawn from the given name.
    Private Shared Function NewProfile(Site As String, Called As String) As String
        Dim Folder = ProfileFolders(0)
        Try
            ' When the folder can't be listed, the profile goes under "My Project".
            If IO.Directory.GetFiles(Site, "*.csproj").Length > 0 Then Folder = ProfileFolders(1)
        Catch ex As Exception
        End Try
        ' A Nothing name is taken as "".
        Dim Named = New String(If(Called, "").Where(Function(One) Not IO.Path.GetInvalidFileNameChars.Contains(One)).ToArray).Trim
        If Named = "" Then Named = "Host"
        Return IO.Path.Combine(Site, Folder, Named & " - Web Deploy.pubxml")
    End Function

    ' The account as read from the site's profile and the *.pubxml.user beside it - an empty one when there is no profile.
    Public Shared Function Of_(Site As String) As HostAccount
        Dim Account = New HostAccount(Site)
        Try
            Dim Default_ = Profile(Site)
            If Default_ = "" Then Return Account
            Dim Pub = IO.File.ReadAllText(Default_)
            Account.Server = Said(Pub, "MSDeployServiceURL")
            Account.SiteName = Said(Pub, "DeployIisAppPath")
            Account.UserName = Said(Pub, "UserName")
            Account.DestinationUrl = Said(Pub, "SiteUrlToLaunchAfterPublish")
            Account.OpenAfter = String.Equals(Said(Pub, "LaunchSiteAfterPublish"), "true", StringComparison.OrdinalIgnoreCase)
            ' The password is saved unless the tag says "false", and that includes when the
            ' tag is missing.
            Account.SavePassword = Not String.Equals(Said(Pub, "_SavePWD"), "false", StringComparison.OrdinalIgnoreCase)    ' saving also when the tag is missing
            Dim Beside = Default_ & ".user"
            ' The password is read only while saving is on. A blob that can't be opened leaves
            ' Password as "".
            If Account.SavePassword AndAlso IO.File.Exists(Beside) Then Account.Password = Opened(Said(IO.File.ReadAllText(Beside), "EncryptedPassword"))
        Catch ex As Exception
        End Try
        Return Account
    End Function

    Public ReadOnly Property ProfileFile As String
        Get
            Return Profile(Site)
        End Get
    End Property

    ' Puts the account back into the site's profile, making one first where there is none yet. Returns the error
    ' message, or "" after a done save. The password itself goes into the *.pubxml.user beside the profile,
    ' always encrypted.
    Public Function Save() As String
        Try
            Dim Default_ = Profile(Site)
            If Default_ = "" Then
                ' The name comes from SiteName with file-name-invalid characters dropped. For
                ' example, "Default Web Site/app" gives "Default Web Siteapp - Web
                ' Deploy.pubxml", and an empty name gives "Host - Web Deploy.pubxml".
                Default_ = NewProfile(Site, SiteName)
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Default_))
                Written(Default_, Template)
            End If
            ' The file is read again after the template is written, so new and existing
            ' profiles go through the same path.
            Dim Pub = Read_(Default_)
            Pub = Set_(Pub, "MSDeployServiceURL", Server.Trim)
            Pub = Set_(Pub, "DeployIisAppPath", SiteName.Trim)
            Pub = Set_(Pub, "UserName", UserName.Trim)
            Pub = Set_(Pub, "SiteUrlToLaunchAfterPublish", DestinationUrl.Trim)
            Pub = Set_(Pub, "LaunchSiteAfterPublish", If(OpenAfter, "true", "false"))
            Pub = Set_(Pub, "_SavePWD", If(SavePassword, "true", "false"))
            Written(Default_, Pub)
            ' This comes after the profile is written, so for a new site the *.user is made
            ' beside the file just created.
            Seal(Default_)
        Catch ex As Exception
            Return ex.Message
        End Try
        Return ""
    End Function

    ' Puts the password into the *.pubxml.user beside the profile - encrypted, never in plain.
    Private Sub Seal(Where As String)
        Dim Beside = Where & ".user"
        Dim Pub = If(IO.File.Exists(Beside), Read_(Beside), UserTemplate)
        ' When saving is off or the password is empty, Set_ gets "" and removes
        ' EncryptedPassword. This means an earlier password doesn't stay behind.
        Pub = Set_(Pub, "EncryptedPassword", If(SavePassword AndAlso Password <> "", Closed(Password), ""))
        Written(Beside, Pub)
    End Sub

    Private Shared Function Read_(Where As String) As String
        Return IO.File.ReadAllText(Where)
    End Function

    ' Writes a file again, keeping its UTF-8 byte order mark and its line endings (CRLF unless the file has LF
    ' alone); a new file gets a mark. The text goes to a ".part" file first, which then replaces the file.
    Private Shared ReadOnly Marked As New UTF8Encoding(True)
    Private Shared Sub Written(Where As String, Text As String)
        Dim Marked_ = False, Lines = 1
        If IO.File.Exists(Where) Then
            Dim All = IO.File.ReadAllBytes(Where)
            Marked_ = All.Length >= 3 AndAlso All(0) = &HEF AndAlso All(1) = &HBB AndAlso All(2) = &HBF
            Dim No = All.Count(Function(B) B = 10)
            ' CRLF is kept when the file has no LF at all or has any CR. LF alone is kept only
            ' when there are LFs and no CR. For example, 12 LF and 0 CR gives -1, which writes
            ' LF.
            Dim Yes = All.Count(Function(B) B = 13)
            Lines = If(No = 0 OrElse Yes > 0, 1, -1)
        Else
            Marked_ = True
        End If
        ' Everything is folded to LF first, so a text that mixes CRLF and LF never ends up
        ' with CR CR LF after the widening below.
        Dim Plain = Text.Replace(vbCrLf, vbLf)
        If Lines > 0 Then Plain = Plain.Replace(vbLf, vbCrLf)
        Dim Box = Where & ".part"
        ' The mark is added by hand and the body is encoded without one, so the file starts
        ' with at most one mark.
        IO.File.WriteAllBytes(Box, (If(Marked_, Marked.GetPreamble, Array.Empty(Of Byte)())).Concat(New UTF8Encoding(False).GetBytes(Plain)).ToArray)
        ' If WriteAllBytes throws, this line is never reached and the old file stays whole.
        ' The overwrite flag lets the move replace an existing file.
        FenreVel.Net48.MoveFile(Box, Where, True)
    End Sub

    ' The value between <Tag> and </Tag> inside a profile, or "" when the tag isn't there.
    Private Shared Function Said(Text As String, Tag As String) As String
        ' The lazy group and the \s* on both sides drop blanks around the value. HtmlDecode
        ' undoes entity escaping such as &amp;, which Escape adds in Set_.
        Dim M = Regex.Match(Text, "<" & Tag & ">\s*([^<]*?)\s*</" & Tag & ">", RegexOptions.IgnoreCase)
        If Not M.Success Then Return ""
        Return WebUtility.HtmlDecode(M.Groups(1).Value)
    End Function

    ' Sets the value between <Tag> and </Tag> - where the tag is there already, its first one changed (or removed,
    ' with its line, for an empty value); where it isn't, a line with it put before the last </PropertyGroup>.
    Private Shared Function Set_(Text As String, Tag As String, Value As String) As String
        Dim Escaped = Escape(Value)
        ' This also matches a self-closed tag such as "<RemoteSitePhysicalPath />", so that
        ' form gets a value too. An element that holds child elements doesn't match because of
        ' [^<]*.
        Dim Pair = New Regex("<" & Tag & "\s*/>|<" & Tag & ">[^<]*</" & Tag & ">", RegexOptions.IgnoreCase)
        If Pair.IsMatch(Text) Then
            If Value = "" Then
                ' When the tag sits alone on its line, the whole line goes, with its indent
                ' and line end. Otherwise only the element itself is cut out.
                Dim Find = New Regex("^[ \t]*(?:<" & Tag & "\s*/>|<" & Tag & ">[^<]*</" & Tag & ">)[ \t]*\r?\n", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                If Find.IsMatch(Text) Then Return Find.Replace(Text, "", 1)
                Return Pair.Replace(Text, "", 1)
            End If
            ' A match evaluator is used so that a "$" in the value is taken as text, not as a
            ' group reference like "$1".
            Return Pair.Replace(Text, Function(M) "<" & Tag & ">" & Escaped & "</" & Tag & ">", 1)
        End If
        If Value = "" Then Return Text
        Dim At = Text.LastIndexOf("</PropertyGroup>", StringComparison.OrdinalIgnoreCase)
        ' Without a </PropertyGroup>, the text comes back unchanged and the value is not
        ' stored.
        If At < 0 Then Return Text
        Dim Eol = If(Text.Contains(vbCrLf), vbCrLf, vbLf)
        Dim LineStart = Text.LastIndexOf(vbLf, At, StringComparison.Ordinal) + 1
        Dim Indent = Text.Substring(LineStart, At - LineStart)
        ' When </PropertyGroup> starts its line after blanks ("  "), the new line goes at that
        ' line's start, indented two more ("    "). When other text comes before it, the line
        ' goes just before the closing tag with four spaces.
        Dim NewIndent = If(Indent.Trim = "", Indent & "  ", "    ")
        Dim Mark = If(Indent.Trim = "", LineStart, At)
        Return Text.Insert(Mark, NewIndent & "<" & Tag & ">" & Escaped & "</" & Tag & ">" & Eol)
    End Function

    ' A password encrypted for the *.pubxml.user - readable by the current Windows user alone.
    Private Shared Function Closed(Password As String) As String
        ' The UTF-16 bytes must match Opened. The CurrentUser scope means another Windows user
        ' can't open the blob, and Opened then gives "".
        Return Convert.ToBase64String(ProtectedData.Protect(Encoding.Unicode.GetBytes(Password), Nothing, DataProtectionScope.CurrentUser))
    End Function

    ' The same going back - "" when it can't be read.
    Private Shared Function Opened(Blob As String) As String
        Try
            If String.IsNullOrWhiteSpace(Blob) Then Return ""
            Return Encoding.Unicode.GetString(ProtectedData.Unprotect(Convert.FromBase64String(Blob), Nothing, DataProtectionScope.CurrentUser))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ' An empty *.pubxml.user, for when there is none beside the profile yet.
    Private Const UserTemplate As String =
        "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf &
        "<Project>" & vbCrLf &
        "  <PropertyGroup>" & vbCrLf &
        "    <TimeStampOfAssociatedLegacyPublishXmlFile />" & vbCrLf &
        "    <LastFailureDetails />" & vbCrLf &
        "  </PropertyGroup>" & vbCrLf &
        "</Project>" & vbCrLf

    ' A minimal Web Deploy profile, as Save writes a first one for a site without one; the account's own parts are
    ' put in afterwards.
    Private Const Template As String =
        "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf &
        "<!--" & vbCrLf &
        "This file is used by the publish/package process of your Web project. You can customize the behavior of this process" & vbCrLf &
        "by editing this MSBuild file. In order to learn more about this please visit https://go.microsoft.com/fwlink/?LinkID=208121." & vbCrLf &
        "-->" & vbCrLf &
        "<Project>" & vbCrLf &
        "  <PropertyGroup>" & vbCrLf &
        "    <WebPublishMethod>MSDeploy</WebPublishMethod>" & vbCrLf &
        "    <LastUsedBuildConfiguration>Release</LastUsedBuildConfiguration>" & vbCrLf &
        "    <LastUsedPlatform>Any CPU</LastUsedPlatform>" & vbCrLf &
        "    <LaunchSiteAfterPublish>false</LaunchSiteAfterPublish>" & vbCrLf &
        "    <ExcludeApp_Data>true</ExcludeApp_Data>" & vbCrLf &
        "    <RemoteSitePhysicalPath />" & vbCrLf &
        "    <SkipExtraFilesOnServer>true</SkipExtraFilesOnServer>" & vbCrLf &
        "    <MSDeployPublishMethod>WMSVC</MSDeployPublishMethod>" & vbCrLf &
        "    <EnableMSDeployBackup>true</EnableMSDeployBackup>" & vbCrLf &
        "    <EnableMsDeployAppOffline>false</EnableMsDeployAppOffline>" & vbCrLf &
        "  </PropertyGroup>" & vbCrLf &
        "</Project>" & vbCrLf

    Public Async Function FromBookAsync(Owner As Control) As Task(Of Boolean)
        Try
            ' This only fills an empty password. The server and user name are the keys for the
            ' book.
            If Password <> "" OrElse Server.Trim = "" OrElse UserName.Trim = "" Then Return False
            Dim Found = Await WebLogins.PasswordForAsync(Server.Trim, UserName.Trim, Owner)
            If Found = "" Then Return False
            Password = Found
            Try
                Dim Default_ = Profile(Site)
                ' The password is stored only into an existing profile, and none is made here.
                ' A failure to store it still returns True because Password was set.
                If SavePassword AndAlso Default_ <> "" Then Seal(Default_)
            Catch ex As Exception
            End Try
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Async Function ToBookAsync(Owner As Control) As Task(Of Boolean)
        Try
            If Not SavePassword OrElse Password = "" OrElse Server.Trim = "" OrElse UserName.Trim = "" Then Return False
            ' The book entry's label falls back to the host name when there is no site name.
            Return Await WebLogins.KeepAsync(Server.Trim, UserName.Trim, Password, Owner, "Web host: " & If(SiteName.Trim = "", HostName, SiteName.Trim))
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' The bare host name of the server address; an address that can't be parsed is returned as it is.
    Public ReadOnly Property HostName As String
        Get
            Try
                Dim Address As Uri = Nothing
                If Uri.TryCreate(Server, UriKind.Absolute, Address) Then Return Address.Host
            Catch ex As Exception
            End Try
            Return Server
        End Get
    End Property

    ' The site's last finished upload (UTC) from the "History" in the *.pubxml.user - Date.MinValue when there is none.
    Public Shared Function LastUploaded(Site As String) As Date
        Dim When_ = Date.MinValue
        Try
            Dim Default_ = Profile(Site)
            If Default_ = "" OrElse Not IO.File.Exists(Default_ & ".user") Then Return When_
            For Each Mark In Said(IO.File.ReadAllText(Default_ & ".user"), "History").Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim Bits = Mark.Split("|"c)
                Dim When_At As DateTimeOffset
                ' Only entries that start with "True" count. The latest time wins whatever the
                ' order. A time with no offset is taken as UTC.
                If Bits.Length >= 2 AndAlso String.Equals(Bits(0).Trim, "True", StringComparison.OrdinalIgnoreCase) AndAlso DateTimeOffset.TryParse(Bits(1).Trim, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, When_At) AndAlso When_At.UtcDateTime > When_ Then When_ = When_At.UtcDateTime
            Next
        Catch ex As Exception
        End Try
        Return When_
    End Function

    ' Notes a finished upload - "True|<UTC>||;" - at the head of the "History" in the *.pubxml.user. False when
    ' there is no profile or the note can't be written.
    Public Shared Function NoteUploaded(Site As String, When_ As Date) As Boolean
        Try
            Dim Default_ = Profile(Site)
            If Default_ = "" Then Return False
            Dim Beside = Default_ & ".user"
            Dim Pub = If(IO.File.Exists(Beside), Read_(Beside), UserTemplate)
            ' SpecifyKind doesn't convert, so a local time passed in is labelled UTC as it is.
            ' The "o" format then ends in "Z".
            Dim Mark = "True|" & Date.SpecifyKind(When_, DateTimeKind.Utc).ToString("o", CultureInfo.InvariantCulture) & "||" & ";"
            ' The new entry goes first. Said decodes the old History and Set_ escapes the
            ' whole value again.
            Written(Beside, Set_(Pub, "History", Mark & Said(Pub, "History")))
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
