Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports FenreVel
Imports MimeKit

''' <summary>One message being written, as a Document. Typing that pauses saves
''' the message into the Outbox as a draft, and closing saves it too, so there is
''' nothing to discard. Send puts the message in the Outbox and starts the
''' mailbox sending.</summary>
<OpensFiles>
Public Class Document_Compose : Inherits Document_Base

    ''' <summary>The extension a message in progress is written as.</summary>
    Public Const Extension As String = ".compose"

    Shared Sub New()
        HtmlBox.EnvironmentSource = Function() Document_Formatted.SharedEnvironment()
    End Sub

    ''' <summary>True when this looks like one of ours to open.</summary>
    Public Shared Function ClaimsFile(ByVal FullPath As String) As Boolean
        Try
            Return Not String.IsNullOrEmpty(FullPath) AndAlso
                   Path.GetExtension(FullPath).Equals(Extension, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Where the file for a message in progress lives - a scratch area
    ''' inside the reader's temp, not the desktop. The draft itself lives in the
    ''' Outbox; the file only says which message to open.</summary>
    Public Shared ReadOnly Property Folder() As String
        Get
            Return Path.Combine(Path.GetTempPath(), "Desktop Minder", "Compose")
        End Get
    End Property

    ''' <summary>Write a message-in-progress file that says where it's from and
    ''' what to put in it: Root is the mailbox it belongs to, Mode is "new",
    ''' "reply", "replyall", "forward", "draft", or "bug" (reporting a fault, to
    ''' the developer), Source (when answering) the message file it answers and,
    ''' for a draft, Draft the print it was filed under. Returns the full path, or
    ''' "" if it could not be written.</summary>
    Public Shared Overloads Function Written(ByVal Root As String, ByVal Mode As String, Optional ByVal Source As String = "", Optional ByVal Draft As String = "") As String
        Try
            Dim Text As New StringBuilder()
            Text.AppendLine("[Compose]")
            Text.AppendLine("Root=" & Root)
            Text.AppendLine("Mode=" & Mode)
            Text.AppendLine("Source=" & Source)
            Text.AppendLine("Draft=" & Draft)
            Directory.CreateDirectory(Folder)
            ' A draft's file is named after the draft, so returning to the same
            ' draft writes the same file.
            Dim Name As String = If(Draft <> "", "Draft " & Draft.Substring(0, Math.Min(10, Draft.Length)), Mode & " " & Guid.NewGuid().ToString("N").Substring(0, 8))
            ' A draft printed "abcdef0123456789" is written as "Draft abcdef0123.compose". A reply
            ' gets a random name such as "reply 1a2b3c4d.compose".
            Dim FilePath As String = Path.Combine(Folder, Name & Extension)
            ' UTF-8 is written without a byte order mark.
            File.WriteAllText(FilePath, Text.ToString(), New UTF8Encoding(False))
            Return FilePath
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>Read a message-in-progress file back: the mailbox it belongs to,
    ''' its mode, the message it answers and the print a draft was filed under (each
    ''' if any, "" if not). False if the file is gone or its root is empty.</summary>
    Public Shared Function Read(ByVal FullPath As String, ByRef Root As String, ByRef Mode As String, ByRef Source As String, ByRef Draft As String) As Boolean
        ' The outputs are set before anything can fail, so callers get defaults even when False is
        ' returned.
        Root = "" : Mode = "new" : Source = "" : Draft = ""
        Try
            If Not File.Exists(FullPath) Then Return False
            For Each Line As String In File.ReadAllLines(FullPath)
                Dim Equal As Integer = Line.IndexOf("="c)
                ' This skips lines with no "=", such as "[Compose]", and lines with an empty key.
                If Equal <= 0 Then Continue For
                ' Only the first "=" splits the line, so later ones stay in the value. Spaces
                ' around the value are dropped.
                Dim Value As String = Line.Substring(Equal + 1).Trim()
                ' Keys ignore case and unknown keys are skipped. If a key appears twice, the last
                ' one wins.
                Select Case Line.Substring(0, Equal).Trim().ToLowerInvariant()
                    Case "root" : Root = Value
                    Case "mode" : Mode = Value
                    Case "source" : Source = Value
                    Case "draft" : Draft = Value
                End Select
            Next
            ' Only Root is required; Mode falls back to "new".
            Return Root <> ""
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private WithEvents Sheet As ComposeSheet

    ''' <summary>The mailbox root (a trailing separator) this message is filed in.</summary>
    Private Root As String = ""
    Private Account As MailAccount = Nothing
    Private Mine As MailboxAddress = Nothing
    ''' <summary>The print of this message's current draft in the Outbox, or ""
    ''' when there is none. It changes every time the draft is saved.</summary>
    Private DraftPrint As String = ""
    ''' <summary>The message an answer stands behind, put into the draft each time
    ''' it is built.</summary>
    Private InReplyTo As String = ""
    ''' <summary>The thread around an answer, likewise.</summary>
    Private References As String = ""

    ''' <summary>Set once this message has been put in the Outbox to be sent:
    ''' nothing is saved after it.</summary>
    Private Done As Boolean = False

    ''' <summary>Saves the draft into the Outbox once typing has paused for
    ''' thirty seconds.</summary>
    Private WithEvents Flush As New Timer With {.Interval = 30000}

    Private FindBar As MenuStrip
    ''' <summary>
    ''' The lambda reads Sheet only when Find asks for a target. Sheet is still Nothing when this
    ''' field is set, and is created in BuiltDisplay.
    ''' </summary>
    Private ReadOnly Finding As New FindMenu(Function() New HtmlFindTarget(Sheet.Body))

    ''' <summary>Each edit puts the save off until typing pauses.</summary>
    Private Sub Sheet_Edited() Handles Sheet.Edited
        ' Stopping and starting again restarts the full thirty seconds. Edits at 0 s and 20 s give
        ' one save at 50 s.
        Flush.Stop()
        Flush.Start()
    End Sub

    Private Sub Flush_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Flush.Tick
        SaveDocument()
    End Sub

    ''' <summary>A message is drafted when the reader asks it to be put aside.</summary>
    Private Sub Sheet_DraftRequested() Handles Sheet.DraftRequested
        ' A failed save has already said why on the sheet.
        If SaveDocument() Then Sheet.Say("Saved in the Outbox; not sent.")
    End Sub

    Private Sub Sheet_SendRequested() Handles Sheet.SendRequested
        ' This is not awaited. SendAsync catches its own faults and reports them on the sheet.
        SendAsync()
    End Sub

    ''' <summary>What the sheet holds, with the sender and the thread an answer
    ''' belongs to.</summary>
    Private Function AsTyped() As ComposeDraft
        Dim Draft As ComposeDraft = Sheet.Draft()
        Draft.From = Mine
        Draft.InReplyTo = InReplyTo
        Draft.References = References
        Return Draft
    End Function

    ''' <summary>The part of the reader's own address after the @, for the
    ''' message-ID; "localhost" if there is none.</summary>
    Private Function Domain() As String
        Dim At As Integer = Account.Address.LastIndexOf("@"c)
        If At < 0 Then Return "localhost"

        Return Account.Address.Substring(At + 1)
    End Function

    Public Overrides ReadOnly Property IsDirty() As Boolean
        Get
            ' Until the message has gone it is one that could still be written.
            If Sheet Is Nothing OrElse Done Then Return False

            Return Sheet.IsChanged
        End Get
    End Property

    ''' <summary>Save what has changed as a draft in the Outbox, replacing the
    ''' previous draft; an emptied message removes its draft. Nothing is saved
    ''' once the message has been sent. The mailbox is opened only for the save.
    ''' Returns whether the save went through.</summary>
    Public Overrides Function SaveDocument() As Boolean
        ' A save is taken now, so a save that is already waiting has nothing to add.
        Flush.Stop()

        ' Having nothing to save counts as success, so closing is not held up before a load or
        ' after a send.
        If Sheet Is Nothing OrElse Account Is Nothing OrElse Done Then Return True
        If Not Sheet.IsChanged Then Return True

        Try
          Using Mine As Mailbox = Mailbox.Open(Root)
            If Mine Is Nothing Then Return False
            If Not Sheet.HasContent Then
                ' A message left empty is nothing, and its draft in the Outbox
                ' goes with it.
                If DraftPrint <> "" Then Mine.Discarded(DraftPrint)
                DraftPrint = ""
                Sheet.MarkSaved()
                Return True
            End If

            ' Drafted is given the old print and returns the new one; "" means the save failed.
            Dim NewPrint As String = Mine.Drafted(MailCompose.Build(AsTyped(), Domain(), True), MailBasket.Outbox, DraftPrint)
            If NewPrint = "" Then
                Sheet.Say("The message could not be saved in the Outbox.")
                Return False
            End If

            DraftPrint = NewPrint
            Sheet.MarkSaved()
            Return True
          End Using
        Catch ex As ComposeException
            Sheet.Say(ex.Message)
            Return False
        Catch ex As Exception
            Sheet.Say("Could not save the message: " & ex.Message)
            Return False
        End Try
    End Function

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' Keep whatever was still being written.
            Try : SaveDocument() : Catch ex As Exception : End Try
            ' The timer is disposed only after the last save, which stops it first.
            Flush.Dispose()
            Finding.Dispose()
        End If

        MyBase.Dispose(disposing)
    End Sub

    Public Overrides Sub Quieten()
        MyBase.Quieten()
        Finding.Quiet()
    End Sub

    Public Overrides Sub Awaken()
        MyBase.Awaken()
        Finding.Awake()
    End Sub

    ''' <summary>A message that is being written is titled by what it is: an
    ''' answer, a forwarding, a draft, a bug report or a new message.</summary>
    Public Overrides Function TitleOf(ByVal Subject As FileItem) As String
        If Subject Is Nothing Then Return "New Message"

        Dim Mailbox As String = "", Mode As String = "new", FileInBox As String = "", Print As String = ""
        If Not Read(Subject.FullName, Mailbox, Mode, FileInBox, Print) Then Return MyBase.TitleOf(Subject)

        Select Case Mode
            Case "reply", "replyall" : Return "Reply"
            Case "forward" : Return "Forward"
            Case "draft" : Return "Draft"
            Case "bug" : Return "Report Bug"
            Case Else : Return "New Message"
        End Select
    End Function

#Region " Finding "

    ''' <summary>The sheet the message is written in.</summary>
    Public ReadOnly Property Contents() As ComposeSheet
        Get
            Return Sheet
        End Get
    End Property

    ''' <summary>The print of this message's current draft in the Outbox.</summary>
    Public ReadOnly Property Draft() As String
        Get
            Return DraftPrint
        End Get
    End Property

    ''' <summary>The Find menu that searches the message's text.</summary>
    Friend ReadOnly Property FindItems() As FindMenu
        Get
            Return Finding
        End Get
    End Property

#End Region

    Public Overrides ReadOnly Property Toolbar() As Control
        Get
            Return FindBar
        End Get
    End Property

    ''' <summary>Whether there is text for Find to search right now, and why not
    ''' if there isn't.</summary>
    Private Sub UpdateFind()
        If Sheet Is Nothing Then Return

        Dim Typing As HtmlBox = Sheet.Body

        ' A disabled body means the message is being sent; an enabled one that
        ' is read-only can only be read.
        Finding.Allow(Typing.Enabled, Typing.Enabled AndAlso Not Typing.ReadOnly, "This message is being sent.", If(Typing.Enabled, "This message can only be read.", "This message is being sent."))
    End Sub

    ''' <summary>A shortcut pressed in the body is handed to the window that
    ''' holds this message, after the key press has finished.</summary>
    Private Sub OnShortcut(ByVal Shortcut As Keys)
        Try
            Dim Ours As Frame = TryCast(Sheet.FindForm(), Frame)
            If Ours Is Nothing Then Return

            ' BeginInvoke runs this after the current key press has been handled. The cast to
            ' Action is needed because BeginInvoke takes a Delegate.
            Sheet.BeginInvoke(CType(Sub() Ours.Pressed(Shortcut), Action))
        Catch ex As Exception
        End Try
    End Sub

    Protected Overrides Function BuiltDisplay() As Control
        Sheet = New ComposeSheet With {.Dock = DockStyle.Fill}

        ' Never squeezed below its own size: squeezed, Mono loses the body's anchoring and grows
        ' it over the buttons.
        Sheet.MinimumSize = Sheet.Size

        Dim Holder As New DocumentSurface()
        Holder.Controls.Add(Sheet)

        ' Find sits in the toolbar.
        FindBar = FindMenu.NewBar()
        FindBar.Items.Add(Finding.Menu)
        ' This sets Find for the starting state; the handlers below keep it current.
        UpdateFind()

        ' Shortcuts pressed in the body go to the window.
        AddHandler Sheet.Body.ShortcutPressed, AddressOf OnShortcut

        ' Find follows whether the body can be searched and changed.
        AddHandler Sheet.Body.EnabledChanged, Sub() UpdateFind()
        AddHandler Sheet.Body.ReadOnlyChanged, Sub() UpdateFind()

        Return Holder
    End Function

    Protected Overrides Function LoadDocument(ByVal NewItem As FileItem) As Task(Of Boolean)
        If NewItem Is Nothing OrElse NewItem.IsShellItem Then Return Task.FromResult(False)

        Dim Mode As String = "", Source As String = "", InDraft As String = ""
        If Not Read(NewItem.FullName, Root, Mode, Source, InDraft) Then Return Task.FromResult(False)

        Account = MailAccount.Read(Root)
        ' In Visual Basic, Nothing equals "", so an address of Nothing is refused too.
        If Account Is Nothing OrElse Account.Address = "" Then Return Task.FromResult(False)
        ' A display name of Nothing becomes "" for the same reason.
        Mine = New MailboxAddress(If(Account.DisplayName <> "", Account.DisplayName, ""), Account.Address)

        ' Where the message started from: a draft is found in the Outbox by its
        ' print, an answer is built from the message it answers, and a bug report
        ' opens fresh for the developer.
        Dim Draft As ComposeDraft = Nothing
        Try
            Select Case Mode
                Case "draft" : Draft = Reopened(InDraft)
                Case "reply", "replyall", "forward" : Draft = Answering(Mode, Source)
                Case "bug" : Draft = BugReporting.Draft()
                Case Else : Draft = New ComposeDraft()
            End Select
        Catch ex As Exception
            Draft = Nothing
        End Try

        ' A failure while building the starting message means the document does not load.
        If Draft Is Nothing Then Return Task.FromResult(False)

        ' A reopened draft goes on under the print it came in under, so its next
        ' save replaces it rather than adding a second draft.
        If Mode = "draft" Then DraftPrint = InDraft

        ' These are kept apart from the sheet and put back into the draft by AsTyped on every save
        ' and send.
        InReplyTo = Draft.InReplyTo
        References = Draft.References

        Sheet.Present(Draft, If(Mine.Name <> "", Mine.Name & " <" & Mine.Address & ">", Mine.Address), Mode <> "draft")
        ' The timer is stopped so loading does not lead to a save thirty seconds later.
        Done = False
        Flush.Stop()
        Return Task.FromResult(True)
    End Function

    ''' <summary>A reply or a forwarding of the message in the given file, or
    ''' Nothing if the file is gone.</summary>
    Private Function Answering(ByVal Mode As String, ByVal Source As String) As ComposeDraft
        ' A reply or forward with an empty Source also ends up here.
        If Not File.Exists(Source) Then Return Nothing

        Dim Letter As MimeKit.MimeMessage
        ' FileShare.ReadWrite lets the message be read while another handle still has it open for
        ' writing.
        Using Stream As New FileStream(Source, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Letter = MimeKit.MimeMessage.Load(Stream)
        End Using

        Return If(Mode = "forward", MailCompose.Forward(Letter, Mine), MailCompose.Reply(Letter, Mine, Mode = "replyall"))
    End Function

    ''' <summary>The draft saved under the given print, read back from the
    ''' Outbox, with its attachments copied out into a fresh scratch folder; or
    ''' Nothing if it is no longer there.</summary>
    Private Function Reopened(ByVal Print As String) As ComposeDraft
        Using Mine As Mailbox = Mailbox.Open(Root)
            If Mine Is Nothing Then Return Nothing

            Dim FoundIn As MailRow = Mine.Index.Row(Print)
            If FoundIn Is Nothing OrElse Not FoundIn.Present OrElse FoundIn.Path = "" Then Return Nothing

            Dim Letter As MimeKit.MimeMessage
            Using Stream As New FileStream(Path.Combine(Mine.Root, FoundIn.Path), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Letter = MimeKit.MimeMessage.Load(Stream)
            End Using

            ' References is a list of IDs, joined with spaces. Fields that are Nothing become "".
            Dim Draft As New ComposeDraft() With {.To = Letter.To.ToString(), .Cc = Letter.Cc.ToString(), .Bcc = Letter.Bcc.ToString(), .Subject = If(Letter.Subject, ""), .Body = If(Letter.TextBody, ""), .Html = MailCompose.Inlined(Letter, If(Letter.HtmlBody, "")), .InReplyTo = If(Letter.InReplyTo, ""), .References = String.Join(" ", Letter.References)}

            ' The attachments, copied out so the draft can carry them again.
            Dim Fresh As String = Path.Combine(Folder, Guid.NewGuid().ToString("N").Substring(0, 8))
            For Each Entity As MimeKit.MimeEntity In Letter.Attachments
                Dim Piece As MimeKit.MimePart = TryCast(Entity, MimeKit.MimePart)
                If Piece IsNot Nothing AndAlso Not String.IsNullOrEmpty(Piece.FileName) Then
                    ' The scratch folder is made only when there is at least one attachment with a
                    ' file name. Parts without one are not carried over.
                    Directory.CreateDirectory(Fresh)
                    ' Only the last part of the attachment's name is kept, so the file is written
                    ' inside the fresh folder; a name already taken there goes in a folder of its own.
                    Dim Saved As String = Path.Combine(Fresh, Path.GetFileName(Piece.FileName))
                    If File.Exists(Saved) Then
                        Dim Apart As String = Path.Combine(Fresh, Guid.NewGuid().ToString("N").Substring(0, 8))
                        Directory.CreateDirectory(Apart)
                        Saved = Path.Combine(Apart, Path.GetFileName(Piece.FileName))
                    End If
                    Using Wrote As New FileStream(Saved, FileMode.Create, FileAccess.Write)
                        ' DecodeTo undoes the transfer encoding, so the file holds the attachment
                        ' itself.
                        Piece.Content.DecodeTo(Wrote)
                    End Using
                    Draft.Attachments.Add(Saved)
                End If
            Next

            Return Draft
        End Using
    End Function

    ''' <summary>Send what the reader has written: build the message, put it in
    ''' the Outbox in place of its draft, mark it done and lock the sheet, then
    ''' start the mailbox sending and report the outcome on the sheet. Returns
    ''' whether the message was put on its way.</summary>
    Public Async Function SendAsync() As Task(Of Boolean)
        If Done OrElse Sheet Is Nothing OrElse Account Is Nothing Then Return False

        Try
            Dim Built As ComposeDraft = AsTyped()
            ' Take the body's latest text (and its formatting), or what was last
            ' known if the body does not answer in time.
            Built.Body = Await Asked(Sheet.Body.GetTextAsync(), Built.Body)
            ' HTML is fetched only for a formatted message; otherwise Html stays as Sheet.Draft
            ' gave it.
            If Sheet.Formatted Then Built.Html = Await Asked(Sheet.Body.GetHtmlAsync(), Built.Html)

            ' The awaits above let other work run, and a second send can finish in that time. Done
            ' is checked again so the message is not filed twice.
            If Done Then Return False

            Dim Letter As MimeKit.MimeMessage = MailCompose.Build(Built, Domain(), False)

            ' The mailbox is held open only while the message goes into the Outbox.
            Dim Mine As Mailbox = Mailbox.Open(Root)

            ' Finally disposes the mailbox on the early returns as well.
            Try
                If Mine Is Nothing Then
                    Sheet.Say("The mailbox could not be opened to send this.")
                    Return False
                End If

                ' The draft under DraftPrint is replaced rather than kept next to the message. ""
                ' means the message could not be filed.
                Dim NewPrint As String = Mine.Drafted(Letter, MailBasket.Outbox, DraftPrint)
                If NewPrint = "" Then
                    Sheet.Say("The message could not be put in the Outbox.")
                    Return False
                End If

                Mine.Staged(NewPrint, SendStage.Queued, "")

                ' The print now belongs to a message waiting to be sent, not to a draft. It is
                ' cleared so nothing treats it as this message's draft again.
                DraftPrint = ""
            Finally
                If Mine IsNot Nothing Then Mine.Dispose()
            End Try

            ' Once Done is set, IsDirty is False and SaveDocument does nothing, so closing or a
            ' late timer tick cannot bring the sent message back as a draft.
            Done = True
            Flush.Stop()
            Sheet.MarkSaved()
            Sheet.Lock("Sending... If the network is not there it waits in the Outbox and goes when it returns. How it went will be said here.")

            ' The outcome for this mailbox is said on the sheet, once.
            Dim CameFrom As String = Root.TrimEnd(Path.DirectorySeparatorChar)
            Dim Reported As MailOutbox.ReportedEventHandler = Nothing

            ' Reported is declared first as Nothing so the lambda can refer to itself and remove
            ' itself. The outcome is said once, and later reports do not reach a sheet that may be
            ' gone.
            Reported =
                Sub(Where, Said)
                    Dim Told As String = Said
                    ' Reports for other mailboxes are ignored. The root is compared without its
                    ' trailing separator, ignoring case.
                    If Not String.Equals(Where, CameFrom, StringComparison.OrdinalIgnoreCase) Then Return

                    RemoveHandler MailOutbox.Reported, Reported
                    Try
                        Dim Shown As ComposeSheet = Sheet
                        If Shown Is Nothing OrElse Shown.IsDisposed Then Return
                        ' BeginInvoke puts the text on the sheet's own thread, whatever thread
                        ' raised the report.
                        Shown.BeginInvoke(CType(Sub() Shown.Say(LocalDates.ForClock(Date.Now) & ": " & Told), Action))
                    Catch ex As Exception
                    End Try
                End Sub

            AddHandler MailOutbox.Reported, Reported

            MailOutbox.SendNow(Root)
        Catch ex As ComposeException
            Sheet.Say(ex.Message)
            Return False
        Catch ex As Exception
            Sheet.Say("Could not send: " & ex.Message)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>Wait up to eight seconds for the answer to a question; on a
    ''' timeout or a fault the last known value stands.</summary>
    Private Shared Async Function Asked(ByVal Question As Task(Of String), ByVal Last As String) As Task(Of String)
        Try
            ' The question is cast to Task so the check below compares the same object by
            ' reference. When the question loses the race it keeps running, and its result is
            ' dropped.
            Dim First As Task = Await Task.WhenAny(CType(Question, Task), Task.Delay(8000))
            If First IsNot Question Then Return Last

            Return Await Question
        Catch ex As Exception
            Return Last
        End Try
    End Function

End Class
