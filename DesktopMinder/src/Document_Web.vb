' Shows the address in a Web Shortcut (.url) file in the inherited web view, and adds a bar of
' buttons to refresh, switch ad blocking, bring in contacts and star the page. Opening goes
' through Present, which reads the address with AddressIn and visits it. After that, SourceChanged
' and NavigationCompleted both run Settle, which updates the contacts button, raises title and
' history changes, and may offer to save a sign-in that the page reported through FromPage. The
' star writes a shortcut into a temporary folder, then either moves it to the place the owning
' desktop picks or carries it out by drag and drop. Shared caches, guarded by SyncLock, keep the
' drawn shortcut icons and the icon files that could not be read.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text
Imports FenreVel

<Opens(".url")>
Public Class Document_Web
    Inherits Document_Formatted
    Private Bar As Panel
    Private WithEvents cmd_Refresh As Button
    Private WithEvents cmd_Ads As Button
    Private WithEvents cmd_Bring As Button
    Private WithEvents cmd_Star As Button
    Private ReadOnly Tips As New ToolTip

    Public Const StarGlyph As String = ChrW(&HE734)
    Public Const StarFilledGlyph As String = ChrW(&HE735)
    Public Const RefreshGlyph As String = ChrW(&HE72C) ' MDL2 Refresh
    Public Const BlockGlyph As String = ChrW(&HE733) ' MDL2 Blocked

    ''' <summary>
    ''' Builds the inherited display first and returns it unchanged. The bar and its buttons are
    ''' made here and reached only through the Toolbar property, so Bar is Nothing until this has
    ''' run.
    ''' </summary>
    Protected Overrides Function BuiltDisplay() As Control
        Dim Body = MyBase.BuiltDisplay
        Bar = New Panel
        cmd_Refresh = New Button
        cmd_Ads = New Button
        cmd_Bring = New Button
        cmd_Star = New Button
        With Bar
            .Dock = DockStyle.Top
            .Height = 26
            .BackColor = Color.White
        End With
        'The refresh reloads what is on screen.
        With cmd_Refresh
            .Dock = DockStyle.Right
            .Width = 30
            .Text = RefreshGlyph
            .Font = New Font(SettingsShortcuts.GlyphFace, 10, FontStyle.Regular, GraphicsUnit.Point)
            .TextAlign = ContentAlignment.MiddleCenter
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderSize = 0
            .UseVisualStyleBackColor = True
        End With
        Tips.SetToolTip(cmd_Refresh, "Refresh (F5)")
        ' GlyphButtons.Keep is given the refresh and star buttons.
        GlyphButtons.Keep(cmd_Refresh)
        'The block turns ad blocking with AdBlock on and off.
        With cmd_Ads
            .Dock = DockStyle.Right
            .Width = 30
            .Text = BlockGlyph
            .Font = New Font(SettingsShortcuts.GlyphFace, 10, FontStyle.Regular, GraphicsUnit.Point)
            .TextAlign = ContentAlignment.MiddleCenter
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderSize = 0
            .UseVisualStyleBackColor = True
        End With
        ' Called as soon as the button exists, so its colour and tooltip match the current ad
        ' blocking state before the bar is shown.
        ShowAdState()
        'This button only appears on a contacts page, offered to bring those contacts into Contacts as a vCard.
        With cmd_Bring
            .Dock = DockStyle.Right
            .Width = 150
            .Text = "Bring into Contacts"
            .TextAlign = ContentAlignment.MiddleCenter
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderSize = 0
            .UseVisualStyleBackColor = True
            ' Stays hidden until ShowBring, run from Settle, finds a contacts address on screen.
            .Visible = False
        End With
        Tips.SetToolTip(cmd_Bring, "Export your contacts from this page as vCard and bring them into Contacts")
        'The star adds the page we are looking at to the open launcher, or to this desktop's folder, as a web address icon. It can also be dragged to show where to put it.
        With cmd_Star
            .Dock = DockStyle.Right
            .Width = 30
            .Text = StarGlyph
            .Font = New Font(SettingsShortcuts.GlyphFace, 10, FontStyle.Regular, GraphicsUnit.Point)
            .TextAlign = ContentAlignment.MiddleCenter
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderSize = 0
            .UseVisualStyleBackColor = True
        End With
        Tips.SetToolTip(cmd_Star, StarTip)
        GlyphButtons.Keep(cmd_Star)
        'The buttons sit on a bar across the top.
        Bar.Controls.Add(cmd_Bring)
        Bar.Controls.Add(cmd_Ads)
        Bar.Controls.Add(cmd_Star)
        Bar.Controls.Add(cmd_Refresh)
        ' The page finder's holder joins the same bar after the buttons.
        With PageFinder()
            .Allow(True, False, "", "This page can only be read.")
            Bar.Controls.Add(.Holder())
        End With
        Return Body
    End Function
    ''' <summary>
    ''' Puts the star's plain glyph and tooltip back three seconds after a save. Starred stops and
    ''' restarts it, so each new save counts the three seconds again.
    ''' </summary>
    Private WithEvents StarFade As Timer = New Timer With {.Interval = 3000}
    ''' <summary>
    ''' Every read creates the folder if needed and deletes any .url in it last written more than an
    ''' hour ago. This clears shortcuts left behind by drags that were never cleaned up. A failure
    ''' while pruning still returns the path.
    ''' </summary>
    Private Shared ReadOnly Property StarFolder As String
        Get
            Dim Found As String = Path.Combine(Path.GetTempPath, "Desktop Minder Stars")
            Try
                Directory.CreateDirectory(Found)
                For Each Old In Directory.GetFiles(Found, "*.url")
                    If (Date.UtcNow - File.GetLastWriteTimeUtc(Old)).TotalHours > 1 Then File.Delete(Old)
                Next
            Catch ex As Exception
            End Try
            Return Found
        End Get
    End Property
    ''' <summary>
    ''' The page title, trimmed, or an empty name when the view is not ready or the title cannot be
    ''' read.
    ''' </summary>
    Private Function StarName() As String
        Dim Asked As String = ""
        Try
            If Ready Then Asked = If(Browser.CoreWebView2.DocumentTitle, "").Trim
        Catch ex As Exception
        End Try
        Return Asked
    End Function
    ''' <summary>
    ''' Returns the path of the shortcut saved on the shelf, or an empty string when the page is not
    ''' http, https or file, when no shelf is chosen, or when a write fails. The click handler beeps
    ''' on an empty result.
    ''' </summary>
    Public Function SaveStar() As String
        Dim Address As String = Showing
        Dim As_ As Uri = Nothing
        If Not Uri.TryCreate(Address, UriKind.Absolute, As_) OrElse Not IsWeb(As_) Then Return ""
        Dim Name As String = StarName()
        Try
            ' A first copy goes to the temporary folder so that ShelfFor has a real file to judge
            ' where it belongs.
            Dim Made As String = WebShortcuts.Write(StarFolder, Name, Address)
            If Made = "" Then Return ""
            Dim Wanted As String = ""
            Try
                Dim Mine = Desktop_General.Owning(Browser)
                If Mine IsNot Nothing Then Wanted = Mine.ShelfFor(Made)
            Catch ex As Exception
            End Try
            ' A second copy is written in the chosen shelf. The temporary copy is then deleted
            ' either way, so only the shelf copy survives.
            Dim In_ As String = If(Wanted = "", "", WebShortcuts.Write(Wanted, Name, Address))
            Try
                File.Delete(Made)
            Catch ex As Exception
            End Try
            ' The tooltip is told the saved file's name, not the page title.
            If In_ <> "" Then Starred(Path.GetFileNameWithoutExtension(In_), Wanted)
            Return In_
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Private Sub Starred(Called As String, Shelf As String)
        Try
            If cmd_Star Is Nothing OrElse cmd_Star.IsDisposed Then Exit Sub
            cmd_Star.Text = StarFilledGlyph
            ' Trimming a trailing separator first lets GetFileName give the folder's last name.
            ' For example, a shelf ending in a separator followed by Links shows as "Links". When
            ' GetFileName gives Nothing, the full shelf path is shown.
            Tips.SetToolTip(cmd_Star, $"Saved as {Called} in {If(Path.GetFileName(Shelf.TrimEnd(Path.DirectorySeparatorChar)), Shelf)}. Click to save again, or drag to put it where you want it.")
            StarFade.Stop()
            StarFade.Start()
        Catch ex As Exception
        End Try
    End Sub
    Private Sub StarFade_Tick(sender As Object, e As EventArgs) Handles StarFade.Tick
        StarFade.Stop()
        Try
            If cmd_Star Is Nothing OrElse cmd_Star.IsDisposed Then Exit Sub
            cmd_Star.Text = StarGlyph
            Tips.SetToolTip(cmd_Star, StarTip)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Appends a timestamped line to Star.log, kept in the same folder as the Busy log. A log over
    ''' 200000 bytes is deleted before the write, so it starts again small. Any failure is
    ''' swallowed, so logging never stops a click or a drag.
    ''' </summary>
    Private Shared Sub StarSaid(Words As String)
        Try
            Dim LogFile As String = IO.Path.Combine(IO.Path.GetDirectoryName(FenreVel.Busy.Log), "Star.log")
            If IO.File.Exists(LogFile) AndAlso New IO.FileInfo(LogFile).Length > 200000 Then
                IO.File.Delete(LogFile)
            End If
            IO.File.AppendAllText(LogFile, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & "  " & Words & Environment.NewLine)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' StarDown holds where the button was pressed, and StarDragged marks that this press has
    ''' already turned into a drag.
    ''' </summary>
    Private StarDown As Point = Point.Empty, StarDragged As Boolean = False
    Private Sub cmd_Star_MouseDown(sender As Object, e As MouseEventArgs) Handles cmd_Star.MouseDown
        ' Each press starts afresh, so a drag is judged only from this press's position.
        StarDown = e.Location : StarDragged = False
        StarSaid("down " & e.Button.ToString & " at " & e.X & "," & e.Y)
    End Sub
    Private Sub cmd_Star_MouseUp(sender As Object, e As MouseEventArgs) Handles cmd_Star.MouseUp
        StarSaid("up " & e.Button.ToString & " at " & e.X & "," & e.Y & If(StarDragged, " (after a drag)", ""))
    End Sub
    Private Sub cmd_Star_MouseMove(sender As Object, e As MouseEventArgs) Handles cmd_Star.MouseMove
        ' Only a left-button move can start a drag, and only once per press.
        If e.Button <> MouseButtons.Left OrElse StarDragged Then Exit Sub
        Dim Slop = SystemInformation.DragSize
        ' A drag begins when the pointer moves at least the system drag size from the press point
        ' on either axis. With a 4 by 4 drag size, a press at 10,10 becomes a drag at 14,10 but
        ' not at 13,12.
        If Math.Abs(e.X - StarDown.X) >= Slop.Width OrElse
                Math.Abs(e.Y - StarDown.Y) >= Slop.Height Then
            StarDragged = True
            StarSaid("moved past the slop to " & e.X & "," & e.Y & " with " & e.Button.ToString & ": the drag begins")
            CarryStar()
        End If
    End Sub
    ''' <summary>
    ''' When set, a drag hands its data object to this action and skips DoDragDrop. The temporary
    ''' file is then kept, because the effect stays Move.
    ''' </summary>
    Public Dragging As Action(Of DataObject) = Nothing
    Private Const StarTip As String = "Save this page's address in the open launcher (or this desktop's folder). Drag to put it where you want it."
    Private Sub cmd_Star_Click(sender As Object, e As EventArgs) Handles cmd_Star.Click
        ' A press that became a drag can still raise Click on release. This swallows that one
        ' Click and resets the flag, so the page is not saved as well.
        If StarDragged Then StarDragged = False : Exit Sub
        If SaveStar() = "" Then Beep()
    End Sub
    ''' <summary>
    ''' Writes a temporary shortcut for the page and offers it as a file drop, with no shelf chosen.
    ''' </summary>
    Private Sub CarryStar()
        Dim Address As String = Showing
        Dim As_ As Uri = Nothing
        If Not Uri.TryCreate(Address, UriKind.Absolute, As_) OrElse Not IsWeb(As_) Then
            StarSaid("not a web page: [" & Address & "]")
            Exit Sub
        End If
        Dim Path_ As String = ""
        Try
            Path_ = WebShortcuts.Write(StarFolder, StarName(), Address)
            StarSaid("shortcut written: [" & Path_ & "]")
            ' WebShortcuts.Write gives an empty path when it writes nothing, so there is no file
            ' to drag.
            If Path_ = "" Then Exit Sub
            Dim Data As New DataObject(DataFormats.FileDrop, {Path_})
            Dim How = DragDropEffects.Move
            If Dragging IsNot Nothing Then
                Dragging(Data)
            Else
                StarSaid("DoDragDrop begins")
                How = cmd_Star.DoDragDrop(Data, DragDropEffects.Copy Or DragDropEffects.Move)
                StarSaid("DoDragDrop came back: " & How.ToString)
            End If
            ' None means the drop landed nowhere, so the temporary shortcut is removed. Files that
            ' were copied stay until StarFolder prunes them after an hour.
            If How = DragDropEffects.None Then File.Delete(Path_)
        Catch ex As Exception
            StarSaid("the drag failed: " & ex.GetType.Name & ": " & ex.Message)
            Try
                ' After a failure the temporary file is removed if it was made, and a failure to
                ' delete it is ignored.
                If Path_ <> "" AndAlso IO.File.Exists(Path_) Then IO.File.Delete(Path_)
            Catch
            End Try
        End Try
    End Sub
    Private Sub ShowAdState()
        If cmd_Ads Is Nothing Then Exit Sub
        ' WebExtensions.Wanted sets the button's state: black with an "on" tooltip, or silver with
        ' an "off" tooltip.
        Dim On_ As Boolean = WebExtensions.Wanted
        cmd_Ads.ForeColor = If(On_, Color.Black, Color.Silver)
        Tips.SetToolTip(cmd_Ads, If(On_, "Ad blocking is on. Click to turn it off.", "Ad blocking is off. Click to turn it on."))
    End Sub
    Private Offering As Boolean = False
    ''' <summary>
    ''' Set by ShowBring together with the button's visibility, so it tells whether the current page
    ''' offers the contacts import.
    ''' </summary>
    Public ReadOnly Property OffersBringing As Boolean
        Get
            Return Offering
        End Get
    End Property
    Private Sub ShowBring()
        If cmd_Bring Is Nothing Then Exit Sub
        Offering = GoogleExport.IsContactsAddress(Showing)
        cmd_Bring.Visible = Offering
    End Sub
    Private Sub cmd_Refresh_Click(sender As Object, e As EventArgs) Handles cmd_Refresh.Click
        Reload()
    End Sub
    Public Overrides ReadOnly Property Toolbar As Control
        Get
            Return Bar
        End Get
    End Property
    ''' <summary>
    ''' Overridable, so a subclass can take the address from somewhere other than the shortcut
    ''' file's URL line.
    ''' </summary>
    Protected Overridable Function AddressFor(NewItem As FileItem) As String
        Return AddressIn(NewItem.FullName)
    End Function
    ''' <summary>
    ''' True for an address the web view shows: http, https or file.
    ''' </summary>
    Public Shared Function IsWeb(Address As Uri) As Boolean
        ' Nothing is not a web address. The scheme is lowered before it is compared, so the match
        ' ignores case.
        If Address Is Nothing Then Return False
        Select Case Address.Scheme.ToLowerInvariant
            Case "http", "https", "file"
                Return True
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' True when a Web Shortcut points where a web page does not go. It does not know what that computer does with such an address.
    ''' </summary>
    Public Shared Function Declines(FullPath As String) As Boolean
        ' Unreadable files, files with no URL line and addresses that do not parse all give False.
        ' Only a parsable address with another scheme, such as mailto:, gives True.
        Try
            Dim AddressText As String = AddressIn(FullPath)
            If AddressText = "" Then Return False
            Dim Address As Uri = Nothing
            If Not Uri.TryCreate(AddressText, UriKind.Absolute, Address) Then Return False
            Return Not IsWeb(Address)
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The web address inside a Web Shortcut file, or nothing when the file gives it no address.
    ''' </summary>
    Public Shared Function AddressIn(FullPath As String) As String
        Try
            ' A missing path or file gives an empty address, and so does any read error, through
            ' the Catch.
            If String.IsNullOrEmpty(FullPath) OrElse Not File.Exists(FullPath) Then Return ""
            Dim InShortcutSection As Boolean = False
            ' Reads the file as INI text. Each header line sets whether the lines after it belong
            ' to [InternetShortcut], and the first URL= line inside that section wins. A URL= line
            ' under any other section is ignored.
            For Each RawLine In File.ReadAllLines(FullPath)
                Dim Line As String = RawLine.Trim
                If Line.StartsWith("[") Then
                    InShortcutSection = Line.Equals("[InternetShortcut]", StringComparison.OrdinalIgnoreCase)
                ElseIf InShortcutSection AndAlso Line.StartsWith("URL=", StringComparison.OrdinalIgnoreCase) Then
                    Return Line.Substring(4).Trim
                End If
            Next
        Catch
        End Try
        Return ""
    End Function
    Protected Overrides Function Follows(Uri As String) As Boolean
        Return True
    End Function
    Protected Overrides ReadOnly Property PageOwnsMenu As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Takes the web view back to a page it has already shown.
    ''' </summary>
    Public Overrides Function GoBack() As Boolean
        Try
            ' Ready is checked first because CoreWebView2 is not there before the view has
            ' started. An exception also reports that nothing happened.
            If Ready AndAlso Browser.CoreWebView2.CanGoBack Then
                Browser.CoreWebView2.GoBack()
                Return True
            End If
        Catch
        End Try
        Return False
    End Function
    ''' <summary>
    ''' True when the page has somewhere further on it has been.
    ''' </summary>
    Public Overrides ReadOnly Property CanGoAhead As Boolean
        Get
            Try
                Return Ready AndAlso Browser.CoreWebView2.CanGoForward
            Catch
                Return False
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Takes the web view forward again to a page it went back from.
    ''' </summary>
    Public Overrides Function GoAhead() As Boolean
        Try
            If Ready AndAlso Browser.CoreWebView2.CanGoForward Then
                Browser.CoreWebView2.GoForward()
                Return True
            End If
        Catch
        End Try
        Return False
    End Function
    ''' <summary>
    ''' The pages the web view has gone back over, most recent first.
    ''' </summary>
    Public Overrides Function WayBack() As Task(Of IList(Of Waypoint))
        ' Traveled walks the navigation history from the current entry toward older pages, -1, or
        ' newer pages, 1.
        Return Traveled(-1)
    End Function
    Public Overrides Function WayAhead() As Task(Of IList(Of Waypoint))
        Return Traveled(1)
    End Function
    ''' <summary>
    ''' Gives the named property's text, or an empty string when the property is missing, is not a
    ''' string, or is null. The history and login parsing below relies on that empty value.
    ''' </summary>
    Private Shared Function Field(Entry As Text.Json.JsonElement, Name As String) As String
        Dim Piece As Text.Json.JsonElement
        If Entry.TryGetProperty(Name, Piece) AndAlso Piece.ValueKind = Text.Json.JsonValueKind.String Then Return If(Piece.GetString, "")
        Return ""
    End Function
    Private Sub Browser_SourceChanged(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2SourceChangedEventArgs) Handles Browser.SourceChanged
        Settle()
    End Sub
    Private Sub Browser_NavigationCompleted(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2NavigationCompletedEventArgs) Handles Browser.NavigationCompleted
        Settle()
    End Sub
    ''' <summary>
    ''' Run after both a source change and a finished navigation, so the contacts button, the title
    ''' and the back state follow every page change.
    ''' </summary>
    Private Sub Settle()
        Try
            ShowBring()
            ' Exit Sub leaves the whole method, so no sign-in is offered while the view is not
            ' ready.
            If Not Ready Then Exit Sub
            RaiseTitleChanged()
            RaiseBackChanged()
        Catch
        End Try
        'A page that has finished loading is when saving the sign-in may be offered.
        OfferLogin()
    End Sub
    ''' <summary>
    ''' Handles the sign-in messages the page script sends. Any other name goes to the base class.
    ''' </summary>
    Protected Overrides Sub FromPage(Name As String, Payload As String)
        Select Case Name
            Case "dm-login-form"
                FillLogin(Payload)
            Case "dm-login-used"
                LoginTyped(Payload)
            Case "dm-login-gone"
                ' When the page reports its login form gone, a sign-in typed earlier may be
                ' offered for saving.
                OfferLogin()
            Case Else
                MyBase.FromPage(Name, Payload)
        End Select
    End Sub
    ''' <summary>
    ''' The last sign-in typed on a page WebLogins serves. It is held until OfferLogin takes it and
    ''' clears it.
    ''' </summary>
    Private TypedAt As String = "", TypedUser As String = "", TypedPassword As String = ""
    Private Sub LoginTyped(Payload As String)
        Try
            Dim Where As String = Showing
            ' Typing is recorded only on sites WebLogins serves. Unparsable JSON is caught and
            ' changes nothing.
            If Not WebLogins.Serves(Where) Then Exit Sub
            Using Doc As Text.Json.JsonDocument = Text.Json.JsonDocument.Parse(Payload)
                ' The payload carries the user in "u" and the password in "p". A missing one
                ' becomes an empty string.
                TypedUser = Field(Doc.RootElement, "u")
                TypedPassword = Field(Doc.RootElement, "p")
                TypedAt = Where
            End Using
        Catch
        End Try
    End Sub
    Private Sub OfferLogin()
        Try
            Dim At_, User, Password As String
            Dim Offer As WebLogins.Offer
            ' With no password typed there is nothing to offer, whether a navigation or a "gone"
            ' message started this.
            If TypedPassword = "" Then Exit Sub
            At_ = TypedAt : User = TypedUser : Password = TypedPassword
            ' The held values are cleared before weighing, so each typed sign-in is offered at
            ' most once, even when both Settle and the "gone" message reach here.
            TypedAt = "" : TypedUser = "" : TypedPassword = ""
            Offer = WebLogins.Weigh(At_, User, Password)
            If Offer = WebLogins.Offer.None Then Exit Sub
            ' The question is handed to Later. IsDisposed is checked inside, before anything is
            ' asked. Yes keeps the login through KeepAsync, and no records it with WebLogins.Pass.
            Later(Async Sub()
                      Try
                          If IsDisposed Then Exit Sub
                          If Document_Passwords.Asker.Invoke(Browser, WebLogins.Question(Offer, At_, User)) Then
                              Await WebLogins.KeepAsync(At_, User, Password, Browser, "")
                          Else
                              WebLogins.Pass(At_, User)
                          End If
                      Catch
                      End Try
                  End Sub)
        Catch
        End Try
    End Sub
    Public Overrides ReadOnly Property Address As String
        Get
            Return Showing
        End Get
    End Property
    ''' <summary>
    ''' What the web view sits on just now, and the last address while no page is on yet.
    ''' </summary>
    Public ReadOnly Property Showing As String
        Get
            Try
                ' Before the view is ready, and whenever the source cannot be read, this is the
                ' address Present last set from the shortcut.
                If Not Ready Then Return _Named
                Return Browser.Source.ToString
            Catch
                Return _Named
            End Try
        End Get
    End Property
    Public Overrides ReadOnly Property HasPages As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property CanGoBack As Boolean
        Get
            Try
                Return Ready AndAlso Browser.CoreWebView2.CanGoBack
            Catch
                Return False
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Set by Present from the shortcut's address.
    ''' </summary>
    Private _Named As String = ""
    Public ReadOnly Property Named As String
        Get
            Return _Named
        End Get
    End Property
    Public Sub GoTo_(Where As String)
        ' Addresses are ignored until the view is ready, and so are blank ones.
        If Ready = False OrElse String.IsNullOrWhiteSpace(Where) Then Exit Sub
        Visit(Where)
    End Sub
    ''' <summary>
    ''' A web address icon shows the site's own icon in place of the small picture drawn on it, kept once drawn. A picture set on the address icon overrides even the site's icon.
    ''' </summary>
    Public Overrides Function Thumbnail(FullPath As String, Side As Integer, Optional OrIcon As Boolean = True) As Image
        ' Icons are chosen in this order: an icon set on the shortcut or found in the library,
        ' then the site's icon, then the base thumbnail. An address judged gone gets the struck
        ' drawing, even when no site icon exists.
        Dim Address As String = ""
        Try
            Address = AddressIn(FullPath)
        Catch
        End Try
        Dim Gone As Boolean = False
        Try
            ' Favicons.Verdict may have no verdict. Only an explicit True counts as gone.
            Dim Said As Boolean? = Favicons.Verdict(Address)
            Gone = Said.HasValue AndAlso Said.Value
        Catch
            Gone = False
        End Try
        ' The cache key holds path, side and gone state. For example, C:\x\News.url at 32 pixels
        ' judged gone gives "C:\x\News.url|32|gone".
        Dim Key As String = FullPath & "|" & Side & If(Gone, "|gone", "")
        'A picture set on the address icon overrides even the site's real icon.
        Dim Which As Integer = 0
        Dim Custom As String = OwnIcon(FullPath, Address, Which)
        If Custom <> "" Then
            ' Stamped adds the icon file's write time and length to the source, so an icon file
            ' that is rewritten no longer matches and is drawn again.
            Dim Source As String = "file:" & Custom & "," & Which & "|" & Stamped(Custom)
            Dim Kept_ = Already(Key, Source)
            If Kept_ IsNot Nothing Then Return Kept_
            If Not Refused(Source) Then
                Using Made = Drawn(Custom, Which, Side)
                    If Made IsNot Nothing Then Return Keep(Key, Source, Made, Side, Gone)
                End Using
                ' An icon file that cannot be drawn is refused for a minute, and the site's icon
                ' is tried instead.
                Refuse(Source)
            End If
        End If
        Dim Face As Image = Nothing
        Try
            Face = Favicons.For_(Address)
        Catch
            Face = Nothing
        End Try
        ' No site icon and no gone verdict leaves the plain thumbnail from the base class, which
        ' is not cached here.
        If Face Is Nothing AndAlso Gone = False Then Return MyBase.Thumbnail(FullPath, Side, OrIcon)
        ' A site icon's source is its object identity, so a different image object from Favicons
        ' replaces the cached drawing.
        Dim Seen As String = "site:" & If(Face Is Nothing, "none", RuntimeHelpers.GetHashCode(Face).ToString)
        Dim Kept As Image = Already(Key, Seen)
        If Kept IsNot Nothing Then Return Kept
        Return Keep(Key, Seen, Face, Side, Gone)
    End Function
    ''' <summary>
    ''' One cache entry: the drawn picture and the source string it was drawn from.
    ''' </summary>
    Private NotInheritable Class Kept
        Public Source As String
        Public Made As Image
    End Class
    Private Shared ReadOnly Faces As New Dictionary(Of String, Kept)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Returns the cached picture only when the key was drawn from the same source. A changed
    ''' source returns Nothing, so the caller draws again.
    ''' </summary>
    Private Shared Function Already(Key As String, Source As String) As Image
        SyncLock Faces
            Dim Old As Kept = Nothing
            If Faces.TryGetValue(Key, Old) AndAlso Old.Source = Source Then Return Old.Made
            Return Nothing
        End SyncLock
    End Function
    Private Shared Function Keep(Key As String, Source As String, Face As Image, Side As Integer, Gone As Boolean) As Image
        SyncLock Faces
            ' A gone address gets the faded and struck drawing. Any other gets the face sized to
            ' Side.
            Dim Made As Image = If(Gone, Struck(Face, Side), Artwork.Sized(Face, Side, New Dictionary(Of Integer, Image)))
            'A bound on the pile, where very many icons were ever seen. Once dropped, only what is seen again is drawn again.
            If Faces.Count >= 1024 Then Faces.Clear()
            Faces(Key) = New Kept With {.Source = Source, .Made = Made}
            Return Made
        End SyncLock
    End Function
    ''' <summary>
    ''' Write time ticks and length joined by "|", or an empty string when the file cannot be read.
    ''' </summary>
    Private Shared Function Stamped(FullPath As String) As String
        Try
            Dim Info As New FileInfo(FullPath)
            Return Info.LastWriteTimeUtc.Ticks.ToString & "|" & Info.Length.ToString
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' The icon faded and struck through with a red ring and bar, for an address judged gone.
    ''' </summary>
    Public Shared Function Struck(Face As Image, Side As Integer) As Image
        Dim Bit As New Bitmap(Side, Side, PixelFormat.Format32bppArgb)
        Using G As Graphics = Graphics.FromImage(Bit)
            G.Clear(Color.Transparent)
            G.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            G.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            If Face IsNot Nothing Then
                Using Faded As New ImageAttributes
                    ' A new ColorMatrix starts as identity, so setting Matrix33 alone scales only
                    ' alpha, leaving the icon at 45 percent opacity.
                    Dim How As New ColorMatrix With {.Matrix33 = 0.45F}
                    Faded.SetColorMatrix(How, ColorMatrixFlag.Default, ColorAdjustType.Bitmap)
                    G.DrawImage(Face, New Rectangle(0, 0, Side, Side), 0, 0, Face.Width, Face.Height, GraphicsUnit.Pixel, Faded)
                End Using
            End If
            ' The pen is a ninth of the side wide, and never under 2. The inset keeps the ring's
            ' stroke inside the bitmap. At Side 36: W is 4, Inset is 3, and the ring is 30 by 30
            ' at 3,3.
            Dim W As Single = Math.Max(2.0F, Side / 9.0F), Inset As Single = W / 2 + 1
            Dim Ring As New RectangleF(Inset, Inset, Side - 2 * Inset, Side - 2 * Inset)
            Using M As New Pen(Color.FromArgb(235, 214, 30, 30), W) With {.StartCap = Drawing2D.LineCap.Round, .EndCap = Drawing2D.LineCap.Round}
                G.DrawEllipse(M, Ring)
                ' Step is the ring's radius times cos 45°, so the bar runs corner to corner,
                ' touching the ring. At Side 36: C is 18, Step is about 10.6, and the line runs
                ' from about 7.4,7.4 to 28.6,28.6.
                Dim C As Single = Side / 2.0F, Step_ As Single = CSng(Ring.Width / 2 * Math.Cos(Math.PI / 4))
                G.DrawLine(M, C - Step_, C - Step_, C + Step_, C + Step_)
            End Using
        End Using
        Return Bit
    End Function
    ''' <summary>
    ''' An icon set in the shortcut file is used when that file exists, with its index in Which.
    ''' Otherwise Which is reset to 0 and the icon library is searched.
    ''' </summary>
    Private Shared Function OwnIcon(FullPath As String, Address As String, ByRef Which As Integer) As String
        Try
            Dim Set_ As String = UrlFile.IconOf(FullPath, Which)
            If Set_ <> "" AndAlso File.Exists(Set_) Then Return Set_
            Which = 0
            Return LibraryIconFor(FullPath, Address)
        Catch
            Return ""
        End Try
    End Function
    Public Shared Function LibraryIconFor(FullPath As String, Address As String) As String
        Try
            Dim Home As String = IconLibrary.Mine
            ' Without an icon library folder, no library icon is found.
            If String.IsNullOrWhiteSpace(Home) OrElse Directory.Exists(Home) = False Then Return ""
            For Each Name In NamesFor(FullPath, Address)
                ' Names with characters invalid in a file name are skipped, since each name
                ' becomes part of a search pattern. The first name that matches an .ico file wins.
                If Name <> "" AndAlso Name.IndexOfAny(Path.GetInvalidFileNameChars) < 0 Then
                    Dim Found As String = Directory.EnumerateFiles(Home, Name & ".ico").FirstOrDefault
                    If Found IsNot Nothing Then Return Found
                End If
            Next
        Catch
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Gives candidate icon names in order: the shortcut's file name, then that name without a
    ''' trailing -digits, then WebShortcuts.StemOf for the address.
    ''' </summary>
    Private Shared Iterator Function NamesFor(FullPath As String, Address As String) As IEnumerable(Of String)
        Dim Stem As String = Path.GetFileNameWithoutExtension(FullPath)
        Yield Stem
        Dim Dash As Integer = Stem.LastIndexOf("-"c)
        ' "News-2" also gives "News". "-5" and "News-" give nothing more, because the dash must
        ' have text on both sides and only digits after it.
        If Dash > 0 AndAlso Dash < Stem.Length - 1 AndAlso Stem.Substring(Dash + 1).All(AddressOf Char.IsDigit) Then Yield Stem.Substring(0, Dash)
        Yield WebShortcuts.StemOf(Address)
    End Function
    Private Shared Function Drawn(Named_ As String, Which As Integer, Side As Integer) As Image
        Try
            ' A picture file is decoded as it is. Anything else is read as an icon resource at
            ' Which, in the "path,index" form.
            If FileKinds.KindOf(Named_, False) = FileKind.Picture Then Return Favicons.Decoded(File.ReadAllBytes(Named_))
            Return FolderIcons.Pictured($"{Named_},{Which}", Side)
        Catch
            Return Nothing
        End Try
    End Function
    Private Shared ReadOnly Unreadable As New Dictionary(Of String, Long)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Ticks are milliseconds from TickCount64, so 60000 is a minute.
    ''' </summary>
    Private Const RefusalLasts As Long = 60000 'A minute, after which a refusal is asked once more, so that an icon written by some other hand is not refused for ever.
    Private Shared Function Refused(Source As String) As Boolean
        SyncLock Unreadable
            Dim Kept_ As Long
            If Unreadable.TryGetValue(Source, Kept_) = False Then Return False
            ' Within the minute the source stays refused. After it, the entry is removed and a
            ' draw is tried once more.
            If FenreVel.Net48.TickCount64 - Kept_ < RefusalLasts Then Return True
            Unreadable.Remove(Source)
            Return False
        End SyncLock
    End Function
    Private Shared Sub Refuse(Source As String)
        SyncLock Unreadable
            ' Both caches are cleared whole once they reach 1024 entries, so their size stays
            ' bounded.
            If Unreadable.Count >= 1024 Then Unreadable.Clear()
            Unreadable(Source) = FenreVel.Net48.TickCount64
        End SyncLock
    End Sub
    Public Overrides Function TitleOf(Subject As FileItem) As String
        If Subject Is Nothing Then Return ""
        Try
            Return Path.GetFileNameWithoutExtension(Subject.FullName)
        Catch
            Return MyBase.TitleOf(Subject)
        End Try
    End Function
    Public Overrides Sub Describing(Sheet As PropertySheet, Items As IList(Of FileItem))
        MyBase.Describing(Sheet, Items)
        ' The address row is added only for a single item that is not a shell item.
        If Sheet Is Nothing OrElse Items Is Nothing OrElse Items.Count <> 1 OrElse Items(0) Is Nothing OrElse Items(0).IsShellItem Then Exit Sub
        'The Web address a web shortcut opens.
        Dim Target As String = AddressIn(Items(0).FullName)
        If Target <> "" Then Sheet.GroupNamed("Web").Add("Address", Target)
    End Sub
    ''' <summary>
    ''' The page is only read, so there is never anything to save, and saving always reports
    ''' success.
    ''' </summary>
    Public Overrides ReadOnly Property IsDirty As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides Function SaveDocument() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Three paths. Turning blocking off asks first, then stops it and reloads. Turning it on first
    ''' needs a copy, borrowed from Edge with consent. Then blocking starts, and the page reloads
    ''' only when starting gave no message.
    ''' </summary>
    Private Async Sub cmd_Ads_Click(sender As Object, e As EventArgs) Handles cmd_Ads.Click
        'Switched off, the copy of AdBlock is deleted.
        If WebExtensions.Wanted Then
            If FenreVel.SuperMessages.AskBox("Stop blocking ads in web pages?" & vbNewLine & vbNewLine & _
                                             "The copy of AdBlock this program keeps is deleted, and pages show their ads again.",
                                              "Ad Blocking", MessageBoxIcon.Question) = False Then Exit Sub
            Using New FenreVel.Busy(False)
                ' Busy wraps each wait on the extension so the wait shows as busy.
                Await WebExtensions.Stop_
            End Using
            ShowAdState()
            Reload()
            Exit Sub
        End If
        'No copy to hand. The copy Microsoft Edge already has is borrowed rather than downloaded.
        If WebExtensions.Held = False AndAlso WebExtensions.InEdge = "" Then
            SuperMessages.MsgBox("AdBlock was not found in Microsoft Edge on this computer." & vbNewLine & vbNewLine & _
                           "This borrows the copy Edge already has. Install AdBlock in Edge first.",
                           "Ad Blocking", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        If WebExtensions.Held = False Then
            If SuperMessages.AskBox("Block ads in web pages, using the AdBlock that Edge has?" & vbNewLine & vbNewLine & _
                        "A copy is taken, which is about 300 MB and takes a moment. It runs against every page shown here, this program's own included.",
              "Ad Blocking", MessageBoxIcon.Question) = False Then Exit Sub
            Dim Problem As String
            Using New FenreVel.Busy(False)
                Problem = Await WebExtensions.Adopt
            End Using
            ' A message from Adopt means no copy was taken, so Start_ is not tried.
            If Problem <> "" Then
                SuperMessages.MsgBox(Problem, "Ad Blocking", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
        End If
        Dim Said As String
        Using New FenreVel.Busy(False)
            Said = Await WebExtensions.Start_
        End Using
        ' The button follows the result even when Start_ reports a problem.
        ShowAdState()
        If Said <> "" Then
            SuperMessages.MsgBox(Said, "Ad Blocking", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Else
            Reload()
        End If
    End Sub
    Public Async Function BringIntoContacts() As Task(Of String)
        ' Returns an empty string without starting when the view is not ready or an export is
        ' already running.
        If Ready = False OrElse GoogleExport.IsUnderway Then Return ""
        ' The button is disabled while the export runs, and Finally enables it again even when
        ' BringInto throws.
        If cmd_Bring IsNot Nothing Then cmd_Bring.Enabled = False
        Try : Return Await GoogleExport.BringInto(Browser.CoreWebView2)
        Finally
            If cmd_Bring IsNot Nothing Then cmd_Bring.Enabled = True
        End Try
    End Function
    Private Async Sub cmd_Bring_Click(sender As Object, e As EventArgs) Handles cmd_Bring.Click
        ' Exceptions are caught here because an Async Sub handler cannot pass them back to its
        ' caller. They are reported through MailChecks.Tell.
        Try : Await BringIntoContacts()
        Catch ex As Exception : MailChecks.Tell("Could not bring the contacts in: " & ex.Message) : End Try
    End Sub
    Protected Overrides Async Function Present(NewItem As FileItem) As Task(Of Boolean)
        ' _Named is set before the visit so that Showing has an address while the view is still
        ' loading.
        _Named = AddressFor(NewItem)
        ' A shortcut with no address fails the open with a complaint and never visits a page.
        If _Named = "" Then Complain("This shortcut names no address.") : Return False
        Visit(_Named)
        ' Visiting does not make the document dirty, and it is marked clean after each open.
        MarkClean()
        Await Task.CompletedTask
        Return True
    End Function
    ''' <summary>
    ''' Where the web view has been, in the direction given: the pages behind it for negative and the pages ahead for positive, read from the page's own navigation history.
    ''' </summary>
    Private Async Function Traveled(Way As Integer) As Task(Of IList(Of Waypoint))
        Dim Found As New List(Of Waypoint)()
        Try
            If Ready = False Then Return Found
            ' The DevTools call returns JSON holding entries and currentIndex.
            Dim At_ As String = Await Browser.CoreWebView2.CallDevToolsProtocolMethodAsync("Page.getNavigationHistory", "{}")
            Using Doc = Text.Json.JsonDocument.Parse(At_)
                Dim History = Doc.RootElement
                Dim Entries = History.GetProperty("entries")
                ' The walk starts one step from the current entry and moves by Way. For example,
                ' with currentIndex 2 and Way -1, it reads entries 1 and then 0.
                Dim Where As Integer = History.GetProperty("currentIndex").GetInt32 + Way
                While Where >= 0 AndAlso Where < Entries.GetArrayLength
                    Dim Entry = Entries(Where)
                    Dim Address As String = Field(Entry, "url")
                    Dim How_ As String = Field(Entry, "title")
                    Dim Id As Integer = Entry.GetProperty("id").GetInt32
                    ' Entries without an address, and about: pages, are left out. An entry with a
                    ' blank title is listed under its address.
                    If Address <> "" AndAlso Address.StartsWith("about:", StringComparison.OrdinalIgnoreCase) = False Then
                        ' The Waypoint carries a function that returns to this entry by its
                        ' history id through Visited.
                        Found.Add(New Waypoint(If(How_.Trim = "", Address, How_), Address, Address, Function() Visited(Id)))
                    End If
                    Where += Way
                End While
            End Using
        Catch
        End Try
        Return Found
    End Function
    ''' <summary>
    ''' The web view goes to a page it has already shown, by the id the navigation history gives it.
    ''' </summary>
    Private Async Function Visited(Id As Integer) As Task(Of Boolean)
        Try
            If Ready = False Then Return False
            ' Moves to the entry by its id in history rather than loading its address again.
            Await Browser.CoreWebView2.CallDevToolsProtocolMethodAsync("Page.navigateToHistoryEntry", "{""entryId"":" & Id.ToString & "}")
            Return True
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fills the sign-in form the page reports with the saved login chosen for it. The web view's own password saving is off while saved logins are in use.
    ''' </summary>
    Private Async Sub FillLogin(Showing_ As String)
        Try
            If Ready = False Then Exit Sub
            Dim Now As String = Me.Showing
            ' Set on every fill request, so the view's own password saving follows WebLogins.InUse
            ' at that moment.
            Browser.CoreWebView2.Settings.IsPasswordAutosaveEnabled = Not WebLogins.InUse
            If WebLogins.Knows(Now) = False Then Exit Sub
            ' Showing_ is the form report from the page, and Chosen uses it to pick one saved
            ' login from those for this page.
            Dim Entries = Await WebLogins.ForPageAsync(Now, Browser)
            Dim Who = WebLogins.Chosen(Entries, Showing_)
            ' Nothing is filled when no login fits, the document has closed, or the view has
            ' stopped being ready during the wait.
            If Who Is Nothing OrElse IsDisposed OrElse Ready = False Then Exit Sub
            'While the logins are read the page on screen may have changed.
            If WebLogins.SiteOf(Me.Showing) <> WebLogins.SiteOf(Now) Then Exit Sub
            Await Browser.CoreWebView2.ExecuteScriptAsync(WebLogins.FillScript(Now, Who))
        Catch
        End Try
    End Sub
End Class
