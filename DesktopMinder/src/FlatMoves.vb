Imports System.IO
Imports System.Threading

Public NotInheritable Class FlatMoves
    ''' <summary>
    ''' Tells the person what is about to happen and asks whether it should: the plan is named,
    ''' with a count of what is to move and what is to be deleted.
    ''' </summary>
    Public Shared Property Confirming As Func(Of IWin32Window, FlatMoves.MovePlan, Boolean) = AddressOf Ask

    ''' <summary>
    ''' Puts the finished account of a move on the screen, in a box.
    ''' </summary>
    Public Shared Property Reporting As Action(Of IWin32Window, String) = AddressOf Reported

    Public Shared Property Quietly As Boolean = False

    ''' <summary>
    ''' What the last move did. This is nothing if no move has run yet, or if the last one was
    ''' called off before anything was planned.
    ''' </summary>
    Public Shared ReadOnly Property Last As FlatMoves.MoveReport = Nothing

    Private Shared _Underway As Boolean = False

    ''' <summary>
    ''' True while a move is being planned or carried out.
    ''' </summary>
    Public Shared ReadOnly Property IsWorking As Boolean
        Get
            ' Volatile is used because the flag is read on other threads.
            Return Volatile.Read(_Underway)
        End Get
    End Property

    ''' <summary>
    ''' Called from the keys that cancel a move. It cancels the running transfer only when that
    ''' transfer is one that this move itself set going.
    ''' </summary>
    Public Shared Sub CancelNow()
        ' The flag is set first, so planning that is under way stops even when no transfer is
        ' running.
        Canceling = True
        Try
            Dim Running As Transfers.Job = Transfers.Running
            If Running Is Nothing Then Return
            Dim Mine As Boolean = False
            SyncLock Ours
                For Each Source In Running.Sources
                    If Ours.Contains(Source) Then Mine = True : Exit For
                Next
            End SyncLock
            ' Only a transfer whose sources include one of this move's items is canceled. One
            ' match is enough.
            If Mine Then Running.Cancel()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' True when the person asked for the move to be canceled.
    ''' </summary>
    Private Shared Canceling As Boolean = False

    ''' <summary>
    ''' The items of the move under way, so that a cancel acts only on a transfer of its own.
    ''' </summary>
    Private Shared Ours As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Why Move All cannot be used on a folder, in words that follow "Nothing was moved: ";
    ''' empty when it can.
    ''' </summary>
    Public Shared Function WhyNot(Folder As String) As String
        Try
            If String.IsNullOrWhiteSpace(Folder) OrElse Not Directory.Exists(Folder) Then Return "this folder is not there"
            If Not ShellFiles.CanModify(Folder) Then Return LowerFirst(ShellFiles.WhyNot(Folder)).TrimEnd("."c)
            Dim Cage As String = FlatTree.WhyNotFlattened(Folder)
            If Cage <> "" Then Return Cage
            Dim Inside As String = FlatTree.Enclosing(Folder)
            If Inside <> "" Then Return "this folder is inside " & Inside & ", and moving its files would take it apart"
            If FlatTree.RoleOf(New DirectoryInfo(Folder)) = FlatTree.FolderRole.Fixed Then Return _
                "this folder is one thing that is never taken apart (a repository, a desktop's folder, a website or a music library)"
            If IsWorking Then Return "a Move All is already under way"
        Catch ex As Exception
            Return "this folder could not be looked at"
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' The names of the files that systems keep about a folder, which a move neither keeps
    ''' nor counts as anyone's work.
    ''' </summary>
    Private Shared ReadOnly Housekeeping As New HashSet(Of String)(
         {"desktop.ini", "thumbs.db", "ehthumbs.db", "ehthumbs_vista.db", ".ds_store", "desktop.dmini"},
         StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' True for one of the names that systems keep about a folder.
    ''' </summary>
    Public Shared Function IsHousekeeping(Name As String) As Boolean
        ' Nothing counts as a name that is not housekeeping.
        Return Housekeeping.Contains(If(Name, ""))
    End Function

    ''' <summary>
    ''' Works out a name that is not yet taken, by adding " (2)", " (3)" and so on, between
    ''' the name itself and the extension that it keeps. The name chosen is added to the set
    ''' of taken names.
    ''' </summary>
    Public Shared Function Free(Name As String, KeepsExtension As Boolean, Taken As ISet(Of String)) As String
        ' With no extension, the stem is the whole name, and the number goes at its end.
        Dim Extension As String = If(KeepsExtension, Path.GetExtension(Name), "")
        Dim Stem As String = Name.Substring(0, Name.Length - Extension.Length)
        Dim Number As Integer = 2
        Dim Candidate As String
        ' The numbers start at 2 and go on until a name is free. With "cover.jpg" and "cover
        ' (2).jpg" both taken, the answer is "cover (3).jpg". When the extension is not kept,
        ' "Photos.old" becomes "Photos.old (2)".
        Do
            Candidate = Stem & " (" & Number.ToString & ")" & Extension
            Number += 1
        Loop While Taken.Contains(Candidate)
        Taken.Add(Candidate)
        Return Candidate
    End Function

    ''' <summary>
    ''' Finds a free name for a film, with the videoproject that belongs to it: a name that is
    ''' free both as it is and with ".edit" added.
    ''' </summary>
    Public Shared Function FreePair(Finished As String, Taken As ISet(Of String)) As String
        Dim Extension As String = Path.GetExtension(Finished)
        Dim Stem As String = Finished.Substring(0, Finished.Length - Extension.Length)
        Dim Number As Integer = 2
        Dim Candidate As String
        ' "Trip.mp4" becomes "Trip (2).mp4" only when "Trip (2).mp4.edit" is free too, and both
        ' names are taken when it is chosen.
        Do
            Candidate = Stem & " (" & Number.ToString & ")" & Extension
            Number += 1
        Loop While Taken.Contains(Candidate) OrElse Taken.Contains(Candidate & ".edit")
        Taken.Add(Candidate)
        Taken.Add(Candidate & ".edit")
        Return Candidate
    End Function

    ''' <summary>
    ''' A folder with no extension has no extension to keep. An exception counts as no extension.
    ''' </summary>
    Private Shared Function FolderKeepsExtension(Folder As String) As Boolean
        Try
            If Path.GetExtension(Folder) = "" Then Return False
            Return Not FileNames.ShownAsFolder(Folder, True) OrElse Document_Type_Registry.IsDocumentFolder(Folder)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Shared Function LowerFirst(Words As String) As String
        If String.IsNullOrEmpty(Words) Then Return ""
        Return Char.ToLower(Words(0)) & Words.Substring(1)
    End Function

    Private Shared Function UpperFirst(Words As String) As String
        If String.IsNullOrEmpty(Words) Then Return ""
        Return Char.ToUpper(Words(0)) & Words.Substring(1)
    End Function

    Private Shared Function Called(Folder As String) As String
        ' "C:\Photos\" gives "Photos". A drive's root has no name, so its whole path is used.
        Dim Name As String = Path.GetFileName(Folder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar))
        Return If(Name <> "", Name, Folder)
    End Function

    Private Shared Function Count(Many As Integer, One As String, Several As String) As String
        ' 1234 becomes "1,234 items" with the current culture's grouping, and 1 takes the
        ' singular.
        Return Many.ToString("N0") & " " & If(Many = 1, One, Several)
    End Function

    ''' <summary>
    ''' The full path of a folder, without a separator at its end, so that two spellings of
    ''' one folder are seen as one and the same.
    ''' </summary>
    Private Shared Function Whole(Folder As String) As String
        ' "C:\A\..\B\" gives "C:\B".
        Return FenreVel.Net48.TrimEndingDirectorySeparator(Path.GetFullPath(Folder))
    End Function

    Public Shared Function Heading(Plan As FlatMoves.MovePlan) As String
        Dim Root As String = Called(Plan.Root)
        Dim Many As Integer = Plan.Movers.Count
        ' With nothing to move, the plan only deletes folders, and the heading says so.
        Return If(Many = 0,
                  "Delete the " & Count(Plan.Emptying, "folder", "folders") & " inside " & Root & " that hold nothing to move?",
                  "Move " & Count(Many, "item", "items") & " up into " & Root & " and delete the " & Count(Plan.Emptying, "folder", "folders") & " they are in?")
    End Function

    Public Shared Function Wording(Plan As FlatMoves.MovePlan) As String
        Dim Root As String = Called(Plan.Root)
        Dim Says As New List(Of String)
        Says.Add("Everything in the folders inside " & Root & ", however deep, is moved into " & Root & " itself, and the folders it came out of are deleted. This cannot be undone: the folders are not put back.")
        Dim Example As String = "cover (2).jpg"
        ' The first planned rename is shown as the example, when there is one.
        If Plan.Names.Count > 0 Then Example = Plan.Names.Values.First
        Says.Add("Where a name is already taken, the item that arrives is given a number, such as """ & Example & """. Nothing is replaced. Videos, recordings, Memes and downloads move whole, as they are.")
        If Plan.HiddenLeft = 1 Then
            Says.Add("1 hidden item is not on show, so it stays where it is, and so do the folders that hold it. Turn on View > Hidden first to move them too.")
        ElseIf Plan.HiddenLeft > 1 Then
            Says.Add(Plan.HiddenLeft.ToString("N0") & " hidden items are not on show, so they stay where they are, and so do the folders that hold them. Turn on View > Hidden first to move them too.")
        End If
        If Plan.FixedLeft.Count > 0 Then
            Dim Names As String = String.Join(", ", Plan.FixedLeft.Take(3).Select(Function(P) Called(P)))
            If Plan.FixedLeft.Count > 3 Then Names &= ", and " & (Plan.FixedLeft.Count - 3).ToString("N0") & " more"
            Says.Add(If(Plan.FixedLeft.Count = 1,
                        "1 folder stays as it is, with everything in it: " & Names & ". ",
                        Plan.FixedLeft.Count.ToString("N0") & " folders stay as they are, with everything in them: " & Names & ". ") &
                     "A desktop's folder, a mailbox, a music library, a website or a repository is never taken apart.")
        End If
        If Plan.Binless Then Says.Add("This drive has no Recycle Bin, so the emptied folders are deleted for good.")
        If Plan.Library <> "" Then Says.Add(Root & " is in the music library " & Called(Plan.Library) & "; scan the library again afterward so it finds the tracks where they are now.")
        Return String.Join(vbCrLf & vbCrLf, Says)
    End Function

    Private Shared Function Ask(Owner As IWin32Window, Plan As FlatMoves.MovePlan) As Boolean
        Dim Words As String = Wording(Plan)
        Try
            Dim MoveIt As New TaskDialogButton("Move All", True, True)
            Dim Page As New TaskDialogPage With {.Caption = "Move All to Here",
                                                 .Heading = Heading(Plan), .Text = Words,
                                                 .Icon = TaskDialogIcon.Warning, .AllowCancel = True}
            Page.Buttons.Add(MoveIt)
            Page.Buttons.Add(TaskDialogButton.Cancel)
            ' Cancel is the default, so Enter alone does not move anything.
            Page.DefaultButton = TaskDialogButton.Cancel
            Return If(Owner Is Nothing,
                      TaskDialog.ShowDialog(Page, TaskDialogStartupLocation.CenterOwner) Is MoveIt,
                      TaskDialog.ShowDialog(Owner, Page, TaskDialogStartupLocation.CenterOwner) Is MoveIt)
        Catch ex As Exception
            ' When the task dialog cannot be shown, a message box asks instead, with No as the
            ' default.
            Return MessageBox.Show(Owner, Heading(Plan) & vbCrLf & vbCrLf & Words & vbCrLf & vbCrLf &
                                   "Yes moves everything; No leaves it all as it is.", "Move All to Here",
                                   MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) = DialogResult.Yes
        End Try
    End Function

    Private Shared Sub Reported(Owner As IWin32Window, Words As String)
        Try : FenreVel.SuperMessages.MsgBox(Words, "Move All to Here", MessageBoxButtons.OK, MessageBoxIcon.Information) : Catch ex As Exception : End Try
    End Sub

    Private Shared ReadOnly LogGate As New Object()

    ''' <summary>
    ''' How many lines of the Move All log are kept.
    ''' </summary>
    Private Const LogLines As Integer = 40000

    Public Shared Function LogPath() As String
        Return Path.Combine(Path.GetDirectoryName(Preferences.FilePath), "Move All.log")
    End Function

    ''' <summary>
    ''' Writes what the move did into the log, dated, and keeps only the newest lines of it.
    ''' </summary>
    Private Shared Sub Log(Lines As IEnumerable(Of String))
        ' Moves and deletions log from more than one thread. Any error in logging is swallowed, so
        ' the log never stops a move.
        SyncLock LogGate
            Try
                Dim LogFile As String = LogPath()
                Directory.CreateDirectory(Path.GetDirectoryName(LogFile))
                Dim Kept As New List(Of String)
                If File.Exists(LogFile) Then
                    Kept.AddRange(File.ReadAllLines(LogFile))
                    ' The log is kept hidden, and a hidden file cannot be written over, so it is
                    ' made normal first and hidden again after the write.
                    File.SetAttributes(LogFile, FileAttributes.Normal)
                End If
                ' Every line from one call carries the same stamp.
                Dim Stamp As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "  "
                For Each Line In Lines
                    Kept.Add(Stamp & Line)
                Next
                ' Only the newest lines are kept. With 39,990 lines in the log and 25 new ones,
                ' the oldest 15 are dropped.
                If Kept.Count > LogLines Then Kept.RemoveRange(0, Kept.Count - LogLines)
                File.WriteAllLines(LogFile, Kept)
                File.SetAttributes(LogFile, FileAttributes.Hidden)
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    Private Shared Sub Log(Line As String)
        Log({Line})
    End Sub

    ''' <summary>
    ''' True when a folder's contents may be moved up into the folder above it: the folder
    ''' exists, has a folder above it, and is a Plain one.
    ''' </summary>
    Public Shared Function OffersUp(Folder As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(Folder) OrElse Not Directory.Exists(Folder) Then Return False
            ' A drive's root has no folder above it.
            If String.IsNullOrEmpty(Path.GetDirectoryName(Whole(Folder))) Then Return False
            Return FlatTree.RoleOf(New DirectoryInfo(Folder)) = FlatTree.FolderRole.Plain
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Why Move Contents Up cannot be used on a folder. It is "Why not" on the folder, and
    ''' then on the folder above it, for the items are moved into that one.
    ''' </summary>
    Public Shared Function WhyNotUp(Folder As String) As String
        Dim Cage As String = WhyNot(Folder)
        If Cage <> "" Then Return Cage
        Try
            Dim Above As String = Path.GetDirectoryName(Whole(Folder))
            If String.IsNullOrEmpty(Above) Then Return "there is no folder above this one"
            If Not ShellFiles.CanModify(Above) Then Return LowerFirst(ShellFiles.WhyNot(Above)).TrimEnd("."c)
            Dim AboveCage As String = FlatTree.WhyNotFlattened(Above)
            If AboveCage <> "" Then Return AboveCage
        Catch ex As Exception
            Return "this folder could not be looked at"
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Reads the folder and plans the move of its items up into the folder above it. Only
    ''' the folder's own level is read, so that anything inside is moved whole, as it is.
    ''' </summary>
    Private Shared Function PlannedUp(Folder As String, ShowHidden As Boolean) As FlatMoves.MovePlan
        Dim Root As String = Whole(Folder)
        Dim Plan As New FlatMoves.MovePlan() With {.Root = Path.GetDirectoryName(Root), .Verb = "Move Contents Up"}
        Dim Movers As New List(Of FileSystemInfo)
        For Each Item In New DirectoryInfo(Root).EnumerateFileSystemInfos()
            ' Housekeeping files are not moved. They stay in the folder and go with it when it is
            ' deleted.
            If TypeOf Item Is FileInfo AndAlso IsHousekeeping(Item.Name) Then Continue For
            Dim Hidden As Boolean
            Try
                ' When the attributes cannot be read, the item is treated as hidden and left where
                ' it is.
                Hidden = ((Item.Attributes And FileAttributes.Hidden) <> 0)
            Catch ex As Exception
                Hidden = True
            End Try
            If Hidden AndAlso Not ShowHidden Then Plan.HiddenLeft += 1 : Continue For
            Movers.Add(Item)
        Next
        Movers.Sort(Function(A, B) String.CompareOrdinal(A.FullName, B.FullName))
        Named(Plan, Movers)
        ' Folders holds the folder itself, while Root is the folder above it, into which the items
        ' move.
        Plan.Folders.Add(Root)
        ' When a hidden item stays behind, the folder is not counted for deletion.
        If Plan.HiddenLeft = 0 Then Plan.Emptying = 1
        Plan.Binless = Not ShellFiles.Recyclable(Plan.Root)
        Plan.Library = FlatTree.UnderLibrary(Plan.Root)
        Return Plan
    End Function

    ''' <summary>
    ''' What is found out by one planning of the folders: the plan itself, whether the looking
    ''' was called off, whether the nesting was too deep to work through, and whether the
    ''' looking is over.
    ''' </summary>
    Private NotInheritable Class Looking
        Public Plan As FlatMoves.MovePlan = Nothing
        Public Truncated As Boolean = False
        Public Abandoned As Boolean = False
        Public Over As Boolean = False
    End Class

    Private Shared Sub Planning(Result As Looking, Root As String, ShowHidden As Boolean,
                                Name As String, Where As Threading.SynchronizationContext)
        Dim Plan As New FlatMoves.MovePlan() With {.Root = Whole(Root)}
        Result.Plan = Plan
        Dim Reporting As Action(Of Integer, String) =
            Sub(Items As Integer, Here As String)
                Dim Words As String = "Looking through the folders in " & Name & ": " & Items.ToString("N0") &
                                      " items...   (Esc cancels)"
                If Where Is Nothing Then MailChecks.Working(Words) : Return
                Where.Post(Sub(S As Object)
                               ' A progress message posted late is dropped once the looking is
                               ' over, so it cannot overwrite the status line after it has been
                               ' cleared.
                               If Not Result.Over Then MailChecks.Working(Words)
                           End Sub, Nothing)
            End Sub
        Dim Gathered As FlatTree.Gathering = FlatTree.Gather(
            New DirectoryInfo(Plan.Root), ShowHidden, Integer.MaxValue, Function() Canceling, Reporting)
        Result.Abandoned = Gathered.Abandoned OrElse Canceling
        Result.Truncated = Gathered.Truncated
        If Result.Abandoned OrElse Result.Truncated Then Return
        Plan.Folders.AddRange(Gathered.Opened)
        Dim FolderOf As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim Movers As New List(Of FileSystemInfo)
        For Each Item In Gathered.Entries
            Dim Folder As String = Path.GetDirectoryName(Item.FullName)
            ' Items that are already directly in Root are not moved. Whole makes "C:\A\" and
            ' "C:\A" one and the same.
            If Folder Is Nothing OrElse Whole(Folder).Equals(Plan.Root, StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim Taken As Boolean = False
            Dim AsDirectory As DirectoryInfo = TryCast(Item, DirectoryInfo)
            If AsDirectory IsNot Nothing OrElse Not IsHousekeeping(Item.Name) Then
                Dim Hidden As Boolean
                Try
                    Hidden = ((Item.Attributes And FileAttributes.Hidden) <> 0)
                Catch ex As Exception
                    ' When the attributes cannot be read, the item is treated as hidden, so it
                    ' stays where it is.
                    Hidden = True
                End Try
                ' A Fixed folder stays whole, with everything in it. Its contents are skipped
                ' because the folder is never opened.
                If AsDirectory IsNot Nothing AndAlso FlatTree.RoleOf(AsDirectory) = FlatTree.FolderRole.Fixed Then
                    Plan.FixedLeft.Add(Item.FullName) : Taken = True
                ElseIf Hidden AndAlso Not ShowHidden Then
                    Plan.HiddenLeft += 1 : Taken = True
                End If
                If Taken Then
                    Dim Above As String = Whole(Folder)
                    ' Each folder from the one that holds a kept or hidden item up to just below
                    ' Root is marked as holding something, so it is not counted among the folders
                    ' to delete. Add gives False once a folder is marked, and then its parents are
                    ' marked already, so the walk stops there.
                    While Above.Length > Plan.Root.Length AndAlso FolderOf.Add(Above)
                        Above = Path.GetDirectoryName(Above)
                        If Above Is Nothing Then Exit While
                    End While
                Else
                    Movers.Add(Item)
                End If
            End If
        Next
        ' Shallower items come first, and Named gives out names in this order, so an item nearer
        ' to Root keeps its own name. With A\x.txt and A\B\x.txt, A\x.txt stays "x.txt" and
        ' A\B\x.txt becomes "x (2).txt". Items at the same depth go by ordinal order, so the same
        ' tree always gets the same names.
        Movers.Sort(Function(A, B)
                        Dim Deeper = Depth(A.FullName).CompareTo(Depth(B.FullName))
                        Return If(Deeper = 0, String.CompareOrdinal(A.FullName, B.FullName), Deeper)
                    End Function)
        Named(Plan, Movers)
        For Each Folder In Plan.Folders
            ' A folder that was read and is not marked as holding something is counted as one to
            ' empty.
            If Not FolderOf.Contains(Folder) Then Plan.Emptying += 1
        Next
        Plan.Binless = Not ShellFiles.Recyclable(Plan.Root)
        Plan.Library = FlatTree.UnderLibrary(Plan.Root)
    End Sub

    ''' <summary>
    ''' Sets down the name that each of the items will carry when it comes to its new place:
    ''' when its own name is already taken, a free name instead, so that none is given twice.
    ''' A folder of footage or of sound is given the name of the film it belongs to, kept
    ''' free together with its videoproject.
    ''' </summary>
    Private Shared Sub Named(Plan As FlatMoves.MovePlan, Candidates As List(Of FileSystemInfo))
        Dim Taken As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Try
            For Each Item In New DirectoryInfo(Plan.Root).EnumerateFileSystemInfos()
                Taken.Add(Item.Name)
            Next
        Catch ex As Exception
        End Try
        Dim Following As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each Item In Candidates
            Plan.Movers.Add(Item.FullName)
            If TypeOf Item Is DirectoryInfo Then
                ' A folder that could not be checked has no entry, and is then treated as a plain
                ' folder.
                Try : Plan.Kinds(Item.FullName) = {Document_VideoProject.ClaimsFolder(Item.FullName), Document_AudioProject.ClaimsFolder(Item.FullName)}
                Catch ex As Exception : End Try
            End If
            Dim Finished As String = FinishedName(Item, Plan)
            If Finished <> "" Then
                Dim Whole As String = Path.Combine(Path.GetDirectoryName(Item.FullName), Finished)
                Dim AsFolder As Boolean = TypeOf Item Is DirectoryInfo
                Dim Kept As String = Nothing
                ' A film and its footage folder in the same folder have the same whole name, so
                ' both get the one name chosen for the first of them. Without this they would be
                ' numbered apart and lose their link.
                If Not Following.TryGetValue(Whole, Kept) Then
                    ' The name is kept free both as it is and with ".edit", so the film and its
                    ' videoproject never clash with what is already there.
                    If Taken.Contains(Finished) OrElse Taken.Contains(Finished & ".edit") Then Kept = FreePair(Finished, Taken) _
                            Else Kept = Finished : Taken.Add(Finished) : Taken.Add(Finished & ".edit")
                    Following(Whole) = Kept
                End If
                ' Only a name that changed is written down, so Names holds just the renamed items.
                ' A folder of footage or of sound takes the film's name with ".edit" after it.
                If Not String.Equals(Kept, Finished, StringComparison.Ordinal) Then Plan.Names(Item.FullName) = If(AsFolder, Kept & ".edit", Kept)
            ElseIf Not Taken.Add(Item.Name) Then
                Plan.Names(Item.FullName) = Free(Item.Name, Not TypeOf Item Is DirectoryInfo OrElse FolderKeepsExtension(Item.FullName), Taken)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The name of the film that an item belongs to: for a folder of footage or of sound the
    ''' name of its film, for a film or a recording its own name, and otherwise nothing.
    ''' </summary>
    Private Shared Function FinishedName(Entry As FileSystemInfo, Plan As FlatMoves.MovePlan) As String
        Try
            If TypeOf Entry Is DirectoryInfo Then
                Dim Claims() As Boolean = Nothing
                If Plan.Kinds.TryGetValue(Entry.FullName, Claims) Then
                    If Claims(0) OrElse Claims(1) Then Return ProjectFolders.FileNameOf(Entry.FullName)
                End If
                Return ""
            End If
            Return If(AudioFolder.IsAudioName(Entry.Name) OrElse VideoFolder.IsFilmName(Entry.Name), Entry.Name, "")
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Shared Function Depth(Place As String) As Integer
        Dim N As Integer = 0
        For Each C As Char In Place
            If C = Path.DirectorySeparatorChar Then N += 1
        Next
        Return N
    End Function

    ''' <summary>
    ''' True when a folder holds nothing but housekeeping files, counting the folders inside
    ''' it, however deep, that hold no more than this. A reparse point is never broken into,
    ''' and counts as work.
    ''' </summary>
    Private Shared Function OnlyHousekeeping(Folder As String) As Boolean
        Try
            For Each Item In New DirectoryInfo(Folder).EnumerateFileSystemInfos()
                Dim AsDirectory As DirectoryInfo = TryCast(Item, DirectoryInfo)
                If AsDirectory Is Nothing Then
                    If IsHousekeeping(Item.Name) Then Continue For
                    Return False
                ElseIf AsDirectory.Attributes.HasFlag(FileAttributes.ReparsePoint) OrElse Not OnlyHousekeeping(AsDirectory.FullName) Then
                    Return False
                End If
            Next
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Puts together the account of the one move: what was moved, what took another name,
    ''' what was deleted and what was kept and why, whether the move was carried out to the
    ''' end or called off part of the way.
    ''' </summary>
    Private Shared Sub Say(Plan As FlatMoves.MovePlan, Report As FlatMoves.MoveReport, Name As String, Complaints As List(Of String))
        Dim Outcome As String
        If Report.Canceled Then
            Outcome = If(Report.Moved = 0,
                         Plan.Verb & " was canceled; nothing was moved.",
                         Plan.Verb & " was canceled: " & Count(Report.Moved, "item", "items") & " had been moved into " & Name & " and the rest were left where they were.")
        ElseIf Report.Total = 0 Then
            Outcome = "Deleted " & Count(Report.Deleted, "folder", "folders") & " inside " & Name & " that held nothing."
        Else
            Outcome = "Moved " & Count(Report.Moved, "item", "items") & " up into " & Name & " and deleted " & Count(Report.Deleted, "folder", "folders")
            If Report.Renamed > 0 Then Outcome &= "; " & If(Report.Renamed = 1, "1 was given a new name because its", Report.Renamed.ToString("N0") & " were given new names because their") & " name was taken"
            If Report.Kept.Count > 0 Then Outcome &= "; " & Count(Report.Kept.Count, "folder was", "folders were") & " kept"
            If Report.NotMoved.Count > 0 Then Outcome &= "; " & Count(Report.NotMoved.Count, "item was", "items were") & " left where " & If(Report.NotMoved.Count = 1, "it was", "they were")
            If Plan.Library <> "" Then Outcome &= "; scan the library again to bring it up to date"
            Outcome &= "."
        End If
        Report.Strip = Outcome
        ' Emptied is True only when nothing was kept back, not even items that were hidden or in
        ' Fixed folders.
        Report.Emptied = Not Report.Canceled AndAlso Report.NotMoved.Count = 0 AndAlso Report.Kept.Count = 0 AndAlso
                         Plan.FixedLeft.Count = 0 AndAlso Plan.HiddenLeft = 0
        Dim Lines As New List(Of String)
        For Each Kept In Report.Kept
            Lines.Add("kept folder  " & Kept.Key & "  " & Kept.Value)
        Next
        Lines.Add("DONE  " & Outcome)
        Log(Lines)
        ' A move that went smoothly gives only the status line and no box, because Box stays "".
        If Not Report.Canceled AndAlso Report.Kept.Count = 0 AndAlso Report.NotMoved.Count = 0 AndAlso
           Complaints.Count = 0 Then Return
        Dim Box As New List(Of String)
        Box.Add(Outcome)
        If Report.NotMoved.Count > 0 Then Box.Add("Not moved (still where they were):" & vbCrLf & String.Join(vbCrLf, Report.NotMoved.Take(10).Select(Function(P) "    " & Relative(Plan.Root, P))) &
                                                If(Report.NotMoved.Count > 10, vbCrLf & "    and " & CStr(Report.NotMoved.Count - 10) & " more", ""))
        If Report.Kept.Count > 0 Then
            ' Folders that are kept only because a folder inside them is kept come last, so the
            ' first ten show where things stopped.
            Dim Ordered As List(Of KeyValuePair(Of String, String)) =
                Report.Kept.OrderBy(Function(P) If(P.Value = "holds a folder that is kept", 1, 0)).ToList
            Box.Add("Kept:" & vbCrLf & String.Join(vbCrLf, Ordered.Take(10).Select(Function(P) "    " & Relative(Plan.Root, P.Key) & " (" & P.Value & ")")) &
                                   If(Ordered.Count > 10, vbCrLf & "    and " & CStr(Ordered.Count - 10) & " more", ""))
        End If
        If Complaints.Count > 0 Then Box.Add(String.Join(vbCrLf & vbCrLf, Complaints))
        Box.Add("Every move is in " & LogPath() & ".")
        Report.Box = String.Join(vbCrLf & vbCrLf, Box)
    End Sub

    Private Shared Function Relative(Root As String, Place As String) As String
        Try
            Return FenreVel.Net48.GetRelativePath(Root, Place)
        Catch ex As Exception
            Return Place
        End Try
    End Function

    ''' <summary>
    ''' The plan of one move: where the items are, what they will be called where they go,
    ''' and which folders are to be taken apart.
    ''' </summary>
    Public NotInheritable Class MovePlan
        Public Root As String = ""
        Public Verb As String = "Move All"
        ''' <summary>
        ''' The full paths of the items that are to be moved, in the order in which they move.
        ''' </summary>
        Public ReadOnly Movers As New List(Of String)
        ''' <summary>
        ''' The name that an item carries when it comes to Root, for all whose own name is
        ''' already taken there.
        ''' </summary>
        Public ReadOnly Names As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' The folders that were read and are to be taken apart.
        ''' </summary>
        Public ReadOnly Folders As New List(Of String)
        ''' <summary>
        ''' How many of the folders are to be emptied and deleted.
        ''' </summary>
        Public Emptying As Integer = 0
        ''' <summary>
        ''' How many items were left behind because they were hidden and hidden items are not
        ''' on show.
        ''' </summary>
        Public HiddenLeft As Integer = 0
        ''' <summary>
        ''' The folders that were left alone because what is in them is one thing together.
        ''' </summary>
        Public ReadOnly FixedLeft As New List(Of String)
        ''' <summary>
        ''' True when the drive that holds Root has no Recycle Bin, so that a deleted folder
        ''' is gone for good.
        ''' </summary>
        Public Binless As Boolean = False
        ''' <summary>
        ''' The music library that Root is under, when it is under one at all: only a scan
        ''' brings it up to date after the move.
        ''' </summary>
        Public Library As String = ""
        ''' <summary>
        ''' For each folder that is moved, whether a videoproject and whether an audio project
        ''' claims it.
        ''' </summary>
        Friend ReadOnly Kinds As New Dictionary(Of String, Boolean())(StringComparer.OrdinalIgnoreCase)
    End Class

    ''' <summary>
    ''' How a move ended, or was called off: what was done and what was left untouched, and
    ''' the line that is told when it is done.
    ''' </summary>
    Public NotInheritable Class MoveReport
        Public Total As Integer = 0
        Public Moved As Integer = 0
        Public Renamed As Integer = 0
        Public Deleted As Integer = 0
        Public ReadOnly Kept As New List(Of KeyValuePair(Of String, String))
        ''' <summary>
        ''' The items that should have moved, but did not. They still lie where they were, so
        ''' their folder is not deleted, and they are told of by name.
        ''' </summary>
        Public ReadOnly NotMoved As New List(Of String)
        Public Canceled As Boolean = False
        ''' <summary>
        ''' True when the move went to its end and left nothing behind: every item was moved
        ''' and no folder was kept.
        ''' </summary>
        Public Emptied As Boolean = False
        Public Strip As String = ""
        Public Box As String = ""
    End Class

    ''' <summary>
    ''' Does the whole of a Move All: it plans the moves, asks the person, carries them out,
    ''' deletes the emptied folders, and reports on the end. AfterChange is called once the
    ''' move has been carried out or has failed; Unflatten, when given, is called when the
    ''' move left nothing behind.
    ''' </summary>
    Public Shared Async Sub MoveAll(Folder As String, ShowHidden As Boolean, Owner As Control, AfterChange As Action, Optional Unflatten As Action = Nothing)
        If IsWorking Then MailChecks.Tell("Still moving everything into " & Called(Folder) & "; wait until that is done.") : Return
        Dim Cage As String = WhyNot(Folder)
        If Cage <> "" Then MailChecks.Tell("Nothing was moved: " & UpperFirst(Cage) & ".") : Return
        Volatile.Write(_Underway, True)
        Canceling = False
        Dim Report As MoveReport = Nothing
        Dim Landed As Boolean = False
        ' An error still counts as landed, so AfterChange shows what did change. The Finally
        ' clears Ours and IsWorking before the report is shown, so nothing here is still marked as
        ' under way while the box is open.
        Try : Report = Await Doing(Folder, ShowHidden, Owner) : Landed = Report IsNot Nothing : Catch ex As Exception : Log("FAILED  " & Folder & "  " & ex.Message) : MailChecks.Tell("Move All stopped with an error: " & ex.Message & " Details are in " & LogPath() & ".") : Landed = True : Finally : SyncLock Ours : Ours.Clear() : End SyncLock : Volatile.Write(_Underway, False) : End Try
        Try
            ' Unflatten is called only when the move went to its end and left nothing behind.
            If Report IsNot Nothing Then _Last = Report : MailChecks.Tell(Report.Strip) : If Report.Emptied AndAlso Unflatten IsNot Nothing Then Unflatten()
            If Landed AndAlso AfterChange IsNot Nothing Then AfterChange()
            If Report IsNot Nothing AndAlso Report.Box <> "" Then Reporting.Invoke(Owner, Report.Box)
        Catch : End Try
    End Sub

    ''' <summary>
    ''' Moves the items inside the folder up into the folder above it, and deletes the
    ''' folder, carried out the same way as Move All, without asking again.
    ''' </summary>
    Public Shared Async Sub MoveUp(Folder As String, ShowHidden As Boolean, Owner As Control, AfterChange As Action)
        If IsWorking Then MailChecks.Tell("Still moving what an earlier command asked for; wait until that is done.") : Return
        Dim Cage As String = WhyNotUp(Folder)
        If Cage <> "" Then MailChecks.Tell("Nothing was moved: " & UpperFirst(Cage) & ".") : Return
        Volatile.Write(_Underway, True)
        Canceling = False
        Dim Report As MoveReport = Nothing
        Dim Landed As Boolean = False
        Try
            Dim Plan As MovePlan = Await Task.Run(Function() PlannedUp(Folder, ShowHidden))
            ' A Return here still runs the Finally. Landed stays False, so AfterChange is not
            ' called when nothing was done.
            If Plan.Movers.Count = 0 AndAlso Plan.Emptying = 0 Then MailChecks.Tell("There is nothing in " & Called(Folder) & " to move.") : Return
            Report = Await Carrying(Plan, Owner, ShowHidden)
            Landed = True
        Catch ex As Exception
            Log("FAILED  " & Folder & "  " & ex.Message)
            MailChecks.Tell("Move Contents Up stopped with an error: " & ex.Message & " Details are in " & LogPath() & ".")
            Landed = True
        Finally
            SyncLock Ours : Ours.Clear() : End SyncLock
            Volatile.Write(_Underway, False)
        End Try
        Try
            If Report IsNot Nothing Then _Last = Report : MailChecks.Tell(Report.Strip)
            If Landed AndAlso AfterChange IsNot Nothing Then AfterChange()
            If Report IsNot Nothing AndAlso Report.Box <> "" Then Reporting.Invoke(Owner, Report.Box)
        Catch : End Try
    End Sub

    ''' <summary>
    ''' Looks through the folders, asks the person, and carries out the move; nothing when
    ''' the move does not go ahead.
    ''' </summary>
    Private Shared Async Function Doing(Root As String, ShowHidden As Boolean, Owner As Control) As Task(Of MoveReport)
        Dim Name As String = Called(Root)
        ' This is taken on the calling thread, before the planning goes off it, so the progress
        ' can be posted back to that thread.
        Dim Where As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
        Dim Hold As WorkingHold = Nothing
        Dim Found As New Looking()
        Try
            If Owner IsNot Nothing AndAlso Not Owner.IsDisposed Then Hold = WorkingHold.Over(Owner, AddressOf CancelNow)
            MailChecks.Working("Looking through the folders in " & Name & "...   (Esc cancels)")
            Await Task.Run(Sub() Planning(Found, Root, ShowHidden, Name, Where))
        Finally
            ' This is set before the status line is cleared, and in a Finally, so a progress
            ' message still waiting to be posted never puts "Looking through" back up.
            Found.Over = True
            If Hold IsNot Nothing Then Hold.Dispose()
            Hold = Nothing
        End Try
        MailChecks.Working("")
        If Found.Abandoned Then MailChecks.Tell("Move All was canceled before anything was changed.") : Return Nothing
        If Found.Truncated Then MailChecks.Tell("Nothing was moved: some folders inside " & Name & " are nested more than " & CStr(FlatTree.MostDepth) & " levels deep, so Move All cannot see everything below it.") : Return Nothing
        Dim Plan As MovePlan = Found.Plan
        If Plan.Movers.Count = 0 AndAlso Plan.Emptying = 0 Then MailChecks.Tell("There is nothing in the folders inside " & Name & " to move.") : Return Nothing
        ' Confirming can be set to something else, for example to go ahead without asking.
        If Not Confirming(Owner, Plan) Then Return Nothing
        Return Await Carrying(Plan, Owner, ShowHidden)
    End Function

    ''' <summary>
    ''' Carries out the plan: the items are moved through the Shell, the emptied folders are
    ''' then deleted, and the report of all is given.
    ''' </summary>
    Private Shared Async Function Carrying(Plan As MovePlan, Owner As Control, ShowHidden As Boolean) As Task(Of MoveReport)
        Dim Report As New MoveReport() With {.Total = Plan.Movers.Count}
        Dim Root As String = Plan.Root, Name As String = Called(Root)
        Dim Hold As WorkingHold = Nothing
        Dim Handle As IntPtr = IntPtr.Zero
        Dim Complaints As New List(Of String)
        Try
            If Owner IsNot Nothing AndAlso Not Owner.IsDisposed Then Handle = Owner.FindForm().Handle
        Catch ex As Exception
        End Try

        Try
            Hold = WorkingHold.Over(Owner, AddressOf CancelNow)
            ' Esc pressed before this point ends the move with nothing changed.
            If Canceling Then Report.Canceled = True : Say(Plan, Report, Name, Complaints) : Return Report
            Dim Lines As New List(Of String)
            ' The whole plan is logged before anything moves, so the log shows where each item was
            ' meant to go even when the move stops part of the way.
            Lines.Add("MOVE ALL  into " & Root & "  " & Plan.Movers.Count & " item(s), " & Plan.Folders.Count & " folder(s) read")
            For Each Item In Plan.Movers
                Dim Finished As String = Nothing
                If Not Plan.Names.TryGetValue(Item, Finished) Then Finished = Path.GetFileName(Item)
                Lines.Add("will move  " & Item & "  to  " & Path.Combine(Root, Finished))
            Next
            Log(Lines)
            ' Ours holds the items to move, so CancelNow stops this transfer and no other.
            SyncLock Ours
                Ours.Clear()
                For Each St In Plan.Movers : Ours.Add(St) : Next
            End SyncLock
            If Plan.Movers.Count > 0 Then
                MailChecks.Working("Moving " & Count(Plan.Movers.Count, "item", "items") & " into " & Name & "...   (Esc cancels)")
                Thing_Place.LettingGoOf(Plan.Movers)
                Dim Outcome As Transfers.Outcome = Await ShellFiles.Perform(Handle, ShellFiles.Operations.MoveItems, Plan.Movers, Root,
                                                                            Not Quietly, False, False, True, Plan.Names, False)
                ' Cancel is read from the flag that CancelNow sets, after the transfer has ended.
                Report.Canceled = Canceling
                '  Whatever did not get to the new place still lies where it was, so its folder
                '  stays. A folder of footage or of sound that took another name takes its
                '  projects along.
                Dim Missed As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim NotMoved As New List(Of String)
                For Each Item In Plan.Movers
                    Dim There As String = Nothing
                    ' An item counts as moved when the Shell reports where it landed, or when it
                    ' is no longer at its old place. In the second case its new place is worked
                    ' out from the plan, as it was asked for.
                    If Outcome.Landed.TryGetValue(Item, There) OrElse Not (File.Exists(Item) OrElse Directory.Exists(Item)) Then
                        Missed.Add(Item)
                        If There Is Nothing Then There = Path.Combine(Root,
                                If(Plan.Names.ContainsKey(Item), Plan.Names(Item), Path.GetFileName(Item)))
                        ' The names are compared with case, so a change of case alone counts as a
                        ' new name.
                        If Not Path.GetFileName(There).Equals(Path.GetFileName(Item), StringComparison.Ordinal) Then Report.Renamed += 1
                        Dim Kind() As Boolean = Nothing
                        ' A project folder that took another name has its projects carried along
                        ' to that name, and whatever this reports is shown in the box.
                        If Plan.Kinds.TryGetValue(Item, Kind) AndAlso (Kind(0) OrElse Kind(1)) AndAlso
                           Not Path.GetFileName(There).Equals(Path.GetFileName(Item), StringComparison.Ordinal) Then _
                            Complaints.AddRange(ItemMenu.Carried(Item, There, Kind(0), Kind(1)))
                    Else
                        NotMoved.Add(Item)
                    End If
                Next
                ItemMenu.Landed(Outcome.Landed)
                Thing_Place.KeptAfter(Plan.Movers)
                Report.Moved = Missed.Count
                Report.NotMoved.AddRange(NotMoved)
                Dim Activity As New List(Of String)
                For Each Item In NotMoved
                    Activity.Add("NOT MOVED  " & Item)
                Next
                If Report.Canceled Then Activity.Add("CANCELED  what had moved stays moved; nothing else was moved or deleted")
                If Activity.Count > 0 Then Log(Activity)
            End If
            ' After a cancel, nothing is deleted, even folders that were emptied.
            If Not Report.Canceled Then
                MailChecks.Working("Deleting the emptied folders in " & Name & "...   (Esc cancels)")
                Await Emptied(Plan, Report, Handle, ShowHidden)
            End If
        Finally
            If Hold IsNot Nothing Then Hold.Dispose()
        End Try
        Say(Plan, Report, Name, Complaints)
        Return Report
    End Function

    ''' <summary>
    ''' Deletes, through the Shell, every folder whose items have been moved out and that
    ''' holds nothing but housekeeping files; the others are kept, with the reason why.
    ''' </summary>
    Private Shared Async Function Emptied(Plan As MovePlan, Report As MoveReport, Handle As IntPtr, ShowHidden As Boolean) As Task
        Dim Roots As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim Vanished As New List(Of String)
        For Each Folder In Plan.Folders
            If Not Directory.Exists(Folder) Then Continue For
            Dim Held As New SortedSet(Of String)(StringComparer.Ordinal)
            Dim Kept As New List(Of String)
            Try
                For Each Item In New DirectoryInfo(Folder).EnumerateFileSystemInfos()
                    Dim AsDirectory As DirectoryInfo = TryCast(Item, DirectoryInfo)
                    If AsDirectory Is Nothing AndAlso IsHousekeeping(Item.Name) Then Continue For
                    ' A folder inside this one that was already found empty earlier in this loop
                    ' does not hold this one back, for it is deleted together with it.
                    If AsDirectory IsNot Nothing AndAlso Roots.Contains(Item.FullName) Then Continue For
                    Dim Hidden As Boolean
                    Try
                        Hidden = ((Item.Attributes And FileAttributes.Hidden) <> 0)
                    Catch ex As Exception
                        Hidden = True
                    End Try
                    If AsDirectory IsNot Nothing AndAlso FlatTree.RoleOf(AsDirectory) = FlatTree.FolderRole.Fixed Then
                        Held.Add("holds a folder that stays as it is")
                    ElseIf AsDirectory IsNot Nothing AndAlso Plan.Folders.Contains(Item.FullName, StringComparer.OrdinalIgnoreCase) Then
                        Held.Add("holds a folder that is kept")
                    ElseIf Hidden AndAlso Not ShowHidden Then
                        Held.Add("holds hidden items")
                    Else
                        Kept.Add(Item.Name)
                    End If
                Next
            Catch ex As Exception
                Held.Add("could not be read: " & ex.Message)
            End Try
            If Kept.Count > 0 Then Held.Add("holds something that could not be moved: " & String.Join(", ", Kept.Take(3)) &
                If(Kept.Count > 3, ", and " & (Kept.Count - 3) & " more", ""))
            ' A folder is deletable only when nothing at all holds it. Every reason found is
            ' listed, in sorted order.
            If Held.Count = 0 Then Roots.Add(Folder) Else Report.Kept.Add(New KeyValuePair(Of String, String)(Folder, String.Join("; ", Held)))
        Next
        If Roots.Count = 0 Then Return
        Dim Deleting As New List(Of String)
        '  Only the outermost of the emptied folders are deleted; the ones inside go along.
        For Each Root In Roots
            ' Only the outermost emptied folders are handed to the Shell. With A\B and A\B\C both
            ' empty, only A\B is deleted, and C goes along with it. Adding "" turns the Nothing of
            ' a drive's root into an empty string, which is never in the set.
            If Not Roots.Contains(Path.GetDirectoryName(Root) & "") Then Deleting.Add(Root)
        Next
        Deleting.Sort(StringComparer.OrdinalIgnoreCase)
        Dim StillEmpty As New List(Of String)
        For Each Folder In Deleting
            ' Each folder is looked at again just before it is deleted, because something may have
            ' come into it since it was read. A hidden item or a link counts as work here, so such
            ' a folder is kept.
            If OnlyHousekeeping(Folder) Then StillEmpty.Add(Folder) Else _
                Report.Kept.Add(New KeyValuePair(Of String, String)(Folder, "was given something new to hold"))
        Next
        Deleting = StillEmpty
        If Deleting.Count = 0 Then Return
        ' Ours now holds the folders to delete, so Esc can stop this deletion.
        SyncLock Ours : Ours.Clear() : For Each T In Deleting : Ours.Add(T) : Next : End SyncLock
        Desktop_General.Discarding(Deleting)
        Await ShellFiles.Perform(Handle, ShellFiles.Operations.DeleteItems, Deleting, "", Not Quietly, False, True, False, Nothing, False)
        For Each Folder In Deleting
            ' A folder that is still there after the Shell's delete is listed as kept, and none of
            ' the folders inside it are counted as deleted.
            If Directory.Exists(Folder) Then Report.Kept.Add(New KeyValuePair(Of String, String)(Folder, "could not be deleted")) : Continue For
            ' A deleted folder counts for itself and for every emptied folder under it. Deleting
            ' A\B, with A\B\C also emptied, adds 2 to Deleted.
            For Each Inner In Roots
                If Inner.Equals(Folder, StringComparison.OrdinalIgnoreCase) OrElse
                   Inner.StartsWith(Folder & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
                    Report.Deleted += 1 : Vanished.Add(Inner)
                End If
            Next
        Next
        If Vanished.Count > 0 Then Log(From Root In Vanished Select "deleted folder  " & Root)

    End Function

End Class
