' Accepts, forgets or discards the changes in an edit project folder, and moves or recycles its
' files with retries while other programs hold them open. Ask checks WhyNotYet, shows the consent
' dialog through the replaceable Choose hook, records the chosen project fate in the Wanted map
' under Gate and then queues the publish. PuttingInPlace later takes that fate once through
' FateOf, sets the current film aside in a Replaced folder, moves the staged file in, rolls back
' on failure and notes the acceptance. Moves, recycles and instruction swaps all go through
' Persisting, which retries refused attempts for up to Patience seconds using Patient and then
' builds a message naming who holds the file. ForgetProjectAsync and DiscardFolderAsync refuse
' while a fate is recorded for the folder, and bracket their work with FileChanges.LettingGo and
' Kept.
Imports System.IO
Imports FenreVel

Public NotInheritable Class Publishing

    ''' <summary>
    ''' BeingAccepted is returned in two cases: by WhyNot when the render queue is publishing the
    ''' folder, and by the forget and discard paths when a consent is recorded for it.
    ''' </summary>
    Public Const BeingAccepted As String = "Its changes are being accepted now."
    Public Const AcceptCanceled As String = "Accepting the changes was canceled."

    ''' <summary>
    ''' These hooks can be replaced by callers, and each defaults to a method in this class. Binless
    ''' only trusts HasBin while Disposal is still the default Recycled, which it matches by method
    ''' name.
    ''' </summary>
    Public Shared Property Disposal As Func(Of String, String) = AddressOf Recycled
    Public Shared Property Choose As Func(Of IWin32Window, String, Boolean, FolderFate) = AddressOf Asked
    Public Shared Property Warn As Action(Of IWin32Window, String) = AddressOf Warned
    ''' <summary>
    ''' A False answer from HasBin makes Recycled delete permanently instead of recycling, and makes
    ''' Binless report True.
    ''' </summary>
    Public Shared Property HasBin As Func(Of String, Boolean) = AddressOf PictureFile.Binned
    ''' <summary>
    ''' A value of 1 makes PuttingInPlace fail at setting the old file aside, and 2 makes it fail at
    ''' placing the new file. Any other value runs normally.
    ''' </summary>
    Public Shared Property Breaking As Integer = 0
    Public Shared Property Decide As Func(Of IWin32Window, AcceptChoice, Decision) = AddressOf Decided
    Public Shared Property WarnForget As Action(Of IWin32Window, String) = AddressOf WarnedForget

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the first reason the folder cannot be accepted, checked in this order: the folder is
    ''' missing, it is not claimed as a video project, the converter is not ready, or a publish is
    ''' already in progress. An empty string means every check passed, and any exception's message
    ''' becomes the reason.
    ''' </summary>
    Shared Function WhyNot(Folder As String) As String
        Try
            If String.IsNullOrWhiteSpace(Folder) OrElse Not Directory.Exists(Folder) _
             Then Return "The video's folder is not there."
            If Not Document_VideoProject.ClaimsFolder(Folder) _
             Then Return "That is not a video."
            If Not VideoConvert.Ready Then Return "Needs " & VideoConvert.Missing
            If RenderQueue.IsPublishing(Folder) Then Return BeingAccepted
        Catch Problem As Exception
            Return Problem.Message
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Returns True only when deletions would be permanent: Disposal must still be the default
    ''' Recycled, and HasBin must say False. Any other Disposal, or any exception, gives False, so
    ''' the wording then speaks of the Recycle Bin.
    ''' </summary>
    Shared Function Binless(Folder As String) As Boolean
        Try
            If Disposal Is Nothing OrElse
             Disposal.Method.Name <> "Recycled" Then Return False
            Return Not HasBin.Invoke(Folder)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Strips trailing separators, so "C:\P\" and "C:\P" give the same key in Wanted and the same
    ''' length in InsideName. Nothing becomes "".
    ''' </summary>
    Private Shared Function Plain(Folder As String) As String
        Return If(Folder, "").TrimEnd(Path.DirectorySeparatorChar,
                                      Path.AltDirectorySeparatorChar)
    End Function

    ''' <summary>
    ''' Gives FullPath relative to Folder, with forward slashes, and assumes FullPath starts with
    ''' Folder. Example: Folder "C:\P\" and FullPath "C:\P\Replaced\a.mp4" give a Plain length of 4,
    ''' then "\Replaced\a.mp4", which is trimmed to "Replaced/a.mp4".
    ''' </summary>
    Shared Function InsideName(Folder As String, FullPath As String) As String
        Return FullPath.Substring(Plain(Folder).Length) _
            .TrimStart(Path.DirectorySeparatorChar,
                       Path.AltDirectorySeparatorChar) _
            .Replace(Path.DirectorySeparatorChar, "/"c)
    End Function

    ''' <summary>
    ''' The number of seconds Persisting keeps retrying a refused attempt. Patient.Spent compares
    ''' against it, and the failure messages quote it with the "0.#" format, so 30 shows as "30
    ''' seconds" and 1 as "1 second".
    ''' </summary>
    Shared Property Patience As Double = 30.0

    ''' <summary>
    ''' Consumes the consent recorded by ConsentProject. The key is removed under Gate whatever it
    ''' held, so each consent is used at most once. A missing entry or Keep gives Keep, and only a
    ''' recorded Delete gives Delete.
    ''' </summary>
    Private Shared Function FateOf(Key As String) As FolderFate
        Dim Chosen As FolderFate = FolderFate.Keep
        SyncLock Gate
            Dim Asked As FolderFate
            If Wanted.TryGetValue(Key, Asked) _
             AndAlso Asked = FolderFate.Delete Then Chosen = FolderFate.Delete
            Wanted.Remove(Key)
        End SyncLock
        Return Chosen
    End Function

    ''' <summary>
    ''' Builds the message for a folder still refused after waiting. It first lists up to four
    ''' holders from OpenFiles and counts the rest, so six holders give four names and "; and 2
    ''' more". It then falls back to HandleHolders, and finally to a message that names no one.
    ''' </summary>
    Private Shared Function StillRefused(Key As String, Why As String) As String
        Dim Holding As List(Of String) = OpenFiles.Holding(Key)
        Dim Tried As String = "It was tried for " & Patience.ToString("0.#") &
         If(Patience = 1, " second", " seconds")
        If Holding.Count > 0 Then
            Return Why & " " & Tried &
             ", and these are still open: " &
             String.Join("; ", Holding.Take(4)) &
             If(Holding.Count > 4, "; and " &
             (Holding.Count - 4) & " more", "") &
             ". Try again in a minute."
        End If
        Dim HeldByFiles As List(Of String) = HandleHolders.Holding(Key, 4)
        If HeldByFiles.Count > 0 Then
            Return Why & " " & Tried & ", and these have it open: " &
             String.Join("; ", HeldByFiles) & ". Try again in a minute."
        End If
        Return Why & " " & Tried &
         ". Something has a file in it open, and Windows would not " &
         "say what. Try again in a minute."
    End Function

    ''' <summary>
    ''' Runs Disposal and turns its result into a reason, where "" means the item is gone. A ""
    ''' result while a directory still exists at Gone becomes "it is still there", and exceptions
    ''' become their message.
    ''' </summary>
    Private Shared Function Deleted(Gone As String) As String
        Try
            If Disposal Is Nothing Then Return "there is nothing to delete it with"
            Dim Result As String = Disposal.Invoke(Gone)
            If Result = "" AndAlso Directory.Exists(Gone) _
             Then Result = "it is still there"
            Return Result
        Catch Problem As Exception
            Return Problem.Message
        End Try
    End Function

    ''' <summary>
    ''' Adds project-file checks after WhyNot: the instructions must be readable, must not be
    ''' read-only, and must plan at least one frame. Reading.Why is returned for the first two
    ''' failures.
    ''' </summary>
    Shared Function WhyNotYet(Folder As String) As String
        Dim Early As String = WhyNot(Folder)
        If Early <> "" Then Return Early
        Try
            Dim Reading As ProjectFile.Reading =
             ProjectFile.Read(VideoFolder.InstructionsOf(Folder))
            If Reading.Project Is Nothing Then Return Reading.Why
            If Reading.IsReadOnly Then Return Reading.Why
            If Planner.FrameCount(Reading.Project) = 0 _
             Then Return "There is nothing in the video to accept yet."
        Catch Problem As Exception
            Return Problem.Message
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Builds the consent text. Its first paragraph, before the first blank line, becomes the
    ''' dialog heading in Asked, and the rest becomes the body. The wording depends on whether the
    ''' built film exists now and whether deletions would be permanent.
    ''' </summary>
    Shared Function Question(Folder As String) As String
        Dim Built As String = ProjectFolders.FileNameOf(Plain(Folder))
        If Built = "" Then Built = Path.GetFileName(Plain(Folder))
        Dim BuiltPath As String = ProjectFolders.FileOf(Plain(Folder))
        Return "Accept the changes to """ & Built & """?" & vbCrLf & vbCrLf &
            "Desktop Minder will make the final film, " & Built &
             ", at full quality, and put it where " &
             If(BuiltPath <> "" AndAlso File.Exists(BuiltPath),
             "the film is now. The film as it is now " &
             If(Binless(BuiltPath), "is deleted for good (this drive has " &
            "no Recycle Bin). ", "goes to the Recycle Bin. "),
            "the project is. ") & ChoiceOfProject(Folder, "film") & vbCrLf & vbCrLf &
             "Files that the video's links point to are not touched. " &
             "The film takes a while to make, and accepting the changes " &
             "can be canceled until it is made."
    End Function

    ''' <summary>
    ''' Why is set first. False with a non-empty Why means the folder is not ready, while False with
    ''' "" means the user canceled. The fate is recorded by ConsentProject before the publish is
    ''' posted, so it is waiting when PuttingInPlace calls FateOf.
    ''' </summary>
    Shared Function Ask(Owner As IWin32Window, Folder As String,
                        ByRef Why As String) As Boolean
        Why = WhyNotYet(Folder)
        If Why <> "" Then Return False
        If Not ConsentProject(Owner, Folder, Question(Folder)) Then Return False
        RenderQueue.PostPublish(Folder)
        Return True
    End Function

    ''' <summary>
    ''' This is the default Choose hook. Words is split at the first blank line into a heading and a
    ''' body. Bare switches the delete wording to permanent deletion and the icon to a warning.
    ''' </summary>
    Private Shared Function Asked(Owner As IWin32Window, Words As String,
                                  Bare As Boolean) As FolderFate
        Dim Parts As String() = If(Words, "").Split(
            New String() {vbCrLf & vbCrLf}, 2, StringSplitOptions.None)
        Try
            Dim KeepLink = New TaskDialogCommandLinkButton(
                "Keep the project",
                "It stays with the new file, so you can go on editing it " &
                "later. Nothing is lost.", True, True)
            Dim DeleteLink = New TaskDialogCommandLinkButton(
                "Delete the project",
                If(Bare, "Delete it for good once the new file is in place. " &
                 "This drive has no Recycle Bin, so it cannot be " &
                 "brought back.",
                 "Move it to the Recycle Bin once the new file is in place."),
                True, True)
            Dim Page = New TaskDialogPage With {
                .Caption = "Accept Changes",
                .Heading = Parts(0),
                .Text = If(Parts.Length > 1, Parts(1), ""),
                .Icon = If(Bare, TaskDialogIcon.Warning, TaskDialogIcon.Information),
                .AllowCancel = True
            }
            Page.Buttons.Add(KeepLink)
            Page.Buttons.Add(DeleteLink)
            Page.Buttons.Add(TaskDialogButton.Cancel)
            Page.DefaultButton = KeepLink
            ' ShowDialog returns the clicked button instance, so comparing identity maps it back
            ' to a fate. Closing the dialog or pressing Cancel falls through to FolderFate.Cancel.
            Dim Decision As TaskDialogButton =
             If(Owner Is Nothing,
             TaskDialog.ShowDialog(Page, TaskDialogStartupLocation.CenterOwner),
             TaskDialog.ShowDialog(Owner, Page, TaskDialogStartupLocation.CenterOwner))
            If ReferenceEquals(Decision, KeepLink) Then Return FolderFate.Keep
            If ReferenceEquals(Decision, DeleteLink) Then Return FolderFate.Delete
            Return FolderFate.Cancel
        Catch
            ' This runs only if the task dialog cannot be shown. A Yes/No/Cancel message box then
            ' carries the same choice, with Yes meaning keep and No meaning delete.
            Select Case MessageBox.Show(Owner, Words & vbCrLf & vbCrLf &
             "Yes: keep the project." & vbCrLf &
             "No: delete the project.", "Accept Changes",
             MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question,
             MessageBoxDefaultButton.Button1)
                Case DialogResult.Yes : Return FolderFate.Keep
                Case DialogResult.No : Return FolderFate.Delete
                Case Else : Return FolderFate.Cancel
            End Select
        End Try
    End Function

    ''' <summary>
    ''' This is the default Disposal. When HasBin says False it deletes permanently, choosing file
    ''' or directory deletion by whether a file exists at the path; otherwise it sends the item to
    ''' the Recycle Bin with all dialogs. It returns "" only when nothing is left at the path.
    ''' </summary>
    Private Shared Function Recycled(Folder As String) As String
        Try
            Dim Value As Boolean = File.Exists(Folder)
            If Not HasBin.Invoke(Folder) Then
                If Value Then
                    FileIO.FileSystem.DeleteFile(Folder,
                        FileIO.UIOption.OnlyErrorDialogs,
                        FileIO.RecycleOption.DeletePermanently)
                Else
                    FileIO.FileSystem.DeleteDirectory(Folder,
                        FileIO.UIOption.OnlyErrorDialogs,
                        FileIO.RecycleOption.DeletePermanently)
                End If
            Else
                FenreVel.ToRecycleBin(Folder, FileIO.UIOption.AllDialogs)
            End If
            If Directory.Exists(Folder) OrElse
             File.Exists(Folder) Then Return "it could not be put in the " &
             "Recycle Bin"
            Return ""
        Catch Problem As OperationCanceledException
            ' A user cancel in a shell dialog surfaces as OperationCanceledException and becomes
            ' NotBinned, which TryRecycle never retries.
            Return NotBinned
        Catch Problem As Exception
            Return Problem.Message
        End Try
    End Function

    ''' <summary>
    ''' Builds the accept-or-forget choice for a folder with no accepted version. Forgetting always
    ''' discards the whole folder, so CanForget and Discards are both set. CanAccept holds only when
    ''' WhyNotAccept is "".
    ''' </summary>
    Shared Function ChoiceForFolder(Folder As String,
                                    Thing As String, Accepts As String,
                                    WhyNotAccept As String) As AcceptChoice
        Dim Target As String = Plain(Folder)
        Dim Named As String = Path.GetFileName(Target)
        Dim Effect As String =
            "There is no earlier version, so forgetting means this " &
             Thing & " is discarded. Everything in " & Named &
             " " & If(Binless(Target), "is deleted for good " &
            "(this drive has no Recycle Bin).",
            "goes to the Recycle Bin.")
        Return New AcceptChoice With {
            .Heading = "Accept the changes to """ & Named & """?",
            .Text = "Accept Changes: " &
                 If(WhyNotAccept = "", Accepts, "not now. " & WhyNotAccept) &
                 vbCrLf & vbCrLf &
                 "Forget Changes: " & Effect,
            .CanAccept = WhyNotAccept = "",
            .CanForget = True,
            .Discards = True
        }
    End Function

    ''' <summary>
    ''' This is the default Decide hook. The accept button is disabled when CanAccept is False, and
    ''' the forget button when CanForget is False. When accepting is not allowed, the default button
    ''' falls back to Cancel.
    ''' </summary>
    Private Shared Function Decided(Owner As IWin32Window,
                                    Choice As AcceptChoice) As Decision
        Try
            Dim AcceptButton = New TaskDialogButton(
             "Accept Changes", Choice.CanAccept, True)
            Dim ForgetButton = New TaskDialogButton(
             ForgetCaption, Choice.CanForget, True)
            Dim Page As New TaskDialogPage With {
                .Caption = "Accept Changes",
                .Heading = Choice.Heading,
                .Text = Choice.Text,
                .Icon = If(Choice.Discards,
                 TaskDialogIcon.Warning, TaskDialogIcon.Information),
                .AllowCancel = True
            }
            Page.Buttons.Add(AcceptButton)
            Page.Buttons.Add(ForgetButton)
            Page.Buttons.Add(TaskDialogButton.Cancel)
            Page.DefaultButton = If(Choice.CanAccept, AcceptButton,
             TaskDialogButton.Cancel)
            Dim DecidedButton As TaskDialogButton =
             If(Owner Is Nothing,
             TaskDialog.ShowDialog(Page, TaskDialogStartupLocation.CenterOwner),
             TaskDialog.ShowDialog(Owner, Page,
             TaskDialogStartupLocation.CenterOwner))
            If ReferenceEquals(DecidedButton, AcceptButton) Then Return Decision.Accept
            If ReferenceEquals(DecidedButton, ForgetButton) Then Return Decision.Forget
            Return Decision.Cancel
        Catch
            Select Case MessageBox.Show(Owner, Choice.Heading & vbCrLf & vbCrLf &
             Choice.Text & vbCrLf & vbCrLf &
             "Yes: Accept Changes." & vbCrLf &
             "No: Forget Changes.", "Accept Changes",
             MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question,
             MessageBoxDefaultButton.Button1)
                ' A message box cannot disable Yes, so Yes maps to Accept only when CanAccept
                ' allows it, and to Cancel otherwise.
                Case DialogResult.Yes : Return If(Choice.CanAccept,
                 Decision.Accept, Decision.Cancel)
                Case DialogResult.No : Return Decision.Forget
                Case Else : Return Decision.Cancel
            End Select
        End Try
    End Function

    ''' <summary>
    ''' Clears only the Hidden attribute on the placed file and keeps the others. Failures are
    ''' ignored because the file is already in place.
    ''' </summary>
    Private Shared Sub Unhidden(Where As String)
        Try
            File.SetAttributes(Where,
             File.GetAttributes(Where) And Not FileAttributes.Hidden)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Matches "Replaced" or "Replaced (n)" with n all digits, ignoring case. For "Replaced (12)",
    ''' the tally starts after the 10 characters of "Replaced (" and is 13 - 8 - 3 = 2 characters
    ''' long, giving "12". "Replaced ()" gives "" and fails, and Nothing fails at the StartsWith
    ''' test before EndsWith runs.
    ''' </summary>
    Shared Function IsAsideFolder(Name As String) As Boolean
        If String.Equals(Name, AsideFolderName,
         StringComparison.OrdinalIgnoreCase) Then Return True
        If Not If(Name, "").StartsWith(AsideFolderName & " (",
         StringComparison.OrdinalIgnoreCase) OrElse
         Not Name.EndsWith(")") Then Return False
        Dim Tally As String = Name.Substring(
         AsideFolderName.Length + 2, Name.Length - AsideFolderName.Length - 3)
        Return Tally <> "" AndAlso Tally.All(AddressOf Char.IsDigit)
    End Function

    ''' <summary>
    ''' Picks a free path for the file being set aside. It tries Folder\Replaced\Called first, then
    ''' Folder\Replaced (2)\Called, then (3) and so on, until neither a file nor a folder is there.
    ''' The folder itself is not created here.
    ''' </summary>
    Shared Function AsidePlace(ProjectFolder As String, Called As String) As String
        Dim Folder As String = Plain(ProjectFolder)
        Dim Tally As Integer = 1
        Dim Target As String = Path.Combine(Folder, AsideFolderName, Called)
        Do While File.Exists(Target) OrElse Directory.Exists(Target)
            Tally += 1
            Target = Path.Combine(Folder,
             "Replaced (" & Tally.ToString(
             System.Globalization.CultureInfo.InvariantCulture) & ")", Called)
        Loop
        Return Target
    End Function

    ''' <summary>
    ''' Chooses the noun used in messages: "film" for a video project name, "recording" otherwise.
    ''' </summary>
    Private Shared Function ThingOf(ProjectFolder As String) As String
        If Not ProjectFolders.IsVideoProjectName(ProjectFolder) _
         Then Return "recording"
        Return "film"
    End Function

    ''' <summary>
    ''' Joins the non-blank parts with single spaces, so an empty list of troubles gives "".
    ''' </summary>
    Private Shared Function Joined(ParamArray Parts As String()) As String
        Return String.Join(" ", Parts.Where(
                           Function(P) Not String.IsNullOrWhiteSpace(P)))
    End Function

    ''' <summary>
    ''' Lists what holds Where open. For a directory, the folder is asked directly. For a file, the
    ''' parent folder's holders are filtered to lines starting with the file name and " (". Errors
    ''' give an empty list.
    ''' </summary>
    Private Shared Function HoldersOf(Where As String) As List(Of String)
        Try
            If Directory.Exists(Where) Then Return OpenFiles.Holding(Where)
            Dim Within As String = Path.GetDirectoryName(Where)
            Dim Prefix As String = Path.GetFileName(Where) & " ("
            If Within Is Nothing Then Return New List(Of String)
            Return OpenFiles.Holding(Within) _
                .Where(Function(Line) Line.StartsWith(Prefix,
                StringComparison.OrdinalIgnoreCase)).ToList
        Catch
            Return New List(Of String)
        End Try
    End Function

    Private Shared Function WhoHas(Where As String) As String
        Dim Listed As List(Of String) = HoldersOf(Where)
        If Listed.Count <= 0 Then Return ""
        Return Listed(0)
    End Function

    ''' <summary>
    ''' Builds the final message after Persisting gives up. Held marks an attempt that open handles
    ''' can block, and a held directory gets the detailed StillRefused message. Pause avoids a
    ''' doubled full stop after Why.
    ''' </summary>
    Private Shared Function StillHeld(Where As String, Why As String, Held As Boolean) As String
        If Held AndAlso Directory.Exists(Where) _
         Then Return StillRefused(Where, Why)
        Dim Pause As String = If(Why.EndsWith("."), " ", ". ")
        Dim Tried As String = "It was tried for " & Patience.ToString("0.#") &
         If(Patience = 1, " second", " seconds")
        Dim Holders As List(Of String) = HoldersOf(Where)
        If Holders.Count > 0 Then Return Why & Pause & Tried &
            ", and these have it open: " & String.Join("; ", Holders.Take(4)) &
            ". Try again in a minute."
        ' When no holders are named and Held is False, as it is for recycling, the message only
        ' says how long it was tried.
        If Not Held Then Return Why & Pause & Tried & "."
        Return Why & Pause & Tried & ". Something has it open, and Windows " &
               "would not say what. Try again in a minute."
    End Function

    ''' <summary>
    ''' Refused is set only for access or IO failures while Source is still there. Persisting
    ''' retries those, and every other failure is returned at once.
    ''' </summary>
    Private Shared Function TryMove(Source As String, Target As String) As Tried
        Try
            If Directory.Exists(Source) Then
                Directory.Move(Source, Target)
            Else
                File.Move(Source, Target)
            End If
            Return New Tried With {.Why = ""}
        Catch Problem As Exception
            Return New Tried With {.Why = Problem.Message,
             .Refused = (TypeOf Problem Is UnauthorizedAccessException OrElse
                         TypeOf Problem Is IOException) AndAlso
                        (File.Exists(Source) OrElse Directory.Exists(Source))}
        End Try
    End Function

    ''' <summary>
    ''' Refused is set only when Deleted failed with something other than a cancel and the item is
    ''' still there. So a user cancel, or a failure that left nothing behind, ends the retries.
    ''' </summary>
    Private Shared Function TryRecycle(Where As String) As Tried
        Dim Why As String = Deleted(Where)
        Dim Refused As Boolean = Why <> ""
        If Why = NotBinned Then Refused = False
        If Refused Then Refused = File.Exists(Where) OrElse Directory.Exists(Where)
        Return New Tried With {.Why = Why, .Refused = Refused}
    End Function

    ''' <summary>
    ''' Nothing at Where counts as done and gives "" without any dialog. Held is passed as False, so
    ''' StillHeld never uses StillRefused here.
    ''' </summary>
    Private Shared Function Recycling(Where As String, Report As Action(Of String),
                                      Doing As String, Blocking As Boolean) As Task(Of String)
        If Not File.Exists(Where) AndAlso Not Directory.Exists(Where) _
         Then Return Task.FromResult("")
        Return Persisting(Function() TryRecycle(Where), Where, Report, Doing, Blocking, False)
    End Function

    ''' <summary>
    ''' A missing source or an occupied target fails at once without retrying, so a move never
    ''' starts onto something already there.
    ''' </summary>
    Private Shared Function Moving(Source As String, Target As String,
                                   Report As Action(Of String), Doing As String,
                                   Blocking As Boolean) As Task(Of String)
        If Not File.Exists(Source) AndAlso Not Directory.Exists(Source) _
         Then Return Task.FromResult("It is not there to move: " & Source)
        If File.Exists(Target) OrElse Directory.Exists(Target) _
         Then Return Task.FromResult("Something is at " & Target & " already.")
        Return Persisting(Function() TryMove(Source, Target), Source,
                          Report, Doing, Blocking, True)
    End Function

    ''' <summary>
    ''' In the blocking variants every await meets an already finished task: Beat sleeps instead of
    ''' delaying, and StillHeld runs inline. So GetResult returns without needing another thread or
    ''' the caller's context.
    ''' </summary>
    Shared Function MoveWithPatience(Source As String, Target As String,
                                     Optional Report As Action(Of String) = Nothing,
                                     Optional Doing As String = "Accepting changes") As String
        Return Moving(Source, Target, Report, Doing, True) _
            .GetAwaiter().GetResult()
    End Function

    ''' <summary>
    ''' The async variants wait with Task.Delay and look up holders on the thread pool, leaving the
    ''' calling thread free between attempts.
    ''' </summary>
    Shared Function MoveWithPatienceAsync(Source As String, Target As String,
                                          Optional Report As Action(Of String) = Nothing,
                                          Optional Doing As String = "Accepting changes") As Task(Of String)
        Return Moving(Source, Target, Report, Doing, False)
    End Function

    Shared Function RecycleWithPatience(Where As String,
                                        Optional Report As Action(Of String) = Nothing,
                                        Optional Doing As String = "Accepting changes") As String
        Return Recycling(Where, Report, Doing, True).GetAwaiter().GetResult()
    End Function

    Shared Function RecycleWithPatienceAsync(Where As String,
                                             Optional Report As Action(Of String) = Nothing,
                                             Optional Doing As String = "Accepting changes") As Task(Of String)
        Return Recycling(Where, Report, Doing, False)
    End Function

    ''' <summary>
    ''' Writes to Target plus ".dmtmp" and then moves that file over Target, so a failed write
    ''' leaves Target untouched. On any failure the temporary file is deleted and the original
    ''' exception is rethrown.
    ''' </summary>
    Private Shared Sub Replacing(Target As String, Writing As Action(Of String))
        Dim Backup As String = Target & ".dmtmp"
        Try
            Writing(Backup)
            FenreVel.Net48.MoveFile(Backup, Target, True)
        Catch
            Try
                File.Delete(Backup)
            Catch
            End Try
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Keeps a byte copy of the instructions as the accepted version. It also writes an [Accepted]
    ''' note with the film's name, size and UTC write time in ticks, all in invariant form. The two
    ''' steps are independent: each failure adds a reason, and "" means both were kept.
    ''' </summary>
    Shared Function RememberAccepted(ProjectFolder As String) As String
        Dim Folder As String = Plain(ProjectFolder)
        If Not ProjectFolders.IsProjectName(Folder) _
         Then Return "That is not an edit project, so nothing was noted."
        Dim Problems As New List(Of String)
        Try
            Dim Source As String = ProjectFile.PathFor(Folder)
            If Not File.Exists(Source) _
             Then Throw New FileNotFoundException("the instructions are not " &
                                                  "in the project")
            Dim Bytes As Byte() = File.ReadAllBytes(Source)
            Replacing(ProjectFolders.AcceptedInstructionsPath(Folder),
                      Sub(Temp As String) File.WriteAllBytes(Temp, Bytes))
        Catch Problem As Exception
            Problems.Add("a copy of what was accepted could not be kept " &
             "to go back to (" & Problem.Message & ")")
        End Try
        Try
            Dim FileInfo As New FileInfo(ProjectFolders.FileOf(Folder))
            If Not FileInfo.Exists _
             Then Throw New FileNotFoundException("the " & ThingOf(Folder) &
                                                  " is not there")
            Dim Note As String() = {"[Accepted]",
                "File=" & FileInfo.Name,
                "Size=" & FileInfo.Length.ToString(
                System.Globalization.CultureInfo.InvariantCulture),
                "Modified=" & FileInfo.LastWriteTimeUtc.Ticks.ToString(
                System.Globalization.CultureInfo.InvariantCulture)}
            Replacing(ProjectFolders.AcceptedNotePath(Folder),
                      Sub(Temp As String) File.WriteAllLines(Temp, Note))
        Catch Problem As Exception
            Problems.Add("it could not be noted as accepted (" &
             Problem.Message & ")")
        End Try
        If Problems.Count = 0 Then Return ""
        ' Example: when both steps fail, the result reads "The film was accepted, but a copy of
        ' what was accepted could not be kept to go back to (reason) and it could not be noted as
        ' accepted (reason)."
        Return "The " & ThingOf(Folder) & " was accepted, but " &
        String.Join(" and ", Problems) & "."
    End Function

    ''' <summary>
    ''' Any earlier consent for the folder is removed first, so a cancel never leaves an old fate
    ''' behind. A missing or failing Choose counts as Cancel, and only Keep or Delete is stored, for
    ''' FateOf to consume.
    ''' </summary>
    Shared Function ConsentProject(Owner As IWin32Window, ProjectFolder As String,
                                   Words As String) As Boolean
        Dim Folder As String = Plain(ProjectFolder)
        SyncLock Gate
            Wanted.Remove(Folder)
        End SyncLock
        Dim Fate As FolderFate = FolderFate.Cancel
        Try
            If Choose IsNot Nothing Then Fate = Choose.Invoke(Owner, Words, Binless(Folder))
        Catch
            Fate = FolderFate.Cancel
        End Try
        If Fate = FolderFate.Cancel Then Return False
        SyncLock Gate
            Wanted(Folder) = Fate
        End SyncLock
        Return True
    End Function

    ''' <summary>
    ''' Builds the sentence about the project's fate used by Question. It ends with the
    ''' permanent-deletion warning when Binless says so.
    ''' </summary>
    Shared Function ChoiceOfProject(ProjectFolder As String, Thing As String) As String
        Return "You choose what becomes of the project: it is kept " &
               "with the " & Thing & ", so you can go on editing it " &
               "later, or it is deleted once the " & Thing &
               " is in place" &
               If(Binless(ProjectFolder), ". This drive has no " &
              "Recycle Bin, so a project that is deleted cannot be " &
              "brought back.", ", to the Recycle Bin.")
    End Function

    ''' <summary>
    ''' Returns a (Failed, Trouble) pair. A non-empty Failed means the new file is not in place, and
    ''' Trouble collects problems that came after it was placed. PutInPlace blocks the caller, while
    ''' PutInPlaceAsync does not.
    ''' </summary>
    Shared Function PutInPlace(ProjectFolder As String, Staged As String,
                               Optional Report As Action(Of String) = Nothing,
                               Optional Doing As String = "Accepting changes") As (Failed As String,
                                                                                   Trouble As String)
        Return PuttingInPlace(ProjectFolder, Staged, Report, Doing, True) _
            .GetAwaiter().GetResult()
    End Function

    Shared Function PutInPlaceAsync(ProjectFolder As String, Staged As String,
                                    Optional Report As Action(Of String) = Nothing,
                                    Optional Doing As String = "Accepting changes") As Task(Of (Failed As String,
                                                                                                Trouble As String))
        Return PuttingInPlace(ProjectFolder, Staged, Report, Doing, False)
    End Function

    ''' <summary>
    ''' Runs Attempt once, then waits a beat and tries again while the result is Refused and
    ''' Patience is not spent. The first result that is not refused is returned as it is: "" for
    ''' success, or its reason. The status shown through MailChecks is cleared however the loop
    ''' ends.
    ''' </summary>
    Private Shared Async Function Persisting(Attempt As Func(Of Tried), Holder As String,
                                             Report As Action(Of String), Doing As String,
                                             Blocking As Boolean,
                                             Optional Held As Boolean = True) As Task(Of String)
        Dim Result As Tried = Attempt.Invoke()
        If Not Result.Refused Then Return Result.Why
        Dim Waiting As New Patient(Holder, Report, Doing, Blocking)
        Try
            Do While Result.Refused AndAlso Not Waiting.Spent
                Await Waiting.Beat()
                Result = Attempt.Invoke()
            Loop
        Finally
            Try
                MailChecks.Working("")
            Catch
            End Try
        End Try
        If Not Result.Refused Then Return Result.Why
        Dim Why As String = Result.Why
        ' Looking up holders can be slow, so the async path builds the message on the thread pool.
        If Blocking Then Return StillHeld(Holder, Why, Held)
        Return Await Task.Run(Function() StillHeld(Holder, Why, Held))
    End Function

    ''' <summary>
    ''' The fate is taken before any check, so a consent is spent even when nothing is replaced. The
    ''' order is: set the current file aside, move the staged file in, put the old one back if that
    ''' fails, then recycle the set-aside copy, note the acceptance, and delete the project if that
    ''' was chosen.
    ''' </summary>
    Private Shared Async Function PuttingInPlace(ProjectFolder As String, Staged As String,
                                                 Report As Action(Of String), Doing As String,
                                                 Blocking As Boolean) As Task(Of (Failed As String,
                                                                                  Trouble As String))
        Dim Folder As String = Plain(ProjectFolder)
        Dim Fate As FolderFate = FateOf(Folder)
        Try
            If Not ProjectFolders.IsProjectName(Folder) _
             Then Return ("That is not an edit project, so nothing was replaced.", "")
            Dim Thing As String = ThingOf(Folder)
            Dim Current As String = ProjectFolders.FileOf(Folder)
            If String.IsNullOrWhiteSpace(Staged) OrElse Not File.Exists(Staged) _
             Then Return ("The new " & Thing &
                          " is not there to put in its place, so nothing was replaced.", "")
            If Not Directory.Exists(Folder) _
             Then Return ("The project's folder is not there, so nothing was replaced.", "")
            If Directory.Exists(Current) _
             Then Return ("There is a folder where the " & Thing &
                          " goes, so nothing was replaced.", "")
            If Not Directory.Exists(Path.GetDirectoryName(Current)) _
             Then Return ("The folder the " & Thing &
                          " goes in is not there, so nothing was replaced.", "")
            ' HadOne decides whether there is anything to set aside now or to restore later.
            Dim HadOne As Boolean = File.Exists(Current)
            Dim Aside As String = ""
            If HadOne Then
                Aside = AsidePlace(Folder, Path.GetFileName(Current))
                Dim SetAside As String
                If Breaking = 1 Then
                    SetAside = "Broken at step 1 to see that nothing is replaced."
                Else
                    Try
                        Directory.CreateDirectory(Path.GetDirectoryName(Aside))
                    Catch Problem As Exception
                        SetAside = Problem.Message
                    End Try
                    ' SetAside is still Nothing when creating the folder succeeded, and
                    ' IsNullOrEmpty treats that as no problem.
                    If String.IsNullOrEmpty(SetAside) Then _
                     SetAside = Await Moving(Current, Aside, Report, Doing, Blocking)
                End If
                If SetAside <> "" Then
                    ' Removes the Replaced folder again if it is now empty.
                    Emptied(Aside)
                    Return ("The " & Thing & " as it is could not be set aside, " &
                            "so nothing was replaced: " & SetAside, "")
                End If
            End If
            Dim Placed As String = ""
            If Breaking = 2 Then
                Placed = "Broken at step 2 to see that the " & Thing & " is kept."
            Else
                Placed = Await Moving(Staged, Current, Report, Doing, Blocking)
            End If
            ' Placing the new file failed, so the set-aside original is moved back. If that also
            ' fails, both locations are reported so that neither file is lost.
            If Placed <> "" Then
                If HadOne Then
                    Dim Back As String = Await Moving(Aside, Current, Report,
                                                      "Putting the " & Thing & " back", Blocking)
                    If Back <> "" Then
                        Return ("The new " & Thing & " could not be put in its place (" &
                                Placed & ") and the " & Thing &
                                " as it was could not be put back (" & Back & "). The " &
                                Thing & " as it was is at " & Aside &
                                ", and the new one is at " & Staged & ".", "")
                    End If
                    Emptied(Aside)
                End If
                Return ("The new " & Thing & " could not be put in its place, so " &
                        "nothing was replaced and the " & Thing & " is as it was: " &
                        Placed & " The new " & Thing & " is at " & Staged & ".", "")
            End If
            ' From here the new file is in place, so later problems are only troubles and Failed
            ' stays "".
            Unhidden(Current)
            Dim Troubles As New List(Of String)
            If HadOne Then
                Dim Binned As String = Await Recycling(Aside, Report, Doing, Blocking)
                If Binned = "" Then
                    Emptied(Aside)
                Else
                    ' The set-aside copy stays in the project, and its path is shown relative to
                    ' the folder, as InsideName gives it.
                    Troubles.Add("The " & Thing & " as it was could not be put in the " &
                                 "Recycle Bin (" & Binned.TrimEnd("."c) &
                                 "), so it is kept in the project as " &
                                 InsideName(Folder, Aside) & ".")
                End If
            End If
            Dim Noted As String = RememberAccepted(Folder)
            If Noted <> "" Then Troubles.Add(Noted)
            ' The project is deleted last, after the note has been written into it. A failure
            ' keeps the project and adds a trouble.
            If Fate = FolderFate.Delete Then
                Dim Deleting As String = Await Recycling(Folder, Report,
                                                         "Deleting the project", Blocking)
                If Deleting <> "" Then Troubles.Add("The project could not be deleted (" &
                                                    Deleting.TrimEnd("."c) & "), so it is kept.")
            End If
            Return ("", Joined(Troubles.ToArray()))
        Catch Problem As Exception
            Return ("Nothing could be put in its place: " & Problem.Message, "")
        End Try
    End Function

    ''' <summary>
    ''' Returns (error, agreed, warning, outcome). agreed is False for each refusal made before
    ''' Agreed is invoked, and True on every later return, including the catch. Without an accepted
    ''' note the whole project is recycled; otherwise the accepted instructions are restored over
    ''' the current ones.
    ''' </summary>
    Shared Async Function ForgetProjectAsync(ProjectFolder As String, Agreed As Action,
                                             Report As Action(Of String),
                                             Optional Cleared As Action = Nothing) As Task(Of (String, Boolean, String, ForgetOutcome))
        Dim Folder As String = Plain(ProjectFolder)
        Try
            If Not ProjectFolders.IsProjectName(Folder) _
             Then Return ("That is not an edit project, so there is nothing to forget.",
                          False, "", ForgetOutcome.NothingDone)
            If Not Directory.Exists(Folder) _
             Then Return ("There is nothing to forget: the project's folder is not there.",
                          False, "", ForgetOutcome.NothingDone)
            ' A recorded consent means an accept is waiting to put files in place, so forgetting
            ' is refused.
            SyncLock Gate
                If Wanted.ContainsKey(Folder) _
                 Then Return (BeingAccepted, False, "", ForgetOutcome.NothingDone)
            End SyncLock
            Dim Thing As String = ThingOf(Folder)
            ' No accepted note means the project was never accepted, so forgetting discards it
            ' entirely.
            If Not File.Exists(ProjectFolders.AcceptedNotePath(Folder)) Then
                If Agreed IsNot Nothing Then Agreed.Invoke()
                ' Each LettingGo here is matched by Kept on every path that follows, failures
                ' included.
                FileChanges.LettingGo(Folder)
                Dim Binned As String = Await Recycling(Folder, Report,
                                                       "Forgetting the changes", False)
                If Binned <> "" Then
                    FileChanges.Kept(Folder)
                    Return ("The project could not be put in the Recycle Bin, so nothing " &
                            "was forgotten: " & Binned, True, "", ForgetOutcome.NothingDone)
                End If
                Try
                    ' Cleared runs only after success, and its exceptions are ignored so they
                    ' cannot turn a finished forget into an error.
                    If Cleared IsNot Nothing Then Cleared.Invoke()
                Catch
                End Try
                FileChanges.Kept(Folder)
                Return ("", True, "", ForgetOutcome.ProjectDiscarded)
            End If
            If Not ProjectFolders.IsPending(Folder) _
             Then Return ("There is nothing to forget: no changes have been made " &
                          "since you last accepted.", False, "", ForgetOutcome.NothingDone)
            Dim Accepted As String = ProjectFolders.AcceptedInstructionsPath(Folder)
            If Not File.Exists(Accepted) _
             Then Return ("The copy of what was last accepted is not in the project, " &
                          "so there is nothing to go back to and the project was left " &
                          "as it is.", False, "", ForgetOutcome.NothingDone)
            If Agreed IsNot Nothing Then Agreed.Invoke()
            FileChanges.LettingGo(Folder)
            Dim Instructions As String = ProjectFile.PathFor(Folder)
            ' The accepted copy is first written next to the instructions, so TryReplace only
            ' needs a move. That move is retried while something holds the instructions open.
            Dim Temp As String = Instructions & ".dmtmp"
            Dim Copying As String = ""
            Try
                File.WriteAllBytes(Temp, File.ReadAllBytes(Accepted))
            Catch Problem As Exception
                Copying = Problem.Message
            End Try
            If Copying <> "" Then
                FileChanges.Kept(Folder)
                Return ("The " & Thing & "'s earlier instructions could not be put " &
                        "back, so nothing was forgotten: " & Copying,
                        True, "", ForgetOutcome.NothingDone)
            End If
            ' Held is True so that StillHeld can name the holders of the instructions file.
            Dim Replaced As String = Await Persisting(Function() TryReplace(Temp, Instructions),
                                                      Instructions, Report,
                                                      "Forgetting the changes", False, True)
            If Replaced <> "" Then
                Try
                    File.Delete(Temp)
                Catch
                End Try
                FileChanges.Kept(Folder)
                Return ("The " & Thing & "'s earlier instructions could not be put " &
                        "back, so nothing was forgotten: " & Replaced,
                        True, "", ForgetOutcome.NothingDone)
            End If
            Dim Warning As String = ""
            Try
                ' A failure here does not undo the restore; it is returned as the warning, not as
                ' an error.
                File.SetLastWriteTimeUtc(ProjectFolders.AcceptedNotePath(Folder), DateTime.UtcNow)
            Catch Problem As Exception
                Warning = "The project may still be shown as having changes: " & Problem.Message
            End Try
            Try
                If Cleared IsNot Nothing Then Cleared.Invoke()
            Catch
            End Try
            FileChanges.Kept(Folder)
            Return ("", True, Warning, ForgetOutcome.WentBack)
        Catch Problem As Exception
            Try
                FileChanges.Kept(Folder)
            Catch
            End Try
            Return ("Nothing could be forgotten: " & Problem.Message,
                    True, "", ForgetOutcome.NothingDone)
        End Try
    End Function

    ''' <summary>
    ''' Recycles a whole folder after the same gate check as ForgetProjectAsync. It returns (error,
    ''' agreed, warning), and the warning is always "".
    ''' </summary>
    Shared Async Function DiscardFolderAsync(Folder As String, Agreed As Action,
                                             Report As Action(Of String),
                                             Optional Cleared As Action = Nothing) As Task(Of (String, Boolean, String))
        Dim Target As String = Plain(Folder)
        Try
            If Not Directory.Exists(Target) _
             Then Return ("There is nothing to discard: the folder is not there.", False, "")
            SyncLock Gate
                If Wanted.ContainsKey(Target) Then Return (BeingAccepted, False, "")
            End SyncLock
            If Agreed IsNot Nothing Then Agreed.Invoke()
            FileChanges.LettingGo(Target)
            Dim Binned As String = Await Recycling(Target, Report, "Discarding", False)
            If Binned <> "" Then
                FileChanges.Kept(Target)
                Return ("The folder could not be put in the Recycle Bin, so nothing was " &
                        "discarded: " & Binned, True, "")
            End If
            Try
                If Cleared IsNot Nothing Then Cleared.Invoke()
            Catch
            End Try
            FileChanges.Kept(Target)
            Return ("", True, "")
        Catch Problem As Exception
            Try
                FileChanges.Kept(Target)
            Catch
            End Try
            Return ("Nothing could be discarded: " & Problem.Message, True, "")
        End Try
    End Function

    ''' <summary>
    ''' Deletes the set-aside file's parent folder only when that folder is named as an aside folder
    ''' and is empty. Errors are ignored.
    ''' </summary>
    Private Shared Sub Emptied(Held As String)
        Try
            Dim Folder As String = Path.GetDirectoryName(Held)
            If Folder Is Nothing OrElse
             Not IsAsideFolder(Path.GetFileName(Folder)) Then Return
            If Directory.Exists(Folder) AndAlso
             Not Directory.EnumerateFileSystemEntries(Folder).Any() _
             Then Directory.Delete(Folder)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the forget wording from three states. With no note, the project was never accepted
    ''' and forgetting discards it; with pending changes, it goes back to the accepted version;
    ''' otherwise there is nothing to forget and CanForget is False. Discards is set only when there
    ''' is neither a note nor a built file.
    ''' </summary>
    Shared Function ChoiceForProject(ProjectFolder As String, Thing As String,
                                     Accepts As String, WhyNotAccept As String) As AcceptChoice
        Dim Target As String = Plain(ProjectFolder)
        Dim Named As String = ProjectFolders.FileNameOf(Target)
        If Named = "" Then Named = Path.GetFileName(Target)
        Dim FilePath As String = ProjectFolders.FileOf(Target)
        Dim Exists As Boolean = FilePath <> "" AndAlso File.Exists(FilePath)
        Dim HasNote As Boolean = File.Exists(ProjectFolders.AcceptedNotePath(Target))
        Dim Holds As Boolean = ProjectFolders.IsPending(Target)
        Dim Binned As String = If(Binless(Target),
                                  "is deleted for good (this drive has no " &
            "Recycle Bin)", "goes to the Recycle Bin")
        Dim WhyText As String = If(WhyNotAccept = "", Accepts,
                                   "not now. " & WhyNotAccept)
        ' When accepting is possible and a built film exists, the text adds what becomes of the
        ' current film.
        If WhyNotAccept = "" AndAlso Exists Then WhyText &= " The " & Thing &
         " as it is now " & If(Binless(FilePath), "is deleted for good " &
        "(this drive has no Recycle Bin).", "goes to the Recycle Bin.")
        Dim ForgetText As String
        Dim CanForget As Boolean = True
        If Not HasNote Then
            If Exists Then
                ForgetText = "This project was never accepted, so forgetting " &
                 "discards it: everything in it " & Binned & ". " & Named &
                 " is not touched."
            Else
                ForgetText = "This " & Thing &
                 " was never accepted, so forgetting discards it. " &
                 "Everything in " & Named & " " & Binned & "."
            End If
        ElseIf Holds Then
            ForgetText = "The changes made since you last accepted are " &
             "forgotten: the project goes back to what you last accepted, " &
             "and is kept. " & Named & " is not touched."
        Else
            ForgetText = "There is nothing to forget: no changes have been " &
             "made since you last accepted."
            CanForget = False
        End If
        Return New AcceptChoice With {
            .Heading = "Accept the changes to """ & Named & """?",
            .Text = "Accept Changes: " & WhyText & vbCrLf & vbCrLf &
             "Forget Changes: " & ForgetText,
            .CanAccept = WhyNotAccept = "",
            .CanForget = CanForget,
            .Discards = Not HasNote AndAlso Not Exists
        }
    End Function

    ''' <summary>
    ''' Refused is set only for access or IO failures while the temporary file still exists.
    ''' Persisting then retries until the move succeeds or Patience runs out.
    ''' </summary>
    Private Shared Function TryReplace(Temp As String, Instructions As String) As Tried
        Try
            FenreVel.Net48.MoveFile(Temp, Instructions, True)
            Return New Tried With {.Why = ""}
        Catch Problem As Exception
            Return New Tried With {.Why = Problem.Message,
             .Refused = (TypeOf Problem Is UnauthorizedAccessException OrElse
                         TypeOf Problem Is IOException) AndAlso File.Exists(Temp)}
        End Try
    End Function

    ''' <summary>
    ''' The default WarnForget and Warn hooks differ only in their caption.
    ''' </summary>
    Private Shared Sub WarnedForget(Owner As IWin32Window, Words As String)
        MessageBox.Show(Owner, Words, ForgetCaption,
                        MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    Private Shared Sub Warned(Owner As IWin32Window, Words As String)
        MessageBox.Show(Owner, Words, "Accept Changes",
                        MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    ''' <summary>
    ''' Recycled returns NotBinned on a user cancel, and TryRecycle recognises it so that no retry
    ''' follows.
    ''' </summary>
    Private Const NotBinned As String = "it was not put in the Recycle Bin"
    ''' <summary>
    ''' This is the pause between attempts in Patient.Beat.
    ''' </summary>
    Private Const TryAgainAfterMilliseconds As Integer = 250
    Public Const ForgetCaption As String = "Forget Changes"
    Public Const AsideFolderName As String = "Replaced"
    ''' <summary>
    ''' Gate guards Wanted, which maps a plain project folder, ignoring case, to the fate the user
    ''' chose for it.
    ''' </summary>
    Private Shared ReadOnly Gate As New Object
    Private Shared ReadOnly Wanted As New Dictionary(Of String, FolderFate)(
        StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Holds the text and button state passed to Decide, filled in by ChoiceForFolder and
    ''' ChoiceForProject.
    ''' </summary>
    Public NotInheritable Class AcceptChoice
        Property Heading As String = ""
        Property Text As String = ""
        Property CanAccept As Boolean = True
        Property CanForget As Boolean = True
        Property Discards As Boolean = False
    End Class

    ''' <summary>
    ''' Represents one waiting session for Persisting. The stopwatch starts when the session is
    ''' created, Spent turns True after Patience seconds, and Beat reports who holds the file at
    ''' most every three seconds.
    ''' </summary>
    Private NotInheritable Class Patient
        Private ReadOnly Clock As Stopwatch = Stopwatch.StartNew()
        ''' <summary>
        ''' Starting at -10 makes the first Beat report at once, since 0 minus -10 is at least 3.
        ''' </summary>
        Private Told As Double = -10
        Private ReadOnly Holder As String
        Private ReadOnly Report As Action(Of String)
        Private ReadOnly Doing As String
        Private ReadOnly Blocking As Boolean

        Sub New(Holder_ As String, Report_ As Action(Of String),
                Doing_ As String, Blocking_ As Boolean)
            Holder = Holder_
            Report = Report_
            Doing = Doing_
            Blocking = Blocking_
        End Sub

        ReadOnly Property Spent As Boolean
            Get
                Return Clock.Elapsed.TotalSeconds >= Publishing.Patience
            End Get
        End Property

        Async Function Beat() As Task
            If Clock.Elapsed.TotalSeconds - Told >= 3 Then
                Told = Clock.Elapsed.TotalSeconds
                Dim Who As String
                If Blocking Then
                    Who = WhoHas(Holder)
                Else
                    Who = Await Task.Run(Function() WhoHas(Holder))
                End If
                Dim Words As String = Doing & "... waiting for " &
                 If(Who <> "", Who, "the project's files") & " to be let go"
                Try
                    MailChecks.Working(Words)
                    If Report IsNot Nothing Then Report.Invoke(Words)
                Catch
                End Try
            End If
            ' Collecting and waiting for finalizers lets any finalizer in this process that still
            ' holds a file run before the next attempt.
            If Blocking Then
                Threading.Thread.Sleep(TryAgainAfterMilliseconds)
                GC.Collect()
                GC.WaitForPendingFinalizers()
            Else
                Await Task.Delay(TryAgainAfterMilliseconds)
                Await Task.Run(Sub()
                                   GC.Collect()
                                   GC.WaitForPendingFinalizers()
                               End Sub)
            End If
        End Function
    End Class

    Public Enum Decision As Integer
        Accept = 0
        Forget = 1
        Cancel = 2
    End Enum

    ''' <summary>
    ''' FolderFate.Cancel is 0, so a default FolderFate means no consent was given.
    ''' </summary>
    Public Enum FolderFate As Integer
        Cancel = 0
        Keep = 1
        Delete = 2
    End Enum

    ''' <summary>
    ''' NothingDone covers every refusal or failure. ProjectDiscarded means a never-accepted project
    ''' was recycled, and WentBack means the accepted instructions were restored.
    ''' </summary>
    Public Enum ForgetOutcome As Integer
        NothingDone = 0
        ProjectDiscarded = 1
        WentBack = 2
    End Enum

    ''' <summary>
    ''' Holds the result of one attempt. Why is "" on success or the reason for failure, and Refused
    ''' says whether Persisting should try again.
    ''' </summary>
    Private Structure Tried
        Public Why As String
        Public Refused As Boolean
    End Structure

End Class
