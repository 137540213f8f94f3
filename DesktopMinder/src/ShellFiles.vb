Imports System.IO
Imports System.Threading

''' <summary>
''' Copies, moves and deletes files and folders as the Windows shell's file operation does: one
''' transfer at a time through <see cref="Transfers"/>, twins already at the destination settled by
''' <see cref="Duplicates"/>, a clash asked about (or numbered away), deletes sent to the Recycle Bin
''' where the drive has one, and torrents under the items let go of first and told afterwards. It
''' also says which folders may be changed at all.
''' </summary>
Public NotInheritable Class ShellFiles

    ''' <summary>The work of a transfer. Copy and Move are the same as CopyItems and MoveItems.</summary>
    Public Enum Operations
        CopyItems
        MoveItems
        DeleteItems
        Copy = CopyItems
        Move = MoveItems
    End Enum

    ' How long an answer of CanModify is kept, in milliseconds.
    Private Const Moment As Long = 3000
    Private Shared ReadOnly Probed As New Dictionary(Of String, KeyValuePair(Of String, Long))(StringComparer.OrdinalIgnoreCase)
    ' Torrents let go of before a transfer, until the transfer has told them how it went.
    Private Shared ReadOnly Held As New List(Of KeyValuePair(Of String(), Torrenting.ShellHold))

    Private Sub New()
    End Sub

#Region "What may be changed"

    ' The folders of Windows and of installed programs, which are not changed from here.
    Private Shared Function Protected_() As IEnumerable(Of String)
        Return {Environment.SpecialFolder.Windows, Environment.SpecialFolder.ProgramFiles,
                Environment.SpecialFolder.ProgramFilesX86, Environment.SpecialFolder.System}.
            Select(Function(F) Environment.GetFolderPath(F)).Where(Function(F) F <> "").
            Select(Function(F) F.TrimEnd(Path.DirectorySeparatorChar))
    End Function

    ''' <summary>Whether the item is one of the protected folders or lies in one.</summary>
    Public Shared Function InProtected(FullPath As String) As Boolean
        If String.IsNullOrWhiteSpace(FullPath) Then Return False
        Try
            Dim Full As String = Path.GetFullPath(FullPath).TrimEnd(Path.DirectorySeparatorChar)
            Return Protected_().Any(Function(P) Full.Equals(P, StringComparison.OrdinalIgnoreCase) OrElse
                                        Full.StartsWith(P & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase))
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Whether the folder is a protected one, or lies in one.</summary>
    Public Shared Function IsProtected(Folder As String) As Boolean
        Return InProtected(Folder)
    End Function

    ''' <summary>Whether things may be made, changed and taken away in the folder.</summary>
    Public Shared Function CanModify(Folder As String) As Boolean
        Return WhyNot(Folder) = ""
    End Function

    ''' <summary>Why nothing may be changed in the folder, as a sentence, or "" when it may.</summary>
    Public Shared Function WhyNot(Folder As String) As String
        If String.IsNullOrWhiteSpace(Folder) Then Return "There is no folder to change."
        Dim Key As String = Folder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Dim At As Long = Environment.TickCount
        SyncLock Probed
            Dim Kept As KeyValuePair(Of String, Long)
            If Probed.TryGetValue(Key, Kept) AndAlso At - Kept.Value < Moment AndAlso At >= Kept.Value Then Return Kept.Key
        End SyncLock
        Dim Why As String = Probe(Folder)
        SyncLock Probed
            If Probed.Count > 1024 Then Probed.Clear()
            Probed(Key) = New KeyValuePair(Of String, Long)(Why, At)
        End SyncLock
        Return Why
    End Function

    Private Shared Function Probe(Folder As String) As String
        Dim Name As String = Path.GetFileName(Folder.TrimEnd(Path.DirectorySeparatorChar))
        If Name = "" Then Name = Folder
        Try
            If Not Directory.Exists(Folder) Then Return Name & " is not there."
            If InProtected(Folder) Then Return Name & " belongs to Windows or to an installed program, so it is not changed here."
            Dim Drive As New DriveInfo(Path.GetPathRoot(Path.GetFullPath(Folder)))
            If Drive.DriveType = DriveType.CDRom Then Return Name & " is on a disc, which cannot be written to."
            ' A file made and gone at once says whether the folder takes new things.
            Using Trial As New FileStream(Path.Combine(Folder, "~dm" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".tmp"),
                                          FileMode.CreateNew, FileAccess.Write, FileShare.None, 1, FileOptions.DeleteOnClose)
            End Using
            Return ""
        Catch ex As UnauthorizedAccessException
            Return "You do not have permission to change " & Name & "."
        Catch ex As Exception
            Return Name & " cannot be written to: " & ex.Message
        End Try
    End Function

#End Region

#Region "The Recycle Bin"

    ''' <summary>Whether the item's drive has a Recycle Bin: a drive fixed in this PC (under Mono the
    ''' bin is the stand-in, the user's Trash).</summary>
    Public Shared Function Recyclable(FullPath As String) As Boolean
        If String.IsNullOrWhiteSpace(FullPath) OrElse (Environment.OSVersion.Platform <> PlatformID.Win32NT AndAlso Environment.OSVersion.Platform <> PlatformID.Unix) Then Return False
        Try
            Return New DriveInfo(Path.GetPathRoot(Path.GetFullPath(FullPath))).DriveType = DriveType.Fixed
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Whether there are items and every one of them can go to the Recycle Bin.</summary>
    Public Shared Function AllRecyclable(Paths As IEnumerable(Of String)) As Boolean
        Return Paths IsNot Nothing AndAlso Paths.Any() AndAlso Paths.All(AddressOf Recyclable)
    End Function

    ''' <summary>Whether a delete for good was asked for: Shift held with the delete.</summary>
    Public Shared Function ForGoodAsked() As Boolean
        Return (Control.ModifierKeys And Keys.Shift) = Keys.Shift
    End Function

    ''' <summary>The line under a delete question that says where the items go.</summary>
    Public Shared Function DeleteNote(Paths As IEnumerable(Of String)) As String
        Dim Many As Boolean = Paths IsNot Nothing AndAlso Paths.Skip(1).Any()
        If AllRecyclable(Paths) Then Return If(Many, "They go to the Recycle Bin, and can be brought back from there.", "It goes to the Recycle Bin, and can be brought back from there.")
        Return If(Many, "There is no Recycle Bin for them, so they are deleted for good.", "There is no Recycle Bin for it, so it is deleted for good.")
    End Function

    ''' <summary>Says on the strip what went to the Recycle Bin.</summary>
    Public Shared Sub SentToBin(Paths As IEnumerable(Of String))
        If Paths Is Nothing Then Return
        Dim Gone As List(Of String) = Paths.Where(Function(P) Not (File.Exists(P) OrElse Directory.Exists(P))).ToList()
        If Gone.Count = 0 Then Return
        MailChecks.TellFromAnywhere(If(Gone.Count = 1, "Put " & Path.GetFileName(Gone(0)) & " in the Recycle Bin.",
                                       "Put " & Gone.Count.ToString() & " items in the Recycle Bin."))
    End Sub

#End Region

#Region "Torrents"

    ''' <summary>Lets go of the torrents downloading under the items, so they can be moved; the
    ''' transfer that moves them tells the torrents how it went.</summary>
    Public Shared Async Function LetGoOfTorrents(Owner As IntPtr, Paths As IEnumerable(Of String)) As Task
        Dim Asked As String() = If(Paths, Array.Empty(Of String)()).ToArray()
        If Asked.Length = 0 OrElse Not Torrenting.HoldsAny(Asked) Then Return
        Dim Hold As Torrenting.ShellHold = Await Torrenting.LetGoUnderAsync(Asked, Control.FromHandle(Owner))
        If Hold Is Nothing Then Return
        SyncLock Held
            Held.Add(New KeyValuePair(Of String(), Torrenting.ShellHold)(Asked, Hold))
        End SyncLock
    End Function

    ' The holds taken for these items, by LetGoOfTorrents or now.
    Private Shared Async Function HoldsFor(Owner As IntPtr, Paths As String()) As Task(Of List(Of Torrenting.ShellHold))
        Dim Taken As New List(Of Torrenting.ShellHold)
        SyncLock Held
            For Each One In Held.Where(Function(H) H.Key.Intersect(Paths, StringComparer.OrdinalIgnoreCase).Any()).ToList()
                Taken.Add(One.Value)
                Held.Remove(One)
            Next
        End SyncLock
        If Taken.Count = 0 AndAlso Torrenting.HoldsAny(Paths) Then
            Dim Hold As Torrenting.ShellHold = Await Torrenting.LetGoUnderAsync(Paths, Control.FromHandle(Owner))
            If Hold IsNot Nothing Then Taken.Add(Hold)
        End If
        Return Taken
    End Function

#End Region

#Region "The transfer"

    ''' <summary>
    ''' Copies, moves or deletes the items, queued behind every transfer asked for before.
    ''' </summary>
    ''' <param name="Owner">The window that asked.</param>
    ''' <param name="Operation">What is done.</param>
    ''' <param name="Paths">The items.</param>
    ''' <param name="Target">The folder they go into; "" for a delete.</param>
    ''' <param name="ShowProgress">Whether the strip tells of it.</param>
    ''' <param name="ForGood">A delete skips the Recycle Bin.</param>
    ''' <param name="NoConfirmation">Nothing more is asked: the caller asked already.</param>
    ''' <param name="RenameOnCollision">An item whose name is taken at the target gets the next free
    ''' name, such as "Notes (2).txt", instead of a question.</param>
    ''' <param name="Names">New names for the items at the target, by their paths; may be Nothing.</param>
    ''' <param name="FilesOnly">A folder among the items is left out.</param>
    Public Shared Async Function Perform(Owner As IntPtr, Operation As Operations, Paths As IEnumerable(Of String), Target As String,
                                         ShowProgress As Boolean, ForGood As Boolean, NoConfirmation As Boolean,
                                         RenameOnCollision As Boolean, Names As IDictionary(Of String, String),
                                         FilesOnly As Boolean) As Task(Of Transfers.Outcome)
        Dim Items As String() = If(Paths, Array.Empty(Of String)()).Where(Function(P) Not String.IsNullOrWhiteSpace(P)).
                                   Where(Function(P) Not FilesOnly OrElse Not Directory.Exists(P)).ToArray()
        Dim Deleting As Boolean = Operation = Operations.DeleteItems
        Dim Holds As List(Of Torrenting.ShellHold) = If(Operation = Operations.CopyItems, New List(Of Torrenting.ShellHold),
                                                        Await HoldsFor(Owner, Items))
        Dim Verb As String = If(Deleting, "Deleting", If(Operation = Operations.MoveItems, "Moving", "Copying"))
        Dim Into As String = If(Deleting, "", Path.GetFileName(If(Target, "").TrimEnd(Path.DirectorySeparatorChar)))
        Dim Made As New Transfers.Job(Verb, Items.Length, Into, Deleting, Items)
        Dim Ended As Transfers.Outcome = Await Transfers.Run(Made,
            Sub(Job, Outcome)
                If Deleting Then
                    Remove(Job, Outcome, Items, ForGood)
                Else
                    Carry(Job, Outcome, Items, Target, Operation = Operations.CopyItems, ForGood, RenameOnCollision, Names)
                End If
            End Sub)
        For Each Hold As Torrenting.ShellHold In Holds
            Torrenting.ShellWorkDone(Hold, Items, Deleting, Ended.Landed)
        Next
        Return Ended
    End Function

    ' Deletes each item, to the Recycle Bin when it can go there and was not asked to go for good.
    Private Shared Sub Remove(Job As Transfers.Job, Outcome As Transfers.Outcome, Items As String(), ForGood As Boolean)
        For Each Item As String In Items
            If Job.Canceled Then Exit For
            Job.Current = Path.GetFileName(Item)
            Try
                Dim Binned As Boolean = Not ForGood AndAlso Recyclable(Item)
                If Directory.Exists(Item) Then
                    If Binned Then
                        FenreVel.ToRecycleBin(Item)
                    Else
                        Directory.Delete(Item, True)
                    End If
                ElseIf File.Exists(Item) Then
                    If Binned Then
                        FenreVel.ToRecycleBin(Item)
                    Else
                        File.SetAttributes(Item, FileAttributes.Normal)
                        File.Delete(Item)
                    End If
                End If
            Catch ex As Exception
                Outcome.Failed(Item) = ex.Message
            End Try
            Job.Done += 1
        Next
    End Sub

    ' Copies or moves each item into the target, under its new name when one is given.
    Private Shared Sub Carry(Job As Transfers.Job, Outcome As Transfers.Outcome, Items As String(), Target As String,
                             Copying As Boolean, ForGood As Boolean, RenameOnCollision As Boolean, Names As IDictionary(Of String, String))
        Directory.CreateDirectory(Target)
        ' Items already there as twins are settled first: dropped from a copy, given up by a move.
        Dim Twins As Duplicates.Settled = Duplicates.Settle(If(Copying, Operations.CopyItems, Operations.MoveItems), Items, Target, ForGood,
                                                            Sub(Bin) Remove(Job, New Transfers.Outcome, Bin.ToArray(), False), Function() Job.Canceled)
        For Each Pair In Twins.Landed
            Outcome.Landed(Pair.Key) = Pair.Value
        Next
        For Each Item As String In Twins.Remaining
            If Job.Canceled Then Exit For
            Job.Current = Path.GetFileName(Item)
            Try
                Dim Into As String = Nothing
                If Not Twins.Targets.TryGetValue(Item, Into) Then Into = Target
                Dim Name As String = Nothing
                If Names Is Nothing OrElse Not Names.TryGetValue(Item, Name) OrElse String.IsNullOrWhiteSpace(Name) Then Name = Path.GetFileName(Item.TrimEnd(Path.DirectorySeparatorChar))
                Dim Landing As String = Path.Combine(Into, Name)
                ' A folder going into a folder of its name is merged into it, as the shell does.
                Dim Merging As Boolean = Directory.Exists(Item) AndAlso Directory.Exists(Landing)
                If String.Equals(Path.GetFullPath(Landing), Path.GetFullPath(Item), StringComparison.OrdinalIgnoreCase) Then
                    ' An item copied onto itself becomes its copy beside it; one moved onto itself stays.
                    If Not Copying Then Outcome.Landed(Item) = Landing : Continue For
                    Landing = Free(Landing)
                    Merging = False
                ElseIf RenameOnCollision AndAlso (File.Exists(Landing) OrElse Directory.Exists(Landing)) Then
                    Landing = Free(Landing)
                    Merging = False
                ElseIf Not Merging AndAlso (File.Exists(Landing) OrElse Directory.Exists(Landing)) Then
                    If Not Replaces(Job, Name, Into) Then
                        Outcome.Failed(Item) = "skipped: " & Name & " is there already"
                        Continue For
                    End If
                    If Directory.Exists(Landing) Then Directory.Delete(Landing, True) Else File.Delete(Landing)
                End If
                If Directory.Exists(Item) Then
                    Try
                        Folder(Item, Landing, Copying, False)
                    Catch Clash As IOException When Merging
                        ' A file inside is there already.
                        If Not Replaces(Job, Name, Into) Then
                            Outcome.Failed(Item) = "skipped: " & Name & " is there already"
                            Continue For
                        End If
                        Folder(Item, Landing, Copying, True)
                    End Try
                ElseIf Copying Then
                    File.Copy(Item, Landing)
                Else
                    File.Move(Item, Landing)
                End If
                Outcome.Landed(Item) = Landing
            Catch ex As Exception
                Outcome.Failed(Item) = ex.Message
            End Try
            Job.Done = Math.Min(Job.Count, Job.Done + 1)
        Next
    End Sub

    ' Copies or moves a folder, into a folder of that name if there is one.
    Private Shared Sub Folder(Item As String, Landing As String, Copying As Boolean, Overwrite As Boolean)
        If Copying Then
            FileIO.FileSystem.CopyDirectory(Item, Landing, Overwrite)
        Else
            FileIO.FileSystem.MoveDirectory(Item, Landing, Overwrite)
        End If
    End Sub

    ' The first free name beside the one given: "Notes.txt", then "Notes (2).txt" and on.
    Private Shared Function Free(Wanted As String) As String
        Dim Folder As String = Path.GetDirectoryName(Wanted)
        Dim Stem As String = Path.GetFileNameWithoutExtension(Wanted)
        Dim Extension As String = Path.GetExtension(Wanted)
        Dim Number As Integer = 2
        Dim Made As String = Wanted
        Do While File.Exists(Made) OrElse Directory.Exists(Made)
            Made = Path.Combine(Folder, Stem & " (" & Number.ToString() & ")" & Extension)
            Number += 1
        Loop
        Return Made
    End Function

    ' Asks, on the window's own thread, whether what is at the target is replaced.
    Private Shared Function Replaces(Job As Transfers.Job, Name As String, Into As String) As Boolean
        Dim Answer As Boolean = False
        Dim Question As String = "There is already something called " & Name & " in " & Path.GetFileName(Into) & "." & vbCrLf & vbCrLf &
                                 "Replace it with the one being " & Job.Verb.ToLowerInvariant() & "? No leaves it, and skips this one."
        Job.Waiting = True
        Try
            If Job.Asker Is Nothing Then
                Answer = ItemMenu.Confirming.Invoke(Question, Job.Verb)
            Else
                Job.Asker.Send(Sub() Answer = ItemMenu.Confirming.Invoke(Question, Job.Verb), Nothing)
            End If
        Finally
            Job.Waiting = False
        End Try
        Return Answer
    End Function

#End Region

End Class
