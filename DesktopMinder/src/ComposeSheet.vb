Imports System.IO
Imports MimeKit

Public Class ComposeSheet

    ''' <summary>
    ''' Raised whenever the user changes something worth saving, so the
    ''' window keeps the draft fresh as he works.</summary>
    Public Event Edited()
    ''' <summary>Asks the window to save a draft now.</summary>
    Public Event DraftRequested()
    ''' <summary>Asks the window to send the message.</summary>
    Public Event SendRequested()

    ''' <summary>True while a loaded message's fields are being filled in
    ''' — changes made by the loading are not edits by the user.</summary>
    Private Loading As Boolean = False

    ''' <summary>The state at the last save: the window saves the draft
    ''' when the states differ.</summary>
    Private Mark As String = ""

    ''' <summary>The icons of the attached files.</summary>
    Private ReadOnly Pictures As New ImageList() With {.ImageSize = New Drawing.Size(32, 32), .ColorDepth = ColorDepth.Depth32Bit}

    ''' <summary>The address line the mouse points at, and the turn it
    ''' offers.</summary>
    Private RecipientThing As Thing_Base = Nothing
    Private RecipientBox As TextBox = Nothing

    ''' <summary>The address line currently lit, if any.</summary>
    Private Lighted As TextBox = Nothing

    ''' <summary>The turn the body offers when the mouse points at it.</summary>
    Private BodyThing As Thing_Base = Nothing
    ''' <summary>Where the mouse points in the body, in screen coordinates.</summary>
    Private BodyScreen As Point

    ''' <summary>A new sheet, still to be filled from its draft.</summary>
    Public Sub New()
        InitializeComponent()
        lst_Files.LargeImageList = Pictures

        DropSite.Attach(Me, New Thing_Taker("The message", AddressOf WouldTake, AddressOf TakeIt),
                        AddressOf PointedAt, AddressOf Lit, Nothing, Nothing)
    End Sub

    ''' <summary>Which turn the mouse points at now — the words of the
    ''' message, when formatted text is shown and the point lies on its
    ''' page; otherwise an enabled address line — or nothing.</summary>
    Public Function PointedAt(At As Point) As Thing_Base
        ' The body is tested first, so on a formatted page it takes the drop before any address
        ' line.
        Dim Body = BodyAt(At)
        If Body IsNot Nothing Then Return Body

        ' Both are reset before the hit test, so Lit never lights a line from an earlier pointing.
        RecipientThing = Nothing
        RecipientBox = Nothing
        Dim Screen = PointToScreen(At)
        For Each Line In {txt_To, txt_Cc, txt_Bcc}
            If Line.Enabled AndAlso Line.RectangleToScreen(Line.ClientRectangle).Contains(Screen) Then
                RecipientBox = Line
                RecipientThing = New Thing_Taker("The " & Named(Line) & " line",
                                                 AddressOf WouldAddress, Sub(Load) Address(Load, Line))
                Return RecipientThing
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>The name of one of the address lines, for the name of the
    ''' turn it offers.</summary>
    Private Function Named(Line As TextBox) As String
        If Line Is txt_Cc Then Return "Cc"
        If Line Is txt_Bcc Then Return "Bcc"
        Return "To"
    End Function

    ''' <summary>Lights the address line the mouse points at, and unlights
    ''' the one lit before.</summary>
    Private Sub Lit(Thing As Thing_Base)
        BodyLit(Thing)
        ' Only the object handed out by the latest PointedAt lights a line; an older Thing_Taker
        ' does not.
        Dim Target = If(Thing IsNot Nothing AndAlso Thing Is RecipientThing, RecipientBox, Nothing)
        ' Nothing is repainted while the same line stays lit.
        If Target Is Lighted Then Return
        If Lighted IsNot Nothing Then Lighted.BackColor = SystemColors.Window
        Lighted = Target
        If Lighted IsNot Nothing Then Lighted.BackColor = Color.FromArgb(225, 238, 252)
    End Sub

    ''' <summary>The files the handover carries, or none.</summary>
    Private Shared Function Contacts(Load As Handover) As List(Of String)
        ' Never returns Nothing, so callers can count the result straight away.
        If Load Is Nothing OrElse Not Load.HasFiles Then Return New List(Of String)
        Return Load.Files().ToList
    End Function

    ''' <summary>Whether the address field takes the handover: only contacts
    ''' are put into it.</summary>
    Private Function WouldAddress(Load As Handover) As Landing
        ' Lock disables every field, so a disabled To line means the message is locked.
        If Not txt_To.Enabled Then Return Landing.No("This message has been sent")
        Dim Files As List(Of String) = Contacts(Load)
        ' Every file must be a .vcf contact; an empty drop, or a mix with other files, is refused.
        If Files.Count = 0 OrElse Not Files.All(Function(F) F.EndsWith(".vcf", StringComparison.OrdinalIgnoreCase)) Then
            Return Landing.No("Only contacts can be dropped on an address line")
        End If
        Return Landing.Yes(DragDropEffects.Copy, "")
    End Function

    ''' <summary>Puts the email addresses of the dropped contacts into the
    ''' line, those not in it already.</summary>
    Private Sub Address(Load As Handover, Line As TextBox)
        ' Gathering the emails of the contacts not already in the field.
        Dim Typed As New List(Of String)
        Dim Named As New List(Of String)
        For Each Path In Contacts(Load)
            For Each Contact In FenreVel.VCard.ReadFile(Path)
                ' A non-empty preferred address wins; otherwise the first non-empty one is used.
                Dim Preferred = Contact.Emails.FirstOrDefault(Function(F) F.Preferred AndAlso F.Value <> "")
                If Preferred Is Nothing Then Preferred = Contact.Emails.FirstOrDefault(Function(F) F.Value <> "")
                Dim One = Preferred
                If One Is Nothing Then
                    ' no email was given at all.
                    Named.Add(If(Contact.DisplayName <> "", Contact.DisplayName, System.IO.Path.GetFileNameWithoutExtension(Path)))
                ElseIf Not Holds(Line.Text, One.Value) Then
                    ' it is not yet in the field.
                    Typed.Add(If(Contact.DisplayName <> "", New MailboxAddress(Contact.DisplayName, One.Value).ToString, One.Value))
                End If
            Next
        Next
        If Typed.Count > 0 Then
            ' after what the line holds already.
            Dim Separator As String = Line.Text.TrimEnd.TrimEnd(","c, ";"c).TrimEnd
            Line.Text = If(Separator = "", "", Separator & ", ") & String.Join(", ", Typed)
            Line.SelectionStart = Line.TextLength
        End If
        ' Contacts with no email are named on the status line and are not added.
        If Named.Count > 0 Then Say($"{String.Join(", ", Named)}{If(Named.Count = 1, " has", " have")} no email address.")
    End Sub

    ''' <summary>Whether the line already names the given email address
    ''' as one of its own addresses.</summary>
    Private Shared Function Holds(Text As String, Wanted As String) As Boolean
        Dim List As InternetAddressList = Nothing
        If InternetAddressList.TryParse(Text, List) Then
            Return List.Mailboxes.Any(Function(M) String.Equals(M.Address, Wanted, StringComparison.OrdinalIgnoreCase))
        End If
        Return Text.Split(","c, ";"c).Select(Function(T) T.Trim).Any(Function(T) T.Equals(Wanted, StringComparison.OrdinalIgnoreCase) OrElse
                                                                   T.EndsWith("<" & Wanted & ">", StringComparison.OrdinalIgnoreCase))
    End Function

    #Region " Filling from the items "

    ''' <summary>The turn the body offers, when formatted text is shown and
    ''' the point lies on its page — else nothing.</summary>
    Private Function BodyAt(At As Point) As Thing_Base
        BodyThing = Nothing
        If Not Formatted OrElse Not box_Body.Enabled Then Return Nothing
        Dim Screen = PointToScreen(At)
        If Not box_Body.PageContains(Screen) Then Return Nothing
        BodyScreen = Screen
        BodyThing = New Thing_Taker("The message's words", AddressOf WouldPlace,
                      Sub(Load) Place(Load, Screen))
        Return BodyThing
    End Function

    ''' <summary>Whether the body takes the handover — pictures to put in at
    ''' the point.</summary>
    Private Function WouldPlace(Load As Handover) As Landing
        Return PagePicture.Would(Load, DropSite.HeldKeys.Invoke())
    End Function

    ''' <summary>Shows the drop mark where the mouse points in the body, or
    ''' hides it.</summary>
    Private Sub BodyLit(Thing As Thing_Base)
        If Thing IsNot Nothing AndAlso Thing Is BodyThing Then
            box_Body.ShowDropMark(BodyScreen)
        Else
            box_Body.HideDropMark()
        End If
    End Sub

    ''' <summary>Files dropped onto the body: pictures go into the message's
    ''' words when formatted text is shown; the other files are attached.</summary>
    Private Sub box_Body_FilesDropped(Paths As IReadOnlyList(Of String)) Handles box_Body.FilesDropped
        Dim Dropped As Handover = Handover.OfFiles(Paths, "", Nothing)
        ' In plain mode no file counts as a picture, so dropped pictures are attached instead.
        Dim IsPicture As Func(Of Document_Base, Boolean) = Function(D) Formatted AndAlso TypeOf D Is Document_Image
        Dim Files As List(Of String) = Dropped.Documents.Where(Function(D) Not IsPicture(D)).Select(Function(D) D.Item.ItemPath).ToList
        If Dropped.Documents.Any(IsPicture) Then Place(Dropped, Nothing, True)
        If Files.Count > 0 Then AttachFrom(Handover.OfFiles(Files, "", Nothing))
    End Sub

    ''' <summary>What the body had to say about a picture it would not
    ''' take in.</summary>
    Private Sub box_Body_PictureRefused(Why As String) Handles box_Body.PictureRefused
        Say(Why)
    End Sub

    ''' <summary>Whether the file list takes the handover: files, or items
    ''' that attach as files.</summary>
    Private Function WouldTake(Load As Handover) As Landing
        If Not lst_Files.Enabled Then Return Landing.No("This message has been sent")
        If Load Is Nothing Then Return Landing.No("Nothing to attach")
        ' A handover without plain files is still taken when at least one item attaches as a file.
        If Not Load.HasFiles AndAlso Not Load.Butterflies().Any(Function(B) B.AttachesAsFile) Then
            Return Landing.No("Only files can be attached")
        End If
        Return Landing.Yes(DragDropEffects.Copy, "")
    End Function

    ''' <summary>Attaches what was dropped on the sheet.</summary>
    Private Sub TakeIt(Load As Handover)
        AttachFrom(Load)
    End Sub

    ''' <summary>Attaches the files a handover is made of — its plain files
    ''' and the files its items write to the attachments' staging folder.</summary>
    Public Sub AttachFrom(Load As Handover)
        If Load Is Nothing Then Return

        ' Taking the files the handover has first.
        Dim Gathered As New List(Of String)(Load.Files())

        ' Then the files the items give.
        For Each Butterfly In Load.Butterflies().Where(Function(B) B.AttachesAsFile)
            ' The folder is created inside the Try, so a failure skips only this item.
            Try
                Dim Staging As String = System.IO.Path.Combine(System.IO.Path.GetTempPath, "Desktop Minder", "Attachments")
                System.IO.Directory.CreateDirectory(Staging)
                Dim Written As String = Butterfly.Written(Staging)
                If Written <> "" Then Gathered.Add(Written)
            Catch ex As Exception
                ' the item's file could not be copied: it is named on the status line, and the next comes next.
                Say("An item could not be attached: " & ex.Message)
            End Try
        Next

        Dim Before As Integer = lst_Files.Items.Count
        Attach(Gathered)
        ' Reported only when nothing new was listed and some gathered path is not already
        ' attached. Files that were all attached before raise no message.
        If Gathered.Count > 0 AndAlso lst_Files.Items.Count = Before AndAlso Not Gathered.All(Function(F) Paths().Contains(F, StringComparer.OrdinalIgnoreCase)) Then
            Say("Only files can be attached: a folder is not one.")
        End If
    End Sub

    ''' <summary>The paths of the files the message carries, in the order
    ''' the field lists them.</summary>
    Private Function Paths() As List(Of String)
        ' Each item's Tag holds the full path, which everything here reads as the attached file.
        Return lst_Files.Items.Cast(Of ListViewItem).Select(Function(I) CStr(I.Tag)).ToList
    End Function

    ''' <summary>Lists a file with the shell's icon for its kind, or with
    ''' its name alone.</summary>
    Private Sub Listed(FullPath As String)
        ' An index of -1 lists the file with no icon.
        Dim Index As Integer = -1
        Try
            Using Ico = FileItem.LoadShellIcon(FullPath, False)
                If Ico IsNot Nothing Then
                    ' The shell icon is redrawn onto a 32×32 ARGB bitmap matching the ImageList
                    ' size. The bitmap outlives the icon disposed by Using.
                    Dim Bitmap As New Bitmap(32, 32, Imaging.PixelFormat.Format32bppArgb)
                    Using G As Graphics = Graphics.FromImage(Bitmap)
                        G.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                        G.DrawImage(Ico, 0, 0, 32, 32)
                    End Using
                    ' Images are only ever added here and cleared together with the items in
                    ' Present. Detach leaves them in place, so the indices held by the remaining
                    ' items stay valid.
                    Pictures.Images.Add(Bitmap)
                    Index = Pictures.Images.Count - 1
                End If
            End Using
        Catch ex As Exception
            ' the icon not given: the name alone is shown.
        End Try
        lst_Files.Items.Add(New ListViewItem(System.IO.Path.GetFileName(FullPath), Index) With {.Tag = FullPath, .ToolTipText = FullPath})
    End Sub

    ''' <summary>Puts a message in the sheet: its addresses, subject, text
    ''' and files. The text is shown formatted when it has formatted text,
    ''' or when the message is fresh and the preference asks for it.</summary>
    Public Sub Present(Made As FenreVel.ComposeDraft, FromLine As String, Optional Fresh As Boolean = False)
        ' Loading stops the TextChanged handlers from raising Edited; Finally resets it even when
        ' filling fails.
        Loading = True
        Try
            lbl_FromName.Text = FromLine
            txt_To.Text = Made.To
            txt_Cc.Text = Made.Cc
            txt_Bcc.Text = Made.Bcc
            txt_Subject.Text = Made.Subject
            ' A message with formatted text is shown formatted; only a
            ' fresh one takes the preference.
            Formatted = (Made.Html <> "") OrElse (Fresh AndAlso Preferences.ComposeFormatted)
            If Made.Html <> "" Then box_Body.Html = Made.Html Else box_Body.Text = Made.Body
            ' Items and icons are cleared together, so the icon indices start again from zero.
            lst_Files.Items.Clear()
            Pictures.Images.Clear()
            For Each File In Made.Attachments : Listed(File) : Next
            ShowSize()
        Finally
            Loading = False
        End Try
        ' The state when the draft was brought in: it is saved back only
        ' when something changes.
        box_Body.Modified = False
        ' The mark is taken after Loading is reset and Modified is cleared, so the fresh draft
        ' counts as unchanged.
        Mark = Snapshot()
    End Sub

    ''' <summary>The message as it is shown, for keeping the draft of.</summary>
    Public Function Draft() As FenreVel.ComposeDraft
        Dim Made As New FenreVel.ComposeDraft With {
            .To = txt_To.Text.Trim,
            .Cc = txt_Cc.Text.Trim,
            .Bcc = txt_Bcc.Text.Trim,
            .Subject = txt_Subject.Text,
            .Body = box_Body.Text,
            .Html = If(Formatted, box_Body.Html, "")}
        For Each File In Paths() : Made.Attachments.Add(File) : Next
        Return Made
    End Function

    ''' <summary>A string standing for what can be written, for comparing
    ''' the state against the state at the last save.</summary>
    Private Function Snapshot() As String
        ' The body is left out of the snapshot; its changes are tracked by box_Body.Modified
        ' instead. ChrW(1) keeps one field's text from running into the next.
        Return String.Join(ChrW(1), txt_To.Text, txt_Cc.Text, txt_Bcc.Text,
                           txt_Subject.Text, Formatted.ToString, String.Join("|", Paths()))
    End Function

    ''' <summary>Shows whether the message has been changed since the last
    ''' save: the window saves the draft when it has.</summary>
    Public ReadOnly Property IsChanged As Boolean
        Get
            ' Body edits show only through Modified, because the snapshot omits the body.
            Return Snapshot() <> Mark OrElse box_Body.Modified
        End Get
    End Property

    ''' <summary>Whether there is in it something worth keeping as a draft
    ''' — one field or a file.</summary>
    Public ReadOnly Property HasContent As Boolean
        Get
            Return txt_To.Text.Trim <> "" OrElse txt_Cc.Text.Trim <> "" OrElse txt_Bcc.Text.Trim <> "" OrElse
                txt_Subject.Text.Trim <> "" OrElse box_Body.Text.Trim <> "" OrElse lst_Files.Items.Count > 0
        End Get
    End Property

    ''' <summary>Takes the state when the draft has just been saved, so the
    ''' saving is not done again for no change.</summary>
    Public Sub MarkSaved()
        box_Body.Modified = False
        Mark = Snapshot()
    End Sub

    ''' <summary>Shows what the window has to say about the message.</summary>
    Public Sub Say(What As String)
        lbl_Status.Text = What
    End Sub

    ''' <summary>Takes the message out of hand — a message sent or being
    ''' sent can not change — and says why.</summary>
    Public Sub Lock(Why As String)
        For Each Field In New Control() {txt_To, txt_Cc, txt_Bcc, txt_Subject, box_Body,
                                        rad_Plain, rad_Formatted, lst_Files, cmd_Detach, cmd_Draft, cmd_Send}
            Field.Enabled = False
        Next
        Say(Why)
    End Sub

    ''' <summary>Attaches files; the ones already attached are not attached
    ''' again.</summary>
    Public Sub Attach(Files As IEnumerable(Of String))
        For Each File In Files
            ' Paths() is read again on each turn, so a path given twice in Files is listed once.
            ' File.Exists is false for a folder, so folders are skipped.
            If System.IO.File.Exists(File) AndAlso Not Paths().Contains(File, StringComparer.OrdinalIgnoreCase) Then Listed(File)
        Next
        ShowSize()
        ' Edited is raised even when no file was added.
        RaiseEvent Edited()
    End Sub

    ''' <summary>The files the message carries.</summary>
    Public ReadOnly Property Attached As List(Of String)
        Get
            Return Paths()
        End Get
    End Property

    Private Sub ShowSize()
        Dim Total As Long = 0
        For Each File In Paths()
            ' A file that cannot be read adds nothing to the total.
            Try : Total += New System.IO.FileInfo(File).Length : Catch ex As Exception : End Try
        Next
        ' Three files totalling 5,242,880 bytes show "3 files, 5.0 MB of 20". The 20 is only
        ' displayed; no limit is applied here.
        lbl_Size.Text = If(lst_Files.Items.Count = 0, "Drop files here to attach them",
            $"{lst_Files.Items.Count}{If(lst_Files.Items.Count = 1, " file, ", " files, ")}{(Total / (1024 * 1024)).ToString("0.0")} MB of 20")
    End Sub

    #End Region

    #Region " Events, as one's typing "

    ''' <summary>The fields tell the window something changed — when the
    ''' user changed it, not the loading.</summary>
    Private Sub Typed(sender As Object, e As EventArgs) Handles txt_To.TextChanged, txt_Cc.TextChanged, txt_Bcc.TextChanged, txt_Subject.TextChanged
        If Loading Then Return
        RaiseEvent Edited()
    End Sub

    Private Sub box_Body_Changed() Handles box_Body.Changed
        If Loading Then Return
        RaiseEvent Edited()
    End Sub

    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Formatted As Boolean
        Get
            Return box_Body.Support = FenreVel.TextSupport.Formatted
        End Get
        Set(Show As Boolean)
            box_Body.Support = If(Show, FenreVel.TextSupport.Formatted, FenreVel.TextSupport.Plain)
            box_Body.ToolbarVisible = Show
            ' The previous Loading value is restored rather than False, so a call from inside
            ' Present keeps edits suppressed until Present ends. Loading is held True while the
            ' radios are set, so Choice_CheckedChanged ignores the change.
            Dim Was As Boolean = Loading
            Loading = True
            rad_Formatted.Checked = Show
            rad_Plain.Checked = Not Show
            Loading = Was
        End Set
    End Property

    Private Sub Choice_CheckedChanged(sender As Object, e As EventArgs) Handles rad_Plain.CheckedChanged, rad_Formatted.CheckedChanged
        ' Each switch raises CheckedChanged twice, once for the radio being unchecked. Only the
        ' checked one acts, and nothing happens when the choice already matches the body.
        If Loading OrElse Not CType(sender, RadioButton).Checked OrElse rad_Formatted.Checked = Formatted Then Return
        ' The user is asked only when the formatted body has words.
        If rad_Plain.Checked AndAlso Formatted AndAlso box_Body.Text.Trim <> "" Then
            ' Going from formatted to plain: the words stay and the
            ' formatting goes — the user is asked first.
            If MessageBox.Show(FindForm, "Plain text has no bold, lists or links: the words stay and the formatting goes. Make the message plain?",
                               "Plain", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                ' The choice is put back without re-entering this handler, and the body stays
                ' formatted.
                Loading = True
                rad_Formatted.Checked = True
                Loading = False
                Return
            End If
        End If
        Formatted = rad_Formatted.Checked
        Preferences.ComposeFormatted = Formatted
        RaiseEvent Edited()
    End Sub

    #End Region

    #Region " Detaching and sending "

    Private Sub cmd_Detach_Click(sender As Object, e As EventArgs) Handles cmd_Detach.Click
        Detach()
    End Sub

    Private Sub lst_Files_KeyDown(sender As Object, e As KeyEventArgs) Handles lst_Files.KeyDown
        If e.KeyCode <> Keys.Delete Then Return
        e.Handled = True
        Detach()
    End Sub

    Private Sub Detach()
        ' The selection is copied first, because removing items changes SelectedItems while it is
        ' being walked.
        For Each Item In lst_Files.SelectedItems.Cast(Of ListViewItem).ToList : lst_Files.Items.Remove(Item) : Next
        ShowSize()
        RaiseEvent Edited()
    End Sub

    Private Sub cmd_Draft_Click(sender As Object, e As EventArgs) Handles cmd_Draft.Click
        RaiseEvent DraftRequested()
    End Sub

    Private Sub cmd_Send_Click(sender As Object, e As EventArgs) Handles cmd_Send.Click
        RaiseEvent SendRequested()
    End Sub

    #End Region

    #Region " Seen from the outside "

    ''' <summary>The To line, to the window.</summary>
    Public ReadOnly Property ToBox As TextBox
        Get
            Return txt_To
        End Get
    End Property

    ''' <summary>The subject line, to the window.</summary>
    Public ReadOnly Property SubjectBox As TextBox
        Get
            Return txt_Subject
        End Get
    End Property

    ''' <summary>The sheet's body, to the window.</summary>
    Public ReadOnly Property Body As FenreVel.HtmlBox
        Get
            Return box_Body
        End Get
    End Property

    ''' <summary>Sets the choice of formatted or plain text.</summary>
    Public Sub Choose(Value As Boolean)
        ' This goes through the radios, so switching a formatted body with text to plain asks the
        ' user first and may be declined.
        If Value Then rad_Formatted.Checked = True Else rad_Plain.Checked = True
    End Sub

    ''' <summary>Puts the words in the body, as a change to be saved.</summary>
    Public Sub TypeBody(Words As String)
        box_Body.Text = Words
        ' Modified is set so IsChanged reports the new words.
        box_Body.Modified = True
        RaiseEvent Edited()
    End Sub

    ''' <summary>The button sending the message.</summary>
    Public ReadOnly Property SendButton As Button
        Get
            Return cmd_Send
        End Get
    End Property

    ''' <summary>What the status line is showing now.</summary>
    Public ReadOnly Property StatusText As String
        Get
            Return lbl_Status.Text
        End Get
    End Property

    #End Region

    #Region " Placing a picture into the message "

    ''' <summary>Puts the pictures the handover gives into the message's
    ''' words: the first at the given screen point, when one is given, the
    ''' next ones after it.</summary>
    Private Async Sub Place(Load As Handover, Screen As Point?, Optional AtDrop As Boolean = False)
        ' The method is Async Sub, so no caller can catch its exceptions; failures are reported on
        ' the status line instead.
        Try
            box_Body.HideDropMark()
            Dim Refusals As New List(Of String)
            Dim At As Point? = Screen
            Dim Later As Boolean = False
            For Each Picture In PagePicture.From(Load, Refusals)
                ' Only the first picture goes at the drop point and counts as at the drop. The
                ' rest follow it, and the first failed insertion stops the rest.
                If Not Await box_Body.InsertPictureAsync(Picture.Bytes, Picture.Mime, At, Picture.Alt, Later, AtDrop AndAlso Not Later) Then Exit For
                At = Nothing
                Later = True
            Next
            If Refusals.Count > 0 Then Say(String.Join(" ", Refusals))
        Catch ex As Exception
            Say("The picture could not be put in the message: " & ex.Message)
        End Try
    End Sub

    #End Region

End Class
