Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing.Drawing2D
Imports FenreVel


Partial Public Class Document_Host
    Inherits Panel
    Implements IHelpTopic

    ' The places that have been walked through forth and so are behind
    ' The places that have been walked through back, most recent first
    ' The depth of the trail
    ' What the trail titles the places with
    ' Whether the host is walking back or forth over the two lists above
    ' The views kept aside, waiting to be shown again
    ' The views of documents opened this session, by their identity
    ' Listens for changes to the files on the disk
    ' The path the host is watching now
    ' Counts the views shown and abandoned, so that late work on an abandoned one can be dropped
    ' The file the showing view let go of while it was being released; empty otherwise
    ' The mode the last view was showing in

    Private Sub Heard_Moved(OldPath As String, NewPath As String)
        ' The file system may report from another thread, so the work is done on the host's own
        If IsDisposed Then Return
        If InvokeRequired Then
            BeginInvoke(Sub() Heard_Moved(OldPath, NewPath))
            Return
        End If
        Followed(OldPath, NewPath)
    End Sub

    Private Sub Heard_Gone(FullPath As String)
        If IsDisposed Then Return
        If InvokeRequired Then
            BeginInvoke(Sub() Heard_Gone(FullPath))
            Return
        End If
        LetGo(FullPath)
    End Sub

    Private Sub Heard_Releasing(FullPath As String)
        ' Waits for the host to let go of the file before the file is moved away
        If IsDisposed Then Return
        If InvokeRequired Then
            ' Invoke rather than BeginInvoke, unlike the other three listeners, so the reporting
            ' thread is blocked until Releasing has returned and the file has been let go.
            Invoke(Sub() Heard_Releasing(FullPath))
            Return
        End If
        Releasing(FullPath)
    End Sub

    Private Sub Heard_Stayed(FullPath As String)
        ' The rollback after a release that went nowhere
        If IsDisposed Then Return
        If InvokeRequired Then
            BeginInvoke(Sub() Heard_Stayed(FullPath))
            Return
        End If
        Stayed(FullPath)
    End Sub

    ''' <summary>Lets go of the showing document when its file, or a folder
    ''' above it, is about to be moved, remembering the file so the document
    ''' can be brought back if the file stays or turns up elsewhere.</summary>
    Public Sub Releasing(FullPath As String)
        Try
            If Current Is Nothing Then Exit Sub
            If Current.Item Is Nothing Then Exit Sub
            ' If the item was never a file, then nothing will be affected by this
            If Current.Item.IsShellItem Then Exit Sub
            ' A view that does not hold its file need not let go of it
            If Not Current.HoldsFile Then Exit Sub
            If Not FileChanges.Within(Current.Item.FullName, FullPath) Then Exit Sub

            ' Regain is set before the close so that it is already in place when the close runs;
            ' it is cleared again if the close is refused.
            Regain = Current.Item.FullName
            ' While Retreating is set, PruneStore skips its kept-apart pass, so the close cannot
            ' add places to the trail.
            Retreating = True
            Try
                If Not CloseDocument(False) Then
                    Regain = ""
                End If
            Finally
                ' Reset in Finally so that a close that throws cannot leave the host stuck in a
                ' walk.
                Retreating = False
            End Try
        Catch ex As Exception
            ' Any failure forgets the released file, so a later Stayed or Followed will not try to
            ' bring it back.
            Regain = ""
        End Try
    End Sub


    ''' <summary>The file that was let go of has stayed where it was, so the
    ''' document is shown again.</summary>
    Public Sub Stayed(FullPath As String)
        ' Only a path at or above the released file brings the document back; any other rollback
        ' is ignored.
        If Regain <> "" AndAlso FileChanges.Within(Regain, FullPath) Then Regained()
    End Sub

    ''' <summary>A file or folder has moved; the showing view, the kept views
    ''' and the trail follow it to its new path.</summary>
    ''' <param name="OldPath"></param>
    ''' <param name="NewPath"></param>
    Public Sub Followed(OldPath As String, NewPath As String)
        Try
            If Current IsNot Nothing Then
                Carried(Current, OldPath, NewPath)

                ' The watched path is rebased before the title is rebuilt, so the watching follows
                ' the file to its new path.
                If FileChanges.Within(Subject, OldPath) Then
                    Watching(FileChanges.Rebased(Subject, OldPath, NewPath))
                End If

                If Current.Item IsNot Nothing Then
                    Strip.Title = Heading(Current, Current.Item)
                    Tipped(If(Current.Item.IsShellItem, "", Current.Item.FullName))
                End If
            End If

            ' A copy is walked, so the loop still works if Parked changes during the walk.
            For Each View In Parked.ToList
                Carried(View, OldPath, NewPath)
            Next

            Rebase(Trail, OldPath, NewPath)
            Rebase(Onward, OldPath, NewPath)

            ' This runs after the trail is rebased, so a released file that moved is reopened at
            ' its new path, not its old one.
            If Regain <> "" AndAlso FileChanges.Within(Regain, OldPath) Then
                Regain = FileChanges.Rebased(Regain, OldPath, NewPath)
                Regained()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Sub Carried(View As Document_Base, OldPath As String, NewPath As String)
        ' A view whose file has moved gets its item pointed at the new path
        Try
            If View Is Nothing OrElse View.IsDisposed OrElse View.Item Is Nothing OrElse
                View.Item.IsShellItem Then Exit Sub

            Dim OriginalName = View.Item.FullName
            ' A shortcut keeps its own path, but Relocated is still called for it below.
            If Not View.Item.IsShortcut AndAlso
            FileChanges.Within(OriginalName, OldPath) Then
                View.Item.Relocate(FileChanges.Rebased(OriginalName, OldPath, NewPath))
            End If
            ' Called for every non-shell view, even one whose item did not lie under the moved
            ' path.
            View.Relocated(OldPath, NewPath)
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Sub Rebase(Places As List(Of String), OldPath As String,
                              NewPath As String)
        For i = 0 To Places.Count - 1
            If FileChanges.Within(Places(i), OldPath) Then
                Places(i) = FileChanges.Rebased(Places(i), OldPath, NewPath)
            End If
        Next
    End Sub

    ''' <summary>The file system no longer has the given path, so all views
    ''' and places that rely on something at or below it are dropped.</summary>
    Public Sub LetGo(FullPath As String)
        Try
            If String.IsNullOrWhiteSpace(FullPath) Then Return
            Forget(FullPath)
            Trail.RemoveAll(Function(x) FileChanges.Within(x, FullPath))
            Onward.RemoveAll(Function(x) FileChanges.Within(x, FullPath))

            ' The subject has just lost its file, so whatever was on its way to it must not
            ' open it again
            If Current IsNot Nothing Then
                ' The watched path is checked as well as the item, because either one may sit
                ' under the path that went.
                Dim Watched As Boolean = FileChanges.Within(Subject, FullPath)
                If Not Watched AndAlso Current.Item IsNot Nothing AndAlso Not Current.Item.IsShellItem Then
                    Watched = FileChanges.Within(Current.Item.FullName, FullPath)
                End If
                If Watched Then
                    ' Bumped before Discard, so work already started for the old view finds a
                    ' different count and drops out.
                    Generation += 1
                    Discard(False, False, False)
                End If
            End If
            ' Runs even when nothing was discarded, because the trail may still have lost places.
            Refit()
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Function Worth(View As Document_Base) As Boolean
        ' Keeps a view only when it wants to be kept, is a file, and has a path to find it by
        Try
            If View Is Nothing OrElse View.IsDisposed OrElse View.KeepsAlive = False Then Return False
            If View.Item Is Nothing OrElse View.Item.IsShellItem Then Return False
            Return Not String.IsNullOrEmpty(View.Item.FullName)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Puts a view among the kept views; the oldest that are not
    ''' kept apart are disposed when more than four are kept.</summary>
    Private Sub Park(View As Document_Base)
        ' Clears out any earlier kept view at or below this path, disposing it, before this view
        ' is added. A view kept apart is not cleared this way.
        Forget(View.Item.FullName)
        Parked.Add(View)
        If View.KeptApart Then
            ' A view kept apart lets go of itself when it vanishes
            AddHandler View.Vanished, AddressOf OnParkedVanished
        End If
        Try
            View.Rested()
        Catch ex As Exception
        End Try

        ' With five views that are not kept apart, the first one added is disposed and four are
        ' left. Views kept apart do not count toward the limit.
        Do While Parked.Where(Function(Held) Not Held.KeptApart).Count > Kept
            ' A view kept apart is never dropped here
            Dim Abandoned = Parked.First(Function(Held) Not Held.KeptApart)
            Parked.Remove(Abandoned)
            Try
                Abandoned.Dispose()
            Catch ex As Exception
            End Try
        Loop
    End Sub

    ''' <summary>Takes back a kept view of the given item, if one is kept,
    ''' dropping kept views that are no longer viewable on the way.</summary>
    Private Function Unparked(Item As FileItem) As Document_Base
        Try

            If Item Is Nothing OrElse Item.IsShellItem OrElse
            String.IsNullOrEmpty(Item.FullName) Then Return Nothing
            ' Scanned down to get the most recently kept
            For i = Parked.Count - 1 To 0 Step -1
                Dim Held = Parked(i)
                ' Removed if no longer viewable
                If Held.IsDisposed OrElse Held.Item Is Nothing Then
                    Parked.RemoveAt(i)
                Else
                    If Keeps(Held, Item) Then
                        ' Taken out before it is returned, so a second call cannot hand out the
                        ' same view again.
                        Parked.RemoveAt(i)
                        Return Held
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>Makes a new view of the given kind.</summary>
    Private Shared Function Built(Kind As Type) As Document_Base
        Try
            ' Gives Nothing when the type is not a Document_Base or cannot be created.
            Return TryCast(Activator.CreateInstance(Kind), Document_Base)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>Whether a kept view stands for the given file. A view kept
    ''' apart never does.</summary>
    Private Shared Function Keeps(Held As Document_Base, Item As FileItem) As Boolean
        If Held.KeptApart Then Return False
        ' Compared without regard to case, so paths that differ only in case count as the same
        ' file.
        Return String.Equals(Held.Item.FullName, Item.FullName, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>The kept view lying at the exact given path, if there
    ''' is one, or nothing if there isn't.</summary>
    Private Function ParkedAt(Where As String) As Document_Base
        If String.IsNullOrEmpty(Where) Then Return Nothing
        Try
            Return Parked.FirstOrDefault(Function(Held) Keeps(Held, New FileItem(Where)))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>Whether a view kept in the host stands behind the given
    ''' file, and so can be put back in just the shape it was left in.</summary>
    ''' <param name="Item"></param>
    ''' <returns></returns>
    Public Function Has(Item As FileItem) As Boolean
        Try
            If Item Is Nothing OrElse Item.IsShellItem OrElse String.IsNullOrEmpty(Item.FullName) Then _
                Return False
            Return Parked.Any(Function(Held) Keeps(Held, Item))
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Drops and disposes each kept view that lives at or below the
    ''' given path, and each that is no longer viewable.</summary>
    Public Sub Forget(FullPath As String)
        If String.IsNullOrEmpty(FullPath) Then Return
        ' The loop goes backward so that RemoveAt keeps the remaining indexes valid.
        For i = Parked.Count - 1 To 0 Step -1
            Dim Held = Parked(i)
            ' This uses PaneDrag.Within, where LetGo uses FileChanges.Within.
            Dim Lost As Boolean = False
            Try
                Lost = Held.IsDisposed OrElse Held.Item Is Nothing OrElse
                       (Not Held.KeptApart AndAlso
                        PaneDrag.Within(Held.Item.FullName, FullPath))
            Catch ex As Exception
                ' A view that throws while it is being checked is treated as lost and disposed.
                Lost = True
            End Try
            If Lost Then
                Parked.RemoveAt(i)
                Try
                    Held.Dispose()
                Catch ex As Exception
                End Try
            End If
        Next
    End Sub

    Public Sub Gone(FullPath As String)
        ' Completely forget about a path, treated as deleted
        If String.IsNullOrEmpty(FullPath) Then Return
        Forget(FullPath)
        ' Unlike LetGo, this leaves the trail alone and does not call Refit.
        If IsShowing(FullPath) OrElse PaneDrag.Within(Subject, FullPath) Then
            ' The subject has just left entirely, so whatever arrives late on it goes
            Generation += 1
            Discard(False, False, False)
        End If
    End Sub

    Public Sub ForgetParked()
        ' Drops the kept views and the stored documents in one. The showing document is
        ' not disposed here.
        For Each Held In Parked.ToList
            Try
                Held.Dispose()
            Catch ex As Exception
            End Try
        Next
        Parked.Clear()
        For Each Held In Store.Values.ToList
            Try
                ' The showing view can also be in the store; it is skipped so that it stays alive.
                If Not ReferenceEquals(Held, Current) Then Held.Dispose()
            Catch ex As Exception
            End Try
        Next
        Store.Clear()
    End Sub

    ''' <summary>The item for a given place: a stored document's item, else a
    ''' kept view's item, else a new item for the path.</summary>
    Private Function ItemFor(Where As String) As FileItem
        Dim Kept As Document_Base = Nothing
        ' Nothing becomes "" because a Dictionary key cannot be Nothing.
        If Store.TryGetValue(If(Where, ""), Kept) AndAlso Not Kept.IsDisposed Then Return Kept.ButterflyItem
        Dim Held = ParkedAt(Where)
        If Held IsNot Nothing Then Return Held.Item
        Return New FileItem(Where)
    End Function

    ''' <summary>The stored document matching the given item, if one is held.</summary>
    Private Function StoredFor(Wanted As FileItem) As Document_Base
        Return If(Wanted Is Nothing, Nothing,
            Store.Values.FirstOrDefault(Function(Held) Held.Matching(Wanted)))
    End Function

    ''' <summary>Weeds out the store: unchanged documents no longer on the
    ''' trail are disposed, changed ones are put back on the trail; kept-apart
    ''' views get a place on the trail too.</summary>
    Private Sub PruneStore()
        For Each Kept As Document_Base In Store.Values.ToList
            Try
                ' Belonging to the current view
                If ReferenceEquals(Kept, Current) Then Continue For
                Dim Path = Kept.Identity
                ' Forgotten already, remove the reference
                If Kept.IsDisposed OrElse Path = "" Then
                    Store.Remove(If(Path, ""))
                ElseIf Trail.Contains(Path, StringComparer.OrdinalIgnoreCase) OrElse
                    Onward.Contains(Path, StringComparer.OrdinalIgnoreCase) Then
                    Continue For
                Else
                    ' A changed document is kept so its changes are not lost
                    If Kept.IsChanged Then
                        ' Putting it on the trail makes the next prune find it there, so its store
                        ' entry is kept. This insert is not trimmed to Remembered.
                        Trail.Insert(0, Path)
                    Else
                        Store.Remove(Path)
                        Headings.Remove(Path)
                        Kept.Dispose()
                    End If
                End If
            Catch ex As Exception
            End Try
        Next

        ' Skipped during a walk back or forth, so the lists that are being walked do not change
        ' under it.
        If Not Retreating AndAlso Not Advancing Then
            For Each Held In Parked.ToList
                Try
                    If Held.IsDisposed Then
                        Parked.Remove(Held)
                        Continue For
                    End If
                    ' Only views kept apart
                    If Held.KeptApart = False Then Continue For
                    Dim Spot = Held.Whereabouts
                    If String.IsNullOrEmpty(Spot) Then Continue For
                    If Trail.Contains(Spot, StringComparer.OrdinalIgnoreCase) OrElse
                        Onward.Contains(Spot, StringComparer.OrdinalIgnoreCase) Then Continue For
                    Trail.Insert(0, Spot)

                    ' Only one place is dropped per insert. If every place has a kept or stored
                    ' view behind it, the trail can grow past Remembered.
                    If Trail.Count > Remembered Then
                        ' Drop the oldest place, other than the one just added, that has no kept
                        ' or stored view behind it
                        Dim Forgotten = Trail.FindIndex(1,
                            Function(Place) ParkedAt(Place) Is Nothing AndAlso
                            Not Store.ContainsKey(Place))
                        If Forgotten >= 0 Then Trail.RemoveAt(Forgotten)
                    End If
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    ''' <summary>The view behind the given identity has lost its file, so it
    ''' is forgotten from every list and the store; if that view is still
    ''' showing, it is discarded too.</summary>
    Private Sub LetGoButterfly(Id As String)
        If String.IsNullOrEmpty(Id) Then Return
        Trail.RemoveAll(Function(Place) Id.Equals(Place, StringComparison.OrdinalIgnoreCase))
        Onward.RemoveAll(Function(Place) Id.Equals(Place, StringComparison.OrdinalIgnoreCase))
        Headings.Remove(Id)

        If Current IsNot Nothing AndAlso
            String.Equals(Current.Identity, Id, StringComparison.OrdinalIgnoreCase) Then
            ' Its file has just gone, so whatever was waiting on it gives up on it now
            Generation += 1
            Discard(False, False, False)
        Else
            Dim Held As Document_Base = Nothing
            ' A stored view is disposed only when it is not the one showing; the showing one is
            ' discarded above instead.
            If Store.TryGetValue(Id, Held) Then
                Store.Remove(Id)
                ' A stored view whose file has gone has nothing left, so it is disposed
                Try
                    Held.Dispose()
                Catch ex As Exception
                End Try
            End If
        End If
        Refit()
    End Sub

    ''' <summary>Asks what should happen to a changed view that is not in
    ''' any file yet; either an outside asker was given, or the user is
    ''' asked.</summary>
    Private Function Asked(Held As Document_Base) As ButterflyAnswer
        ' A given Asking replaces the dialog completely.
        If Asking IsNot Nothing Then Return Asking(Held)
        Select Case MessageBox.Show(FindForm(),
                "Save this as a file?" & vbCrLf & vbCrLf & "It has been changed, and is not in any file yet.",
                "Save as", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            Case DialogResult.Yes
                Return ButterflyAnswer.Save
            Case DialogResult.No
                Return ButterflyAnswer.Discard
        End Select
        ' Closing the box counts as Cancel.
        Return ButterflyAnswer.Cancel
    End Function

    ''' <summary>What path a changed view should be saved to; either an
    ''' outside asker gives the path, or the user picks one, starting in the
    ''' folder of the last file.</summary>
    Private Function Chosen(Held As Document_Base) As String
        ' If Choosing gives Nothing, the result is "", which is treated as a cancel.
        If Choosing IsNot Nothing Then Return If(Choosing(Held), "")
        Dim Folder As String = ""
        Try
            ' GetDirectoryName gives Nothing for a root. Nothing = "" is True, so the check below
            ' falls back to Documents.
            If LastFile <> "" Then Folder = IO.Path.GetDirectoryName(LastFile)
        Catch ex As Exception
        End Try
        If Folder = "" OrElse Not IO.Directory.Exists(Folder) Then
            Folder = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        End If
        Using Dialog As New SaveFileDialog
            Dim Extension As String = Held.Extension
            Dialog.Title = "Save as"
            Dialog.InitialDirectory = Folder
            Dialog.FileName = ItemMenu.NameFor(Folder, IO.Path.GetFileNameWithoutExtension(Held.ButterflyName), Extension)
            Dialog.DefaultExt = Extension.TrimStart("."c)
            ' An extension of ".txt" gives "TXT files|*.txt|All files|*.*".
            Dialog.Filter = If(Extension = "", "All files|*.*",
                Extension.TrimStart("."c).ToUpperInvariant() & " files|*" & Extension & "|All files|*.*")
            Dialog.OverwritePrompt = True
            If Dialog.ShowDialog(FindForm()) <> DialogResult.OK Then Return ""
            Return Dialog.FileName
        End Using
    End Function

    Public Function SaveButterflyAs(View As Document_Base) As Boolean
        ' Writes a view that was never in any file to a file chosen for it, and moves its
        ' places on the trail and its heading over to the new path
        Try
            If View Is Nothing OrElse Not View.IsButterfly Then Return False
            Dim Path = Chosen(View)
            If Path = "" Then Return False
            ' If the write fails, nothing is renamed and the view keeps its old identity.
            If Not View.WriteAsFile(Path) Then Return False
            ' Read before Landed, so the old entries can still be found afterward.
            Dim OldId = View.Identity
            View.Landed(Path)
            ' Only the old entry is removed; the view is not stored again under the new path here.
            Store.Remove(OldId)
            Rename(Trail, OldId, Path)
            Rename(Onward, OldId, Path)
            Dim OldHeading As String = Nothing
            If Headings.TryGetValue(OldId, OldHeading) Then
                Headings.Remove(OldId)
                Headings(Path) = OldHeading
            End If
            If Not View.Item.IsShellItem Then LastFile = View.Item.FullName
            ' If it was the showing view, its title and watching follow the new file
            If ReferenceEquals(Current, View) Then
                Strip.Title = Heading(View, View.Item)
                Tipped(View.Item.FullName)
                Watching(View.Item.FullName)
                Refit()
                RaiseSubjectChanged()
            End If
            ' Renaming can leave the same place twice in a row on the trail; cut out such twins
            For i = Trail.Count - 1 To 1 Step -1
                If String.Equals(Trail(i), Trail(i - 1), StringComparison.OrdinalIgnoreCase) Then _
                    Trail.RemoveAt(i)
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Swaps an old name for a new one wherever it occurs in a
    ''' list of places.</summary>
    Private Shared Sub Rename(Places As List(Of String), Was As String, Now_ As String)
        For i = 0 To Places.Count - 1
            If String.Equals(Places(i), Was, StringComparison.OrdinalIgnoreCase) Then Places(i) = Now_
        Next
    End Sub

    ''' <summary>Saves the showing view that is not in any file yet, once the
    ''' current message has been handled.</summary>
    Private Sub OnViewSaveAsWanted()
        Try
            If IsDisposed OrElse Not IsHandleCreated Then Return
            ' The view is read when the queued call runs, so it saves whatever unfiled view is
            ' showing at that moment, or nothing.
            BeginInvoke(
                Sub()
                    Dim butterfly = ShowingButterfly
                    If butterfly IsNot Nothing Then SaveButterflyAs(butterfly)
                End Sub)
        Catch ex As Exception
        End Try
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' FileChanges is shared, so its handlers must be removed; otherwise they would keep
            ' calling a disposed host.
            RemoveHandler FileChanges.Moved, AddressOf Heard_Moved
            RemoveHandler FileChanges.Gone, AddressOf Heard_Gone
            RemoveHandler FileChanges.Releasing, AddressOf Heard_Releasing
            RemoveHandler FileChanges.Stayed, AddressOf Heard_Stayed
            If Current IsNot Nothing Then
                Try
                    ' The view is quietened and unwielded before its display is removed and it is
                    ' disposed. Site is rebound last, once Current is Nothing.
                    Current.Quieten()
                Catch ex As Exception
                End Try
                Unwielded()
                Try
                    Controls.Remove(Current.Display)
                Catch ex As Exception
                End Try
                Try
                    Current.Dispose()
                Catch ex As Exception
                End Try
                Current = Nothing
                Site.Rebind(Nothing, AddressOf ThingUnder)
            End If
            ForgetParked()
            Ears.Dispose()
            Holding.Dispose()
            Tips.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>Whether the showing view may be left.</summary>
    Public Function MayLeave() As Boolean
        If Current Is Nothing OrElse Current.IsDisposed Then Return True
        Return Current.MayLeave
    End Function

    ''' <summary>Saves the showing view to its file if it has changes to
    ''' keep; a view not in any file yet is not saved in place.</summary>
    Public Function SaveIfDirty() As Boolean
        If Current Is Nothing Then Return True
        ' A view that refuses to be left makes the save fail.
        If Not Current.MayLeave() Then Return False
        ' A view that is not in any file yet counts as saved, so it is never written in place.
        If Not Current.IsDirty OrElse Current.IsButterfly Then Return True
        Return Current.SaveDocument()
    End Function

    ''' <summary>Rebuilds the mode row and marks the current mode.</summary>
    Public Sub RefreshModes()
        Try
            ' In Edit mode the strip is left as it is.
            If Current Is Nothing OrElse CurrentMode = DocumentMode.Edit Then Return
            BuildModeTabs(Current)
            Strip.Mark(CurrentMode)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Asks the showing view to take on a given mode if
    ''' the view offers it</summary>
    Public Sub UseMode(Mode As DocumentMode)
        If Current IsNot Nothing AndAlso Current.OfferedModes.Contains(Mode) Then SetMode(Mode)
    End Sub

    ''' <summary>Whether the showing view stands for the given file and may
    ''' be handed over.</summary>
    Public Function CanGive(FullPath As String) As Boolean
        Try
            Return IsShowing(FullPath) AndAlso Not Current.KeptApart _
                AndAlso Not Current.IsButterfly AndAlso Not Current.IsDisposed
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Hands over the showing view of the given file, if it can
    ''' be given, else nothing.</summary>
    Private Function Given(FullPath As String) As Document_Base
        If Not CanGive(FullPath) Then Return Nothing
        ' Captured before Discard, so the view can still be handed back afterward.
        Dim Giving = Current
        ' Bumped so that late work for the view being handed over is dropped here.
        Generation += 1

        Using HoldingStill()
            Discard(True, False, True)
        End Using
        Return Giving
    End Function

    ''' <summary>Takes on a view handed over from elsewhere, so the file does
    ''' not have to be opened again.</summary>
    Private Function Taken(Going As Document_Base,
                        Item As FileItem) As Task(Of Boolean)
        ' As in Park, earlier kept views at this path are cleared before the view is added.
        Forget(Item.FullName)
        Parked.Add(Going)
        Return OpenDocument(Item, Nothing, Going)
    End Function

    ''' <summary>Whether the document shown here stands behind the given
    ''' path.</summary>
    Public Function IsShowing(FullPath As String) As Boolean
        Return Current IsNot Nothing AndAlso Current.Item IsNot Nothing AndAlso
               Not String.IsNullOrEmpty(FullPath) AndAlso
               String.Equals(Current.Item.FullName, FullPath, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Removes all mode tabs, such as when there is
    ''' no current document or it has no modes</summary>
    Private Sub ClearModeTabs()
        Strip.Clear()
    End Sub

    ''' <summary>Builds the mode tabs for the given view from its facets
    ''' and the modes it offers.</summary>
    Private Sub BuildModeTabs(View As Document_Base)
        Dim Holds As IList(Of Facet) = Nothing
        Try
            Holds = View.Facets
        Catch ex As Exception
        End Try
        ' Facets take over the strip, and the modes are shown beside them only when
        ' FacetsWithModes is set.
        If Holds IsNot Nothing AndAlso Holds.Count > 0 Then
            If View.FacetsWithModes Then
                Dim DrawnModes = View.OfferedModes
                Strip.OfferBoth(
                    If(DrawnModes, Array.Empty(Of DocumentMode)()), Function(Mode) Mode.ToString, Holds)
                Strip.Mark(CurrentMode)
            Else
                'Facets alone make the strip
                Strip.OfferFacets(Holds)
            End If
            Strip.MarkFacet(View.FacetNow)
            Return
        End If
        'Without facets the strip shows the modes alone
        Dim Modes = View.OfferedModes
        Strip.Offer(If(Modes, Array.Empty(Of DocumentMode)()), Function(Mode) Mode.ToString)
    End Sub

    ''' <summary>A mode that was chosen</summary>
    Private Sub Strip_ModeChosen(Mode As DocumentMode) Handles Strip.ModeChosen
        SetMode(Mode)
    End Sub

    ''' <summary>A facet that was chosen, and ought to be applied</summary>
    Private Sub Strip_FacetChosen(Key As String) Handles Strip.FacetChosen
        If Current IsNot Nothing Then Current.ApplyFacet(Key)
    End Sub

End Class
