Imports FenreVel
Imports MimeKit
Imports System.IO
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Microsoft.Web.WebView2.Core

''' <summary>
''' An email message, shown like a web page in a borderless WebView.
''' The message is parsed with MimeKit; the body is shown by the WebView
''' (the canonical Document_Formatted shape) with its images copied in,
''' since a message is static - there is nothing to run or navigate.
''' </summary>
<Opens(".eml")>
<Opens(FileKind.Eml)>
Public Class Document_Email
    Inherits Document_Formatted

    ''' <summary>
    ''' The most an embedded image may be and still be copied into the body;
    ''' larger ones are left behind.
    ''' </summary>
    Private Const BiggestInline As Long = 4 * 1024 * 1024

    ''' <summary>
    ''' The message currently in place; nothing when none is.
    ''' </summary>
    Private Note As Global.MimeKit.MimeMessage = Nothing

    ''' <summary>The message exactly as written, its source shown on request.</summary>
    Private Raw As String = ""

    ''' <summary>Which document is currently being shown.</summary>
    Private Showing As DocumentMode = DocumentMode.View

    ''' <summary>Whether outside pictures may come down with the message.</summary>
    Private Pictures As Boolean = False

    ''' <summary>Its attachments, ready to save one by one.</summary>
    Private ReadOnly Clips As New List(Of Global.MimeKit.MimePart)

    ''' <summary>
    ''' How many of the people a message went to are told before the rest
    ''' are only counted.
    ''' </summary>
    Private Const ShownAddresses As Integer = 4

    ''' <summary>The glyph of the delete button.</summary>
    Public Const TrashGlyph As String = ChrW(&HE74D)

    ''' <summary>The bar above the message.</summary>
    Private Bar As Panel = Nothing

    ''' <summary>The delete button of the bar.</summary>
    Private Can As Button = Nothing

    ''' <summary>The tooltips of the bar's buttons.</summary>
    Private Tips As ToolTip = Nothing

    ''' <summary>The glyph of the up-a-folder button.</summary>
    Public Const UpGlyph As String = ChrW(&HE74A)

    ''' <summary>The spam button of the bar.</summary>
    Private Spammy As SpamCan = Nothing

    ''' <summary>The up-a-folder button of the bar.</summary>
    Private Climb As Button = Nothing

    ''' <summary>The Reply button of the bar.</summary>
    Private Replying As Button = Nothing

    ''' <summary>The Reply All button of the bar.</summary>
    Private ReplyingAll As Button = Nothing

    ''' <summary>The Forward button of the bar.</summary>
    Private Forwarding As Button = Nothing

    ''' <summary>Whether the host currently shows its own folder bar, which takes the place of the up button.</summary>
    Private HostUp As Boolean = False

    Protected Overrides ReadOnly Property Guarded As Boolean
        Get
            ' Kept in, like the help - <see cref="Admits"/> and <see cref="Releases"/>
            ' keep it to the page itself and the pictures the body carries.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The page itself, and the about: and data: addresses the body is made of;
    ''' outside pictures only once <see cref="Pictures"/> is on.
    ''' </summary>
    Protected Overrides Function Admits(Uri As String) As Boolean
        If String.IsNullOrEmpty(Uri) Then Return False
        ' WebHost is the page's own origin, always let in.
        If Uri.StartsWith(WebHost, StringComparison.OrdinalIgnoreCase) Then Return True
        If Uri.StartsWith("about:", StringComparison.OrdinalIgnoreCase) OrElse
           Uri.StartsWith("data:", StringComparison.OrdinalIgnoreCase) Then Return True
        ' Outside pictures pass here only once Pictures is on; the page's policy must agree, which
        ' Policy(Me.Pictures) sees to.
        If Pictures AndAlso (Uri.StartsWith("https://", StringComparison.OrdinalIgnoreCase) OrElse
                             Uri.StartsWith("http://", StringComparison.OrdinalIgnoreCase)) Then Return True
        Return False
    End Function

    ''' <summary>The outside addresses handed on at a click: web and mail links.</summary>
    Protected Overrides Function Releases(Address As String) As Boolean
        If String.IsNullOrEmpty(Address) Then Return False
        ' Only web and mailto links are handed on at a click; every other scheme goes nowhere.
        Return Address.StartsWith("https://", StringComparison.OrdinalIgnoreCase) OrElse
               Address.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse
               Address.StartsWith("mailto:", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>An email can be read or seen as its source; it is never written here.</summary>
    Public Overrides ReadOnly Property SupportedModes As DocumentMode()
        Get
            ' There is no editing mode, so a message is never written back.
            Return {DocumentMode.View, DocumentMode.Source}
        End Get
    End Property

    ''' <summary>
    ''' The message, ready to be laid into the page, with the count of
    ''' outside pictures held back.
    ''' </summary>
    Private Function Shown() As Dictionary(Of String, Object)
        Dim Blocked As Integer = 0
        Dim Body As String = Bodied(Blocked)
        ' Clips is rebuilt on every shown render in the same order as the "clips" list sent to the
        ' page. That keeps the index that comes back with "save" pointing at the same part.
        Clips.Clear()
        Try
            For Each Found As Global.MimeKit.MimePart In Me.Note.Attachments.OfType(Of Global.MimeKit.MimePart)()
                Clips.Add(Found)
            Next
        Catch ex As Exception
            ' Attachments not to be had - none listed.
        End Try
        Return New Dictionary(Of String, Object) From {
            {"subject", If(Me.Note.Subject, "")},
            {"from", Me.Note.From.ToString()},
            {"to", Briefly(Me.Note.To)},
            {"cc", Briefly(Me.Note.Cc)},
            {"date", LocalDates.ForMessage(Me.Note.Date.LocalDateTime)},
            {"blocked", If(Me.Pictures, 0, Blocked)},
            {"body", Body},
            {"clips", Me.Clips.Select(Function(C) New Dictionary(Of String, Object) From {
                {"name", Named(C)}, {"size", Weighed(C)}}).ToList()}}
    End Function

    ''' <summary>
    ''' The people it went to, told briefly: the first few, and a count of the rest,
    ''' lest the heading be taken over by a list that runs on and on.
    ''' </summary>
    Private Shared Function Briefly(Addresses As Global.MimeKit.InternetAddressList) As String
        Try
            ' Up to four recipients are told in full. Seven become the first four followed by "
            ' and 3 more". A missing list gives "".
            If Addresses Is Nothing OrElse Addresses.Count <= ShownAddresses Then Return If(Addresses Is Nothing, "", Addresses.ToString())
            Dim Cut As New Global.MimeKit.InternetAddressList()
            For Each Someone As Global.MimeKit.InternetAddress In Addresses.Take(ShownAddresses)
                Cut.Add(Someone)
            Next
            Return Cut.ToString() & "  and " & (Addresses.Count - ShownAddresses).ToString() & " more"
        Catch ex As Exception
            ' Any failure gives an empty heading line rather than stopping the render.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The message as it stands written, laid into the page when source is
    ''' what's wanted - the same dictionary shape as the shown message carries.
    ''' </summary>
    Private Function Sourced() As Dictionary(Of String, Object)
        Dim Laid As New Dictionary(Of String, Object)
        Laid.Add("subject", If(Me.Note.Subject, ""))
        Laid.Add("from", Me.Note.From.ToString())
        Laid.Add("to", Briefly(Me.Note.To))
        Laid.Add("cc", Briefly(Me.Note.Cc))
        Laid.Add("date", LocalDates.ForMessage(Me.Note.Date.LocalDateTime))
        ' The source is escaped text in a <pre>, so no pictures are blocked and the policy never
        ' lets outside ones in. With an empty clips list the page offers nothing to save.
        Laid.Add("blocked", 0)
        ' The raw message is HTML-encoded, so any markup in it shows as text.
        Laid.Add("body", "<!DOCTYPE html><html><head>" & Policy(False) &
                 "</head><body><pre style=""white-space: pre-wrap; word-break: break-word; " &
                 "font: 9pt Consolas, monospace; margin: 0;"">" & Escaped(Me.Raw) & "</pre></body></html>")
        Laid.Add("clips", New List(Of Object))
        Return Laid
    End Function

    ''' <summary>
    ''' The body that rides in the WebView, and the count of outside pictures
    ''' held back. Its HTML part is shown as written; a message without one is
    ''' its plain text, kept readable in a &lt;pre&gt;. Every inline image is
    ''' copied in as its own data: address. Outside pictures show only once
    ''' <see cref="Pictures"/> is on.
    ''' </summary>
    Private Function Bodied(ByRef Blocked As Integer) As String
        Dim Body As String
        Try
            If Not String.IsNullOrEmpty(Me.Note.HtmlBody) Then
                Body = Me.Note.HtmlBody
            ElseIf Not String.IsNullOrEmpty(Me.Note.TextBody) Then
                ' Plain text is escaped, so anything looking like markup in it shows literally.
                Body = "<pre style=""white-space: pre-wrap; word-break: break-word; " &
                       "font: 10pt 'Segoe UI', sans-serif; margin: 0;"">" & Escaped(Me.Note.TextBody) & "</pre>"
            Else
                Body = "<p style=""margin: 0; color: #6a6a6a;"">This message has no readable text.</p>"
            End If
        Catch ex As Exception
            ' A body that throws when read is shown as a notice instead of failing the render.
            Body = "<p style=""margin: 0; color: #6a6a6a;"">This message's body could not be read.</p>"
        End Try
        ' Counting comes before inlining, so the scan runs over the body before any base64 text is
        ' added. Addresses turned into data: never match the http pattern anyway.
        Blocked = Remote(Body)
        Body = Inlined(Body)
        ' The policy meta comes first in the head so it covers everything after it. base
        ' target="_blank" makes link clicks ask for a new window instead of navigating this page
        ' away; what is handed on is decided by Releases.
        Return "<!DOCTYPE html><html><head>" & Policy(Me.Pictures) & "<base target=""_blank"">" &
               "<style>html{margin:0;}body{margin:10px;font:10pt 'Segoe UI',sans-serif;color:#1a1a1a;}" &
               "img{max-width:100%;height:auto;}</style></head><body>" & Body & "</body></html>"
    End Function

    ''' <summary>
    ''' The page's content security policy: no scripts, pictures from data:
    ''' alone, and from the web as well only when allowed.
    ''' </summary>
    Private Shared Function Policy(Allowing As Boolean) As String
        ' default-src 'none' shuts out scripts, frames and connections. Only img-src widens:
        ' Policy(True) gives "img-src data: https: http:", Policy(False) gives "img-src data:".
        Dim From As String = If(Allowing, "data: https: http:", "data:")
        Return "<meta http-equiv=""Content-Security-Policy"" content=""" &
               "default-src 'none'; img-src " & From & "; style-src 'unsafe-inline'; " &
               "font-src data:; form-action 'none'; base-uri 'none'"">"
    End Function

    ''' <summary>
    ''' How many pictures the body asks from outside the machine.
    ''' </summary>
    Private Shared Function Remote(Html As String) As Integer
        Dim Held As Integer = 0
        Try
            ' Counts each <img> whose src, quoted or not, begins with http: or https:. The page
            ' gets this as "blocked", so a body with three such tags reports 3. It only counts;
            ' the content security policy is what actually holds the pictures back.
            For Each Found As Match In Regex.Matches(Html, "<img\b[^>]*?\bsrc\s*=\s*[""']?\s*https?:", RegexOptions.IgnoreCase)
                Held += 1
            Next
        Catch ex As Exception
            ' Then, none held back.
        End Try
        Return Held
    End Function

    ''' <summary>
    ''' Every "cid:" picture reference copied into place as its own data:
    ''' address, with nothing left riding on the message itself.
    ''' </summary>
    Private Function Inlined(Html As String) As String
        If Html.IndexOf("cid:", StringComparison.OrdinalIgnoreCase) < 0 Then Return Html
        Try
            Dim Parts As New Dictionary(Of String, Global.MimeKit.MimePart)(StringComparer.OrdinalIgnoreCase)
            For Each Part As Global.MimeKit.MimePart In Me.Note.BodyParts.OfType(Of Global.MimeKit.MimePart)()
                Dim Id As String = If(Part.ContentId, "").Trim().Trim("<"c, ">"c)
                ' When two parts carry the same Content-ID, the later one wins.
                If Id <> "" Then Parts(Id) = Part
            Next
            If Parts.Count = 0 Then Return Html
            ' A reference ends at a quote, white space, ">" or ")", so both src="cid:x" and
            ' url(cid:x) are found. Each match is trimmed of angle brackets the same way as the
            ' parts' Content-IDs, then looked up without regard to case. A reference with no
            ' matching part, or whose part is too big or fails to decode, is left as it was. The
            ' policy then keeps it from loading.
            Return Regex.Replace(Html, "cid:([^""'\s>\)]+)", Function(Found As Match)
                                                                Dim ContentId As String = Found.Groups(1).Value.Trim().Trim("<"c, ">"c)
                                                                Dim Part As Global.MimeKit.MimePart = Nothing
                                                                If Not Parts.TryGetValue(ContentId, Part) Then Return Found.Value
                                                                Dim Address As String = Dataed(Part)
                                                                Return If(Address = "", Found.Value, Address)
                                                            End Function, RegexOptions.IgnoreCase)
        Catch ex As Exception
            Return Html
        End Try
    End Function

    ''' <summary>A picture part written out as an image address, or nothing when too large.</summary>
    Private Shared Function Dataed(One As Global.MimeKit.MimePart) As String
        Try
            Using Data As New MemoryStream()
                One.Content.DecodeTo(Data)
                ' Parts that are empty or over 4,194,304 bytes (4 MiB) are skipped. Base64 grows
                ' the data by a third, so a 3 MiB picture becomes about 4 MiB of text inside the
                ' JSON handed to the page.
                If Data.Length = 0 OrElse Data.Length > BiggestInline Then Return ""
                Return "data:" & One.ContentType.MimeType & ";base64," &
                       Convert.ToBase64String(Data.ToArray())
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>Builds the bar above the message, with its buttons and the find box.</summary>
    Protected Overrides Sub Displayed()
        MyBase.Displayed()
        Bar = New Panel With {
            .Height = 26,
            .BackColor = Color.White
        }

        Tips = New ToolTip()

        Can = New Button With {
            .Name = "Trash",
            .AccessibleName = "Delete this message",
            .Text = TrashGlyph,
            .Dock = DockStyle.Left,
            .Width = 30,
            .Font = New Font(SettingsShortcuts.GlyphFace(), 10, FontStyle.Regular, GraphicsUnit.Point),
            .TextAlign = ContentAlignment.MiddleCenter,
            .FlatStyle = FlatStyle.Flat,
            .UseVisualStyleBackColor = True,
            .TabStop = False,
            .CausesValidation = False
        }
        ' Borderless - the mouse tells when hot.
        Can.FlatAppearance.BorderSize = 0
        GlyphButtons.Keep(Can)
        Tips.SetToolTip(Can, "Delete this message")
        AddHandler Can.Click, Sub() RaiseDeleteWanted()

        Spammy = New SpamCan With {
            .Name = "Spam",
            .AccessibleName = "Mark as spam",
            .Dock = DockStyle.Left
        }
        Tips.SetToolTip(Spammy, "Mark this message as spam...")
        AddHandler Spammy.Click, AddressOf Accuse

        Climb = New Button With {.Name = "Up",
            .AccessibleName = "Up to the folder",
            .Text = UpGlyph,
            .Dock = DockStyle.Left,
            .Width = 30,
            .Font = New Font(SettingsShortcuts.GlyphFace(), 10, FontStyle.Regular, GraphicsUnit.Point),
            .TextAlign = ContentAlignment.MiddleCenter,
            .FlatStyle = FlatStyle.Flat,
            .UseVisualStyleBackColor = True,
            .TabStop = False,
            .CausesValidation = False
        }
        Climb.FlatAppearance.BorderSize = 0
        GlyphButtons.Keep(Climb)
        Tips.SetToolTip(Climb, "Up to the folder this message is in")

        AddHandler Climb.Click, AddressOf Ascend

        ' The three replying ways, each of the message as it stands.
        Replying = Worded("Reply", "Reply", "Write an answer to the sender", Sub() Answer(False))
        ReplyingAll = Worded("ReplyAll", "Reply All", "Write an answer to everybody this message went to", Sub() Answer(True))
        Forwarding = Worded("Forward", "Forward", "Pass this message on to somebody else", AddressOf PassOn)

        ' Docked Left, the control added last docks first at the far left. The row reads up,
        ' Reply, Reply All, Forward, delete, spam.
        Bar.Controls.Add(Spammy)
        Bar.Controls.Add(Can)
        Bar.Controls.Add(Forwarding)
        Bar.Controls.Add(ReplyingAll)
        Bar.Controls.Add(Replying)
        Bar.Controls.Add(Climb)

        ' The find box, for reading only.
        Dim Finding As FindMenu = Me.PageFinder()
        Finding.Allow(True, False, "", "This message can only be read.")
        Bar.Controls.Add(Finding.Holder())

        ' Hidden while the host shows its own folder bar.
        Climb.Visible = Not HostUp
    End Sub

    ''' <summary>
    ''' Told when the host shows its own folder bar or takes it away - the up
    ''' button hides while it is there.
    ''' </summary>
    Public Overrides Sub HostShowsUp(Shown As Boolean)
        HostUp = Shown
        ' Climb is Nothing until Displayed runs. The value is kept in HostUp for then.
        If Climb IsNot Nothing Then Climb.Visible = Not Shown
    End Sub

    ''' <summary>Builds a borderless word on the bar and sets up its click to do its doing.</summary>
    Private Function Worded(Named As String, Said As String, Tip As String, Press As Action) As Button
        Dim Clicked As Button = New Button With {
            .Name = Named,
            .AccessibleName = Tip,
            .Text = Said,
            .Dock = DockStyle.Left,
            .Width = Global.System.Windows.Forms.TextRenderer.MeasureText(Said, Me.Bar.Font).Width + 18,
            .FlatStyle = FlatStyle.Flat,
            .UseVisualStyleBackColor = True,
            .TabStop = False,
            .CausesValidation = False
        }
        Clicked.FlatAppearance.BorderSize = 0
        Me.Tips.SetToolTip(Clicked, Tip)
        AddHandler Clicked.Click, Sub() Press()
        Return Clicked
    End Function

    ''' <summary>The Reply button of the bar.</summary>
    Public ReadOnly Property ReplyButton As Button
        Get
            Return Replying
        End Get
    End Property

    ''' <summary>The Reply All button of the bar, kept as <see cref="ReplyButton"/>.</summary>
    Public ReadOnly Property ReplyAllButton As Button
        Get
            Return ReplyingAll
        End Get
    End Property

    ''' <summary>The Forward button of the bar, kept as <see cref="ReplyButton"/>.</summary>
    Public ReadOnly Property ForwardButton As Button
        Get
            Return Forwarding
        End Get
    End Property

    ''' <summary>Writes an answer to whoever wrote this message, to all if All.</summary>
    Private Sub Answer(All As Boolean)
        Try
            ' Shell items have no file path to hand on, so they are skipped.
            If Me.Item Is Nothing OrElse Me.Item.IsShellItem Then Return
            Dim Path As String = Me.Item.FullName
            ' Two GetDirectoryName steps reach the folder above the message's mail folder: for
            ' X\Inbox\a.eml that is X. BasketOf, by contrast, is given the message's own folder.
            MailComposing.Reply(Global.System.IO.Path.GetDirectoryName(Global.System.IO.Path.GetDirectoryName(Path)), Path, All, Me.Display)
        Catch ex As Exception
            ' A message that would not be answered - none answered.
        End Try
    End Sub

    ''' <summary>Passes this message on to somebody else.</summary>
    Private Sub PassOn()
        Try
            If Me.Item Is Nothing OrElse Me.Item.IsShellItem Then Return
            Dim Path As String = Me.Item.FullName
            MailComposing.Forward(Global.System.IO.Path.GetDirectoryName(Global.System.IO.Path.GetDirectoryName(Path)), Path, Me.Display)
        Catch ex As Exception
            ' A message that would not be passed on - let lie.
        End Try
    End Sub

    ''' <summary>The spam button of the bar.</summary>
    Public ReadOnly Property SpamButton As Button
        Get
            Return Spammy
        End Get
    End Property

    ''' <summary>The up-a-folder button of the bar.</summary>
    Public ReadOnly Property UpButton As Button
        Get
            Return Climb
        End Get
    End Property

    ''' <summary>Opens the folder the message is in.</summary>
    Private Sub Ascend()
        Try
            If Me.Item Is Nothing OrElse Me.Item.IsShellItem Then Return
            Dim Home As String = Global.System.IO.Path.GetDirectoryName(Me.Item.FullName)
            If Home <> "" Then RaiseActivated(New FileItem(Home))
        Catch ex As Exception
            ' No folder to go to.
        End Try
    End Sub

    ''' <summary>Shows the spam and answering buttons only where the message's mail folder suits them.</summary>
    Private Sub Offered(NewItem As FileItem)
        Try
            ' Before Displayed has built the bar there are no buttons to set.
            If Spammy Is Nothing Then Return
            Dim Basket As MailBasket? = Mailboxes.BasketOf(Global.System.IO.Path.GetDirectoryName(NewItem.FullName))
            ' Spam is offered only in Inbox, Junk and Newsletters. In a folder that is not a known
            ' basket, the spam and answering buttons all hide.
            Spammy.Visible = Basket.HasValue AndAlso (Basket.Value = MailBasket.Inbox OrElse
                Basket.Value = MailBasket.Spam OrElse Basket.Value = MailBasket.Newsletters)
            ' A draft or a sent letter is one of your own, with nobody to answer.
            Dim Answering As Boolean = Basket.HasValue AndAlso
                Basket.Value <> MailBasket.Drafts AndAlso Basket.Value <> MailBasket.Sent
            If Replying IsNot Nothing Then Replying.Visible = Answering
            If ReplyingAll IsNot Nothing Then ReplyingAll.Visible = Answering
            If Forwarding IsNot Nothing Then Forwarding.Visible = Answering
        Catch ex As Exception
            ' A message not placed - the buttons wait.
        End Try
    End Sub

    ''' <summary>The bar above the message.</summary>
    Public Overrides ReadOnly Property Toolbar As Control
        Get
            Return Bar
        End Get
    End Property

    ''' <summary>The delete button of the bar.</summary>
    Public ReadOnly Property TrashButton As Button
        Get
            Return Can
        End Get
    End Property

    ''' <summary>Lets go of the tooltips.</summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            Try
                If Tips IsNot Nothing Then Tips.Dispose()
            Catch ex As Exception
                ' Never mind.
            End Try
            Tips = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>Writes one attachment into place the user has chosen.</summary>
    Private Sub Saved(Which As Integer)
        Try
            ' The index comes from the page; anything out of range is ignored.
            If Which < 0 OrElse Which >= Clips.Count Then Return
            Dim Picked As Global.MimeKit.MimePart = Clips(Which)
            Dim Guess As String = Named(Picked)
            Using Dialogue As New SaveFileDialog()
                Dialogue.Title = "Save attachment"
                Dialogue.FileName = Guess
                Dialogue.Filter = "All files|*.*"
                ' With no form on screen the owner is Nothing and the dialog is unowned.
                If Not Dialogue.ShowDialog(Onscreen?.FindForm()) = DialogResult.OK Then Return
                ' FileMode.Create replaces a file of the same name.
                Using Output As New FileStream(Dialogue.FileName, FileMode.Create, FileAccess.Write)
                    Picked.Content.DecodeTo(Output)
                End Using
                ' An attachment out of an email bears the mark of a download.
                Marked(Dialogue.FileName)
            End Using
        Catch ex As Exception
            ' Failures of the dialog, the write or the decode all end here with the reason shown.
            Complain("That attachment could not be saved." & vbCrLf & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>Marks a saved file as come from the internet.</summary>
    Private Shared Sub Marked(FullPath As String)
        Try
            ' Writes the Zone.Identifier alternate data stream; ZoneId=3 is the Internet zone. On
            ' a file system without alternate streams the write fails and the file stays unmarked.
            System.IO.File.WriteAllText(FullPath & ":Zone.Identifier", "[ZoneTransfer]" & vbCrLf & "ZoneId=3" & vbCrLf)
        Catch ex As Exception
            ' None to be put - let lie.
        End Try
    End Sub

    ''' <summary>
    ''' Shows a mail file by the icon named for its kind, themed or shipped,
    ''' else gives way to the base thumbnail.
    ''' </summary>
    Public Overrides Function Thumbnail(FullPath As String, Side As Integer, Optional OrIcon As Boolean = True) As Image
        Try
            Dim Named As String = IconNameFor(FullPath)
            If Named <> "" Then
                Dim PictureName As String = IconLibrary.Named(Named)
                Dim Themed As Image = FolderIcons.ThemedPicture(Named, PictureName, Side)
                If Themed IsNot Nothing Then Return Themed
                ' With no themed picture, the shipped one named by IconLibrary is tried before the
                ' base thumbnail.
                If PictureName <> "" Then
                    Dim Shipped As Image = FolderIcons.Pictured(PictureName, Side)
                    If Shipped IsNot Nothing Then Return Shipped
                End If
            End If
        Catch ex As Exception
            ' No own symbol - the base thumbnail stands.
        End Try
        Return MyBase.Thumbnail(FullPath, Side, OrIcon)
    End Function

    ''' <summary>
    ''' The icon a mail file is best shown with, or nothing where none fits:
    ''' a letter among the deleted ones, a junked one and one among the
    ''' newsletters get the icon of their folder; elsewhere, bulk mail (one
    ''' that can be unsubscribed from or belongs to a list) is a newsletter
    ''' unless it is transactional or from a government or a known contact;
    ''' anything else is a plain message. Fast, as it reads the folder and the
    ''' message's facts only, never parsing the message itself.
    ''' </summary>
    Public Shared Function IconNameFor(FullPath As String) As String
        Try
            ' Files other than .eml get "", and Thumbnail falls back to the base.
            If String.IsNullOrWhiteSpace(FullPath) OrElse
                    Not FullPath.EndsWith(".eml", StringComparison.OrdinalIgnoreCase) Then Return ""
            Dim Bag As MailBasket? = Mailboxes.BasketOf(System.IO.Path.GetDirectoryName(FullPath))
            ' The folder decides first, so deleted, junked and newsletter mail never has its facts
            ' read.
            If Bag.HasValue Then
                If Bag.Value = MailBasket.Deleted Then Return "Slice"
                If Bag.Value = MailBasket.Spam Then Return FolderIcons.BasketIcon(MailBasket.Spam)
                If Bag.Value = MailBasket.Newsletters Then Return "Newsletter"
            End If
            Dim Facts As MailFacts = MailFacts.Of_(FullPath)
            ' Bulk mail is a newsletter - unless it is transactional or vouched for.
            If Facts.CanUnsubscribe OrElse Facts.ListId <> "" Then
                If Not MailKind.Transactional(Facts.Subject) AndAlso Not Vouched(FullPath, Facts) Then Return "Newsletter"
            End If
            Return "Message"
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>Whether the sender is a government address or one of the household's contacts.</summary>
    Private Shared Function Vouched(FullPath As String, Facts As MailFacts) As Boolean
        Try
            If String.IsNullOrWhiteSpace(Facts.FromAddress) Then Return False
            If GovernmentRule.IsGovernment(DomainFold.HostOf(Facts.FromAddress)) Then Return True
            ' Contacts are looked for from the folder above the message's mail folder, as with
            ' replying.
            Dim Household As String = MailJudgment.ContactsNear(System.IO.Path.GetDirectoryName(System.IO.Path.GetDirectoryName(FullPath)))
            If Household = "" Then Return False
            Dim Contacts As ContactList = ContactBooks.For(Household)
            Return Contacts IsNot Nothing AndAlso Contacts.WithEmail(Facts.FromAddress) IsNot Nothing
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>An email's name is its subject, and its very file name only should there be none.</summary>
    Public Overrides Function TitleOf(Subject As FileItem) As String
        Try
            If Subject Is Nothing OrElse Not System.IO.File.Exists(Subject.FullName) Then Return MyBase.TitleOf(Subject)
            Dim Named As String = MailFacts.SubjectOf(Subject.FullName)
            Return If(Named <> "", Named, MyBase.TitleOf(Subject))
        Catch ex As Exception
            Return MyBase.TitleOf(Subject)
        End Try
    End Function

    ''' <summary>Adds the mail commands.</summary>
    Protected Overrides Sub Declare_Commands(Declared As Menu_Commands)
        MyBase.Declare_Commands(Declared)
        MailVerbs.Add_To(Declared)
    End Sub

    ''' <summary>The columns of mail files.</summary>
    Public Overrides Function Columns() As IEnumerable(Of FolderColumn)
        Return MailFacts.Columns()
    End Function

    ''' <summary>Adds a single message's people, date and delivery details to the property sheet.</summary>
    Public Overrides Sub Describing(Sheet As PropertySheet, Items As IList(Of FileItem))
        MyBase.Describing(Sheet, Items)
        If Sheet Is Nothing OrElse Items Is Nothing OrElse Items.Count <> 1 OrElse
           Items(0) Is Nothing OrElse Items(0).IsShellItem Then Return
        Dim Facts As MailFacts = MailFacts.Of_(Items(0).FullName)
        ' When both from and subject are empty nothing is added, so no empty Message group
        ' appears.
        If Facts.From = "" AndAlso Facts.Subject = "" Then Return ' A blank or a broken message has little to say.
        Dim Letter As PropertyGroup = Sheet.GroupNamed("Message")
        If Facts.From <> "" Then Letter.Add("From", Facts.From)
        If Facts.ReplyTo <> "" Then Letter.Add("Replies go to", Facts.ReplyTo)
        If Facts.Recipients <> "" Then Letter.Add("To", Facts.Recipients)
        If Facts.Subject <> "" Then Letter.Add("Subject", Facts.Subject)
        If Facts.Received <> Nothing Then Letter.Add("Sent", LocalDates.ForMessage(Facts.Received))
        ' The Delivery group is made only when at least one of its lines will be filled.
        If Facts.Checks <> "" OrElse Facts.ArrivedFrom <> "" OrElse Facts.Mailer <> "" OrElse Facts.CanUnsubscribe Then
            Dim Delivery As PropertyGroup = Sheet.GroupNamed("Delivery")
            If Facts.ArrivedFrom <> "" Then Delivery.Add("Arrived from", Facts.ArrivedFrom)
            If Facts.Checks <> "" Then Delivery.Add("Sender checks", Facts.Checks)
            If Facts.Mailer <> "" Then Delivery.Add("Written with", Facts.Mailer)
            If Facts.CanUnsubscribe Then Delivery.Add("Bulk mail", "carries an unsubscribe link")
        End If
    End Sub

    ''' <summary>
    ''' An attachment's name, and failing that one made of its type - a
    ''' picture part, at times, is sent with none at all of its own.
    ''' </summary>
    Private Shared Function Named(One As Global.MimeKit.MimePart) As String
        Try
            ' A part with no file name is named from its subtype: an image/png part becomes
            ' "attachment.png".
            Dim Noted As String = If(One.FileName, "").Trim()
            If Noted <> "" Then Return Noted
            Dim Kind As String = If(One.ContentType.MediaSubtype, "").Trim().ToLowerInvariant()
            Return "attachment" & If(Kind = "", "", "." & Kind)
        Catch ex As Exception
            Return "attachment"
        End Try
    End Function

    ''' <summary>An attachment's decoded size in bytes.</summary>
    Private Shared Function Weighed(One As Global.MimeKit.MimePart) As Long
        Try
            Using Data As New MemoryStream()
                ' Decodes the whole part to measure it, so the size is the decoded size, not the
                ' encoded one.
                One.Content.DecodeTo(Data)
                Return Data.Length
            End Using
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>Escaped enough for safe laying as HTML text of human writing.</summary>
    Private Shared Function Escaped(Value As String) As String
        Return Net.WebUtility.HtmlEncode(If(Value, ""))
    End Function

    ''' <summary>A value as JSON, ready to be laid into a script.</summary>
    Private Shared Function Quoted(Value As Object) As String
        ' JSON output is a valid script literal, so quotes and line breaks in the body cannot
        ' break the setMessage call.
        Return JsonSerializer.Serialize(Value)
    End Function

    ''' <summary>Reads the message from its file and shows it, marking it read once shown.</summary>
    Protected Overrides Async Function Present(NewItem As FileItem) As Task(Of Boolean)
        Try
            If NewItem Is Nothing OrElse Not System.IO.File.Exists(NewItem.FullName) Then Return False
            ' FileShare.Read lets others keep reading the file while it is parsed.
            Using Drawer As New System.IO.FileStream(NewItem.FullName, System.IO.FileMode.Open,
                                       System.IO.FileAccess.Read, System.IO.FileShare.Read)
                Me.Note = Global.MimeKit.MimeMessage.Load(Drawer)
            End Using
            ' The message as written, kept apart to show its source.
            Me.Raw = System.IO.File.ReadAllText(NewItem.FullName, System.Text.Encoding.UTF8)
        Catch ex As Exception
            ' Any failure to open or parse is reported and nothing is shown.
            Complain("This message could not be read." & vbCrLf & vbCrLf & ex.Message)
            Return False
        End Try
        If Me.Note Is Nothing Then Return False
        ' A message starts with its outside pictures shut out, until they are asked for.
        Me.Pictures = False
        Offered(NewItem)
        Dim Held As Boolean = Await Me.Render(DocumentMode.View)
        ' A message is marked read only once it has actually been laid into the page. Without the
        ' engine it still opens, the complaint saying why it is not drawn, and its bar goes on.
        If Held Then MailReading.Mark(New String() {NewItem.FullName}, True)
        Return Held OrElse Not Ready
    End Function

    ''' <summary>Shows the message anew, as read or as its source.</summary>
    Public Overrides Async Sub ApplyMode(Mode As DocumentMode)
        ' Asking for the mode already showing does nothing.
        If Me.Note Is Nothing OrElse Mode = Me.Showing Then Return
        Await Render(Mode)
    End Sub

    ''' <summary>
    ''' Lays the page out as the given document, and shows it.
    ''' Returns <c>True</c> once it is placed and we are showing.
    ''' </summary>
    Private Async Function Render(Mode As DocumentMode) As Task(Of Boolean)
        Me.Showing = Mode
        ' The page is loaded afresh on every render; the message is then handed in as one JSON
        ' argument to window.setMessage.
        If Not Await Me.VisitAndWait("https://app.norbenia/message.html") Then Return False
        If Mode = DocumentMode.Source Then
            Await Run("window.setMessage(" & Quoted(Sourced()) & ");")
        Else
            Await Run("window.setMessage(" & Quoted(Shown()) & ");")
        End If
        Return True
    End Function

    ''' <summary>Reports the message as spam, along with whatever text is selected in it.</summary>
    Private Async Sub Accuse()
        Try
            If Me.Item Is Nothing OrElse Me.Item.IsShellItem Then Return
            Dim Mails As String = Me.Item.FullName
            Dim Home As String = System.IO.Path.GetDirectoryName(System.IO.Path.GetDirectoryName(Mails))
            ' The selection is read before the report, as it goes along with it.
            Dim Choice As SpamSelection = Await SelectedOnMessage()
            ' The message is dismissed only when the report went through.
            If MailVerbs.Accusing(Mails, Home, Me.Display, Nothing, Choice) Then RaiseDismissWanted()
        Catch ex As Exception
            ' A letter not reported as spam - no harm done.
        End Try
    End Sub

    ''' <summary>
    ''' The text selected on the message: in the page itself, and in the
    ''' frame the message body is shown in.
    ''' </summary>
    Public Async Function SelectedOnMessage() As Task(Of SpamSelection)
        Dim Choice As New SpamSelection()
        Try
            If Ready Then
                ' The selection of our own page.
                Choice.InHeading = Await Collect("(function(){var s=window.getSelection();return s?s.toString():'';})()")
                ' The selection inside the body's frame, which our page cannot see.
                Choice.InText = Await SelectedInFrame()
            End If
        Catch ex As Exception
            ' No selection to be had - none noted.
        End Try
        Return Choice
    End Function

    ''' <summary>
    ''' The text selected in the first child frame of the page, read through
    ''' the browser's DevTools protocol in an isolated world of that frame,
    ''' as the page itself cannot reach into it; empty when there is none.
    ''' </summary>
    Private Async Function SelectedInFrame() As Task(Of String)
        Try
            Dim Core As CoreWebView2 = Me.Browser.CoreWebView2
            If Core Is Nothing Then Return ""
            Dim Tree As String = Await Core.CallDevToolsProtocolMethodAsync("Page.getFrameTree", "{}")
            Dim FrameId As String = ""
            Using Nodes As JsonDocument = JsonDocument.Parse(Tree)
                Dim Frames As JsonElement = Nothing
                Dim Trunk As JsonElement = Nodes.RootElement.GetProperty("frameTree")
                ' Only the first child frame is read. No child frame gives "".
                If Not Trunk.TryGetProperty("childFrames", Frames) OrElse Frames.GetArrayLength() = 0 Then Return ""
                FrameId = Frames(0).GetProperty("frame").GetProperty("id").GetString()
            End Using
            If String.IsNullOrEmpty(FrameId) Then Return ""
            ' An isolated world of the frame, safe to ask.
            Dim Isolated As String = Await Core.CallDevToolsProtocolMethodAsync("Page.createIsolatedWorld",
                JsonSerializer.Serialize(New Dictionary(Of String, Object) From {
                    {"frameId", FrameId},
                    {"worldName", "DesktopMinderSelection"}}))
            Dim ContextId As Integer
            Using World As JsonDocument = JsonDocument.Parse(Isolated)
                ContextId = World.RootElement.GetProperty("executionContextId").GetInt32()
            End Using
            Dim Reply As String = Await Core.CallDevToolsProtocolMethodAsync("Runtime.evaluate",
                JsonSerializer.Serialize(New Dictionary(Of String, Object) From {
                    {"expression", "(function(){var s=window.getSelection();return s?s.toString():'';})()"},
                    {"contextId", ContextId},
                    {"returnByValue", True}}))
            Using Answer As JsonDocument = JsonDocument.Parse(Reply)
                Dim Selected As JsonElement = Nothing
                If Answer.RootElement.GetProperty("result").TryGetProperty("value", Selected) AndAlso
                   Selected.ValueKind = JsonValueKind.String Then Return If(Selected.GetString(), "")
            End Using
        Catch ex As Exception
            ' No frame selection coaxed out - none noted.
        End Try
        Return ""
    End Function

    ''' <summary>The message's page asking to show its outside pictures or to save an attachment.</summary>
    Protected Overrides Async Sub FromPage(Name As String, Payload As String)
        Select Case Name
            Case "pictures"
                ' The outside pictures were asked for - show the message again with them.
                Me.Pictures = True
                Await Me.Render(DocumentMode.View)
            Case "save"
                Dim Which As Integer
                ' A payload that is not a whole number saves nothing.
                If Integer.TryParse(Payload, Which) Then Saved(Which)
        End Select
    End Sub
End Class
