Imports FenreVel

Partial Public Class Desktop_General
    Inherits Desktop_Base

#Region " Variables "

    ' The folder this desktop stands for.
    ' The tabs this desktop belongs to.
    ' The drive panes found gone at the last check, so a pane is closed only once its
    ' drive has been gone two checks in a row.
    ' While set, nothing is remembered.
    ' True once the launchers and tabs are in place.
    ' The host control of every opened document.
    ' Set once the desktop is active; while True, a change of pane is listed and remembered.
    ' Every desktop built and not yet closed
    ' The open floating drive panes, keyed by their drive key
    ' The standard launchers' looks.
    ' Standard-launcher looks put aside by a forget-layout.
    ' Waits out a press on a pane, so a press can be told from a drag.
    ' The pane of the press being judged.
    ' The tick the pane was pressed at.
    ' The drive launchers this desktop keeps, put back when it is built.
    ' Standard launchers this desktop has closed though a desktop has them open by default.
    ' Standard launchers this desktop has opened though a desktop has them closed by default.
    ' The standard launchers a desktop has closed by default.
    ' Marks a file as a .dm library

#End Region

#Region " Document Area "
    Private Sub DocumentArea_Resize(sender As Object, e As EventArgs) Handles DocumentArea.Resize
        ' The document area was resized; re-place the buttons on it.
        Replace_()
    End Sub

    Private Sub DocumentArea_Move(sender As Object, e As EventArgs) Handles DocumentArea.Move
        ' The document area was moved; re-place the buttons on it.
        Replace_()
    End Sub
#End Region

#Region " Events "

    Private Sub Panes_SelectionChanged(sender As Object, e As EventArgs) Handles Panes.SelectionChanged
        ' A launcher was opened or closed; remember the desktop's panes, and
        ' rebuild the recycle bin if it's showing
        Dim F = TryCast(FindForm(), Frame)
        If F IsNot Nothing Then F.PlaceButtons()
        ' Before the desktop is awake, a change of pane is neither listed nor saved.
        If Awake Then Listing()
        If Awake Then Remember()
        ' The recycle bin is rebuilt only while it is showing.
        If Recycled.Visible Then Recycled.Rebuild()
    End Sub
#End Region

#Region " Management "

    ' Opens or closes a standard launcher on this desktop, and remembers the choice.
    Public Sub Keep(Pane As FileViewer, Wanted As Boolean)
        ' A pane with no name can't be recorded in Dropped or Raised, so it is left alone.
        If Pane Is Nothing OrElse Pane.Name = "" Then Return
        Furnish()
        Dim Held = PanelFor(Pane)
        If Held IsNot Nothing Then
            Held.OnStrip = Wanted
            Decided(Pane.Name, Wanted)
            Remember()
        End If
    End Sub

    ' Notes a launcher decision against what a desktop has by default.
    Private Sub Decided(ByVal Named As String, ByVal Wanted As Boolean)
        ' A name is taken out of both lists first, so it is never in both. Only a choice that
        ' differs from the default is stored. For a launcher in Asleep, Wanted=True adds it to
        ' Raised, while Wanted=False leaves it in neither list.
        Dropped.Remove(Named)
        Raised.Remove(Named)
        If Wanted <> Born(Named) Then
            If Wanted Then
                Raised.Add(Named)
            Else
                Dropped.Add(Named)
            End If
        End If
    End Sub

    ' Whether a desktop has this launcher open by default
    Public Shared Function Born(ByVal Named As String) As Boolean
        Return Not Asleep.Contains(Named, StringComparer.OrdinalIgnoreCase)
    End Function

    ' Whether this desktop has this launcher open
    Private Function Wants(ByVal Named As String) As Boolean
        ' Dropped is checked first. Decided never leaves a name in both lists, so the order only
        ' matters if the lists are filled some other way.
        If Dropped.Contains(Named) Then Return False
        If Raised.Contains(Named) Then Return True
        Return Born(Named)
    End Function

    ' Whether this pane is a launcher offered on the desktop right now
    Public Function Keeps(ByVal Pane As FileViewer) As Boolean
        Furnish()
        Dim Held = PanelFor(Pane)
        Return Held IsNot Nothing AndAlso Held.OnStrip
    End Function

    ' The standard-launcher strips this desktop offers its user, each with whether it is open.
    Public Function StandardTabs() As List(Of KeyValuePair(Of String, Boolean))
        Dim Shown As New List(Of KeyValuePair(Of String, Boolean))
        Dim Standard = AllPanes
        For Each Panel As FenreVel.SlidePanel In Panes.Panels
            ' A strip is listed only if it holds a pane from AllPanes, so drive panes never appear
            ' here.
            If Panel.Controls.OfType(Of FileViewer)().FirstOrDefault(Function(V) Standard.Contains(V)) IsNot Nothing Then Shown.Add(New KeyValuePair(Of String, Boolean)(Panel.Caption, Panel.OnStrip))
        Next
        Return Shown
    End Function

    ' Opens or closes a standard-launcher strip, without the strip having to be the active one.
    Public Sub ShowStandardTab(ByVal Caption As String, ByVal Shown As Boolean)
        Dim Standard = AllPanes
        For Each Panel As FenreVel.SlidePanel In Panes.Panels
            If String.Equals(Panel.Caption, Caption, StringComparison.OrdinalIgnoreCase) Then
                Dim Pane = Panel.Controls.OfType(Of FileViewer)().FirstOrDefault(Function(V) Standard.Contains(V))
                ' Only the first strip with this caption is tried. If it holds no standard pane,
                ' nothing changes.
                If Pane Is Nothing Then Exit For
                Keep(Pane, Shown)

                Return
            End If
        Next
    End Sub

    ' Closes every open launcher; then remembers this desktop's panes.
    Public Sub CloseAllLaunchers()
        Furnish()
        Using New Held(Me)
            ' The keys are copied first because DismissFolderPane changes FolderPanes, and a
            ' dictionary can't be changed while it is being walked.
            For Each K In FolderPanes.Keys.ToArray()
                DismissFolderPane(K)
            Next
            For Each Closable In ClosableStandard()
                Dim Held = PanelFor(Closable)
                If Held IsNot Nothing Then
                    Held.OnStrip = False
                    Decided(Closable.Name, False)
                End If
            Next
        End Using
        ' The desktops are saved here, after every launcher is closed.
        Remember()
    End Sub

    ' Offers each launcher this desktop prefers, and then puts back the drive
    ' launchers it kept, if they are still there.
    Friend Sub ApplyKept()
        For Each Pane In AllPanes
            If Pane IsNot Nothing AndAlso Pane.Name <> "" Then
                Dim Held = PanelFor(Pane)
                If Held IsNot Nothing Then Held.OnStrip = Wants(Pane.Name)
            End If
        Next
        For Each K In Kept.ToArray()
            ' A kept drive launcher whose folder is absent and not remote is not shown, but it
            ' stays in Kept.
            If Volumes.IsRemote(K) OrElse IO.Directory.Exists(K) Then ShowFolderPane(K, True)
        Next
    End Sub

    ' The SlidePanel that holds the given launcher pane.
    Private Function PanelFor(ByVal Pane As FileViewer) As FenreVel.SlidePanel
        Return Panes.Panels.FirstOrDefault(Function(P) P.Controls.Contains(Pane))
    End Function

    ' Remember this desktop's panes. Nothing is saved while the desktop is being furnished.
    Private Sub Remember()
        If Not Furnishing Then
            Try
                Using FenreVel.Ledger.Timing("desktops remembered")
                    If MyDesktops IsNot Nothing Then MyDesktops.SaveDesktops(False)
                End Using
            Catch ex As Exception
            End Try
        End If
    End Sub

    ' Closes the drive panes under the given paths. A forget-layout sets Deliberate,
    ' which also drops the looks kept for them and the drive launchers kept under them.
    Private Sub PanesGone(ByVal Gone As IList(Of String), ByVal Deliberate As Boolean)
        ' Blank paths are ignored, and a list with no real path does nothing.
        Dim Names = Gone.Where(Function(P) Not String.IsNullOrWhiteSpace(P)).ToList()
        If Names.Count = 0 Then Return

        ' Close every floating-launch pane that shows a drive that's gone
        Dim Closing As New List(Of String)
        ' The keys are copied for the same reason as the loop above: CloseFolderPane removes from
        ' FolderPanes.
        For Each K In FolderPanes.Keys.ToArray()
            Dim Path = K
            ' Only the part after the first "@" is the path: "x@D:\Work" is checked as "D:\Work".
            ' A key with no "@" is the path itself.
            Dim At = K.IndexOf("@"c)
            If At >= 0 Then Path = K.Substring(At + 1)
            ' This is a prefix match, so a gone "D:\" closes every pane whose path starts with it.
            If Names.Any(Function(P) Path.StartsWith(P, StringComparison.OrdinalIgnoreCase)) Then Closing.Add(K)
        Next
        If Closing.Count > 0 Then
            Using New Held(Me)
                For Each K In Closing
                    CloseFolderPane(K)
                Next
            End Using
        End If

        If Deliberate Then
            ' Strip off the look of the dropped launcher
            Dim Lost = False
            For Each K In Looks.Keys.ToArray()
                Dim Name = K
                Dim At = K.IndexOf("@"c)
                If At >= 0 Then Name = K.Substring(At + 1)
                ' Looks are matched on the whole name after "@", not on a prefix as panes are.
                If Names.Any(Function(P) Name.Equals(P, StringComparison.OrdinalIgnoreCase)) Then
                    Looks.Remove(K)
                    Forgotten.Add(K)
                    Lost = True
                End If
            Next

            ' Strip out floating launchers that belong to missing drives
            If Kept.RemoveAll(Function(K) Names.Any(Function(P) K.StartsWith(P, StringComparison.OrdinalIgnoreCase))) > 0 OrElse Lost Then Remember()
        End If
    End Sub

    ' Closes the drive panes when they've been gone two checks in a row, so a
    ' momentary blink doesn't close anything.
    Private Sub Missing_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Missing.Tick
        Try
            ' With nothing built or no drive panes, the old misses are dropped, so a later pane
            ' under the same key can't be closed after a single miss.
            If IsDisposed OrElse Not Built OrElse FolderPanes.Count = 0 Then
                MissedOnce.Clear()
                Return
            End If
            Dim Done As New List(Of String)
            For Each K In FolderPanes.Keys.ToArray()
                ' A pane is closed only when its folder is found gone on two ticks in a row. Gone
                ' on tick 1 puts the key in MissedOnce; back on tick 2 takes it out; gone again on
                ' tick 2 closes it.
                If Not FolderIsGone(K) Then
                    MissedOnce.Remove(K)
                ElseIf MissedOnce.Contains(K) Then
                    Done.Add(K)
                Else
                    MissedOnce.Add(K)
                End If
            Next
            If Done.Count = 0 Then Return

            Using New Held(Me)
                For Each K In Done
                    ' The key leaves MissedOnce, so a pane opened again under that key starts with
                    ' no misses.
                    MissedOnce.Remove(K)
                    CloseFolderPane(K)
                Next
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ' Whether a floating-launch drive's folder is gone
    Private Shared Function FolderIsGone(ByVal Key As String) As Boolean
        Try
            Dim Path = Key
            Dim At = Key.IndexOf("@"c)
            If At >= 0 Then Path = Key.Substring(At + 1)
            ' Paths starting with "::" and remote paths are never counted as gone. A check that
            ' throws also counts as present, so an error never closes a pane.
            If String.IsNullOrWhiteSpace(Path) OrElse Path.StartsWith("::", StringComparison.Ordinal) Then Return False
            If Volumes.IsRemote(Path) Then Return False
            Return Not IO.Directory.Exists(Path)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' Closes a drive pane and takes it off the panes.
    Private Sub CloseFolderPane(ByVal Key As String)
        Dim Pane As FenreVel.SlidePanel = Nothing
        If FolderPanes.TryGetValue(Key, Pane) Then
            FolderPanes.Remove(Key)
            Dim Index = Panes.IndexOf(Pane)
            ' A pane no longer in Panes only loses its dictionary entry.
            If Index >= 0 Then Panes.RemovePanel(Index)
            If Awake Then Remember()
        End If
    End Sub

    Private Shared Function FolderName(ByVal FullPath As String) As String
        ' The name a launcher shows; a drive keeps its given name.
        If Volumes.IsDrive(FullPath) Then Return Volumes.TitleOf(FullPath)

        Dim Folder As String = FullPath.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        Dim Name = IO.Path.GetFileName(Folder)
        ' "C:\Data\Sub\" gives "Sub". When GetFileName finds no name, the trimmed path is shown
        ' instead.
        Return If(Name = "", Folder, Name)
    End Function


    ' The settled form of a folder's path, so the same place isn't held twice over
    ' under two spellings.
    Private Shared Function Settled(ByVal FullPath As String) As String
        Try
            ' A drive letter on its own means the root of that drive.
            If FullPath.Length = 2 AndAlso FullPath(1) = ":"c AndAlso Char.IsLetter(FullPath(0)) Then Return FullPath & IO.Path.DirectorySeparatorChar
            ' TrimEnd is not done on a root, which would wipe out the directory
            ' separator that makes a drive's root itself.
            Dim Resolved = IO.Path.GetFullPath(FullPath)
            ' A root comes back as it is ("C:\"). Any other folder loses its trailing separator:
            ' "C:\Data\" becomes "C:\Data".
            If String.Equals(Resolved, IO.Path.GetPathRoot(Resolved), StringComparison.OrdinalIgnoreCase) Then Return Resolved
            Return Resolved.TrimEnd(IO.Path.DirectorySeparatorChar)
        Catch ex As Exception
            ' A path that can't be resolved is returned unchanged.
            Return FullPath
        End Try
    End Function

    ' Saves every changed document, then hides them all.
    Public Overrides Sub HideAll()
        ' A copy of the list is walked, so the loop is unaffected if the list changes while it
        ' runs.
        For Each Viewer In ViewList.ToList()
            Viewer.SaveIfDirty()
        Next
        MyBase.HideAll()
    End Sub

    ' Closes every opened document
    Public Overrides Sub TerminateAll()
        ' Apps are not closed here.
        For Each Child In ViewList.ToList()
            ' Apps stay open; every other document is closed.
            If TypeOf Child.CurrentDocument IsNot Document_App Then Child.CloseDocument(False)
            ' Disposed of now, not the next time it's brought up.
            Child.ForgetParked()
        Next

        MyBase.TerminateAll()
    End Sub

#End Region

#Region " Properties "

    ' The width of the launcher panes.
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property LauncherWidth As Integer
        Get
            Return Panes.Width
        End Get
    End Property

    ' The screen rectangle of the document area
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property DocumentBand As Rectangle
        Get
            ' Rectangle.Empty stands for no band until the area has a handle.
            If DocumentArea Is Nothing OrElse Not DocumentArea.IsHandleCreated Then Return Rectangle.Empty
            ' Found through the desktop, which has not moved: under Mono a window just moved learns
            ' where it is on the screen only later.
            Return New Rectangle(PointToScreen(DocumentArea.Location), DocumentArea.Size)
        End Get
    End Property

    ' The drive launchers this desktop has open, as their saved
    ' keys, joined by "|".
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property OpenFolders As String
        Get
            Furnish()
            Dim Kept As New List(Of String)
            For Each P In FolderPanes
                ' Keys with "@" are never saved, and neither is a pane missing from Panes or not
                ' open. The result looks like "C:\Data|D:\Work".
                If P.Key.Contains("@") Then Continue For
                Dim At = Panes.IndexOf(P.Value)
                If At < 0 Then Continue For
                If Panes.OpenIndices.Contains(At) Then Kept.Add(P.Key)
            Next
            Return String.Join("|", Kept)
        End Get
        Set(ByVal Paths As String)
            ' Nothing is treated as empty, and empty entries are skipped. An entry that throws is
            ' skipped alone, so the rest still open.
            Dim Names = (If(Paths, "")).Split({"|"}, StringSplitOptions.RemoveEmptyEntries)
            For Each N In Names
                Dim TheFolder = N.Trim()
                Try
                    If TheFolder = "" Then Continue For
                    ' A folder neither remote nor present is skipped, not opened.
                    If Volumes.IsRemote(TheFolder) OrElse IO.Directory.Exists(TheFolder) Then
                        ShowFolderPane(TheFolder, True)
                    End If
                Catch ex As Exception
                End Try
            Next
        End Set
    End Property

    ' The launchers this desktop has open, as their captions, joined by ",".
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property OpenLaunchers As String
        Get
            Furnish()
            ' Indices outside the panel list are dropped, not looked up.
            Dim L = Panes.OpenIndices.Where(Function(I) I >= 0 AndAlso I < Panes.Panels.Count).Select(Function(I) Panes.Panels(I).Caption)
            Return String.Join(",", L)
        End Get
        Set(ByVal Indexes As String)
            ' Opens the launchers named in the list, by their captions rather than by
            ' position. A name with no pane behind it is skipped.
            If String.IsNullOrWhiteSpace(Indexes) Then Return

            Furnish()
            Dim Open As New List(Of Integer)
            For Each N In Indexes.Split({","c}, StringSplitOptions.None)
                Dim Name = PaneNames.Current(N.Trim())
                ' A pane named by index, meaningless once a pane can appear or go away.
                If Name = "" OrElse Integer.TryParse(Name, Nothing) Then Continue For
                For J = 0 To Panes.Panels.Count - 1
                    If Panes.Panels(J).Caption.Equals(Name, StringComparison.OrdinalIgnoreCase) Then
                        ' A caption named twice is opened once. Only the first pane with that
                        ' caption counts.
                        If Not Open.Contains(J) Then Open.Add(J)
                        Exit For
                    End If
                Next
            Next

            ' When no name matched a pane, OpenOnly is not called, and the open set is left
            ' unchanged.
            If Open.Count > 0 Then Panes.OpenOnly(Open)
        End Set
    End Property

#End Region

    Private Sub Replace_()
        Dim F = TryCast(FindForm(), Frame)
        If F IsNot Nothing Then F.PlaceButtons()
    End Sub

#Region "The background image"

    Public Sub ShowSettings()
        OpenSettings()
    End Sub

    ' Puts a background image on this desktop, as a name or as the full path of a
    ' picture. One from outside the desktop's folder is copied into it first; if the
    ' copy fails, it is worn where it stands.
    Public Sub Wear(ByVal NameOrPath As String)
        ' Nothing is treated as no name.
        Dim Which = If(NameOrPath, "")
        If IsOutside(Which) Then
            Dim Copied = KeptCopyOf(Which)
            ' When the copy fails, the outside path is worn as it stands.
            If Copied <> "" Then Which = Copied
        End If
        BackgroundImageName = Which
        BackgroundImage = DesktopDefinition.ResolveBackgroundImage(BackgroundImageName)
        Invalidate(True)
        Remember()
        ' Old copies other than the one worn now are removed.
        DropOwnCopies(BackgroundImageName)
    End Sub

    ' Whether this desktop's background is a picture it reads in from outside its folder.
    Public Function WearsOutsidePicture() As Boolean
        Return IsOutside(BackgroundImageName)
    End Function

    ' Whether the given picture is an existing file outside this desktop's folder.
    Private Function IsOutside(ByVal NameOrPath As String) As Boolean
        Try
            ' With no desktop folder, nothing counts as outside.
            If String.IsNullOrWhiteSpace(NameOrPath) OrElse _DesktopFolder Is Nothing Then Return False
            If Not IO.File.Exists(NameOrPath) Then Return False
            ' GetDirectoryName gives Nothing for a root path, which is compared here as "".
            Return Not DesktopDefinition.SameFolder(If(IO.Path.GetDirectoryName(NameOrPath), ""), _DesktopFolder.FullName)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' Deletes the hidden background copies kept in the desktop's folder, except the given one.
    Private Sub DropOwnCopies(ByVal Except As String)
        Try
            If _DesktopFolder Is Nothing OrElse Not IO.Directory.Exists(_DesktopFolder.FullName) Then Return
            ' Files matching these stems that are not hidden are left in place.
            For Each Stem In {"Background.*", OlderKeptName & ".*"}
                For Each Left As String In IO.Directory.GetFiles(_DesktopFolder.FullName, Stem)
                    Try
                        ' Don't touch the file about to be worn.
                        If Except <> "" AndAlso String.Equals(IO.Path.GetFullPath(Left), IO.Path.GetFullPath(Except), StringComparison.OrdinalIgnoreCase) Then Continue For
                        ' Only hidden files are copies kept by this desktop.
                        If (IO.File.GetAttributes(Left) And IO.FileAttributes.Hidden) = 0 Then Continue For
                        ' Attributes are cleared first, because File.Delete fails on a read-only
                        ' file.
                        IO.File.SetAttributes(Left, IO.FileAttributes.Normal)
                        IO.File.Delete(Left)
                    Catch ex As Exception
                    End Try
                Next
            Next
        Catch ex As Exception
        End Try
    End Sub

    ' Wears a picture as this desktop's background, keeping a copy of it in the
    ' desktop's folder when it lies outside it.
    Public Sub WearCopyOf(ByVal Picture As String)
        Try
            If String.IsNullOrEmpty(Picture) OrElse Not IO.File.Exists(Picture) Then Return

            ' A file that can't be read as a picture
            Using TestImage = DesktopDefinition.ResolveBackgroundImage(Picture)
                If TestImage Is Nothing Then
                    SuperMessages.MsgBox("That file could not be read as a picture.", "Desktop Background", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return
                End If
            End Using

            ' A picture already in the folder is worn where it stands.
            If Not IsOutside(Picture) Then
                Wear(Picture)
            Else
                Dim Copied = KeptCopyOf(Picture)
                If Copied = "" Then
                    SuperMessages.MsgBox("Could not keep a copy of that picture in the desktop's folder.", "Desktop Background", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Return
                End If
                Wear(Copied)
            End If
        Catch ex As Exception
            SuperMessages.MsgBox("Could not use that picture as the background:" & vbCrLf & vbCrLf & ex.Message, "Desktop Background", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ' A copy of a picture kept inside this desktop's folder, to be the background.
    Private Function KeptCopyOf(ByVal Picture As String) As String
        Try
            ' "" means no copy was made, and both callers treat it as failure.
            If _DesktopFolder Is Nothing Then Return ""

            IO.Directory.CreateDirectory(_DesktopFolder.FullName)
            ' The picture is read before the old copies go, in case it is one of them.
            Dim Bytes = IO.File.ReadAllBytes(Picture)
            ' Every hidden copy goes here, the current one included. The bytes read above survive
            ' this, so the new copy can be written from them.
            DropOwnCopies("")
            ' The copy's name keeps the picture's extension and adds KeptEnding, so
            ' "C:\Pics\sky.jpg" becomes "Background.jpg.dm" in the desktop's folder. That name
            ' matches the "Background.*" stem DropOwnCopies searches.
            Dim Destination = IO.Path.Combine(_DesktopFolder.FullName, "Background" & IO.Path.GetExtension(Picture) & KeptEnding)
            IO.File.WriteAllBytes(Destination, Bytes)
            ' The copy is hidden, which marks it as one kept by this desktop.
            IO.File.SetAttributes(Destination, IO.File.GetAttributes(Destination) Or IO.FileAttributes.Hidden)
            Return Destination
        Catch ex As Exception
            Return ""
        End Try
    End Function

#End Region

    ' The desktop that contains the given control, or failing that, the active desktop
    ' in any open window.
    Public Shared Function Around(ByVal Owner As Control) As Desktop_General
        Dim C As Control = Owner
        ' The nearest desktop among the control's parents wins over any active desktop.
        Do While C IsNot Nothing
            Dim T = TryCast(C, Desktop_General)
            If T IsNot Nothing Then Return T
            C = C.Parent
        Loop
        Try
            ' A failure while searching the open windows ends the search with Nothing.
            For Each OpenForm In Application.OpenForms.OfType(Of Frame)()
                Dim Found = TryCast(OpenForm.Desktops?.Active, Desktop_General)
                If Found IsNot Nothing Then Return Found
            Next
        Catch ex As Exception
        End Try

        Return Nothing
    End Function

End Class
