Imports System.IO
Imports FenreVel

''' <summary>
''' Opens the compose surface — composes inside REGISTERED MailboxPath, then shows.
'''
'''   NewMessage — compose a fresh written message (bug = subjectless message straight
'''     to the developer).
'''   Reply / Forward — lock the ORIGINAL, copy its DOMAIN headers + Print, open a
'''     DRAFT pointer that carries them. Reply → sender + subject "Re:", thread ID +
'''     References + Reply-To. Forward → empty to-line, subject "Fwd:", threading
'''     severed (a forward starts a fresh thread). Threading can differ, so a forward
'''     is a fresh composing, not a reply.
'''   SendAgain — stage an unsent Outbox letter, poke the timer.
'''
''' Read the last body and attachments out of the original so the draft carries them.
''' </summary>
Public NotInheritable Class MailComposing

    ''' <summary>
    ''' Shared members only, so no instances.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Sub NewMessage(ByVal Root As String, ByVal Owner As Control)
        Show(Document_Compose.Written(Root, "new", "", ""), Owner)
    End Sub

    ''' <summary>
    ''' Compose straight to the developer — bug fields, no subject.
    ''' </summary>
    Public Shared Sub BugReport(ByVal Root As String, ByVal Owner As Control)
        Show(Document_Compose.Written(Root, "bug", "", ""), Owner)
    End Sub

    Public Shared Sub Reply(ByVal Root As String, ByVal File_ As String, ByVal All As Boolean, ByVal Owner As Control)
        Show(Document_Compose.Written(Root, If(All, "replyall", "reply"), File_, ""), Owner)
    End Sub

    Public Shared Sub Forward(ByVal Root As String, ByVal File_ As String, ByVal Owner As Control)
        Show(Document_Compose.Written(Root, "forward", File_, ""), Owner)
    End Sub

    ''' <summary>
    ''' Stage every eligible Outbox message back to Pending, then wake the outbox —
    ''' one nudge, one transaction — so the whole lot sends again on one poke.
    ''' </summary>
    Public Shared Sub SendAgain(ByVal Root As String, ByVal Files As IEnumerable(Of String))
        Try
            Using Mailbox As Mailbox = FenreVel.Mailbox.Open(Root)
                ' When the mailbox cannot be opened, this Return also skips SendNow.
                If Mailbox Is Nothing Then Return
                For Each Full As String In Files
                    Dim Print As String = MailVerbs.PrintOf(Mailbox, Full)
                    ' An empty print skips the index lookup and leaves Row as Nothing.
                    Dim Row As MailRow = If(Print = "", Nothing, Mailbox.Index.Row(Print))
                    ' State None marks a letter still being written and Sent one that already
                    ' went, so only rows in between are set back to Pending.
                    If Row IsNot Nothing AndAlso Row.Basket = MailBasket.Outbox AndAlso
                       Row.SendState <> SendStage.Sent AndAlso Row.SendState <> SendStage.Draft Then
                        Mailbox.Staged(Print, SendStage.Queued, "")
                    End If
                Next
            End Using
            ' The sender is woken once, after the mailbox is closed, however many files were
            ' staged.
            MailOutbox.SendNow(Root)
        Catch ex As Exception
            ' Letters already staged before the error are still sent, and the user is told the
            ' rest were not.
            Try
                MailOutbox.SendNow(Root)
            Catch
            End Try
            MailChecks.Tell("Not every letter could be sent again: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' An unsent draft — a stash that exists now exists BECAUSE it was an unfinished
    ''' composing, so opening it can only be to continue composing, not to read it. The
    ''' pointer carries the stash file, its print, and empty document headers.
    ''' </summary>
    Public Shared Function DraftPointer(ByVal FullPath As String) As String
        Dim Root As String = "", Print As String = ""
        ' Returns an empty pointer for anything that is not an unsent draft.
        If Not WrittenStill(FullPath, Root, Print) Then Return ""
        Return Document_Compose.Written(Root, "draft", "", Print)
    End Function

    ''' <summary>
    ''' A stash that holds a written letter that has not been sent yet — in Drafts, or
    ''' in the Outbox while not yet queued. A written letter that already went never
    ''' lands here; it opens as the rendered sent message.
    ''' </summary>
    Public Shared Function IsBeingWritten(ByVal FullPath As String) As Boolean
        Dim Root As String = "", Print As String = ""
        Return WrittenStill(FullPath, Root, Print)
    End Function

    Private Shared Function WrittenStill(ByVal FullPath As String, ByRef Root As String, ByRef Print As String) As Boolean
        Try
            ' Only .eml files can be drafts.
            If Not FullPath.EndsWith(".eml", StringComparison.OrdinalIgnoreCase) Then Return False
            Dim Basket As MailBasket? = Mailboxes.BasketOf(Path.GetDirectoryName(FullPath))
            If Basket Is Nothing OrElse (Basket.Value <> MailBasket.Drafts AndAlso Basket.Value <> MailBasket.Outbox) Then Return False
            ' The stash sits at root\basket\file.eml, so the mailbox root is two directory levels
            ' above the file.
            Root = Path.GetDirectoryName(Path.GetDirectoryName(FullPath))
            Using Mailbox As Mailbox = FenreVel.Mailbox.Open(Root)
                If Mailbox Is Nothing Then Return False
                Print = MailVerbs.PrintOf(Mailbox, FullPath)
                If Print = "" Then Return False
                ' A draft in Drafts needs no index row check.
                If Basket.Value = MailBasket.Drafts Then Return True
                Dim Row As MailRow = Mailbox.Index.Row(Print)
                ' An Outbox letter stays writable only while SendState is None; once staged for a
                ' transaction it opens as a message, not a draft.
                Return Row IsNot Nothing AndAlso Row.SendState = SendStage.Draft ' not yet claimed by a transaction
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Shared Sub Show(ByVal Pointer As String, ByVal Owner As Control)
        ' An empty pointer, such as DraftPointer returns for a non-writable file, opens nothing.
        If Pointer = "" Then Return
        Try
            Dim Root As Control = Owner
            ' Walk up the parents to the first Desktop_General; if none is found, nothing opens.
            Do While Root IsNot Nothing AndAlso Not TypeOf Root Is Desktop_General
                Root = Root.Parent
            Loop
            Dim Panel As Desktop_General = TryCast(Root, Desktop_General)
            If Panel Is Nothing Then Return
            Panel.TryOpenInline(New FileItem(Pointer))
        Catch ex As Exception
        End Try
    End Sub

End Class
