' Checks for and installs new versions of the program in one of two ways: through a separate
' Updater executable that fetches and stages single pieces, or by downloading a full Setup
' described by a signed file on the website. Run is the entry point. It marks one check as
' underway and tries the Updater first when it is present. It falls back to the Setup path when
' ViaUpdater hands back Nothing (the Updater said "FullSetup") or when the Updater is absent.
' Every question, warning, process start and restart goes through a replaceable shared delegate.
' Pieces whose finishing was put off are applied at application exit or at the next start.
Imports System.Threading
Imports FenreVel
Public NotInheritable Class Updating

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Asker must return True only for Yes. The default AskWithBox makes No the default button, so
    ''' pressing Enter declines. Questions are still asked during quiet checks whenever something is
    ''' on offer.
    ''' </summary>
    Public Shared Property Asker As Func(Of Control, String, Boolean) = AddressOf AskWithBox
    Public Shared Property Warner As Action(Of Control, String) = AddressOf WarnWithBox
    ''' <summary>
    ''' Starter gets a successful download and returns an empty string once Setup is running, or the
    ''' problem text otherwise. Offering treats any non-empty result as Failed.
    ''' </summary>
    Public Shared Property Starter As Func(Of SetupDownload, String) = AddressOf StartAndClose
    Public Shared Property UpdaterAvailable As Func(Of Boolean) = AddressOf UpdaterThere
    ''' <summary>
    ''' Run copies this into SetupUpdates.PublicKey before every website check. When it is empty or
    ''' white space, Run returns Rejected without asking the website anything.
    ''' </summary>
    Public Shared Property ManifestKey As String = "b2tw8AH5b6INqOcGjC/O09i3ncGPSYalgOJX9IEWnE/E0HBwBFTBQBF3PWawM2GbhEOwnlALagLOaSl6fzskAw=="
    Public Const AppKey As String = "Desktop_Minder"
    ''' <summary>
    ''' UpdaterRunner gets the Updater arguments and a callback for each output line, and returns
    ''' the exit code. TheUpdater calls it inside Task.Run, so the callback runs off the UI thread.
    ''' </summary>
    Public Shared Property UpdaterRunner As Func(Of String, Action(Of String), Integer) = AddressOf RunUpdaterProcess
    ''' <summary>
    ''' Finisher(Restart) starts the Updater with /apply and returns "" on success. The exit hook
    ''' passes False because the application is already closing, while the other callers pass True
    ''' so that it also exits.
    ''' </summary>
    Public Shared Property Finisher As Func(Of Boolean, String) = AddressOf FinishAndClose
    Public Shared Property IsShell As Func(Of Boolean) = Function() ShellDetection.IsShellMode()
    Public Shared Property Restarter As Func(Of Boolean) = AddressOf RestartTheComputer
    Public Shared Property Reporter As Action(Of String) = AddressOf OpenReport
    ''' <summary>
    ''' VersionNow is the version compared with the website's. BuiltNow gives the running build's
    ''' time in UTC, or the default Date when it is unknown, and it goes to CheckAsync alongside the
    ''' version.
    ''' </summary>
    Public Shared Property VersionNow As Func(Of String) = AddressOf Frame.BuildVersion
    Public Shared Property BuiltNow As Func(Of Date) = AddressOf RunningBuilt
    ''' <summary>
    ''' A list of pieces on this computer to update from instead of the website's, and the key it is
    ''' signed with (DM_UPDATELIST and DM_UPDATEKEY), for trying an update before it is posted. The
    ''' Updater then takes this copy as it is, whether Setup put it here or not.
    ''' </summary>
    Public Shared Property LocalList As String = If(Environment.GetEnvironmentVariable("DM_UPDATELIST"), "")
    ''' <summary>
    ''' LocalKey is passed on only when LocalList is set as well (see Trying).
    ''' </summary>
    Public Shared Property LocalKey As String = If(Environment.GetEnvironmentVariable("DM_UPDATEKEY"), "")

    ''' <summary>
    ''' Passed to SetupUpdates.StartSetup together with the download, just before the application
    ''' exits.
    ''' </summary>
    Private Const CloseSeconds As Integer = 4
    ''' <summary>
    ''' In milliseconds: 20_000 waits 20 seconds after CheckAtStart before the first quiet check.
    ''' </summary>
    Public Shared Property StartUpDelay As Integer = 20_000
    ''' <summary>
    ''' A non-empty value means a check, download or Updater run is in progress, and its text names
    ''' that work in the Busy message. Run's Finally clears it on every path out of Run.
    ''' </summary>
    Private Shared Underway As String = ""
    ''' <summary>
    ''' The first timer is one-shot: on its first tick it stops and disposes itself, runs a quiet
    ''' check, and then starts a repeating timer for a quiet check every DailyInterval. Windows
    ''' Forms timers tick on the thread that created them, so the checks begin on the UI thread. Any
    ''' exception during setup is swallowed.
    ''' </summary>
    Public Shared Sub CheckAtStart(ByVal Owner As Control)
        Try
            EnsureCloseHook()
            Dim OnStart As New System.Windows.Forms.Timer With {.Interval = StartUpDelay}
            AddHandler OnStart.Tick, Sub(Sender As Object, E As EventArgs)
                                         OnStart.Stop()
                                         OnStart.Dispose()
                                         CheckQuietly(Owner)
                                         ' The repeating timer keeps ticking; CheckQuietly is what
                                         ' skips the work once Owner is disposed or update checks
                                         ' are switched off in Preferences.
                                         Dim OnTheHour As New System.Windows.Forms.Timer With {.Interval = DailyInterval}
                                         AddHandler OnTheHour.Tick, Sub(Sender2 As Object, E2 As EventArgs)
                                                                        CheckQuietly(Owner)
                                                                    End Sub
                                         OnTheHour.Start()
                                     End Sub
            OnStart.Start()
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' 86_400_000 milliseconds is 24 hours.
    ''' </summary>
    Public Shared Property DailyInterval As Integer = 86_400_000
    Private Shared ReadOnly TellingLock As New Object
    ''' <summary>
    ''' Set when the user put off finishing pieces that are already staged, so that the exit hook
    ''' applies them.
    ''' </summary>
    Private Shared PendingAtClose As Boolean = False
    Private Shared Hooked As Boolean = False
    Public Const ReportTo As String = ""
    ''' <summary>
    ''' While True, progress text reaches MailChecks.Working. It is cleared when a download or
    ''' Updater run ends, so progress posted late to the UI thread is dropped instead of covering
    ''' the final message.
    ''' </summary>
    Private Shared Telling As Boolean = False

    ''' <summary>
    ''' Runs from posts to the captured context. It shows Words only while Telling holds, checked
    ''' under TellingLock.
    ''' </summary>
    Private Shared Sub Progress(ByVal Words As String)
        SyncLock TellingLock
            If Telling Then MailChecks.Working(Words)
        End SyncLock
    End Sub
    Private Shared Sub StopTelling()
        SyncLock TellingLock
            Telling = False
        End SyncLock
    End Sub

    ''' <summary>
    ''' Holds the Updater's RESULT line, split into its result name and the rest of the line. An
    ''' empty Name means no RESULT line arrived.
    ''' </summary>
    Private NotInheritable Class Said
        Public Name As String = ""
        Public Words As String = ""
    End Class

    ''' <summary>
    ''' A check the user asked for, so it is not quiet and every outcome is told. As an Async Sub it
    ''' discards the Outcome.
    ''' </summary>
    Public Shared Async Sub CheckNow(Owner As Control)
        Try
            Await Run(Owner, False)
        Catch
        End Try
    End Sub
    Private Shared Async Sub CheckQuietly(ByVal Owner As Control)
        Try
            If Owner Is Nothing OrElse Owner.IsDisposed Then
            ElseIf Not Preferences.CheckForUpdates Then
            Else
                Await Run(Owner, True)
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Quiet hides the messages for outcomes that need no decision, but questions still appear. A
    ''' second call while one is underway returns Busy at once.
    ''' </summary>
    Public Shared Async Function Run(ByVal Owner As Control, ByVal Quiet As Boolean) As Task(Of Outcome)
        If Underway <> "" Then
            If Not Quiet Then MailChecks.Tell("Still " & Underway & "; wait until that is done.")
            Return Outcome.Busy
        End If
        Underway = "looking for a new version"
        ' Cover is the owner's form, or the owner itself, and shows the wait cursor. Where
        ' captures the calling context, so progress raised on pool threads can be posted back to
        ' it.
        Dim Cover As Control = Updating.Window(Owner)
        Dim Where As SynchronizationContext = SynchronizationContext.Current
        Dim Offered As String = ""
        Try
            Offered = VersionNow.Invoke()
            ' ViaUpdater returns Nothing only for "FullSetup". Only that result, or a missing
            ' Updater, lets the website Setup check below run.
            If UpdaterAvailable.Invoke() Then
                Dim ByUpdater As Outcome? = Await ViaUpdater(Owner, Quiet, Cover, Where)
                If ByUpdater.HasValue Then Return ByUpdater.Value
            End If
            If Not Quiet Then
                Updating.Waiting(Cover, True)
                MailChecks.Working("Looking on the website for a new version of Desktop Minder...")
            End If
            If String.IsNullOrWhiteSpace(ManifestKey) Then
                Updating.Waiting(Cover, False)
                If Not Quiet Then MailChecks.Tell("This build of Desktop Minder carries no key to check the website's update file with, so nothing was offered.")
                Return Outcome.Rejected
            End If
            SetupUpdates.PublicKey = ManifestKey
            Dim [Then] As DateTime = BuiltNow.Invoke()
            Dim HavePosted As UpdateAnswer = Await SetupUpdates.CheckAsync(AppKey, Offered, [Then])
            Updating.Waiting(Cover, False)
            ' Only the five states listed here end without an offer. Any other state goes to
            ' Offering with the manifest the website posted.
            Select Case HavePosted.State
                Case UpdateState.Unsigned
                    If Not Quiet Then MailChecks.Tell("The website's update file for Desktop Minder is not signed by its author, so nothing was offered.")
                    Return Outcome.Rejected
                Case UpdateState.Current
                    If Not Quiet Then MailChecks.Tell("Desktop Minder is up to date. This is version " & Offered &
                                           "; the newest on the website is " & HavePosted.Offered.Version & ".")
                    Return Outcome.UpToDate
                Case UpdateState.NotPosted
                    If Not Quiet Then MailChecks.Tell("The website has no newer version of Desktop Minder posted.")
                    Return Outcome.NotPosted
                Case UpdateState.Unreachable
                    If Not Quiet Then MailChecks.Tell("Could not reach the website to look for a new version. Check the internet connection and try again.")
                    Return Outcome.Unreachable
                Case UpdateState.Unreadable
                    If Not Quiet Then MailChecks.Tell("The website's update file for Desktop Minder could not be understood, so nothing was offered.")
                    Return Outcome.Unreadable
                Case Else
                    Return Await Updating.Offering(Owner, Cover, HavePosted.Offered, Offered, Where)
            End Select
        Catch Problem As Exception
            Updating.Waiting(Cover, False)
            If Not Quiet Then MailChecks.Tell("Looking for a new version did not work: " & Problem.Message)
            Return Outcome.Unreachable
        Finally
            Updating.Waiting(Cover, False)
            Underway = ""
        End Try
    End Function
    ''' <summary>
    ''' Shown adds the build time only when the offered version equals this copy's version and the
    ''' manifest carries a build time. This lets two builds with the same number be told apart, as
    ''' in "Version 2.1 (built 3:45 PM)".
    ''' </summary>
    Private Shared Async Function Offering(ByVal Owner As Control, ByVal Cover As Control, ByVal Offer As UpdateManifest, ByVal Have As String, ByVal Where As SynchronizationContext) As Task(Of Outcome)
        Dim Shown As String = If(UpdateManifest.Compare(Offer.Version, Have) <> 0 OrElse Offer.Built = Date.MinValue,
                                 Offer.Version,
                                 Offer.Version & " (built " & Offer.Built.ToLocalTime.ToString("t") & ")")
        If Not Asker(Owner, "Version " & Shown & " is available on the website. Download and run it?" & vbCrLf & vbCrLf &
                     "This copy is version " & Have & ". Nothing is downloaded unless you say Yes.") Then Return Outcome.Declined
        ' If DownloadAsync throws, the Finally still clears Telling and the cursor, and the
        ' exception goes on to Run's Catch before Download is read.
        Dim Download As SetupDownload = Nothing
        Try
            Updating.Waiting(Cover, True)
            ' Underway now names the download, so a Run started meanwhile can say what it is
            ' waiting on.
            Underway = "downloading Desktop Minder Setup " & Offer.Version
            MailChecks.Working("Downloading Desktop Minder Setup " & Offer.Version & "...")
            Download = Await SetupUpdates.DownloadAsync(Offer, Saying(Offer.Version, Where))
        Finally
            Telling = False
            Updating.Waiting(Cover, False)
        End Try
        If Not Download.Ok Then
            MailChecks.Tell("Desktop Minder was not updated. " & Download.Problem)
            Warner.Invoke(Owner, Download.Problem)
            Return Outcome.Failed
        End If
        MailChecks.Working("Downloaded Desktop Minder Setup " & Offer.Version & ".")
        ' An empty uninstaller path means Setup did not install this copy, so the question warns
        ' that Setup will install a separate copy instead of replacing this one.
        Dim NotBySetup As String = If(Uninstalling.UninstallerPath() = "",
            vbCrLf & vbCrLf & "This copy was not put here by Setup, so Setup will not replace it; it installs its own copy.", "")
        If Not Asker(Owner, "Setup " & Offer.Version & " has been downloaded" &
                     If(Download.Checked, " and checked against the website's checksum.", " (the website gave no checksum to check it against).") &
                     vbCrLf & vbCrLf & "Desktop Minder has to close for Setup to replace it. Close Desktop Minder and run Setup now?" & NotBySetup) Then
            MailChecks.Tell("Setup " & Offer.Version & " was kept at " & Download.SetupFile & ". Run it when you are ready, with Desktop Minder closed.")
            Return Outcome.Kept
        End If
        ' The default Starter exits the application once Setup is running, so returning Started
        ' happens as the program closes.
        Dim Problem As String = Starter(Download)
        If Problem <> "" Then
            MailChecks.Tell("Desktop Minder was not updated. " & Problem)
            Warner.Invoke(Owner, Problem)
            Return Outcome.Failed
        End If
        Return Outcome.Started
    End Function
    ''' <summary>
    ''' Used for the Updater's "Rejected" result. It warns the user, offers a mail report through
    ''' Reporter, and returns Rejected whether or not the user reports.
    ''' </summary>
    Private Shared Function Refused(ByVal Owner As Control, ByVal Why As String) As Outcome
        MailChecks.Tell("Desktop Minder was not updated: a piece on the website was not right, so none of it was used.")
        Warner.Invoke(Owner, "Desktop Minder was not updated. A piece on the website was not what the website's own list said it would be, so " &
               "none of the new pieces was used, and nothing on this computer was changed." &
               vbCrLf & vbCrLf & "The reason: " & Why & vbCrLf & vbCrLf &
               "It is written in Update\updater.log in Desktop Minder's folder.")
        If Asker(Owner, "Do you want to write a message to Sam about it? Your mail program opens with the details filled in; " &
                 "nothing is sent unless you send it.") Then Reporter.Invoke("Desktop Minder " & VersionNow.Invoke() & " refused an update." & vbCrLf & vbCrLf & Why)
        Return Outcome.Rejected
    End Function
    ''' <summary> Hooked only once, so it does not stack a subscription each time </summary>
    Private Shared Sub EnsureCloseHook()
        If Hooked Then Return
        Hooked = True
        AddHandler Application.ApplicationExit,
            Sub(S As Object, E As EventArgs)
                Try
                    ' Pieces are applied at exit only if the user put them off, the program is not
                    ' the Windows shell (that case finishes at the next start), and the Updater is
                    ' present. Finisher gets False because the application is already exiting.
                    ' Errors are swallowed so that closing goes ahead.
                    If PendingAtClose AndAlso Not IsShell.Invoke() AndAlso UpdaterAvailable.Invoke() Then Finisher.Invoke(False)
                Catch
                End Try
            End Sub
    End Sub

    ''' <summary>
    ''' Returns True only when the Updater is present, Update\ready.json exists, and Finisher(True)
    ''' started the Updater. In that case the default Finisher has already called Application.Exit.
    ''' </summary>
    Public Shared Function FinishWaitingAtStart() As Boolean
        Try
            If Not UpdaterAvailable.Invoke() Then Return False
            If Not IO.File.Exists(IO.Path.Combine(AppContext.BaseDirectory, "Update", "ready.json")) Then Return False
            Return Finisher(True) = ""
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Application.Exit is called only after the Updater process has started, so a failed start
    ''' leaves the program running and returns the problem.
    ''' </summary>
    Private Shared Function FinishAndClose(ByVal Restart As Boolean) As String
        Dim Problem As String = StartUpdaterToApply(Restart)
        If Problem <> "" Then Return Problem
        Try
            If Restart Then Application.Exit()
        Catch
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Builds the command line "/apply", then any local list arguments, then " /restart" when
    ''' asked. For example, with LocalList "C:\t\list.json" and no key, it is "/apply /anywhere
    ''' /list:C:\t\list.json /restart". The process is started and not waited on.
    ''' </summary>
    Private Shared Function StartUpdaterToApply(ByVal Restart As Boolean) As String
        Dim Info As ProcessStartInfo
        Dim Problem As String
        Try
            Dim Path As String = UpdaterExe()
            If Not IO.File.Exists(Path) Then Return "The Updater is not beside Desktop Minder."
            Info = New ProcessStartInfo(Path) With
                {.UseShellExecute = False, .CreateNoWindow = True, .WorkingDirectory = AppContext.BaseDirectory}
            Info.Arguments = "/apply" & Trying()
            If Restart Then Info.Arguments &= " /restart"
            Process.Start(Info)
            Problem = ""
        Catch Oops As Exception
            Problem = "The Updater could not be started: " & Oops.Message
        End Try
        Return Problem
    End Function
    ' What the Updater is told of a list on this computer, when there is one.
    Private Shared Function Trying() As String
        ' With no local list nothing is added. A key is added only after a list, so LocalKey alone
        ' is never passed.
        If LocalList = "" Then Return ""
        Return " /anywhere /list:" & LocalList & If(LocalKey = "", "", " /publickey:" & LocalKey)
    End Function
    Private Shared Function UpdaterExe() As String
        Return IO.Path.Combine(AppContext.BaseDirectory, "Desktop Minder Updater.exe")
    End Function
    Private Shared Function UpdaterThere() As Boolean
        Try
            ' The Updater is used only when Setup installed this copy (an uninstaller path exists),
            ' or a list on this computer is tried, and the Updater executable sits beside it.
            Return (Uninstalling.UninstallerPath() <> "" OrElse LocalList <> "") AndAlso IO.File.Exists(UpdaterExe())
        Catch
            ' Any exception counts as no Updater, which sends Run to the website Setup path.
            Return False
        End Try
    End Function
    ''' <summary>
    ''' When UpdateMode is Asking, the first run uses /look and asks before a second /check run
    ''' downloads anything. Otherwise /check runs at once. The two opening texts are the same.
    ''' </summary>
    Private Shared Async Function ViaUpdater(ByVal Owner As Control, ByVal Quiet As Boolean, ByVal Cover As Control, ByVal Where As SynchronizationContext) As Task(Of Outcome?)
        Dim PreStaged As Boolean = Preferences.UpdateMode = Preferences.UpdateWays.Asking
        Dim HowItFared As Said = Await TheUpdater(If(PreStaged, "/look", "/check"), Quiet, Cover, Where,
                                                 If(PreStaged, "Looking on the website for new pieces of Desktop Minder...",
                                                    "Looking on the website for new pieces of Desktop Minder..."))
        If PreStaged AndAlso HowItFared.Name = "Available" Then
            If Not Asker(Owner, "New pieces of Desktop Minder are on the website. " & HowItFared.Words &
                         vbCrLf & vbCrLf & "Download them now? Nothing is changed until you restart to finish.") Then
                Return Outcome.Declined
            End If
            ' The download run is never quiet, because the user has just agreed to it, so its
            ' progress shows even when the check started quietly.
            HowItFared = Await TheUpdater("/check", False, Cover, Where, "Downloading new pieces of Desktop Minder...")
        End If
        ' Names come from the Updater's RESULT line. Any name not listed, including the "Failed"
        ' that TheUpdater sets itself, reaches Case Else.
        Select Case HowItFared.Name
            Case "UpToDate"
                If Not Quiet Then MailChecks.Tell("Desktop Minder is up to date: every piece is as the website has it.")
                Return Outcome.UpToDate
            Case "NotNewer"
                If Not Quiet Then MailChecks.Tell("The website's pieces are no newer than this copy.")
                Return Outcome.UpToDate
            Case "FullSetup"
                Return Nothing
            Case "Rejected"
                Return Refused(Owner, HowItFared.Words)
            Case "Staged"
                Return Await ReadyToFinish(Owner, HowItFared.Words)
            Case "Unreachable"
                If Not Quiet Then MailChecks.Tell("Could not reach the website to look for new pieces. Check the internet connection and try again. " & HowItFared.Words)
                Return Outcome.Unreachable
            Case Else
                If Not Quiet Then MailChecks.Tell("Desktop Minder was not updated. " & HowItFared.Words)
                Return Outcome.Failed
        End Select
    End Function
    ''' <summary>
    ''' Parses the Updater's output as it streams. "RESULT|Staged|2 pieces|a" gives Name "Staged"
    ''' and Words "2 pieces|a", since fields after the second are joined back with "|". If more than
    ''' one RESULT line arrives, the last one wins. For "PROGRESS|x|y|z" only "y" is shown.
    ''' </summary>
    Private Shared Async Function TheUpdater(ByVal Arguments As String, ByVal Quiet As Boolean, ByVal Cover As Control, ByVal Where As SynchronizationContext, ByVal Opening As String) As Task(Of Said)
        Dim Answer As New Said
        Try
            If Not Quiet Then
                Updating.Waiting(Cover, True)
                Underway = "updating"
                ' Only runs that are not quiet set Underway and Telling, so quiet runs show no
                ' progress at all.
                Telling = True
                MailChecks.Working(Opening)
            End If
            Dim Passing As Action(Of String) =
                Sub(Line As String)
                    If Line.StartsWith("RESULT|", StringComparison.Ordinal) Then
                        Dim Parts() As String = Line.Split("|"c)
                        Answer.Name = If(Parts.Length > 1, Parts(1), "")
                        Answer.Words = If(Parts.Length > 2, String.Join("|", Parts.Skip(2)), "")
                    ElseIf Not Quiet AndAlso Line.StartsWith("PROGRESS|", StringComparison.Ordinal) Then
                        Dim Parts() As String = Line.Split("|"c)
                        Dim Words As String = If(Parts.Length > 2, Parts(2), "")
                        If Where IsNot Nothing Then
                            Where.Post(Sub(S As Object) Progress(Words), Nothing)
                        Else
                            Progress(Words)
                        End If
                    End If
                End Sub
            Dim Outcome As Integer = Await Task.Run(Function() As Integer
                                                        Return UpdaterRunner(Arguments, Passing)
                                                    End Function)
            ' The Updater exited without a RESULT line, so the exit code goes into the message and
            ' the run counts as Failed.
            If Answer.Name = "" Then
                Answer.Name = "Failed"
                Answer.Words = "The Updater ended without saying how it went (exit " & CStr(Outcome) & ")."
            End If
        Catch Oops As Exception
            Answer.Name = "Failed"
            Answer.Words = Oops.Message
        Finally
            StopTelling()
            Updating.Waiting(Cover, False)
        End Try
        Return Answer
    End Function
    ''' <summary>
    ''' Words names the pieces, so the question reads "&lt;Words&gt; have been downloaded and
    ''' checked.". Declining sets PendingAtClose. For the shell, the exit hook skips it, and
    ''' FinishWaitingAtStart applies the pieces at the next start by finding ready.json.
    ''' </summary>
    Private Shared Async Function ReadyToFinish(ByVal Owner As Control, ByVal Words As String) As Task(Of Outcome)
        Dim Shell As Boolean = IsShell.Invoke()
        Dim Question As String = Words & " have been downloaded and checked." & vbCrLf & vbCrLf &
            (If(Shell, "To finish, the computer has to restart, because Desktop Minder is your Windows shell. Restart the computer now?",
                "To finish, Desktop Minder has to restart. Restart it now?")) & vbCrLf & vbCrLf &
            "If you say No, it finishes by itself the next time Desktop Minder " & (If(Shell, "starts.", "closes."))
        If Not Asker(Owner, Question) Then
            PendingAtClose = True
            MailChecks.Tell("The new pieces are ready. They will be put in place " &
                 (If(Shell, "the next time Desktop Minder starts.", "when Desktop Minder next closes.")))
            Return Outcome.Kept
        End If
        If Shell Then
            If Not Restarter.Invoke() Then
                MailChecks.Tell("Windows would not restart. The new pieces will be put in place the next time Desktop Minder starts.")
                Return Outcome.Failed
            End If
            Return Outcome.Started
        End If
        ' The flag is cleared before Finisher calls Application.Exit, so the exit hook does not
        ' start the Updater a second time. It is restored if starting failed.
        Dim WasPending As Boolean = PendingAtClose
        PendingAtClose = False
        Dim Problem As String = Finisher(True)
        If Problem <> "" Then
            PendingAtClose = WasPending
            MailChecks.Tell("Desktop Minder was not restarted. " & Problem)
            Warner.Invoke(Owner, Problem)
            Return Outcome.Failed
        End If
        Return Outcome.Started
    End Function

    Private Shared Function RunUpdaterProcess(ByVal Arguments As String, ByVal OnLine As Action(Of String)) As Integer
        ' Each standard output line goes to OnLine on this thread until the stream ends. Only then
        ' does it wait for the process to exit and return the exit code.
        Dim Info As New ProcessStartInfo(UpdaterExe(), Arguments & Trying()) With
            {.UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardOutput = True, .WorkingDirectory = AppContext.BaseDirectory}
        Using Checks As Process = Process.Start(Info)
            Dim Line As String = Checks.StandardOutput.ReadLine
            Do While Line IsNot Nothing
                OnLine(Line)
                Line = Checks.StandardOutput.ReadLine
            Loop
            Checks.WaitForExit()
            Return Checks.ExitCode
        End Using
    End Function
    ''' <summary>
    ''' Returns what the first open Frame's RestartForUpdate returns. With no Frame open, or on an
    ''' exception, it returns False, which ReadyToFinish reports as Windows not restarting.
    ''' </summary>
    Private Shared Function RestartTheComputer() As Boolean
        Try
            For Each Window As Form In Application.OpenForms
                If TypeOf Window Is Frame Then Return CType(Window, Frame).RestartForUpdate()
            Next Window
        Catch
        End Try
        Return False
    End Function
    Private Shared Sub OpenReport(ByVal Words As String)
        Try
            ' The mailto link has no recipient. Subject and body are percent-escaped, so line
            ' breaks and ampersands in Words survive.
            Process.Start(New ProcessStartInfo("mailto:?subject=" & Uri.EscapeDataString("Desktop Minder refused an update") &
                "&body=" & Uri.EscapeDataString(Words & vbCrLf & vbCrLf & "(Sent from Desktop Minder. See author-site.example for where to send it.)")) With
                {.UseShellExecute = True})
        Catch
        End Try
    End Sub
    Private Shared Function StartAndClose(ByVal Download As SetupDownload) As String
        Dim Problem As String = ""
        ' StartSetup reports its failure through Problem. Only when it succeeds does the
        ' application exit, and "" is returned.
        If Not SetupUpdates.StartSetup(Download, CloseSeconds, Problem) Then Return Problem
        Application.Exit()
        Return ""
    End Function
    ''' <summary>
    ''' Errors are swallowed, and a missing or disposed Cover is skipped, because this also runs
    ''' from Finally blocks.
    ''' </summary>
    Private Shared Sub Waiting(ByVal Cover As Control, ByVal On_ As Boolean)
        Try
            If Cover IsNot Nothing AndAlso Not Cover.IsDisposed Then Cover.UseWaitCursor = On_
        Catch
        End Try
    End Sub
    Private Shared Function Window(ByVal Owner As Control) As Control
        Try
            If Owner Is Nothing OrElse Owner.IsDisposed Then Return Nothing
            ' Uses the form that contains Owner, or Owner itself when it has no form. This is the
            ' parent for message boxes and the target of the wait cursor.
            Return If(Owner.FindForm, Owner)
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Sets Telling before the download begins. For example, Done 5_242_880 of Total 10_485_760
    ''' shows "50% of 10.0 MB". Math.Min caps the figure at 100, and a Total of 0 or less shows
    ''' "..." instead of a percentage.
    ''' </summary>
    Private Shared Function Saying(ByVal Version As String, ByVal Where As SynchronizationContext) As Action(Of Long, Long)
        Telling = True
        Return Sub(Done As Long, Total As Long)
                   Dim Words As String = "Downloading Desktop Minder Setup " & Version &
                       If(Total > 0, ": " & Math.Min(100, CInt(Done * 100L \ Total)) & "% of " & Megabytes(Total), "...")
                   If Where IsNot Nothing Then
                       Where.Post(Sub(S As Object)
                                      If Telling Then MailChecks.Working(Words)
                                  End Sub, Nothing)
                   Else
                       If Telling Then MailChecks.Working(Words)
                   End If
               End Sub
    End Function
    Private Shared Function Megabytes(ByVal Bytes As Long) As String
        ' 1_048_576 bytes or more show one decimal in MB, so 1_572_864 gives "1.5 MB". Smaller
        ' sizes are floored to whole KB with a minimum of 1, so 500 bytes gives "1 KB".
        If Bytes >= 1_048_576L Then Return (Bytes / 1_048_576.0).ToString("0.0") & " MB"
        Return Math.Max(1, CInt(Bytes \ 1024L)).ToString() & " KB"
    End Function
    Private Shared Function AskWithBox(ByVal Owner As Control, ByVal Words As String) As Boolean
        Return MessageBox.Show(Window(Owner), Words, "Desktop Minder Update",
                                MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes
    End Function
    Private Shared Sub WarnWithBox(ByVal Owner As Control, ByVal Words As String)
        MessageBox.Show(Window(Owner), Words, "Desktop Minder Update", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub
    Private Shared Function RunningBuilt() As Date
        Try
            Dim Built As Date = AboutBox.Built
            ' The default Date means no build time is known, and it is passed on unchanged instead
            ' of being converted.
            If Built = Nothing Then Return Nothing
            Return Built.ToUniversalTime
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Kept means a downloaded Setup or staged pieces were left for later. Started means Setup, the
    ''' Updater or a restart was set going. Rejected covers a missing key, an unsigned website file
    ''' and pieces the Updater refused.
    ''' </summary>
    Public Enum Outcome
        Busy
        UpToDate
        NotPosted
        Unreachable
        Unreadable
        Declined
        Failed
        Kept
        Started
        Rejected
    End Enum

End Class
