' Drives Google's Contacts page in a WebView2 control to export its contacts as a vCard, catches
' the download in a scratch folder and merges it into a contact book. BringInto is the entry
' point. It hooks the control's DownloadStarting event, then Ask steps an injected script through
' the page's Export command and dialog, and Looked clicks each point the script reports using
' DevTools mouse events. Ask then waits for the download to start and finish. A shared Underway
' flag keeps runs from overlapping. Each outcome, except an overlapping call, is told through
' MailChecks and returned as text.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Microsoft.Web.WebView2.Core
Imports FenreVel

''' <summary>Brings in the contacts Google hands over from an export.</summary>
''' <remarks>Telling Google Contacts to export produces a vCard download.
'''   We save that file when its page offers it and bring its contacts
'''   into the book.</remarks>
Public NotInheritable Class GoogleExport

    ''' <summary>The host of Google's Contacts service.</summary>
    Public Shared Property ContactsHost As String = "contacts.google.com"

    ''' <summary>How long we wait for each stage of the export, after
    '''   asking.</summary>
    Public Shared Property Patience As TimeSpan = TimeSpan.FromSeconds(30)

    ''' <summary>How often we look at the page for the Export
    '''   button.</summary>
    Public Shared Property Pace As TimeSpan = TimeSpan.FromMilliseconds(500)

    ''' <summary>The book the export's contacts are brought into; empty
    '''   means the usual contacts folder.</summary>
    Public Shared Property BookPath As String = ""

    'True while an export is underway, so two do not run at once.
    Private Shared Underway As Boolean = False

    ''' <summary>Takes one step through Google's export on the page and
    '''   reports what it did, with the point to click when there is one.</summary>
    Private Shared ReadOnly StepScript As String = String.Join(vbLf, {
        "(function(first){",
        "if(first){window.__dmChose=false;window.__dmMore=0;window.__dmMoreAt=0;window.__dmAt=0;}",
        "function vis(e){var r=e.getBoundingClientRect();if(r.width<=0||r.height<=0)return false;var s=getComputedStyle(e);return s.visibility!=='hidden'&&s.display!=='none';}",
        "function say(e){var t=e.getAttribute('aria-label')||'';if(!t&&e.labels&&e.labels.length)t=e.labels[0].innerText||'';if(!t)t=e.innerText||e.textContent||'';if(e.tagName==='INPUT')t+=' '+(e.value||'');return t.replace(/\s+/g,' ').trim();}",
        "function at(e){e.scrollIntoView({block:'center',inline:'center'});var r=e.getBoundingClientRect();if(r.width<=0||r.height<=0){e.click();return '';}return '|'+Math.round(r.left+r.width/2)+'|'+Math.round(r.top+r.height/2);}",
        "function find(root,sel,test,anyway){return Array.prototype.slice.call(root.querySelectorAll(sel)).filter(function(e){return (anyway||vis(e))&&test(say(e));});}",
        "function inner(list){return list.filter(function(e){return !list.some(function(o){return o!==e&&e.contains(o);});});}",
        "var dlg=Array.prototype.slice.call(document.querySelectorAll('[role=dialog],[role=alertdialog],dialog[open]')).filter(function(d){return vis(d)&&/export/i.test((d.getAttribute('aria-label')||'')+' '+(d.innerText||''));})[0];",
        "if(dlg){",
        " var radios=find(dlg,'input[type=radio],[role=radio],[role=option],label',function(t){return /vcard/i.test(t);},true);",
        " if(!radios.length)return 'dialog-no-vcard';",
        " var r=radios[0];var ctl=r.control||(r.tagName==='INPUT'?r:r.querySelector('input'));",
        " var on=ctl?ctl.checked:(r.getAttribute('aria-checked')==='true'||r.getAttribute('aria-selected')==='true'||window.__dmChose);",
        " if(!on){window.__dmChose=true;return 'chose-vcard'+at(r);}",
        " var go=find(dlg,'button,[role=button],input[type=button],input[type=submit]',function(t){return /^export$/i.test(t);});",
        " if(!go.length)return 'dialog-no-button';",
        " return 'exporting'+at(go[0]);",
        "}",
        "var now=Date.now();",
        "var ex=inner(find(document,'a,button,[role=button],[role=menuitem],[role=link],li,input[type=button]',function(t){return /^export( contacts?)?$/i.test(t);}));",
        "if(ex.length){if(now-window.__dmAt<4000)return 'waiting';window.__dmAt=now;return 'opened-export'+at(ex[0]);}",
        "if(window.__dmMore<2&&now-window.__dmMoreAt>2000){var more=find(document,'button,[role=button]',function(t){return /^more actions$/i.test(t);});if(more.length){window.__dmMore++;window.__dmMoreAt=now;return 'opened-more'+at(more[0]);}}",
        "return 'none';",
        "})("})

    ''' <summary>
    ''' There are no instances, because every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>When Address is a page of Google's Contacts
    '''   service.</summary>
    Public Shared Function IsContactsAddress(ByVal Address As String) As Boolean
        Try
            ' A blank host setting means no address counts as a Contacts page.
            If String.IsNullOrWhiteSpace(ContactsHost) Then Return False
            Dim oneUri As Uri = Nothing
            If Not Uri.TryCreate(Address, UriKind.Absolute, oneUri) Then Return False
            ' Only web schemes count, so another scheme naming the same host is rejected.
            If oneUri.Scheme <> Uri.UriSchemeHttps AndAlso oneUri.Scheme <> Uri.UriSchemeHttp Then Return False
            ' The host must match exactly apart from case, so a prefixed subdomain of it does not
            ' count.
            Return oneUri.Host.Equals(ContactsHost, StringComparison.OrdinalIgnoreCase)
        Catch oneException As Exception
            Return False
        End Try
    End Function

    ''' <summary>When the file is a vCard, by its opening line. Ignores
    '''   byte order marks and leading space. Given the file.</summary>
    Private Shared Function IsVCardFile(ByVal FullPath As String) As Boolean
        Try
            ' ReadWrite sharing lets the check open the file even while another handle still holds
            ' it for writing.
            Using file As New FileStream(FullPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                ' 256 bytes is ample for the BEGIN:VCARD marker plus a byte order mark and leading
                ' blank lines.
                Dim head As Byte() = New Byte(255) {}
                Dim read As Integer = file.Read(head, 0, head.Length)
                ' UTF-8 decoding turns a UTF-8 byte order mark into U+FEFF, which is trimmed along
                ' with spaces, tabs and line breaks; an empty file yields text that fails the test
                ' below.
                Dim text As String = Encoding.UTF8.GetString(head, 0, read).TrimStart(ChrW(&HFEFF), " "c, ControlChars.Tab, ControlChars.Lf, ControlChars.Cr)
                Return text.StartsWith("BEGIN:VCARD", StringComparison.OrdinalIgnoreCase)
            End Using
        Catch oneException As Exception
            ' A missing or unreadable file counts as not a vCard, and Ask reports that as the
            ' wrong kind of file.
            Return False
        End Try
    End Function

    ''' <summary>The reason followed by how to export by hand, depending on
    '''   whether the book brings in what lands in the watched folder.</summary>
    Private Shared Function WithManual(ByVal Why As String, ByVal Book As String) As String
        ' The hint depends on whether WatchDownloads reports that this book picks up files from
        ' the watched folder.
        Dim brought As Boolean = ContactBooks.WatchDownloads(Book, ContactVerbs.WatchedFolder)
        Return Why & If(brought, "; export by hand and it will be brought in.", "; export by hand and drop the file on the book.")
    End Function

    ''' <summary>Tells the message and returns it.</summary>
    Private Shared Function Said(ByVal What As String) As String
        MailChecks.Tell(What)
        Return What
    End Function

    ''' <summary>Removes the scratch folder, trying a few times.</summary>
    Private Shared Sub Gone(ByVal Folder As String)
        ' It makes up to five tries with a 100 ms pause after each failure, about half a second at
        ' most; if all of them fail, the folder is left behind without a word.
        For attempt As Integer = 1 To 5
            Try
                If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
                Return
            Catch oneException As Exception
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    ''' <summary>Runs one step of the script on the page and clicks where
    '''   it points; returns what the step did.</summary>
    ''' <remarks>First resets the script's memory for a new export.</remarks>
    Private Shared Async Function Looked(ByVal Core As CoreWebView2, ByVal First As Boolean) As Task(Of String)
        Try
            ' The step script ends open at its call, so appending "true)" or "false)" completes
            ' it. With true, it clears the memory it keeps on window between steps: whether vCard
            ' was chosen, the More actions count and time, and the last Export click time. It
            ' prefers an open Export dialog, where it selects vCard and then reports the Export
            ' button. Otherwise it clicks an Export command at most once every 4 seconds, or opens
            ' More actions at most twice, 2 seconds apart.
            Dim answer As String = Await Core.ExecuteScriptAsync(StepScript & If(First, "true", "false") & ")")
            If answer Is Nothing Then answer = ""
            ' ExecuteScriptAsync returns JSON, so a string comes back quoted; for example
            ' "\"opened-export|640|312\"" splits into opened-export, 640 and 312.
            Dim parts As String() = answer.Trim(""""c).Split("|"c)
            ' Only a step with a sized, visible target carries a point; for a target with no size,
            ' the script clicked it itself and sent just the step name.
            If parts.Length = 3 Then
                ' Reformatting in the invariant culture keeps a dot as the decimal mark, so the
                ' numbers drop straight into the JSON that Mouse builds.
                Dim x As String = Double.Parse(parts(1), CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
                Dim y As String = Double.Parse(parts(2), CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
                ' The click goes to the page as browser input at the measured viewport point: a
                ' move, then a press and release with a click count of 1.
                Await Mouse(Core, "mouseMoved", x, y, "none", 0)
                Await Mouse(Core, "mousePressed", x, y, "left", 1)
                Await Mouse(Core, "mouseReleased", x, y, "left", 1)
            End If
            ' An empty step name becomes "none", so Ask treats it as a step with nothing to
            ' report.
            Return If(parts(0) = "", "none", parts(0))
        Catch oneException As Exception
            ' A failed script call or an unparsable point counts as finding nothing, and Ask keeps
            ' polling until its deadline.
            Return "none"
        End Try
    End Function

    Private Shared Async Function Mouse(ByVal Core As CoreWebView2, ByVal Kind As String, ByVal X As String, ByVal Y As String, ByVal Button As String, ByVal Clicks As Integer) As Task
        ' X and Y are viewport coordinates, taken by the script after it scrolled the element to
        ' the centre.
        Await Core.CallDevToolsProtocolMethodAsync("Input.dispatchMouseEvent", "{""type"":""" & Kind & """,""x"":" & X & ",""y"":" & Y & ",""button"":""" & Button & """,""clickCount"":" & Clicks & "}")
    End Function

    ''' <summary>Asks Google's page for a vCard export and brings its
    '''   contacts into the book.</summary>
    Public Shared Async Function BringInto(ByVal Core As CoreWebView2) As Task(Of String)
        ' A second call during a run returns an empty string without telling the user; callers can
        ' check IsUnderway first.
        If Underway Then Return ""
        Dim book As String = If(BookPath <> "", BookPath, PimFolders.ContactsPath())
        If Core Is Nothing Then Return Said("There is no page to bring contacts in from.")
        If Not ContactList.IsBookFolder(book) Then Return Said("There is no book of contacts to bring them into.")
        ' The flag is set only after the checks above, so their early returns never leave it
        ' stuck; the Finally clause below clears it.
        Underway = True
        ' A fresh GUID-named folder keeps runs apart; it is created only once a download actually
        ' starts.
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "Desktop Minder", "Google " & Guid.NewGuid().ToString("N"))
        Dim name As String = IO.Path.Combine(folder, "Google Contacts.vcf")
        ' Running continuations asynchronously keeps Ask's waits from resuming inside the WebView2
        ' event handlers that complete these sources.
        Dim started As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        Dim finished As New TaskCompletionSource(Of String)(TaskCreationOptions.RunContinuationsAsynchronously)
        Dim deliver As EventHandler(Of CoreWebView2DownloadStartingEventArgs) =
            Sub(Sender, E)
                ' Only the first download after the request is captured; later ones take the
                ' control's normal path.
                If started.Task.IsCompleted Then Return
                Directory.CreateDirectory(folder)
                ' The file is written straight to the scratch name, whatever name Google suggests.
                E.ResultFilePath = name
                ' Handled suppresses WebView2's own download UI for this download.
                E.Handled = True
                Dim done As CoreWebView2DownloadOperation = E.DownloadOperation
                ' Only completion and interruption settle finished; every other state change is
                ' ignored.
                AddHandler done.StateChanged,
                    Sub(S, Args)
                        If done.State = CoreWebView2DownloadState.Completed Then
                            finished.TrySetResult("")
                        ElseIf done.State = CoreWebView2DownloadState.Interrupted Then
                            finished.TrySetResult(done.InterruptReason.ToString())
                        End If
                    End Sub
                ' This is signalled only once the path and the state handler are in place.
                started.TrySetResult(True)
            End Sub
        Dim trouble As String = ""
        Try
            Using busy As New Busy(False)
                ' The handler is attached before Ask clicks anything, so a download started by the
                ' final click is caught.
                AddHandler Core.DownloadStarting, deliver
                Try
                    trouble = Await Ask(Core, started, finished, name)
                Finally
                    ' The handler is detached in all cases, so later downloads in the control are
                    ' no longer redirected or hidden.
                    RemoveHandler Core.DownloadStarting, deliver
                End Try
                If trouble = "" Then
                    MailChecks.Working("Bringing in the contacts Google sent...")
                    ' The merge runs on a pool thread; a Nothing report is treated as an
                    ' unreadable export.
                    Dim report As MergeReport = Await Task.Run(Function() ContactBooks.Arrived(book, name))
                    If report Is Nothing Then
                        trouble = "Could not read the export Google sent"
                    Else
                        ' Success reports the merge through ContactVerbs.Brought and skips the
                        ' manual hint.
                        Return Said(ContactVerbs.Brought(name, report))
                    End If
                End If
            End Using
            ' This is reached only with a non-empty trouble, since success has already returned
            ' above.
            Return Said(WithManual(trouble, book))
        Catch oneException As Exception
            ' Any exception, including one from the merge, is reported with the manual hint.
            Return Said(WithManual("Could not bring the contacts in: " & oneException.Message, book))
        Finally
            Underway = False
            ' The scratch folder, and the downloaded file in it, is deleted after every run,
            ' success included; the merge has already finished by then.
            Gone(folder)
        End Try
    End Function

    ''' <summary>Asks Google's page for an export and waits for the file
    '''   it hands over; empty on success, a description otherwise.</summary>
    Private Shared Async Function Ask(ByVal Core As CoreWebView2,
                                      ByVal Started As TaskCompletionSource(Of Boolean),
                                      ByVal Finished As TaskCompletionSource(Of String),
                                      ByVal Taken As String) As Task(Of String)
        MailChecks.Working("Asking Google Contacts to export...")
        ' One Patience window covers all the page steps; for example, 30 seconds polled every 500
        ' ms gives about 60 script steps.
        Dim deadline As DateTime = DateTime.UtcNow + Patience
        Dim last As String = "none"
        Dim first As Boolean = True
        Do
            Dim answer As String = Await Looked(Core, first)
            first = False
            ' "exporting" means the dialog's Export button has just been clicked, and it ends the
            ' page phase even past the deadline.
            If answer = "exporting" Then Exit Do
            ' last keeps the most recent meaningful step, not the idle or throttled ones, so the
            ' timeout message names where the page stalled.
            If answer <> "none" AndAlso answer <> "waiting" Then last = answer
            If DateTime.UtcNow >= deadline Then
                ' For example, a dialog that still reports dialog-no-vcard at the deadline gives
                ' the "did not offer vCard" message; Case Else covers chose-vcard and
                ' dialog-no-button.
                Select Case last
                    Case "none", "opened-more"
                        Return "Google's page did not show the Export command"
                    Case "opened-export"
                        Return "Google's page did not open its Export box"
                    Case "dialog-no-vcard"
                        Return "Google's Export box did not offer vCard"
                    Case Else
                        Return "Google's Export box did not show its Export button"
                End Select
            End If
            Await Task.Delay(Pace)
        Loop

        MailChecks.Working("Waiting for Google to send the export...")
        ' The download must begin within one more Patience window after the Export click.
        Dim beginning As Task = Await Task.WhenAny(DirectCast(Started.Task, Task), Task.Delay(Patience))
        If beginning IsNot Started.Task Then Return "Google did not start the download"
        ' Downloading is allowed four times Patience, which is 2 minutes for the default 30
        ' seconds.
        Dim ending As Task = Await Task.WhenAny(DirectCast(Finished.Task, Task), Task.Delay(TimeSpan.FromTicks(Patience.Ticks * 4)))
        If ending IsNot Finished.Task Then Return "Google's export did not finish downloading"
        ' A non-empty result is the interrupt reason passed on by the state handler.
        If Finished.Task.Result <> "" Then Return "Google's export was interrupted (" & Finished.Task.Result & ")"
        ' The file's opening is checked, so a page of another kind saved in its place is rejected.
        If Not IsVCardFile(Taken) Then Return "What Google sent was not a vCard file"
        Return ""
    End Function

    ''' <summary>True when an export is underway now.</summary>
    Public Shared ReadOnly Property IsUnderway As Boolean
        Get
            ' This reads the same flag that makes BringInto return an empty string while a run is
            ' underway.
            Return Underway
        End Get
    End Property

End Class
