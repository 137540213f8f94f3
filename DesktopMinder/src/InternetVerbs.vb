Imports FenreVel

Public NotInheritable Class InternetVerbs
    Private Sub New()
    End Sub

    ''' <summary>The words of the Open Internet Site press.</summary>
    ''' <remarks>Open this site on the Internet, at the address it is published to.</remarks>
    Public Const SiteWords = "Open Internet Site"
    ''' <summary>The words of the View Hosted press.</summary>
    ''' <remarks>Open this page on the Internet, at the address it is published to.</remarks>
    Public Const PageWords = "View Hosted"

    ''' <summary>The open a site is opened with, whatever is to happen with the address after.</summary>
    ''' <remarks>First the address, then what to do with it.</remarks>
    Public Shared Opening As Action(Of String, Action(Of String)) = AddressOf Opened_
    ''' <summary>The ask when a site has not told its own address, the address it is ever
    ''' answered with, written down against the site.</summary>
    ''' <remarks>First the name of the site.</remarks>
    Public Shared Asking As Func(Of String, String) = AddressOf Asked_
    ''' <summary>The message a bad answer to the ask is met with.</summary>
    ''' <remarks>First the words, then the title.</remarks>
    Public Shared Telling As Action(Of String, String) = AddressOf Told_

    ''' <summary>Add the Open Internet Site press of a site or a published folder.</summary>
    Friend Shared Sub Add_Site_Command(Declared As Menu_Commands,
                                        Optional HandOn As Action(Of String) = Nothing,
                                        Optional Where As Func(Of Menu_Selection, Boolean) = Nothing)
        ' The selected folder is itself the site.
        Add_Command(Declared, SiteWords, "Open this site on the Internet, at the address it is published to.",
                    Function(Folder) Folder, HandOn, Where)
    End Sub
    ''' <summary>Add the View Hosted press of one page of a site.</summary>
    Friend Shared Sub Add_Page_Command(Declared As Menu_Commands,
                                       Optional HandOn As Action(Of String) = Nothing,
                                       Optional Where As Func(Of Menu_Selection, Boolean) = Nothing)
        ' A page is mapped to the site it belongs to.
        Add_Command(Declared, PageWords, "Open this page on the Internet, at the address it is published to.",
                    AddressOf Websites.SiteOf, HandOn, Where)
    End Sub
    ''' <summary>
    ''' Only a single selected item enables the press, and Where may narrow that further. Without a
    ''' HandOn, the host's OnOpen is read each time the press runs.
    ''' </summary>
    Private Shared Sub Add_Command(Declared As Menu_Commands, Words As String, Tip As String,
                                   SiteOf As Func(Of String, String), HandOn As Action(Of String),
                                   Where As Func(Of Menu_Selection, Boolean))
        '   The enabling is kept with the press; each host states no more than that nothing
        '   else is required of an item to be worth opening.
        Dim Command = Declared.Document_Commands.Add_With(Words,
                        Sub(S) InternetVerbs.Go(SiteOf(S.First), S.First, S.Owner,
                                                If(HandOn, GeneralCommands.Host(S).OnOpen)),
                        Function(S) S.Single_ AndAlso (Where Is Nothing OrElse Where(S)))
        Command.Tip = Tip
    End Sub

    ''' <summary>A command of the press sort to open a site on the Internet, with the address
    ''' given, read when it is called.</summary>
    ''' <param name="Site">The site&#39;s path.</param>
    ''' <param name="Owner">The control the menu is opened from.</param>
    ''' <param name="HandOn">What becomes of the address.</param>
    Public Shared Function SiteVerb(Site As String, Owner As Control,
                                    HandOn As Action(Of String)) As ToolStripMenuItem
        Return LauncherCommands.Item_Of(Sub(D) InternetVerbs.Add_Site_Command(D, HandOn), Site, Owner, Nothing, False)
    End Function
    ''' <summary>A command of the press sort to open a published page on the Internet, with
    ''' the address given, read when it is called.</summary>
    ''' <param name="Page">The page&#39;s path.</param>
    ''' <param name="Owner">The control the menu is opened from.</param>
    ''' <param name="HandOn">What becomes of the address.</param>
    Public Shared Function PageVerb(Page As String, Owner As Control,
                                    HandOn As Action(Of String)) As ToolStripMenuItem
        Return LauncherCommands.Item_Of(Sub(D) InternetVerbs.Add_Page_Command(D, HandOn), Page, Owner, Nothing, False)
    End Function

    '=========================================================================================
    '   the doing of an address and of a website
    '=========================================================================================

    Private Shared Sub Opened_(Address As String, HandOn As Action(Of String))
        Try
            '   A host that is told what to do with the address is handed a shortcut to it;
            '   without one, or when no shortcut can be made, the address is opened alone.
            If HandOn IsNot Nothing Then
                ' An empty shortcut means none could be made, and the address is opened in the
                ' browser instead.
                Dim Shortcut = ShortcutTo(Address)
                If Shortcut <> "" Then
                    HandOn(Shortcut)
                    Exit Sub
                End If
            End If
            ' UseShellExecute must be True for an address to open in the default browser on .NET;
            ' without it the start fails. Failures here are silent.
            Process.Start(New ProcessStartInfo(Address) With {.UseShellExecute = True})
        Catch Ex As Exception
        End Try
    End Sub
    ''' <summary>A shortcut to the address in a folder of the app, made once and reused while
    ''' it still points at the same address.</summary>
    Private Shared Function ShortcutTo(Address As String) As String
        Try
            Dim Folder = IO.Path.Combine(IO.Path.GetTempPath, "Desktop Minder")
            If Not IO.Directory.Exists(Folder) Then IO.Directory.CreateDirectory(Folder)
            '   The name is from the address itself, the place first and the parts on after.
            Dim Link = New Uri(Address)
            Dim Parts = New List(Of String) From {Link.Authority}
            Parts.AddRange(Link.AbsolutePath.Split("/"c).
                           Where(Function(One) One <> "").Select(Function(One) Uri.UnescapeDataString(One)))
            Dim Name = String.Join(" - ", Parts)
            ' This also covers the ':' of a port, so "example.com:8080" becomes
            ' "example.com_8080".
            For Each Bad In IO.Path.GetInvalidFileNameChars : Name = Name.Replace(Bad, "_"c) : Next
            Dim Path = IO.Path.Combine(Folder, Name & ".url")
            ' A file is reused only while it holds the same address, case and all; otherwise it
            ' is written again.
            If IO.File.Exists(Path) AndAlso
               String.Equals(Document_Web.AddressIn(Path), Address, StringComparison.Ordinal) Then Return Path
            Return WebShortcuts.Write(Folder, Name, Address)
        Catch Ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>Ask what a site&#39;s address on the Internet is, the name of the site given
    ''' so the answer shown against it.</summary>
    Private Shared Function Asked_(Name As String) As String
        ' InputBox returns "" when cancelled, which Go treats as no answer.
        Return InputBox("What is this site's address on the Internet?" & vbCrLf & vbCrLf &
                        "Start it with http:// or https://, as in https://example.com. It is asked once and kept with the site.",
                        Name, "")
    End Function
    Private Shared Sub Told_(Words As String, Title As String)
        MsgBox(Words, vbInformation, Title)
    End Sub

    ''' <summary>Open a site, or one page of it, on the Internet, and await the doing of
    ''' it; one of the press sorts call it, and so may a host&#39;s own advance.</summary>
    ''' <param name="Site">Its path.</param>
    ''' <param name="Folder">The folder the work is in.</param>
    ''' <param name="Owner">The form the progress of the asking is for, else Nothing.</param>
    ''' <param name="HandOn">What is to become of the address, else the host&#39;s default,
    ''' or Nothing for no default.</param>
    ''' <returns>The address opened, else "" when there is none.</returns>
    ''' <remarks>The waiting is on a thread to itself, and the asking is made back on this
    ''' thread, the forms not kept to be run of another thread than the one they were made in.</remarks>
    Public Shared Async Function Go(Site As String, Folder As String,
                                     Owner As Control, HandOn As Action(Of String)) As Task(Of String)
        ' A blank site or folder returns at once, before any busy state or ask.
        If String.IsNullOrWhiteSpace(Site) OrElse String.IsNullOrWhiteSpace(Folder) Then Return ""
        '   The address is fetched from the site when it can be opened, else from what is
        '   stored for its path.
        Dim Asked As WebSite_Basic
        Dim Address = ""
        Try
            ' The busy state covers only the fetch and ends before the ask, so the input box is
            ' not shown under it.
            Using New Busy(True)
                ' The site is opened off the calling thread, and Asked and Address are read only
                ' after the await. Any failure in it is swallowed and leaves Address "", so the
                ' user is asked instead.
                Await Task.Run(Sub()
                                   Asked = WebSite_Basic.Open(Site)
                                   Address = If(Asked IsNot Nothing, Asked.PublishedAddress,
                                                WebSite_Basic.AddressWithoutProject(Site))
                               End Sub)
            End Using
        Catch Ex As Exception
        End Try
        '   An ask back, and one told what cannot be done with it, and the open of the
        '   address at all after.
        If Address = "" Then
            ' The separator is trimmed so a folder path keeps its name: "C:\Sites\Blog\" gives
            ' "Blog", where GetFileName alone would give "".
            Dim SiteName = System.IO.Path.GetFileName(Site.TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar))
            Dim Answer = Asking(SiteName)
            ' A cancelled or blank answer ends quietly, with nothing stored and no message.
            If String.IsNullOrWhiteSpace(Answer) Then Return ""
            ' An opened site keeps the answer itself; otherwise it is stored against the path.
            ' Either way "" comes back when the answer is refused.
            Address = If(Asked IsNot Nothing, Asked.Remember(Answer), WebSite_Basic.Store(Site, Answer))
            If Address = "" Then
                Telling("That is not an address I can open. It should start with http:// or https://, as in https://example.com.",
                        SiteName)
                Return ""
            End If
        End If
        ' An empty page address opens nothing and returns "".
        Dim Page = WebSite_Basic.PageAddress(Address, Site, Folder)
        If Page = "" Then Return ""
        Opening(Page, HandOn)
        Return Page
    End Function
End Class
