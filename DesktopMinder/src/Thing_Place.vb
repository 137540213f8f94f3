Imports FenreVel

''' <summary>
''' A folder shown as an item. Drops onto it are checked by Takes and carried out by Take. Both go
''' through Intent to choose copy, move or link.
''' </summary>
Public Class Thing_Place : Inherits Thing_Base


#Region "Constructing"

    Public Overridable ReadOnly Property Path As String

    Protected ReadOnly Rules As FileViewer
    Protected CopiedAs As Dictionary(Of String, String) = Nothing
    Public Sub New(ByVal Path As String, Optional ByVal Pane As FileViewer = Nothing)
        ' A missing path is stored as "", so every check below tests Path = "" rather than
        ' Nothing.
        _Path = If(Path Is Nothing, "", Path)
        Rules = Pane
    End Sub

#End Region

#Region "Interface"

    Public Overrides ReadOnly Property Caption As String
        Get
            'Its caption is its folder's name
            If Path = "" Then Return "Folder"

            Dim Name As String =
                IO.Path.GetFileName(Path.TrimEnd(IO.Path.DirectorySeparatorChar))

            If Name <> "" Then Return Name
            Return Path
        End Get
    End Property

    Public Overrides Function Menu_For(ByVal Context As MenuContext) As Menu_Basic
        If Path = "" OrElse Not IO.Directory.Exists(Path) Then Return New Menu_Context
        ' A folder inside a protected location gets a menu that can neither change nor rename it.
        Dim WasInside As Boolean = ShellFiles.InProtected(Path)
        Dim Ctrl As Control = Context.Owner

        ' A folder with no describer of its own uses the one for unknown kinds.
        Return If(Document_Type_Registry.DescriberFor(New FileItem(Path)),
                  Document_Type_Registry.DescriberFor(FileKind.Unknown)).Menu_For(
            New MenuContext({Path}, Ctrl, Context.AfterChange) With {
                .OnOpen = Sub(One) Desktop_General.Around(Ctrl)?.TryOpenInline(New FileItem(One)),
                .CanChange = Not WasInside, .CanRename = Not WasInside, .View = Context.View})
    End Function

#End Region

#Region "Take"

    'Can a handover be put down here, and in which ways?
    Public Overrides Function Takes(ByVal Load As Handover, ByVal Held As Keys) As Landing
        ' An empty load is refused before the folder is looked at.
        If Load Is Nothing OrElse Load.Documents.Count = 0 Then Return Landing.No("Nothing to drop")
        'Only a folder is a place to put things (the folder may have vanished)
        If Path = "" OrElse Not IO.Directory.Exists(Path) Then Return Landing.No("There is no such folder")

        If Not ShellFiles.CanModify(Path) Then Return Landing.No(ShellFiles.WhyNot(Path))
        Dim Refusal As String = ClosedFolders.WhyNot(Path, Load)
        If Refusal <> "" Then Return Landing.No(Refusal)

        Dim Giving As DragDropEffects
        If Rules IsNot Nothing Then
            Dim No As String = Rules.WhyNotTake(Load)
            If No <> "" Then Return Landing.No(No)
        End If
        Giving = Intent(Load, Path, Held, Rules)
        ' Items that are not files, such as a selection, can only be written down as new files, so
        ' they can only be copied.
        If Load.HasButterflies AndAlso Not Load.HasFiles _
            AndAlso Giving <> DragDropEffects.Copy Then _
            Return Landing.No("A selection can only be copied")
        ' The source states which effects it allows. Holding Shift on a source that forbids moving
        ' lands here.
        If Load.HasFiles AndAlso (Giving And Load.Allowed) = 0 Then _
            Return Landing.No(If(Giving = DragDropEffects.Move,
                   "These can only be linked or copied out of where they are",
                   "These cannot be dropped like that"))
        If Load.HasFiles Then
            'Never into (or anywhere inside of) one of the moved files
            If Giving <> DragDropEffects.Link Then
                For Each F As String In Load.Files()
                    If PaneDrag.Swallows(F, Path) Then Return Landing.No(
                        IO.Path.GetFileName(F.TrimEnd(IO.Path.DirectorySeparatorChar)) &
                        " can't be put inside itself")
                Next
            End If

            'Moving something into the same folder it is already in does nothing,
            'nor does a drop there with neither Shift nor Ctrl held
            If PaneDrag.Settles(Load.Leaving) = PaneDrag.Settles(Path) _
                AndAlso (Giving = DragDropEffects.Move OrElse
                         (Held And (Keys.Shift Or Keys.Control)) = 0) Then _
                    Return Landing.No("Already in this folder")
            'Moving out of a folder needs that folder to be changeable
            If Giving = DragDropEffects.Move AndAlso Load.Leaving <> "" _
                AndAlso Not ShellFiles.CanModify(Load.Leaving) Then _
                    Return Landing.No(ShellFiles.WhyNot(Load.Leaving))
        End If


        Return Landing.Yes(Giving, "")
    End Function

    'What does a drop of the Load onto the ToFolder mean? Preferably what the
    'user holds, then what the Pane decides
    Public Shared Function Intent(ByVal Load As Handover, ByVal ToFolder As String,
                               ByVal Held As Keys,
                               Optional ByVal Pane As FileViewer = Nothing) As DragDropEffects
        ' Items from the settings shortcuts are always copied, whatever keys are held.
        If Load IsNot Nothing AndAlso SettingsShortcuts.Holds(Load.Leaving) _
            Then Return DragDropEffects.Copy

        ' Ctrl+Shift together means link, Ctrl alone copy, Shift alone move.
        Dim Copy As Boolean = (Held And Keys.Control) = Keys.Control,
            Move As Boolean = (Held And Keys.Shift) = Keys.Shift
        If Copy AndAlso Move Then Return DragDropEffects.Link
        If Copy Then Return DragDropEffects.Copy
        If Move Then Return DragDropEffects.Move


        'Let the viewer - if there is one - decide what a drop now means
        If Pane IsNot Nothing AndAlso Pane.DropDefault.HasValue _
            Then Return Pane.DropDefault.Value

        ' When every file launches something and the source allows linking, the drop makes
        ' shortcuts to them.
        If Load IsNot Nothing AndAlso Load.HasFiles _
            AndAlso (Load.Allowed And DragDropEffects.Link) <> 0 _
            AndAlso Load.Files().All(AddressOf Shortcuts.Launches) _
            Then Return DragDropEffects.Link

        If Load IsNot Nothing AndAlso Load.HasButterflies AndAlso Not Load.HasFiles _
            Then Return DragDropEffects.Copy


        ' A source that forbids moving but allows copying is copied rather than refused.
        If Load IsNot Nothing AndAlso Load.HasFiles AndAlso
            (Load.Allowed And DragDropEffects.Move) = 0 AndAlso
            (Load.Allowed And DragDropEffects.Copy) <> 0 _
            Then Return DragDropEffects.Copy


        Return DragDropEffects.Move
    End Function

    'Called for each item that was written down here
    Protected Overridable Sub AfterWritten(ByVal FullPath As String)

    End Sub

    'Names for the copies that land in the folder of their originals,
    'or Nothing if there are none
    Private Function BesideNames(ByVal Load As Handover,
                               ByVal Sources As IEnumerable(Of String)) _
        As Dictionary(Of String, String)
        Dim By As Dictionary(Of String, String) = Nothing
        ' One set of taken names serves all sources, so two copies never get the same name. Case
        ' is ignored, as in Windows file names.
        Dim NameHeld As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ' Any failure ends the scan, and the names found so far are still returned.
        Try
            Dim Folder As String = PaneDrag.Settles(Path)
            ' When the whole load leaves this folder, every source is beside its copy. Otherwise
            ' each source's parent is compared.
            Dim Moving As Boolean = Load.Leaving <> "" _
                AndAlso PaneDrag.Settles(Load.Leaving) = Folder

            For Each From As String In Sources
                Dim Beside As Boolean = Moving
                If Not Beside Then
                    Dim Parent As String = IO.Path.GetDirectoryName(
                                        From.TrimEnd(IO.Path.DirectorySeparatorChar))
                    Beside = Not String.IsNullOrEmpty(Parent) _
                        AndAlso PaneDrag.Settles(Parent) = Folder
                End If

                If Beside Then
                    Dim AsName As String = CopyNames.For_(Path, From, NameHeld)
                    If AsName <> "" Then
                        ' The dictionary is made only on the first name, so Nothing means no copy
                        ' needs renaming.
                        If By Is Nothing Then _
                            By = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        By(From) = AsName
                    End If
                End If
            Next
        Catch ex As Exception
        End Try

        Return By
    End Function

    'Tell the watcher that these files are being let go of
    Public Shared Sub LettingGoOf(ByVal Sources As IEnumerable(Of String))
        For Each From As String In Sources
            FileChanges.LettingGo(From)
        Next
    End Sub
    'Tell the watcher that those of these files that still exist are kept
    Public Shared Sub KeptAfter(ByVal Sources As IEnumerable(Of String))
        For Each From As String In Sources
            ' Each item has its own Try, so one bad path does not stop the rest. A source that was
            ' moved away no longer exists and is not reported as kept.
            Try
                If IO.File.Exists(From) OrElse IO.Directory.Exists(From) _
                    Then FileChanges.Kept(From)
            Catch ex As Exception
            End Try
        Next
    End Sub

    'Drop Shortcut-like Items - appropriately Linked - into the ToFolder
    Public Shared Sub Linked(ByVal Sources As IEnumerable(Of String), ByVal ToFolder As String)
        Dim Links As New List(Of KeyValuePair(Of String, String))


        For Each From As String In Sources
            'A shortcut is linked to by its target
            Dim Launch As String = From
            If Shortcuts.IsShortcut(From) Then
                Dim Target As String = Shortcuts.TargetOf(From)
                ' A shortcut with an unreadable target is linked to as itself.
                If Target <> "" Then Launch = Target
            End If

            If IsWebShortcut(Launch) Then
                'An Internet Shortcut is copied instead
                Try
                    Dim [To] As String = Naming(Launch, ToFolder, Ending:=".url")
                    ' Naming chose a name that did not exist, but File.Copy throws if one has
                    ' appeared since. That failure is swallowed and the item skipped.
                    If [To] <> "" Then IO.File.Copy(Launch, [To])
                Catch ex As Exception
                End Try
                Continue For
            End If

            Dim Link As String = Naming(Launch, ToFolder)
            ' A source that cannot be named gets no link and no message.
            If Link <> "" Then Links.Add(New KeyValuePair(Of String, String)(Link, Launch))
        Next
        'Create the Links whose Name can still be taken
        If Links.Count > 0 Then Shortcuts.Create(Links)
    End Sub

    'Is it a Web shortcut, meaning an Internet Shortcut (An Extension of ".url")?
    Private Shared Function IsWebShortcut(ByVal FullPath As String) As Boolean
        Try
            ' A ".url" path that does not exist is linked like any other file.
            Return IO.Path.GetExtension(FullPath).
                Equals(".url", StringComparison.OrdinalIgnoreCase) _
                AndAlso IO.File.Exists(FullPath)
        Catch ex As Exception
            Return False
        End Try
    End Function

    'Name the Link in the ToFolder as that of the source, discerning duplicates
    Private Shared Function Naming(ByVal Source As String, ByVal ToFolder As String,
                                   Optional ByVal Ending As String = ".lnk") As String
        Try
            Dim Name As String = IO.Path.GetFileNameWithoutExtension(Source)
            ' A folder path ending in a separator has no name without the extension, hence the
            ' fallback.
            If Name = "" Then Name =
                IO.Path.GetFileName(Source.TrimEnd(IO.Path.DirectorySeparatorChar))
            'A Name may need no invalid characters
            For Each Invalid As Char In IO.Path.GetInvalidFileNameChars()
                ' For example "a:b" becomes "a-b".
                Name = Name.Replace(Invalid, "-"c)
            Next
            Name = Name.Trim()
            If Name = "" Then Return ""

            'The Link gets taken for: "Name.lnk", then "Name - Shortcut.lnk", and
            'thereafter "Name - Shortcut (2).lnk" etc.
            Dim Candidate As String = IO.Path.Combine(ToFolder, Name & Ending)
            If Not IO.File.Exists(Candidate) Then Return Candidate
            Candidate = IO.Path.Combine(ToFolder, Name & " - Shortcut" & Ending)
            If Not IO.File.Exists(Candidate) Then Return Candidate
            ' After "Name.lnk", "Name - Shortcut.lnk" and "(2)" to "(99)" are all taken, "" is
            ' returned and that source is skipped.
            For i As Integer = 2 To 99
                Candidate = IO.Path.Combine(ToFolder, Name & " - Shortcut (" & i & ")" & Ending)
                If Not IO.File.Exists(Candidate) Then Return Candidate
            Next
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Protected Shared Sub Told(ByVal Load As Handover)
        If Load Is Nothing OrElse Load.Again Is Nothing Then Exit Sub

        Try
            ' A failing callback must not stop the drop, so AfterChange still runs.
            Load.Again.Invoke()
        Catch ex As Exception
        End Try
    End Sub

    'Put the Load down here (Copy, Link or Move)
    Public Overrides Async Sub Take(ByVal Load As Handover, ByVal Held As Keys,
                                    ByVal Context As MenuContext)
        ' Conditions are checked again because the folder or the load may have changed since the
        ' hover.
        Dim Giving As Landing = Takes(Load, Held)
        If Not Giving.Allowed Then Exit Sub
        Dim Owner As IntPtr = IntPtr.Zero
        Try
            ' The owner handle stays zero when there is no form or no Context.
            Owner = Context.Owner.FindForm().Handle
        Catch ex As Exception
        End Try

        'Anything which is not a file - for instance an item of a compressed file -
        'is written down here first
        For Each Written In Load.Butterflies
            Dim Written_To As String = Written.Written(Path)
            If Written_To = "" Then
                SuperMessages.MsgBox("Could not put that down in " & Caption & ".",
                    "Drop", MessageBoxButtons.OK, MessageBoxIcon.Warning)

            Else
                AfterWritten(Written_To)

            End If
        Next

        'All cut or copied files, moved or copied in the background
        Dim Sources As String() =
            Load.Files.Where(Function(F) IO.File.Exists(F) OrElse IO.Directory.Exists(F)).ToArray()
        If Sources.Length > 0 Then
            ' Cut files dropped as a copy are moved, which spends the cut.
            Dim What As DragDropEffects =
                If(Load.Cut AndAlso Giving.Effect = DragDropEffects.Copy,
                    DragDropEffects.Move, Giving.Effect)
            Dim Expanded As Boolean = False
            If What = DragDropEffects.Copy Then _
                Sources = VideoFolder.CopySources(Sources, Expanded).ToArray()

            ' Numbered only takes effect for copies (see Moved).
            Dim Numbered As Boolean = Expanded OrElse Sources.Any(AddressOf VideoFolder.IsOriginal)
            ' Moves never rename, so no names are kept for them.
            CopiedAs = If(What = DragDropEffects.Copy, BesideNames(Load, Sources), Nothing)
            Await Thing_Place.Moved(Owner, What, Sources, Path, Load.Cut, Numbered, CopiedAs)
        End If


        ' This runs after the transfer finishes, even when nothing was transferred.
        Told(Load)
        If Context IsNot Nothing Then Context.AfterChange?.Invoke()
    End Sub

    'Link, move or copy the Sources into the ToFolder
    Private Shared Async Function Moved(ByVal Owner As IntPtr, ByVal Effect As DragDropEffects,
                                        ByVal Sources As String(), ByVal ToFolder As String,
                                        ByVal Spent As Boolean,
                                        Optional ByVal Numbered As Boolean = False,
                                        Optional ByVal Names As IDictionary(Of String, String) = Nothing) As Task
        ' Links skip the watcher notices and leave the clipboard as it is.
        If Effect = DragDropEffects.Link Then
            Linked(Sources, ToFolder)
            Return
        End If

        If Effect = DragDropEffects.Move Then
            ' The watcher is told before the move starts. Afterwards, sources that failed to move
            ' and still exist are reported as kept.
            Await ShellFiles.LetGoOfTorrents(Owner, Sources)
            LettingGoOf(Sources)
        End If

        Dim Result As Transfers.Outcome = Await ShellFiles.Perform(Owner,
            If(Effect = DragDropEffects.Copy, ShellFiles.Operations.Copy, ShellFiles.Operations.Move),
            Sources, ToFolder, True, False, False,
            Numbered AndAlso Effect = DragDropEffects.Copy,
            If(Effect = DragDropEffects.Copy, Names, Nothing), False)

        If Effect = DragDropEffects.Move Then
            ItemMenu.Landed(Result.Landed)
            KeptAfter(Sources)
        End If
        If Effect = DragDropEffects.Copy Then
            ItemMenu.Unmarked(Result.Landed.Values)
        End If

        'A cut that has been moved is spent
        If Spent AndAlso Effect = DragDropEffects.Move Then
            Try
                Clipboard.Clear()
            Catch ex As Exception
            End Try
        End If
    End Function

#End Region

End Class
