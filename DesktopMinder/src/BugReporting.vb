Option Strict On

''' <summary>
'''     Reporting a bug: a message from the program's own e-mail, or,
'''     when there is no mailbox, one started in another e-mail program.
''' </summary>
Public NotInheritable Class BugReporting

    ''' <summary> Where reports are sent. </summary>
    Public Const Address As String = "bugreports@support.example"

    ''' <summary> What the window is called. </summary>
    Public Const Called As String = "Report Bug..."

    ''' <summary> What the report is about. </summary>
    Public Const Subject As String = "Desktop Minder bug report"

    ''' <summary>
    '''     What is told when there is no mailbox yet, and so no sending
    '''     address; the report is started in the person's own e-mail.
    ''' </summary>
    Public Const NoMailbox As String = _
        "No mailbox is set up in Desktop Minder yet, so the report " & _
        "is started in your own e-mail program instead. To write " & _
        "mail here, open Set Up Email in the Mail folder."

    ''' <summary>
    '''     What is told when no e-mail program opens either.
    ''' </summary>
    Public Const NoMailProgram As String = _
        "No e-mail program opened either. To report a bug, write " & _
        "to " & Address & "."

    ''' <summary>
    '''     Where a mailbox is looked for; default is the house mail
    '''     folder, a seam so that a test need not use it.
    ''' </summary>
    Public Shared HouseSource As Func(Of String) = AddressOf PimFolders.MailPath

    ''' <summary>
    '''     How a mailto web address is opened; default opens it with
    '''     the shell, a seam so that a test does not open a program.
    ''' </summary>
    Public Shared Opener As Func(Of String, Boolean) = AddressOf OpenWithShell

    ''' <summary> How a notice is told; a seam likewise. </summary>
    Public Shared Sayer As Action(Of String) = AddressOf MailChecks.Tell

    ''' <summary>
    ''' Never made; every member here is shared.
    ''' </summary>
    Private Sub New()

    End Sub

    ' What we are using, set down with the report.

    Public Shared Function ProgramVersion() As String
        Return Frame.BuildVersion()
    End Function

    ''' <summary>
    ''' Trim takes off any spaces at either end, so the line reads cleanly in the report.
    ''' </summary>
    Public Shared Function WindowsVersion() As String
        Return System.Runtime.InteropServices.RuntimeInformation.OSDescription.Trim
    End Function

    ''' <summary>
    ''' The same two lines go in the marked-up draft, the plain body and the mailto address, so
    ''' what the person reads is what is sent.
    ''' </summary>
    Private Shared Function FactLines() As String()
        Return New String() {
            "Desktop Minder " & ProgramVersion(), WindowsVersion()}
    End Function

    ''' <summary>
    '''     What goes in the draft, which is open for amending, a
    '''     question answered in the person's own words.
    ''' </summary>
    Public Shared Function Draft() As FenreVel.ComposeDraft
        Dim Wording As New System.Text.StringBuilder()
        Wording.Append("<p>Thank you for telling me. Please say, in ")
        Wording.Append("your own words:</p>")
        Wording.Append("<p><b>What you did:</b><br><br></p>")
        Wording.Append("<p><b>What you expected:</b><br><br></p>")
        Wording.Append("<p><b>What happened:</b><br><br></p>")
        Wording.Append("<p>These facts help me find it. They are only ")
        Wording.Append("here, in this message, so you can read them ")
        Wording.Append("and take out any you would rather not send:")
        Wording.Append("<br>")
        ' Each fact is HTML-encoded, because a version line holding < or & would otherwise be
        ' read as markup. The fixed wording above has neither.
        Wording.Append(String.Join("<br>", FactLines().Select(
            Function(L) System.Net.WebUtility.HtmlEncode(L))))
        Wording.Append("</p>")
        ' Body carries the plain text as well, for when the message cannot be marked up.
        Return New FenreVel.ComposeDraft With {
            .To = Address,
            .Subject = Subject,
            .Html = Wording.ToString,
            .Body = PlainBody()}
    End Function

    ''' <summary>
    '''     What goes in the message when it cannot be marked up,
    '''     here, so it can be read and kept before anything is sent.
    ''' </summary>
    Public Shared Function PlainBody() As String
        Dim Wording As New System.Text.StringBuilder()
        Wording.Append("Thank you for telling me. Please say, in ")
        Wording.Append("your own words:").Append(vbCrLf).Append(vbCrLf)
        Wording.Append("What you did:").Append(vbCrLf).Append(vbCrLf)
        Wording.Append("What you expected:").Append(vbCrLf).Append(vbCrLf)
        Wording.Append("What happened:").Append(vbCrLf).Append(vbCrLf)
        Wording.Append("These facts help me find it. They are only " & _
            "here, so you can read them and take out any you would " & _
            "rather not send:").Append(vbCrLf)
        ' Joined without encoding, since plain text needs none.
        Wording.Append(String.Join(vbCrLf, FactLines()))
        Return Wording.ToString
    End Function

    ''' <summary>
    '''     A mailto web address for a report, a last resort for when
    '''     there is no mailbox in the program's own mail; the e-mail
    '''     program of the person writes it.
    ''' </summary>
    Public Shared Function MailtoUrl() As String
        ' EscapeDataString turns @ into %40, so it is put back to keep the address as written.
        ' Subject and body are escaped whole: a vbCrLf becomes %0D%0A and a space %20, not +.
        Return "mailto:" & Uri.EscapeDataString(Address).Replace(
            "%40", "@") & "?subject=" & Uri.EscapeDataString(
            Subject) & "&body=" & Uri.EscapeDataString(PlainBody())
    End Function

    ''' <summary>
    '''     The first mailbox with a sending address, or empty when
    '''     there is none, which draws the NoMailbox notice.
    ''' </summary>
    Public Shared Function MailboxToWriteFrom() As String
        ' Any failure in reading the folder or an account ends as empty. The report then falls
        ' back to another e-mail program rather than throwing.
        Try
            Dim House As String = HouseSource()
            If String.IsNullOrWhiteSpace(House) OrElse
                    Not IO.Directory.Exists(House) Then Return ""
            Dim Folders As IEnumerable(Of String) = Nothing
            Folders = IO.Directory.EnumerateDirectories(House)
            ' Sorted ordinally, ignoring case, so the same mailbox is chosen each time,
            ' whatever order the folders are listed in.
            For Each Folder As String In _
                    Folders.OrderBy(Function(D) D,
                        StringComparer.OrdinalIgnoreCase)
                If Not Mailboxes.IsMailbox(Folder) Then Continue For
                Dim Account As FenreVel.MailAccount =
                    FenreVel.MailAccount.Read(Folder)
                ' A mailbox whose account cannot be read, or has no address, is passed over,
                ' because sending needs a from address.
                If Account IsNot Nothing AndAlso
                        Account.Address <> "" Then Return Folder
            Next
        Catch Ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    '''     Starts a bug report, in the person's own words, as a
    '''     message from the program's own mail, set down with what we
    '''     are using and what it runs on.
    ''' </summary>
    ''' <param name="Owner">
    '''     The window the report is asked from.
    ''' </param>
    ''' <returns>
    '''     True when the report was started in the program's own mail.
    ''' </returns>
    Public Shared Function Report(Owner As Control) As Boolean
        Dim From As String
        ' The Using ends before the compose window opens. From is declared outside it so that
        ' it can be read afterwards.
        Using New FenreVel.Busy(False)
            From = MailboxToWriteFrom()
        End Using
        ' Empty means there is no mailbox with a sending address.
        If From <> "" Then
            MailComposing.BugReport(From, Owner)
            Return True
        End If
        ' There is no mailbox to start it from, and in the program's
        ' own mail it cannot be written, seeing that sending needs one.
        ' So another program that the person knows is tried for the
        ' report before giving up on saying it simply.
        Sayer(NoMailbox)
        ' NoMailbox is always told first. NoMailProgram follows only when opening fails. False
        ' is returned either way, because the program's own mail was not used.
        If Not Opener(MailtoUrl()) Then Sayer(NoMailProgram)
        Return False
    End Function

    Private Shared Function OpenWithShell(Url As String) As Boolean
        Try
            ' UseShellExecute must be True for a mailto address. Without it, Process.Start
            ' tries to run the text as a file.
            Process.Start(New ProcessStartInfo(Url) With {
                .UseShellExecute = True})
            Return True
        Catch Error_ As Exception
            ' Any failure, such as no program taking mailto, gives False, so the caller can
            ' tell the address instead.
            Return False
        End Try
    End Function

End Class
