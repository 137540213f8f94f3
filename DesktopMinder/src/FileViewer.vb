Imports FenreVel

''' <summary>
''' A FlowPanel that lists one folder as FileItemControl tiles. Tiles are made in batches from a
''' queue, the folder is relisted in the background when its ears hear a change, and the scroll
''' position and selection survive a relist of the same folder.
''' </summary>
Public Class FileViewer
  Inherits FlowPanel
  Implements IHelpTopic

  Public Overridable ReadOnly Property HelpTopic As String Implements IHelpTopic.HelpTopic
    Get
      Return "Documents/02.Launchers#UsingALauncher"
    End Get
  End Property

  ''' <summary>
  ''' An empty or blank SourcePath means nothing is pointed at. Relist and Rebuild then do nothing.
  ''' </summary>
  Private SourcePath As String = ""
  Private _ViewMode As PaneView = PaneView.LargeIcons
  Private _SortBy As PaneSort = PaneSort.Name
  Private _FoldersFirst As Boolean = True
  Private _SortDescending As Boolean = False
  Private _ShowHidden As Boolean = False

  ''' <summary>This pane's view, sort, folders-first or hidden settings changed.</summary>
  Public Event ViewChanged(sender As Object, e As EventArgs)

  ''' <summary>The pane has been laid out.</summary>
  Public Event Relaid(sender As Object, e As EventArgs)

  ''' <summary>On IsSet a new path is pointed at.</summary>
  Public Event Pointed(sender As Object, e As EventArgs)

  ''' <summary>
  ''' This list is replaced after each laying, never edited in place. In the Tree view it holds only
  ''' the top-level entries.
  ''' </summary>
  Private _LaidPaths As New List(Of String)

  ''' <summary>The full paths of the entries laid directly in the folder, in the order they were laid.</summary>
  <ComponentModel.Browsable(False)>
  <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
  Public ReadOnly Property LaidPaths As IReadOnlyList(Of String)
    Get
      Return _LaidPaths
    End Get
  End Property

  ''' <summary>Wire-up and validate the control.</summary>
  Public Sub New()
    ' Each subscription is undone on Disposed, so these event sources stop calling into, and
    ' referencing, a pane that is gone.
    AddHandler Preferences.Changed, AddressOf PreferencesChanged
    AddHandler Disposed, Sub() RemoveHandler Preferences.Changed, AddressOf PreferencesChanged
    AddHandler AppTheme.Changed, AddressOf ThemeChanged
    AddHandler Disposed, Sub() RemoveHandler AppTheme.Changed, AddressOf ThemeChanged
    AddHandler DocumentFaces.PathRefreshed, AddressOf FaceOfPathChanged
    AddHandler Disposed, Sub() RemoveHandler DocumentFaces.PathRefreshed, AddressOf FaceOfPathChanged
    AddHandler Document_Folder.WatchedChanged, AddressOf WatchedOfFolderChanged
    AddHandler Disposed, Sub() RemoveHandler Document_Folder.WatchedChanged, AddressOf WatchedOfFolderChanged

    ' The drop site gets three callbacks: the pane's hit test (ThingUnder), its highlight (Light)
    ' and a relist.
    Site = DropSite.Attach(Me,
                           New Thing_Pane(Me),
                           AddressOf ThingUnder,
                           AddressOf Light,
                           Sub() Rebuild(),
                           Nothing)

    ' ShowsDownloadProgress is read during construction, before a derived class's own constructor
    ' has run. An override must return a value that needs none of its own fields.
    If ShowsDownloadProgress Then DownloadTiles = New TorrentTiles(Me)
  End Sub

  ''' <summary>The torrent beat, if this pane shows them.</summary>
  Public ReadOnly Property DownloadBeat As TorrentTiles
    Get
      Return DownloadTiles
    End Get
  End Property

  Dim Site As DropSite

  Dim DownloadTiles As TorrentTiles = Nothing

  Private ReadOnly Ears As New FolderEars(Me, AddressOf Heard)

  ''' <summary>
  ''' "" means nothing has been laid yet. OnlyIfChanged never skips a redraw while it is empty.
  ''' </summary>
  Dim LaidMark As String = ""

  Private Const Shown_ As IO.FileAttributes = IO.FileAttributes.ReadOnly Or IO.FileAttributes.Hidden Or IO.FileAttributes.System Or IO.FileAttributes.Directory

  ''' <summary>Whether this pane shows file-download progress tiles.</summary>
  Protected Overridable ReadOnly Property ShowsDownloadProgress As Boolean
    Get
      Return True
    End Get
  End Property

#Region "Drag"
  ''' <summary>
  ''' This climbs from the hit control through its parents to the enclosing tile. A hit on anything
  ''' else, or a tile with an empty Behind, yields Nothing.
  ''' </summary>
  Private Function ThingUnder(At As Point) As Thing_Base
    Dim I As Control = GetChildAtPoint(At)
    While I IsNot Nothing AndAlso Not TypeOf I Is FileItemControl
      I = I.Parent
    End While
    Dim C = TryCast(I, FileItemControl)
    If C Is Nothing Then Return Nothing

    If C.Behind = "" Then Return Nothing
    Return New Thing_Place(C.Behind, Me)
  End Function

  ''' <summary>
  ''' Tiles are compared by what PaneDrag.Settles makes of their paths, not by the raw paths. A
  ''' target that is not a place clears every highlight.
  ''' </summary>
  Private Sub Light(Target As Thing_Base)
    Dim T = TryCast(Target, Thing_Place)
    For Each What In Controls.OfType(Of FileItemControl)()
      What.Aimed(T IsNot Nothing AndAlso What.Behind <> "" AndAlso
                 PaneDrag.Settles(What.Behind) = PaneDrag.Settles(T.Path))
    Next
  End Sub
#End Region

#Region "Laying"

#Region "Laid check"
  ''' <summary>
  ''' A pending pane ignores its ears, because its first laying comes from EnsureFilled.
  ''' OnlyIfChanged keeps a change that alters nothing shown from redrawing.
  ''' </summary>
  Private Sub Heard()
    If Not Pending Then Relist(True)
  End Sub

  ''' <summary>A fingerprint of the entries a listing is laid from — each entry's path, time, size and the bits shown beside the icon — in laid order, so a relist can tell whether anything changed.</summary>
  Private Shared Function MarkOf(Entries As List(Of IO.FileSystemInfo)) As String
    Dim B As New Text.StringBuilder
    For Each E In Entries
      Try
        Dim F = TryCast(E, IO.FileInfo)
        ' The mask &H17 is the same value as Shown_ (1 + 2 + 4 + 16: ReadOnly, Hidden, System,
        ' Directory). Other attribute bits, such as Archive, leave the mark unchanged.
        B.Append(E.FullName).Append("|"c).Append(E.LastWriteTimeUtc.Ticks).Append("|"c).
          Append(If(F Is Nothing, 0L, F.Length)).Append("|"c).Append(CInt(E.Attributes) And &H17).Append(vbLf)
      Catch ex As Exception
        ' A fresh Guid makes this mark differ from every earlier one, so a listing with an
        ' unreadable entry always redraws.
        B.Append(E.FullName).Append("|?").Append(Guid.NewGuid.ToString("N")).Append(vbLf) ' can not read the entry, nothing here is ever as it was
      End Try
    Next
    Return B.ToString
  End Function

#End Region

  ''' <summary>The whole listing changed.</summary>
  Public Event Vanished()

  Dim Relisting As Integer = 0 ' counts the layings — a relist that finds a newer one begun drops its result

  ''' <summary>Relists the folder in the background — files added, deleted or renamed convert in as they land. OnlyIfChanged drops the redraw when the listing is the set last laid.</summary>
  Public Sub Relist(Optional OnlyIfChanged As Boolean = False)
    If Pending Then Return
    If String.IsNullOrWhiteSpace(SourcePath) Then Return
    ' Beat records this relist's number. Rebuild also bumps Relisting, so a result that arrives
    ' after any newer relist or rebuild has begun is dropped rather than overwriting the newer
    ' laying.
    Relisting += 1
    Dim Beat = Relisting

    ' The listing is read on a background thread so a slow or remote folder does not freeze the
    ' pane. Only the laying is posted back to the UI thread.
    Dim Worker As New Threading.Thread(Sub()
                                         Dim Into As List(Of IO.FileSystemInfo) = Nothing
                                         Try
                                           Into = Gather(True)
                                         Catch
                                           Into = Nothing
                                         End Try

                                         Dim Gone As Boolean = False
                                         Try
                                           Gone = Not IO.Directory.Exists(SourcePath) ' the watched path vanished (a drive ejected)
                                         Catch
                                           ' couldn't tell — no scratch drawn
                                         End Try
                                         Try
                                           ' A failed read of a folder that still exists changes
                                           ' nothing. A vanished folder goes on even with no
                                           ' listing, so that Vanished can be raised.
                                           If IsDisposed OrElse (Into Is Nothing AndAlso Not Gone) Then Return
                                           ' BeginInvoke needs a window handle. When the pane has
                                           ' none yet, the form's handle is used to reach the UI
                                           ' thread.
                                           Dim Where = If(IsHandleCreated, CType(Me, Control), FindForm)
                                           If Where Is Nothing OrElse Not Where.IsHandleCreated Then Return ' no handle for the dismissal
                                           Where.BeginInvoke(Sub()
                                                               ' This is checked again on the UI thread, because
                                                               ' the pane may have been disposed, or a newer laying
                                                               ' begun, while the call waited in the queue.
                                                               If IsDisposed OrElse Beat <> Relisting Then Return

                                                               Dim VanishedEntry As String = ""
                                                               Dim KeptHead As (FullPath As String, SelectionStart As Integer, SelectionLength As Integer)? = Nothing

                                                               ' Gone is tested first. A null Into only got past
                                                               ' the worker's check together with Gone, so below
                                                               ' this branch Into always holds a listing. A
                                                               ' vanished folder keeps its tiles on screen and its
                                                               ' ears unchanged.
                                                               If Gone Then
                                                                 RaiseEvent Vanished()
                                                                 Return
                                                               ElseIf OnlyIfChanged AndAlso LaidMark <> "" AndAlso
                                                                   String.Equals(LaidFrom, SourcePath, StringComparison.OrdinalIgnoreCase) AndAlso
                                                                   MarkOf(Into) = LaidMark Then
                                                                 ' The redraw is skipped only when the same folder is
                                                                 ' laid again with an identical fingerprint. The
                                                                 ' LaidFrom test stops a path change from being
                                                                 ' mistaken for an unchanged listing.
                                                                 Return ' the listing is the set last laid — nothing worth the redraw
                                                               End If

                                                               ' When a tile is being renamed in place, end its rename and keep its path and typed name
                                                               Dim IsRenaming = Controls.OfType(Of FileItemControl)().FirstOrDefault(Function(T) T.IsRenaming)

                                                               ' Lay clears every tile, so the tile being renamed
                                                               ' would go with them. Its path and typed text are
                                                               ' taken first, and its rename is ended before the
                                                               ' laying.
                                                               If IsRenaming IsNot Nothing AndAlso IsRenaming.Item IsNot Nothing Then
                                                                 VanishedEntry = IsRenaming.Item.IconPath
                                                                 KeptHead = IsRenaming.EditedName
                                                                 IsRenaming.EndRename(False)
                                                               End If
                                                               Lay(Into)

                                                               ' Put the rename back on the replacement tile, with the typed name and its selection
                                                               If VanishedEntry <> "" AndAlso KeptHead.HasValue Then
                                                                 ' The rename carries over only when the entry is
                                                                 ' still listed and its tile is already made. An
                                                                 ' entry still waiting on the shelve, or one that is
                                                                 ' gone, loses the rename.
                                                                 Dim Replacement = Controls.OfType(Of FileItemControl)().
                                                                                            FirstOrDefault(Function(T) T.Item IsNot Nothing AndAlso
                                                                                            String.Equals(T.Item.IconPath, VanishedEntry, StringComparison.OrdinalIgnoreCase))
                                                                 If Replacement IsNot Nothing Then
                                                                   Replacement.Selected = True
                                                                   RenameInPlace(Replacement)
                                                                   ' This comes after RenameInPlace, which opens the
                                                                   ' edit box that RetypeName fills with the saved text
                                                                   ' and caret selection.
                                                                   Replacement.RetypeName(KeptHead.Value.FullPath, KeptHead.Value.SelectionStart, KeptHead.Value.SelectionLength)
                                                                 End If
                                                               End If
                                                               ' Listen runs after the laying, so a change of
                                                               ' folder or of the Tree flag re-aims the ears.
                                                               Listen()
                                                             End Sub)

                                         Catch
                                         End Try
                                       End Sub) With {.IsBackground = True, .Name = "Relisting"}
    ' The apartment state has to be set before Start; it cannot be changed once the thread runs.
    Worker.SetApartmentState(Threading.ApartmentState.STA)
    Worker.Start()
  End Sub

#End Region

#Region "Show"
  Protected Overrides Sub OnVisibleChanged(e As EventArgs)
    MyBase.OnVisibleChanged(e)

    ' Only a pane that has been filled tells its ears that it is shown.
    If Visible AndAlso Not Pending Then Ears.Shown()
  End Sub

  ''' <summary>
  ''' The watched setting decides which videos GatherIn lets through, so a change for this folder,
  ''' or for one below it that the Tree may show, needs a full rebuild.
  ''' </summary>
  Private Sub WatchedOfFolderChanged(Changed As String)
    Try
      If IsDisposed OrElse Pending OrElse Not IsHandleCreated OrElse String.IsNullOrEmpty(Changed) Then Return

      Dim W = FolderPath
      If String.IsNullOrEmpty(W) Then Return

      Dim Sep = IO.Path.DirectorySeparatorChar
      Dim Path1 = W.TrimEnd(Sep)
      Dim Path2 = Changed.TrimEnd(Sep)
      ' The separator is appended before the prefix test, so "C:\Films2" does not count as under
      ' "C:\Films".
      If Not String.Equals(Path1, Path2, StringComparison.OrdinalIgnoreCase) AndAlso
         Not Path2.StartsWith(Path1 & Sep, StringComparison.OrdinalIgnoreCase) Then Return

      ' The rebuild is posted so that Rebuild runs on the UI thread, whichever thread raised the
      ' event.
      BeginInvoke(Sub()
                    If IsDisposed Then Return
                    Rebuild()
                  End Sub)

    Catch ex As Exception
    End Try
  End Sub
#End Region

#Region "Kill"
  Protected Overrides Sub Dispose(disposing As Boolean)
    If disposing Then
      ' The ears and the download tiles belong to the pane; the tiles themselves go with the
      ' base's controls.
      Ears.Dispose()
      DownloadTiles?.Dispose()
    End If

    MyBase.Dispose(disposing)
  End Sub
#End Region

#Region "Watch"
  ''' <summary>
  ''' A new pane starts pending: it shows nothing until EnsureFilled, Rebuild or Populate lays it.
  ''' While pending, setting changes do not rebuild and the ears are ignored.
  ''' </summary>
  Dim _Pending As Boolean = True

  ''' <summary>Flags this pane pending.</summary>
  <ComponentModel.Browsable(False)>
  <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
  Public Property Pending As Boolean
    Get
      Return _Pending
    End Get
    Set(value As Boolean)
      _Pending = value
    End Set
  End Property

  ''' <summary>Points the FileViewer to a given DesktopPath.
  ''' Upon IsSet the pointed folder is actually laid.
  ''' Same path is read again and view is refreshed
  ''' </summary>

  Public Sub Point(DesktopPath As String)
    ' Point only records the path. Reading the folder waits for EnsureFilled.
    SourcePath = DesktopPath
    Pending = True

    RaiseEvent Pointed(Me, EventArgs.Empty)
  End Sub

  ''' <summary>Fills a pending pane. A remote path shows its remembered listing, if any, and is refreshed from the folder in the background. Otherwise it is read directly.</summary>
  Public Sub EnsureFilled()
    If Not Pending Then Return

    If Volumes.IsRemote(SourcePath) Then
      ' Pending has to be cleared before Relist, which returns at once on a pending pane.
      Pending = False ' shown from the remembered listing immediately — the live read below refreshes it
      ShowRemembered()
      ' Relist without OnlyIfChanged, so the live listing always replaces the remembered one.
      Relist()
      Return
    End If

    ' A local folder is read at once, on the calling thread.
    Rebuild()
  End Sub
#End Region

#Region "Files"
  ''' <summary>Shows the last listing kept for this path, if one was rememberd from a previous encounter.</summary>
  Public Function ShowRemembered() As Boolean
    Try
      Dim Kept = Listings.Kept(SourcePath)
      If Kept Is Nothing OrElse Kept.Count = 0 Then Return False
      ' Laying a remembered listing also sets LaidFrom and LaidMark, so a later OnlyIfChanged
      ' relist compares against the remembered listing.
      Lay(Kept)
      Return True
    Catch
      Return False
    End Try
  End Function

  ''' <summary>Path from which we get files, normally equals SourcePath</summary>
  <ComponentModel.Browsable(False)>
  <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
  Public Overridable ReadOnly Property FolderPath As String
    Get
      Return SourcePath
    End Get
  End Property

  ''' <summary>The parent folder of FolderPath, to browse up to — "" when walking further up is not possible: no folder at the root of a drive, or above an allowed path set.</summary>
  <ComponentModel.Browsable(False)>
  <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
  Public Overridable ReadOnly Property ParentFolder As String
    Get
      Try
        Dim Folder = If(FolderPath, "")
        If Folder = "" OrElse Folder.StartsWith("::") OrElse Not IO.Path.IsPathRooted(Folder) Then Return "" ' no folder on screen, a shell virtual parent, or not a real path
        If SettingsShortcuts.Holds(Folder) Then Return ""

        Dim P = New IO.DirectoryInfo(Folder).Parent
        Return If(P Is Nothing, "", P.FullName) ' null at a drive root
      Catch
        Return ""
      End Try
    End Get
  End Property

  ''' <summary>Can Pane accept the ITem to be Loaded?</summary>
  ''' <returns>Returns false to indicate can not.</returns>
  Public Overridable Function Accepts(Entry As IO.FileSystemInfo) As Boolean
    ' The base rejects only Nothing. An override narrows what GatherIn keeps.
    Return Entry IsNot Nothing
  End Function

  ''' <summary>May be overridden to set a default drop action. Returns nothing to keep reading tehe modifier keys</summary>
  <ComponentModel.Browsable(False)>
  <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
  Public Overridable ReadOnly Property DropDefault As Nullable(Of DragDropEffects)
    Get
      Return Nothing
    End Get
  End Property

  ''' <summary>Returns By default everything can be moved. Useful to give the user a hint about which pane he or she can move. Override to give a reason why the drag would not work.</summary>
  <ComponentModel.Browsable(False)>
  <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
  Public Overridable ReadOnly Property DragMay() As DragDropEffects
    Get
      Return DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link
    End Get
  End Property

  Public Overridable Function WhyNotTake(Load As Handover) As String
    Return ""
  End Function

#End Region

#Region "ItemView"
  ''' <summary>Get or Set the current ViewMode for the FileViewer</summary>
  <ComponentModel.Browsable(False)>
  <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
  Public Property ViewMode() As PaneView
    Get
      Return _ViewMode
    End Get
    Set(Value As PaneView)

      If _ViewMode <> Value Then
        _ViewMode = Value
        ' While pending, only the flow direction is set, so the empty pane already flows the new
        ' way. Otherwise Laid sets it during Rebuild.
        If Pending Then FlowDirection = If(FlowsDown(Value), Windows.Forms.FlowDirection.TopDown, Windows.Forms.FlowDirection.LeftToRight)
        If Not Pending Then Rebuild()
        RaiseEvent ViewChanged(Me, EventArgs.Empty)
      End If
    End Set
  End Property

  ''' <summary>Get or Set the current SortBy criteria for the FileViewer</summary>
  <ComponentModel.Browsable(False)>
  <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
  Public Property SortBy() As PaneSort
    Get
      Return _SortBy
    End Get
    Set(Value As PaneSort)
      If _SortBy <> Value Then
        _SortBy = Value
        ' A new key resets the direction to that key's natural one, so Size starts biggest first.
        ' The field is set directly, so ViewChanged is raised once.
        _SortDescending = Natural(Value)
        If Not Pending Then Rebuild()
        RaiseEvent ViewChanged(Me, EventArgs.Empty)
      End If
    End Set
  End Property

  ''' <summary>Get or Set opposite of current Sort Order</summary>
  <ComponentModel.Browsable(False)>
  <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
  Public Property SortDescending() As Boolean
    Get
      Return _SortDescending
    End Get
    Set(Value As Boolean)
      If _SortDescending <> Value Then
        _SortDescending = Value
        If Not Pending Then
          Rebuild()
        End If
        RaiseEvent ViewChanged(Me, EventArgs.Empty)
      End If
    End Set
  End Property

  ''' <summary>Whether Key takes DESC by default — greater values first (latest, biggest) — rather than ASC.</summary>
  Public Shared Function Natural(Key As PaneSort) As Boolean
    ' Modified and Size descend by default; Name and Kind ascend.
    Return Key = PaneSort.Modified OrElse Key = PaneSort.Size
  End Function

  ''' <summary>Get or Set Groups by folder ON or OFF</summary>
  <ComponentModel.Browsable(False)>
  <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
  Public Property FoldersFirst() As Boolean
    Get
      Return _FoldersFirst
    End Get
    Set(Value As Boolean)
      If _FoldersFirst <> Value Then
        _FoldersFirst = Value
        If Not Pending Then Rebuild()
        RaiseEvent ViewChanged(Me, EventArgs.Empty)
      End If
    End Set
  End Property

  ''' <summary>Get or Set whether hidden files Show or not</summary>
  <ComponentModel.Browsable(False)>
  <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
  Public Property ShowHidden() As Boolean
    Get
      Return _ShowHidden
    End Get
    Set(Value As Boolean)
      If _ShowHidden <> Value Then
        _ShowHidden = Value
        If Not Pending Then Rebuild()
        RaiseEvent ViewChanged(Me, EventArgs.Empty)
      End If
    End Set
  End Property

  Private _Choice As ExtensionChoice = ExtensionChoice.UseDefault

  ''' <summary>whether to show file Extension or not</summary>
  <ComponentModel.Browsable(False)>
  <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
  Public Property ExtensionsChoice() As ExtensionChoice
    Get
      Return _Choice
    End Get
    Set(Value As ExtensionChoice)
      If _Choice = Value Then Return

      ' The effective value is compared before and after. Switching from UseDefault to Always
      ' while the preference already shows extensions touches no tile.
      Dim BeforeShow = ShowExtensions
      _Choice = Value
      Redrawn(BeforeShow)
      RaiseEvent ViewChanged(Me, EventArgs.Empty)
    End Set
  End Property

  ''' <summary>Whether this pane shows file extensions – the local name for ExtensionsChoice — when UseDefault, the matching app-wide Preference.</summary>
  <ComponentModel.Browsable(False)>
  <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
  Public Property ShowExtensions() As Boolean
    Get
      Select Case _Choice
        Case FileViewer.ExtensionChoice.Always : Return True
        Case FileViewer.ExtensionChoice.Never : Return False
      End Select
      Return Preferences.ShowExtensions
    End Get
    Set(Value As Boolean)
      ExtensionsChoice = If(Value, FileViewer.ExtensionChoice.Always, FileViewer.ExtensionChoice.Never)
    End Set
  End Property

  Private Sub Redrawn(Before As Boolean)
    Dim Show = ShowExtensions
    If Show = Before Then Return

    For Each T In Controls.OfType(Of FileItemControl)()
      T.Extensions = Show
    Next

    If Not Pending Then Rebuild()
  End Sub

  Private Sub PreferencesChanged()
    Try
      ' Only panes that follow the default react to the preference.
      If IsDisposed OrElse _Choice <> ExtensionChoice.UseDefault Then Return

      Dim Show = Preferences.ShowExtensions
      ' This reads the first tile's current setting. With no tiles, DefaultIfEmpty makes it equal
      ' Show and the call returns; tiles made later take ShowExtensions in AddItem.
      Dim BeforeShow = Controls.OfType(Of FileItemControl)().Select(Function(T) T.Extensions).
                               DefaultIfEmpty(Show).First
      If Show = BeforeShow Then Return

      ' This may be raised off the UI thread. Without a handle, BeginInvoke is not possible, so
      ' the redraw runs directly.
      If IsHandleCreated AndAlso InvokeRequired Then
        BeginInvoke(Sub() Redrawn(BeforeShow))
      Else
        Redrawn(BeforeShow)
      End If
    Catch ex As Exception
    End Try
  End Sub

  Private Sub FaceOfPathChanged(FullPath As String)
    Try
      If IsDisposed OrElse String.IsNullOrEmpty(FullPath) Then Return

      If InvokeRequired Then
        ' The call re-enters itself on the UI thread. With no handle yet, the change is dropped.
        If IsHandleCreated Then BeginInvoke(Sub() FaceOfPathChanged(FullPath))
        Return
      End If

      ' Trailing separators are trimmed on both sides, so "C:\A\" matches "C:\A".
      Dim Key = FullPath.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)

      ' The loop runs over a copy, so it is not upset if tiles are added or removed while it runs.
      For Each T In Controls.OfType(Of FileItemControl).ToList()
        Dim It = T.Item
        If It Is Nothing OrElse It.IsShellItem Then Continue For
        If Not String.Equals(It.FullName.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar), Key, StringComparison.OrdinalIgnoreCase) Then Continue For

        AskForTheRealIcon(It, T)
      Next

    Catch ex As Exception
    End Try
  End Sub

  Protected Overridable Sub ThemeChanged()
    Try
      If IsDisposed Then Return
      If InvokeRequired Then
        BeginInvoke(New Action(AddressOf ThemeChanged))
        Return
      End If

      For Each T In Controls.OfType(Of FileItemControl).ToList()
        ' Only tiles with a themed icon fetch again; the others keep theirs.
        If WearsTheme(T) Then AskForTheRealIcon(T.Item, T)
      Next

    Catch ex As Exception
    End Try
  End Sub

  Private Shared Function WearsTheme(Tile As FileItemControl) As Boolean ' its own theme, like the launcher swatches, not the default
    Try
      Dim It = Tile.Item
      If It Is Nothing OrElse It.IsShellItem Then Return False

      Dim Icon = It.IconPath
      If Not String.IsNullOrEmpty(Icon) AndAlso Icon.EndsWith(".eml", StringComparison.OrdinalIgnoreCase) Then Return True
      Return Mailboxes.SeemsMine(It.FullName)

    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>The local name for ShowExtensions  in Settings.txt: empty when following the default, "True" when always shown, "False" when never</summary>
  Public ReadOnly Property ExtensionsKept() As String
    Get
      ' Always is kept as "True", Never as "False", and UseDefault as "".
      Select Case _Choice
        Case FileViewer.ExtensionChoice.Always : Return "True"
        Case FileViewer.ExtensionChoice.Never : Return "False"
      End Select
      Return ""
    End Get
  End Property

  ''' <summary>
  ''' Sets SourcePath to DesktopPath and rebuilds the pane.
  ''' </summary>
  ''' <param name="DesktopPath"></param>
  Public Sub Populate(DesktopPath As String)
    ' Unlike Point, this lays at once and clears Pending through Rebuild.
    SourcePath = DesktopPath
    RaiseEvent Pointed(Me, EventArgs.Empty)
    Rebuild()
  End Sub

  ''' <summary>
  ''' Rebuilds FileViewer consequently re-reading the folders in various flavors
  ''' </summary>
  Public Overridable Sub Rebuild()
    ' Pending is cleared even when the path is blank or missing. Such a pane counts as filled and
    ' keeps what is on screen.
    Pending = False
    If String.IsNullOrWhiteSpace(SourcePath) Then Return
    If Not IO.Directory.Exists(SourcePath) Then Return ' the path vanished (a drive ejected) — leaving what is on screen

    ' A background relist still running will find this newer count and drop its result.
    Relisting += 1

    Using New FenreVel.Busy(False)
      Fill()
    End Using

    Listen()
  End Sub

  ''' <summary>Points the watching ears at the current folder and branch flavor.</summary>
  Private Sub Listen()
    Dim Deep = (ViewMode = PaneView.Tree)
    ' The ears are re-aimed only when the folder or the Tree flag differs from what they last got,
    ' so repeated rebuilds keep the same watch.
    If Ears.Hearing <> SourcePath OrElse HeardDeep <> Deep Then
      Ears.Watch(SourcePath, Deep)
      HeardDeep = Deep
    End If
  End Sub

  Private HeardDeep As Boolean = False

  Private Sub Fill()
    Lay(Gather())
  End Sub

  ''' <summary>Lays Entries out, timed.</summary>
  Private Sub Lay(Entries As List(Of IO.FileSystemInfo))
    Using Ledger.Timing("launcher laid")
      Laid(Entries)
    End Using
  End Sub

  ''' <summary>The layout file of the current folder, when it has one — a derived pane un-shows it. Its sort order and subfolder come from the file. Nothing for a folder with no file.</summary>
  Protected Overridable Function LeadingItem() As FileItem
    Return Nothing
  End Function

  ''' <summary>Whether an item is un-openable — App overrides this to gray the files whose app is no longer installed. Nothing by default.</summary>
  Protected Overridable Function IsInert(Item As FileItem) As Boolean
    Return False
  End Function

  ''' <summary>Opens an item here — a pane that plays items inline hooks this. Opens in the shell by default.</summary>
  <ComponentModel.Browsable(False)>
  <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
  Public Property Opener As Func(Of FileItem, Task(Of Boolean))

  ''' <summary>Whether a folder descent leaves out an entry — a playlist un-shows the items it does not list. Nothing by default.</summary>
  <ComponentModel.Browsable(False)>
  <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
  Public Property Unwanted As Func(Of IO.FileSystemInfo, Boolean)

  ''' <summary>Commands added to the right-click menu of this pane's items — a player adds its transfer verbs here. Nothing by default.</summary>
  <ComponentModel.Browsable(False)>
  <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
  Public Property Extra_Commands As Menu_Commands

  ''' <summary>The folder path last laid — the relist keeps the scroll position and the selection of the item on top of it when the folder still is the folder last laid.</summary>
  Dim LaidFrom As String = ""

  ''' <summary>Arranges Entries as the layout file of an App folder orders them, through the shelve.</summary>
  Private Sub Laid(Entries As List(Of IO.FileSystemInfo))
    ' Restarting comes first, so icon fetches and shelved makers of the previous laying cannot
    ' land on this one.
    Restarting() ' bump the generation so any in-flight icon fetch from the previous folder is dropped
    ' The selection is read before ClearItems removes the tiles. It is keyed by IconPath,
    ' case-insensitively, and reapplied as LaidMore makes each tile.
    Dim Kept As New HashSet(Of String)(Controls.OfType(Of FileItemControl)().Where(Function(C) C.Selected AndAlso C.Item IsNot Nothing).Select(Function(C) C.Item.IconPath), StringComparer.OrdinalIgnoreCase)
    Dim UnderHead As Integer = 0
    ' A scroll anchor is kept only when the same folder is laid again. A different folder starts
    ' at the top. UnderHead is filled by Footed and handed to Refooted.
    Dim KeptUnder As List(Of String) = If(String.Equals(LaidFrom, SourcePath, StringComparison.OrdinalIgnoreCase), Footed(UnderHead), Nothing)
    LaidFrom = SourcePath
    Using Held.Local(Me)
      SuspendLayout()
      ClearItems()
      FlowDirection = If(FlowsDown(_ViewMode), Windows.Forms.FlowDirection.TopDown, Windows.Forms.FlowDirection.LeftToRight) ' avoid possible GDI+ Error
      WrapContents = True
      Dim Layout = LayoutForView()
      Dim Line = LineRoom()
      ' Recording the width here stops Rewiden from widening the new tiles a second time.
      Widened = Line
      Dim Lead = LeadingItem()
      If Lead IsNot Nothing Then
        Try
          ' The leading item, when there is one, is laid ahead of the shelve. A failure to make it
          ' leaves the rest to be laid.
          Dim Head = AddItem(Lead)
          If FullWidth(_ViewMode) Then Head.Widest = Line
          Head.Inert = IsInert(Lead)
          Head.LayoutMode = Layout
        Catch ex As Exception
        End Try
      End If

      ' The makers are lazy: a FileItem is built only when LaidMore dequeues its maker. Only the
      ' first Batch of tiles is made here.
      Shelve(Entries.Select(Function(Entry) New Func(Of FileItem)(Function() Made(Entry))), Layout, Kept)
      ResumeLayout()
      ' This runs after ResumeLayout, so the anchor is placed against tiles that have positions.
      If KeptUnder IsNot Nothing Then Refooted(KeptUnder, UnderHead, Entries)
    End Using
    ' The mark covers every entry in Entries, shelved ones included, so an unchanged listing
    ' matches even when most tiles were never made.
    LaidMark = MarkOf(Entries)
    Try
      Dim Trim = SourcePath.TrimEnd("\"c, "/"c)
      ' Only entries whose parent is the pane's own folder count. In the Tree view, opened
      ' subfolders' contents are left out. Example: with source "C:\D\", "C:\D\x" is kept and
      ' "C:\D\sub\y" is not.
      _LaidPaths = Entries.Where(Function(E) String.Equals(IO.Path.GetDirectoryName(E.FullName)?.TrimEnd("\"c, "/"c), Trim, StringComparison.OrdinalIgnoreCase)).
                            Select(Function(E) E.FullName).ToList
      RaiseEvent Relaid(Me, EventArgs.Empty)
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>The names the laying meant to be seen — from the first showing item, then the rest down and the ones before it wrapping round — so the relist can point them back after the scroll. Nothing when there is nothing showing.</summary>
  Private Function Footed(ByRef Offset As Integer) As List(Of String)
    ' Example: with tiles a, b, c, d, e and c the first shown, the order is c, d, e, b, a. If c is
    ' gone after the relist, d is tried next, then e, then b, then a.
    Dim Head As FileItemControl = TryCast(FirstShown(Offset), FileItemControl)
    If Head Is Nothing Then Return Nothing
    Dim Laid = Controls.OfType(Of FileItemControl)().ToList
    Dim At = Laid.IndexOf(Head)
    If At < 0 Then Return Nothing
    Dim Order As New List(Of String)
    For I = At To Laid.Count - 1
      Order.Add(Laid(I).Item?.IconPath)
    Next
    For I = At - 1 To 0 Step -1
      Order.Add(Laid(I).Item?.IconPath)
    Next
    Return Order
  End Function

  ''' <summary>Finds the first of the kept names still present in the laid listing and puts its tile back first, at Offset.</summary>
  Private Sub Refooted(Order As List(Of String), Offset As Integer, Entries As List(Of IO.FileSystemInfo))
    Try
      Dim Held = Entries.Select(Function(Entry) Entry.FullName).ToHashSet(StringComparer.OrdinalIgnoreCase)
      Dim Anchor = Order.FirstOrDefault(Function(Full) Not String.IsNullOrEmpty(Full) AndAlso Held.Contains(Full))
      If Anchor Is Nothing Then Return

      Dim Head As FileItemControl = Nothing
      ' Batches are made until the anchor's tile exists or the shelve runs dry. An anchor deep in
      ' a large folder therefore makes every tile before it.
      While True
        Head = Controls.OfType(Of FileItemControl)().FirstOrDefault(Function(C) C.Item IsNot Nothing AndAlso String.Equals(C.Item.IconPath, Anchor, StringComparison.OrdinalIgnoreCase))
        If Head IsNot Nothing OrElse Shelved.Count = 0 Then Exit While
        LaidMore() ' the anchor is still down in the shelve
      End While
      If Head Is Nothing Then Return
      PerformLayout() ' get the anchor laid out so the ScrollControlIntoView lands right
      PutFirst(Head, Offset)
    Catch ex As Exception
    End Try
  End Sub

#Region "Shelve"
  Private ReadOnly Shelved As New Queue(Of Func(Of FileItem))
  Private ShelfLayout As ItemLayout = ItemLayout.Large
  Private ShelfKept As HashSet(Of String) = Nothing

  ''' <summary>On a very large folders Layout operation could take up to 10 Minutes with no user feedback — which, of course is a no go.
  ''' This Shelves extra items for later creation</summary>
  Public Shared Property Batch As Integer = 120

  ''' <summary>
  ''' Any earlier queue is replaced, and the first batch is made before returning. A Kept that is
  ''' Nothing reselects nothing.
  ''' </summary>
  Protected Sub Shelve(Makers As IEnumerable(Of Func(Of FileItem)), Layout As ItemLayout, Optional Kept As HashSet(Of String) = Nothing)
    Shelved.Clear()
    If Makers IsNot Nothing Then
      For Each A In Makers
        Shelved.Enqueue(A)
      Next
    End If
    ShelfLayout = Layout
    ShelfKept = Kept
    LaidMore()
  End Sub

  ''' <summary>The queued makers — the listing laid but not yet made.</summary>
  <ComponentModel.Browsable(False)>
  <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
  Public ReadOnly Property Unlaid As Integer
    Get
      Return Shelved.Count
    End Get
  End Property

  ''' <summary>Shows the Next Batch of Tiles not yet formed.</summary>
  Private Sub LaidMore()
    ' This makes up to Batch tiles. A maker that throws is skipped but still counts toward the
    ' batch.
    If Shelved.Count = 0 Then Return

    Dim Line = LineRoom()
    Using Held.Local(Me)
      SuspendLayout()
      Try
        Dim N = 0
        While Shelved.Count > 0 AndAlso N < Batch
          Dim Maker = Shelved.Dequeue()
          N += 1
          Try
            Dim T = AddItem(Maker.Invoke)
            If FullWidth(_ViewMode) Then T.Widest = Line
            If _ViewMode = PaneView.Tree Then Branching(T)
            T.LayoutMode = ShelfLayout
            If ShelfKept IsNot Nothing AndAlso ShelfKept.Count > 0 AndAlso ShelfKept.Contains(T.Item.IconPath) Then T.Selected = True
          Catch ex As Exception
          End Try
        End While

      Finally
        ' Layout is resumed in Finally, so a failure cannot leave the pane suspended.
        ResumeLayout(True)
      End Try
    End Using
  End Sub

  ''' <summary>On scroll if scrollbar Reaches bottom LaidMore is invoked to show yet more tiles.</summary>
  Private Sub Grown()
    ' At most 8 batches are made per call, 960 tiles at the default Batch of 120, so one scroll
    ' event does bounded work.
    Dim N = 0
    While Shelved.Count > 0 AndAlso NearTheEnd AndAlso N < 8
      LaidMore()
      N += 1
    End While
  End Sub

  Protected Overrides Sub OnScrolled()
    MyBase.OnScrolled()
    Grown()
    ' DownloadTiles is Nothing when this pane shows no download progress.
    DownloadTiles?.LookSoon()
  End Sub

  ''' <summary>Makes the item of one entry — a folder, a file or anything else.</summary>
  Private Shared Function Made(Entry As IO.FileSystemInfo) As FileItem
    Dim AsFolder = TryCast(Entry, IO.DirectoryInfo)
    If AsFolder IsNot Nothing Then Return New FileItem(AsFolder)

    Dim AsFile = TryCast(Entry, IO.FileInfo)
    If AsFile IsNot Nothing Then Return New FileItem(AsFile)

    Return New FileItem(Entry)
  End Function

#End Region

#Region "Gather"
  ''' <summary>Whether an entry is fit to show.</summary>
  Private Function Worth(Entry As IO.FileSystemInfo) As Boolean ' Omiting files not fit to show
    ' With ShowHidden, everything shows, this app's settings files included. An entry whose
    ' attributes cannot be read is shown.
    If _ShowHidden Then Return True

    Try
      If SettingsFiles.IsOurs(Entry.Name) Then Return False
      Return Not Entry.Attributes.HasFlag(IO.FileAttributes.Hidden)
    Catch
      Return True
    End Try
  End Function

  Private _Catalog As Boolean = False ' Only include ShellObjects not Shortcuts or files

  ''' <summary>Only Shell Objects are show - no files, no shortcuts ==> use it when Shining drives for programs</summary>
  <ComponentModel.DefaultValue(False)>
  Public Property Catalog() As Boolean
    Get
      Return _Catalog
    End Get
    Set(Value As Boolean)
      ' Setting Catalog does not relist the pane, unlike the view settings.
      _Catalog = Value
    End Set
  End Property

  ''' <summary>Makes the list of entries to lay — in the Tree view with the opened subfolders' content. Throwing lets a failed read of the pane's own folder throw.</summary>
  Private Function Gather(Optional Throwing As Boolean = False) As List(Of IO.FileSystemInfo)
    Dim From = GatherIn(SourcePath, True, Throwing)
    If _ViewMode <> PaneView.Tree Then Return From

    Dim Tree As New List(Of IO.FileSystemInfo)
    Branch(From, _Open, 0, Tree)
    Return Tree
  End Function

  ''' <summary>
  ''' The top level is depth 0, so opened subfolders are listed at most 16 levels below the pane's
  ''' folder.
  ''' </summary>
  Private Const MostDepth = 16 ' The Tree is refrained from bottoming out — a safety against only a folders making each other past Windows' path limit.

  ''' <summary>Appends Level and the opened branches down, each folder right before its content.</summary>
  Private Sub Branch(Level As List(Of IO.FileSystemInfo), Opened As HashSet(Of String), Depth As Integer, Into As List(Of IO.FileSystemInfo))
    ' Each folder is followed at once by its own contents, depth first, so the list order matches
    ' the tree on screen.
    For Each Entry In Level
      Into.Add(Entry)
      If Depth < MostDepth AndAlso TypeOf Entry Is IO.DirectoryInfo AndAlso Opened.Contains(Entry.FullName) Then
        Branch(GatherIn(Entry.FullName, False), Opened, Depth + 1, Into)
      End If
    Next
  End Sub

  ''' <summary>Gathers and sorts the entries of one Folder. Top is the pane's own folder, whose listing a remote path remembers.</summary>
  Private Function GatherIn(Folder As String, Top As Boolean, Optional Throwing As Boolean = False) As List(Of IO.FileSystemInfo)
    Dim Entries As New List(Of IO.FileSystemInfo)

    Dim RootFolder = Mailboxes.RootOf(Folder)
    Dim Both = RootFolder <> "" AndAlso Mailboxes.IsMailbox(Folder)

    ' in case we're on a mailbox root do the BookKeeping only when needed
    If RootFolder <> "" Then Mailboxes.Prepare(RootFolder)

    ' A failure while enumerating keeps the entries taken so far. An unreadable folder lists empty
    ' instead of throwing, unless Throwing asks for the failure (a relist then leaves the pane as it is).
    Try
      Dim UnWant = Unwanted ' lets get the delegate out of the WAY to improve performance
      Dim Shows = Document_Folder.WatchedOf(Folder)
      ' Film is built at most once per folder, and only when a video needs checking.
      Dim Film As Folder_Settings = Nothing ' only when the folder shows the watched shows
      For Each Entry In New IO.DirectoryInfo(Folder).GetFileSystemInfos()
        If Not Worth(Entry) Then Continue For ' if file is worth looking at add it

        ' This applies only to video files when the folder is not set to All. Only keeps finished
        ' videos; any other setting keeps only unfinished ones. Folders and other files are never
        ' filtered here.
        If Shows <> Document_Folder.WatchedShows.All AndAlso TypeOf Entry Is IO.FileInfo AndAlso FileKinds.KindOf(Entry.FullName, False) = FileKind.Videos Then
          If Film Is Nothing Then Film = New Folder_Settings(Folder)
          If FilmMemory.IsFinished(Entry.FullName, Film) <> (Shows = Document_Folder.WatchedShows.Only) Then Continue For
        End If

        If Not _ShowHidden AndAlso TypeOf Entry Is IO.DirectoryInfo AndAlso FileNames.IsShadowedProject(Entry.FullName) Then Continue For
        If UnWant IsNot Nothing AndAlso UnWant(Entry) Then Continue For ' a playlist un-shows the items it doesn't list
        If RootFolder <> "" AndAlso Not _ShowHidden AndAlso Mailboxes.Bookkeeping(Entry.Name, Both) Then Continue For ' in a mailbox the bookkeeping folder, the "." drafts and the unread markers un-show

        ' Accepts runs last, after every other filter has had its say.
        If Accepts(Entry) Then Entries.Add(Entry)
      Next
    Catch ex As Exception When Not Throwing
    End Try

    Dim Results = Entries.AsEnumerable

    ' OrderByDescending on a Boolean puts True (folders) first. Because the result is then already
    ' ordered, Sorted adds its key through ThenBy and keeps the folders first.
    If _FoldersFirst Then Results = Results.OrderByDescending(Function(E) FileNames.ShownAsFolder(E.FullName, E.Attributes.HasFlag(IO.FileAttributes.Directory)))
    Select Case _SortBy
      ' Kinds sort by their enum names as text, that is alphabetically, not by their numeric
      ' values.
      Case PaneSort.Kind : Results = Sorted(Results, Function(E) FenreVel.FileKinds.KindOf(E.FullName, E.Attributes.HasFlag(IO.FileAttributes.Directory)).ToString)
      Case PaneSort.Modified : Results = Sorted(Results, Function(E) E.LastWriteTime)
      Case PaneSort.Size : Results = Sorted(Results, Function(E) SizeOf(E))
      Case Else : Results = Sorted(Results, Function(E) E.Name)
    End Select

    ' Names break the ties the chosen criteria leave
    If _SortBy <> PaneSort.Name Then Results = CType(Results, IOrderedEnumerable(Of IO.FileSystemInfo)).ThenBy(Function(E) E.Name)

    Entries = Results.ToList
    ' OrderBy is a stable sort, so within each rank the order above is kept.
    If Both Then Entries = Entries.OrderBy(Function(E) Mailboxes.RankOf(E.FullName)).ToList ' keep the unread mails first in a mailbox

    Try
      ' Only the pane's own folder is remembered, and only when it is not empty. An empty or
      ' failed read never replaces a kept listing.
      If Top AndAlso Entries.Count > 0 AndAlso Volumes.IsRemote(SourcePath) Then Listings.Keep(SourcePath, Entries) ' bless a remote path's folder for a cache-first next time
    Catch
    End Try

    Return Entries
  End Function

  Private Function Sorted(Of TKey)(Source As IEnumerable(Of IO.FileSystemInfo), Selector As Func(Of IO.FileSystemInfo, TKey)) As IOrderedEnumerable(Of IO.FileSystemInfo)
    If _SortDescending Then Return OrderDown(Source, Selector)
    Return Order(Source, Selector)
  End Function

  ''' <summary>
  ''' An already ordered source gets a secondary key. Sorting it afresh would throw away the
  ''' folders-first order.
  ''' </summary>
  Private Function Order(Of TKey)(Source As IEnumerable(Of IO.FileSystemInfo), Selector As Func(Of IO.FileSystemInfo, TKey)) As IOrderedEnumerable(Of IO.FileSystemInfo)
    Dim Already = TryCast(Source, IOrderedEnumerable(Of IO.FileSystemInfo))
    If Already IsNot Nothing Then Return Already.ThenBy(Selector)

    Return Source.OrderBy(Selector)
  End Function

  Private Function OrderDown(Of TKey)(Source As IEnumerable(Of IO.FileSystemInfo), Selector As Func(Of IO.FileSystemInfo, TKey)) As IOrderedEnumerable(Of IO.FileSystemInfo)
    Dim Already = TryCast(Source, IOrderedEnumerable(Of IO.FileSystemInfo))
    If Already IsNot Nothing Then Return Already.ThenByDescending(Selector)

    Return Source.OrderByDescending(Selector)
  End Function

  ''' <summary>Returns Filesize so that it can be ordered descending. Places Folder sizes at bottom.</summary>
  Private Shared Function SizeOf(Entry As IO.FileSystemInfo) As Long
    ' Folders and unreadable files get -1. They therefore come first ascending and last
    ' descending, although FoldersFirst, as the primary key, still puts folders ahead. Example,
    ' descending: 10, 0, folder.
    Dim F = TryCast(Entry, IO.FileInfo)
    If F Is Nothing Then Return -1

    Try
      Return F.Length
    Catch
      Return -1
    End Try
  End Function

#End Region
#End Region

#Region "Edit"
  ''' <summary>Whether items in this pane can be changed — each derived pane returns its own condition.</summary>
  <ComponentModel.Browsable(False)>
  <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
  Public Overridable ReadOnly Property CanChangeItems As Boolean
    Get
      Return Not Catalog AndAlso Not ShellFiles.IsProtected(FolderPath)
    End Get
  End Property

  ''' <summary>The base-user files of this pane can be dragged out to another folder — the rule is the fixes of CanChangeItems, overridden by the panes that point-and-shoot.</summary>
  <ComponentModel.Browsable(False)>
  <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
  Public Overridable ReadOnly Property CanMoveItems As Boolean
    Get
      Return CanChangeItems
    End Get
  End Property

  ''' <summary>The base-user files of this pane can be renamed — the rule is the fixes of CanChangeItems, overridden by the panes whose names live somewhere the bases do not.</summary>
  <ComponentModel.Browsable(False)>
  <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
  Public Overridable ReadOnly Property CanRenameItems As Boolean
    Get
      Return CanChangeItems
    End Get
  End Property

  ''' <summary>Rename the file — overridden by derived classes whose items live elsewhere than the base-user files.</summary>
  Public Overridable Function RenameTarget(FullPath As String, NewName As String) As Boolean
    Return False
  End Function

  ''' <summary>FullPath's current name — overridden by derived classes whose items live elsewhere than the base-user files.</summary>
  Public Overridable Function CurrentNameFor(FullPath As String) As String
    Try
      Return IO.Path.GetFileName(FullPath)
    Catch
      Return ""
    End Try
  End Function

  ''' <summary>The selected tiles a deletion takes — the pane's clutter dodged.</summary>
  Private Function DoomedTiles() As List(Of FileItemControl)
    Return Controls.OfType(Of FileItemControl).Where(Function(C) C.Selected).
                    Where(Function(C) C.Item Is Nothing OrElse Not Folder_Settings.IsSettingsFile(C.Item.ItemPath)).ToList
  End Function

  ''' <summary>Whether the selected files may be thrown away.</summary>
  Public Overridable Function CanDeleteSelected() As Boolean
    Try
      ' At least one selected tile must carry an item.
      Return CanChangeItems AndAlso DoomedTiles().Any(Function(C) C.Item IsNot Nothing)
    Catch
      Return False
    End Try
  End Function

  ''' <summary>The confirmation for throwing the pane's selected tiles away — "" when there nothing to throw away.</summary>
  Public Shared Function DeletePrompt(Doomed As IList(Of FileItemControl)) As String
    If Doomed Is Nothing OrElse Doomed.Count = 0 Then Return ""
    Return "Delete " & WhatIsDoomed(Doomed) & "?" & vbCrLf & vbCrLf & ShellFiles.DeleteNote(Doomed.Where(Function(T) T.Item IsNot Nothing).Select(Function(T) T.Item.IconPath))
  End Function

  ''' <summary>The confirmation for for good removing the pane's selected tiles — "" when nothing to remove.</summary>
  Public Shared Function ForGoodPrompt(Doomed As IList(Of FileItemControl)) As String
    If Doomed Is Nothing OrElse Doomed.Count = 0 Then Return ""
    Return "Permanently delete " & WhatIsDoomed(Doomed) & "?" & vbCrLf & vbCrLf & "This cannot be undone: the Recycle Bin is skipped, so they are deleted for good."
  End Function

  ''' <summary>What a confirmation calls the doomed tiles.</summary>
  Private Shared Function WhatIsDoomed(Doomed As IList(Of FileItemControl)) As String
    ' One tile titled Notes gives "Delete "Notes"?"; three tiles give "Delete 3 items?".
    If Doomed.Count = 1 AndAlso Doomed(0).Item IsNot Nothing Then Return """" & Doomed(0).Item.Title & """"
    Return Doomed.Count.ToString & " items"
  End Function

  ''' <summary>A rename in the editor has the keys — the rename box, which eats its own copy and back keys — only a list takes the bare keys.</summary>
  Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
    ' While a tile is being renamed, keys go to the base untouched, so the rename box gets them.
    If Renaming() Then Return MyBase.ProcessCmdKey(msg, keyData)

    Dim Verb = KeyMap.VerbOf(EditorKind.Folder, keyData)
    ' A verb that Keyed declines falls through to the base.
    If Verb <> Nothing AndAlso Keyed(Verb) Then Return True

    Return MyBase.ProcessCmdKey(msg, keyData)
  End Function

  ''' <summary>The full paths of the pane's selected tiles — the base-user files only when they can be changed.</summary>
  Private Function ChosenPaths() As List(Of String)
    Return Controls.OfType(Of FileItemControl).
                    Where(Function(T) T.Selected AndAlso T.Item IsNot Nothing AndAlso Not T.Item.IsShellItem AndAlso Not Folder_Settings.IsSettingsFile(T.Item.ItemPath)).
                    Select(Function(T) T.Item.IconPath).ToList
  End Function

  ''' <summary>True when the Verb is handled, so its keys are spent.</summary>
  Public Function Keyed(Verb As KeyVerb) As Boolean
    Dim Branching = (ViewMode = PaneView.Tree)
    Select Case Verb
      Case KeyVerb.Refresh
        Rebuild()
        Return True

      Case KeyVerb.Delete
        ' With nothing deletable, the key is left unhandled.
        If Not CanDeleteSelected() Then Return False

        DeleteSelected()
        Return True
      Case KeyVerb.SelectAll : Return ChoosingAll()
      Case KeyVerb.Deselect : Return LettingGoOfAll()
      Case KeyVerb.Copy
        Dim T = ChosenPaths()
        If T.Count = 0 Then Return False

        ItemMenu.Hold(T, False)
        Return True
      Case KeyVerb.Cut
        Dim T = ChosenPaths()
        If T.Count = 0 OrElse Not CanMoveItems Then Return False

        ItemMenu.Hold(T, True)
        Return True
      Case KeyVerb.Paste
        Dim Target = If(FolderPath, "")
        If Target = "" OrElse Not CanChangeItems OrElse Not IO.Directory.Exists(Target) OrElse Not ItemMenu.Waiting OrElse
           Not ShellFiles.CanModify(Target) OrElse ClosedFolders.Closed(Target) Then Return False

        ItemMenu.Paste(Target, Me, Sub() Rebuild())
        Return True

      Case KeyVerb.Rename ' the pane's one selected tile, brought down to its name then raised to edit.
        Dim One = Controls.OfType(Of FileItemControl).Where(Function(T) T.Selected).ToList
        If One.Count <> 1 Then Return False

        RenameInPlace(One(0))
        ' Returns whether the edit actually began, so a refused rename leaves the key unspent.
        Return One(0).IsRenaming

      Case KeyVerb.Open
        Dim T = Controls.OfType(Of FileItemControl).Where(Function(C) C.Selected AndAlso C.Item IsNot Nothing).ToList
        If T.Count = 0 Then Return False

        For Each C In T
          C.OpenSesame(False)
          If C.Item.IsFolder Then Exit For ' a drive-down fills this panel, the others are gone
        Next
        Return True

      Case KeyVerb.GoUp, KeyVerb.GoDown
        Dim Down = (Verb = KeyVerb.GoDown)
        If Branching Then
          Dim F = Controls.OfType(Of FileItemControl).Where(Function(C) C.Selected AndAlso C.Item IsNot Nothing).ToList
          If F.Count = 1 AndAlso F(0).Item.IsFolder Then
            Dim Folder = F(0).Item.IconPath
            ' Down opens a closed folder that folds here; Up closes an open one. Any other
            ' combination leaves the key unspent.
            If _Open.Contains(Folder) = (Not Down) AndAlso (Not Down OrElse Opens(Folder)) Then ' open a closed folder, close an open one
              Expand(Folder, Down)
              Return True
            End If
          End If
          Return False
        End If

        ' Outside the Tree, up and down a directory become a step left or right.
        Return Arrowed(If(Down, 1, -1), 0, False)
      Case KeyVerb.MoveUp : Return Arrowed(0, -1, False)
      Case KeyVerb.MoveDown : Return Arrowed(0, 1, False)
      Case KeyVerb.MoveLeft, KeyVerb.MoveRight
        ' In the Tree, left and right are not handled here.
        Return Not Branching AndAlso Arrowed(If(Verb = KeyVerb.MoveLeft, -1, 1), 0, True)
      Case KeyVerb.ExtendUp : Return Arrowed(0, -1, True)
      Case KeyVerb.ExtendDown : Return Arrowed(0, 1, True)
      Case KeyVerb.[End] : Return MovingToEnd(False, False)
      Case KeyVerb.Home : Return MovingToEnd(True, False)
    End Select

    Return False
  End Function

#End Region

#Region "View"
  ''' <summary>Whether an item name is being retyped in place — the rename box eats the keys of its own.</summary>
  Private Function Renaming() As Boolean
    Try
      Return Controls.OfType(Of FileItemControl)().Any(Function(T) T.IsRenaming)
    Catch
      Return False
    End Try
  End Function

  Protected Function LayoutForView() As ItemLayout
    Select Case _ViewMode
      Case PaneView.LargeIcons : Return ItemLayout.Large
      Case PaneView.MediumIcons : Return ItemLayout.Medium
      Case PaneView.ListTop : Return ItemLayout.ListTop
      Case PaneView.Tree : Return ItemLayout.Branch
      Case Else : Return ItemLayout.Row ' Lists and Details: name next to its own icon
    End Select
  End Function

  Private Deleting_ As Boolean = False

  ''' <summary>The subfolders this panel shows opened</summary>
  Dim _Open As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

  ''' <summary>
  ''' _Open is always replaced with a new set, never edited. A Gather on the relist worker, which
  ''' took the set when it started, never sees it change partway through the walk.
  ''' </summary>
  <ComponentModel.Browsable(False)>
  <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
  Public Property OpenFolders() As IReadOnlyCollection(Of String)
    Get
      ' A sorted copy is returned, so callers get a stable order and cannot alter the open set.
      Return _Open.OrderBy(Function(P) P, StringComparer.OrdinalIgnoreCase).ToList
    End Get
    Set(Value As IReadOnlyCollection(Of String))
      ' Nothing becomes an empty set and blank paths are dropped. An equal set causes no rebuild.
      ' Unlike Expand, this setter raises no ViewChanged.
      Dim Paths = If(Value, Enumerable.Empty(Of String)()).Where(Function(P) Not String.IsNullOrWhiteSpace(P)).
                                                           ToHashSet(StringComparer.OrdinalIgnoreCase)
      If Paths.SetEquals(_Open) Then Return
      _Open = Paths
      If ViewMode = PaneView.Tree AndAlso Not Pending Then Rebuild()
    End Set
  End Property

  ''' <summary>Whether a subfolder is open.</summary>
  Public Function IsOpen(FolderPath As String) As Boolean
    Return Not String.IsNullOrEmpty(FolderPath) AndAlso _Open.Contains(FolderPath)
  End Function

  ''' <summary>Expands or collapses a subfolder — a derived pane may hook it to open a playlist item's screen.</summary>
  Public Sub Expand(FolderPath As String, Open As Boolean)
    ' An unchanged state does nothing. Outside the Tree, only the set changes, ready for the next
    ' switch to the Tree.
    If String.IsNullOrWhiteSpace(FolderPath) OrElse _Open.Contains(FolderPath) = Open Then Return
    Dim O = New HashSet(Of String)(_Open, StringComparer.OrdinalIgnoreCase)
    If Open Then O.Add(FolderPath) Else O.Remove(FolderPath)
    _Open = O
    If ViewMode = PaneView.Tree AndAlso Not Pending Then Rebuild()
    RaiseEvent ViewChanged(Me, EventArgs.Empty)
  End Sub

  ''' <summary>Whether this pane folds a subfolders — every folders pane by default, a player pins it to its video folders.</summary>
  Public Overridable ReadOnly Property Branches As Boolean
    Get
      Return True
    End Get
  End Property

  ''' <summary>Whether a subfolder folds here — every folder by default, a player hangs it on the seasons plus a movies folder beside them.</summary>
  Protected Overridable Function Opens(Folder As String) As Boolean
    Return True
  End Function

  ''' <summary>Sets a tile's depth in the Tree view, and its toggle when it is a folder that folds here.</summary>
  Private Sub Branching(Tile As FileItemControl)
    Dim It = Tile.Item
    If It Is Nothing OrElse It.IsShellItem Then Return

    Dim Folder = It.IconPath
    Tile.Depth = DepthOf(Folder)
    ' The depth is set on every tile; only real folders that fold here get a toggle.
    If Not It.IsFolder OrElse Not Opens(Folder) Then Return ' a shortcut may point at a folder, it does not hold any though

    Tile.CanExpand = True
    Tile.Expanded = _Open.Contains(Folder)
    ' Expand is posted, so the Rebuild, which clears the tiles, runs after this tile's own click
    ' handling has returned. The toggle reads the open state when it runs.
    AddHandler Tile.ExpanderClicked, Sub()
                                       If IsHandleCreated Then
                                         BeginInvoke(Sub() Expand(Folder, Not _Open.Contains(Folder)))
                                       Else
                                         Expand(Folder, Not _Open.Contains(Folder))
                                       End If
                                     End Sub
  End Sub

  ''' <summary>How deep the path sits beneath this panel — 0 directly in it.</summary>
  Private Function DepthOf(FullPath As String) As Integer
    ' Example: with source "C:\D", "C:\D\x" is at depth 0 and "C:\D\a\b.txt" at depth 1.
    Dim Trim = If(SourcePath, "").TrimEnd("\"c, "/"c)
    If Trim = "" OrElse FullPath Is Nothing OrElse Not FullPath.StartsWith(Trim, StringComparison.OrdinalIgnoreCase) Then Return 0

    Dim Rest = FullPath.Substring(Trim.Length).Trim("\"c, "/"c)
    Return If(Rest <> "", Rest.Count(Function(C) C = "\"c OrElse C = "/"c), 0)
  End Function

#Region "Geometry"
  ''' <summary>The Width of one Tile.</summary>
  Public ReadOnly Property ColumnWidth() As Integer
    Get
      Return FileItemControl.Column(LayoutForView())
    End Get
  End Property

  ''' <summary>Whether a ViewMode flows Down — Details and Lists — rather than across. TopDown Makes FlowPanel Calculate Rows correctly.</summary>
  Public Shared Function FlowsDown(Mode As PaneView) As Boolean
    ' Only List and ListTop flow top-down; every other view, the Tree included, flows left to
    ' right.
    Return Mode = PaneView.List OrElse Mode = PaneView.ListTop
  End Function

  ''' <summary>Whether a ViewMode lines its tiles out one on top of the other across the full Width — the line-up views and the Tree.</summary>
  Public Shared Function FullWidth(Mode As PaneView) As Boolean
    Return FlowsDown(Mode) OrElse Mode = PaneView.Tree
  End Function

#End Region

#End Region

#Region "Menu"
  ''' <summary>Shows the item menu of the tile you right-clicked.</summary>
  Public Sub ShowItemMenu(Clicked As FileItemControl, Where As Point)
    Dim Menu = ItemMenuFor(Clicked)
    If Menu IsNot Nothing Then Menu.Show(Me, Where)
  End Sub

  Public Overridable Function ItemMenuFor(Clicked As FileItemControl) As ContextMenuStrip
    If Clicked Is Nothing Then Return Nothing

    ' A right click on an unselected tile makes it the only selection. On a selected tile, the
    ' whole selection is kept.
    If Not Clicked.Selected Then
      For Each T In Controls.OfType(Of FileItemControl)()
        T.Selected = False
      Next
      Clicked.Selected = True
    End If

    Dim Located = SelectedPaths()
    ' No menu appears when no selected tile carries an item.
    If Located.Count = 0 Then Return Nothing

    Return ItemMenu.Build(Located, Me, Sub(One) Clicked.OpenSesame(True),
                          Sub() Rebuild(),
                          CanChangeItems, CanRenameItems,
                          AddressOf RenameTarget, AddressOf CurrentNameFor, If(CanChangeItems, FolderPath, ""),
                          Sub(One) RenameInPlace(Clicked),
                          Nothing, Sub(Laid)
                                     PaneEntries(Laid, Clicked)
                                     Extra_Commands?.Send(Laid, New Menu_Selection(Located, Me, AddressOf Rebuild))
                                   End Sub)
  End Function

  ''' <summary>Adds this pane's Entries to a right-click menu.</summary>
  Friend Sub PaneEntries(Laid As Menu_Basic, Optional Clicked As FileItemControl = Nothing)
    If Laid Is Nothing Then Return

    Dim ToDesktop = MoveToDesktop()
    ' Move to is placed before the menu's Rename entry.
    If ToDesktop IsNot Nothing Then Laid.File_Commands.Insert_Before("Rename", ToDesktop)

    ' The right-clicked tile's item comes first, otherwise the one selected item. A shell item
    ' gives an empty selection.
    Dim Only = If(Clicked IsNot Nothing, Clicked.Item, OnlyOneChosen())
    Dim Laying As New Menu_Commands
    LauncherCommands.Add_To(Laying, Function(S As Menu_Selection) MyDesktop IsNot Nothing)
    Laying.Send(Laid, New Menu_Selection(If(Only Is Nothing OrElse Only.IsShellItem, New String() {}, New String() {Only.FullName}), Me, AddressOf Rebuild))
  End Sub

  Private Function OnlyOneChosen() As FileItem
    Dim Selected = SelectedItems()
    Return If(Selected.Count = 1, Selected(0), Nothing)
  End Function

  ''' <summary>The item menu's Move to, one entry per desktop, so the chosen items go to that desktop's folder — nothing when there is nowhere to move to.</summary>
  Private Function MoveToDesktop() As Menu_Item
    If Not CanMoveItems Then Return Nothing

    Dim Strip = DesktopStrip()
    If Strip Is Nothing Then Return Nothing

    Dim Items = MovablePaths()
    If Items.Count = 0 Then Return Nothing

    ' Gate against the pane's own folder ONLY — a pane open on a drive is not stopped because the user Profile or a space volume is closed
    Dim Reason = If(FolderPath, "")
    ' Only the pane's own folder is checked here; each desktop's folder is checked in the loop
    ' below.
    If Not ShellFiles.CanModify(Reason) Then Return Nothing

    Dim Lands As New List(Of Menu_Item)
    Dim Any As Boolean = False
    For Each Desktop As Desktop_General In Strip.TabPages.OfType(Of Desktop_General)()
      Dim Into = Desktop.DesktopFolderPath
      ' The desktop this pane already shows stays in the list, disabled, with its own tip.
      Dim Current = Into <> "" AndAlso PaneDrag.Settles(Reason) = PaneDrag.Settles(Into)
      Dim Fine = Not Current AndAlso Into <> "" AndAlso IO.Directory.Exists(Into) AndAlso ShellFiles.CanModify(Into) AndAlso Not Items.Any(Function(One) PaneDrag.Swallows(One, Into))

      ' Every desktop gets an entry, enabled or not, so the tip can say why one is closed.
      Lands.Add(New Menu_Item(Desktop.Title, Sub() SendToDesktop(Items, Desktop)) With {.Enabled = Fine,
                              .Tip = If(Current, "They are on this desktop already.", ShellFiles.WhyNot(Into))})
      Any = Any OrElse Fine
    Next

    ' Move to appears only when at least one desktop can take the items.
    Return If(Any, New Menu_Item("Move to", Lands), Nothing)
  End Function

  ''' <summary>The strip of the desktop to move to — the shown one, or the boot desktop of a launcher.</summary>
  Private Function DesktopStrip() As TabControl
    If MyDesktopTabs IsNot Nothing Then Return MyDesktopTabs
    Return TryCast(MyDesktop, Desktop_General)?.OwnerTabs
  End Function

  ''' <summary>The full paths of the items which may be moved to another folder.</summary>
  Private Function MovablePaths() As List(Of String)
    Dim Paths As New List(Of String)
    For Each Item In SelectedItems()
      If Item.IsShellItem Then Continue For

      Dim Path = Item.ItemPath
      If String.IsNullOrWhiteSpace(Path) OrElse Folder_Settings.IsSettingsFile(Path) Then Continue For

      Try
        ' Only paths that exist right now can be moved.
        If IO.File.Exists(Path) OrElse IO.Directory.Exists(Path) Then Paths.Add(Path)
      Catch ex As Exception
      End Try
    Next
    Return Paths
  End Function

  ''' <summary>The full paths of every selected tile's item — renaming is made on any selected item.</summary>
  Public Function SelectedPaths() As List(Of String)
    Dim Paths As New List(Of String)
    For Each T In Controls.OfType(Of FileItemControl).Where(Function(X) X.Selected)
      If T.Item IsNot Nothing Then Paths.Add(T.Item.ItemPath)
    Next
    Return Paths
  End Function

  ''' <summary>The items of every selected tile.</summary>
  Public Function SelectedItems() As List(Of FileItem)
    Dim Items As New List(Of FileItem)
    For Each T In Controls.OfType(Of FileItemControl).Where(Function(X) X.Selected)
      If T.Item IsNot Nothing Then Items.Add(T.Item)
    Next
    Return Items
  End Function

  ''' <summary>Opens the tile whose item is FullPath, if it is laid.</summary>
  Public Sub OpenPath(FullPath As String, Optional AsView As Boolean = False)
    ' Only tiles already made are searched; an entry still on the shelve is not opened.
    For Each T In Controls.OfType(Of FileItemControl)()
      If T.Item IsNot Nothing AndAlso String.Equals(T.Item.ItemPath, FullPath, StringComparison.OrdinalIgnoreCase) Then
        T.OpenSesame(AsView)
        Return
      End If
    Next
  End Sub

  ''' <summary>A right click on the blank background shows the pane's own menu.</summary>
  Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
    MyBase.OnMouseUp(e)
    ' Only a right click on blank background shows the pane's menu; tiles show their own.
    If e IsNot Nothing AndAlso e.Button = MouseButtons.Right AndAlso GetChildAtPoint(e.Location) Is Nothing Then
      Try
        Dim Menu As ContextMenuStrip = BlankMenu()
        ' The menu is made anew each time, so it goes once it closes.
        AddHandler Menu.Closed, Sub() BeginInvoke(New Action(AddressOf Menu.Dispose))
        Menu.Show(Me, e.Location)
      Catch ex As Exception
      End Try
    End If
  End Sub

  ''' <summary>The menu of the pane's blank background: Paste, the mail verbs of the place, New and Refresh.</summary>
  Public Overridable Function BlankMenu() As ContextMenuStrip
    Dim Menu As New ContextMenuStrip
    Dim Folder = If(FolderPath, "")
    Dim CanMake = CanChangeItems AndAlso Folder <> "" AndAlso IO.Directory.Exists(Folder)
    ' In a closed folder, New is replaced by a grayed entry and Paste is disabled.
    If CanMake AndAlso ClosedFolders.Closed(Folder) Then
      CanMake = False
      Menu.Items.Add(ClosedFolders.GrayedNew())
    End If

    ' Paste is always listed, and disabled when it cannot work.
    Dim Paste As New ToolStripMenuItem("Paste")
    AddHandler Paste.Click, Sub() ItemMenu.Paste(Folder, Me, Sub() Rebuild())
    Paste.Enabled = CanMake AndAlso ItemMenu.Waiting AndAlso ShellFiles.CanModify(Folder)
    Menu.Items.Add(Paste)

    Dim Mail = MailVerbs.ForPlace(Folder, Me, Sub() Rebuild())
    Dim Reload As ToolStripMenuItem
    If Mail.Count > 0 Then
      Menu.Items.Add(New ToolStripSeparator)
      For Each Verb In Mail
        Menu.Items.Add(Verb)
      Next
    End If

    If CanMake Then
      Dim NewMenu As New ToolStripMenuItem("New")
      Dim NewFolder As New ToolStripMenuItem("Folder")
      AddHandler NewFolder.Click, Sub() AddFolder()
      NewMenu.DropDownItems.Add(NewFolder)
      NewMenu.DropDownItems.Add(New ToolStripSeparator)
      Document_Type_Registry.AddBlanks(NewMenu.DropDownItems, Sub(Making As NewFile) AddNew(Making))
      If NewMenu.DropDownItems.Count > 0 Then
        Menu.Items.Add(New ToolStripSeparator)
        Menu.Items.Add(NewMenu)
      End If
    End If

    Menu.Items.Add(New ToolStripSeparator)
    Reload = New ToolStripMenuItem("Refresh") With {.ShortcutKeyDisplayString = KeyMap.TextOf(EditorKind.Folder, KeyVerb.Refresh)}
    AddHandler Reload.Click, Sub() Rebuild()
    Menu.Items.Add(Reload)
    Return Menu
  End Function
#End Region

#Region "Tiles"
  ''' <summary>Creates a FileItem Control wires up wraps it in Layout and associates its clicked Event</summary>
  Public Function AddItem(Item As FileItem) As FileItemControl
    Dim T As FileItemControl = New FileItemControl(Item, MyDesktop)
    T.OpenOnDoubleClick = OpenOnDoubleClick
    T.Extensions = ShowExtensions
    Adopt(T)
    AddHandler T.OnItemLeftClicked, AddressOf OnItemLeftClicked
    ' Opening the tile cancels a rename that a slow click set up.
    AddHandler T.Activated, Sub() Poised.Stop()
    AskForTheRealIcon(Item, T)

    Return T
  End Function
#End Region

#Region "Rename"
  Private WithEvents Poised As New Timer
  Private Poising As FileItemControl = Nothing ' the tile a slow second click set up to be renamed
  Private LastClickAt As Long = 0 ' when a click last landed on a tile

  ''' <summary>The tile that a slow second click set up to be renamed, while the Poised Timer waits.</summary>
  <ComponentModel.Browsable(False)>
  <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
  Public ReadOnly Property PendingRename() As FileItemControl
    Get
      If Not Poised.Enabled Then Return Nothing
      Return Poising
    End Get
  End Property

  ''' <summary>A slow second click on the name of the one selected tile sets up an in place renaming, made when the waiting time is over.</summary>
  Public Overrides Sub OnItemLeftClicked(Sender As Object, e As EventArgs)
    ' Is the click a slow second click set up to be renamed?
    Dim Clicked = TryCast(Sender, FileItemControl)
    ' This is read before the base handler runs, so it reflects the selection as it stood when the
    ' click landed.
    Dim SlowSecond = Clicked IsNot Nothing AndAlso Clicked.Selected AndAlso
                     Controls.OfType(Of FileItemControl)().Count(Function(C) C.Selected) = 1 AndAlso
                     Not IsControlPressed() AndAlso Not IsShiftPressed()
    ' Since is the time in milliseconds since the previous click on any tile. Example: with a 500
    ' ms double-click time, a second click 700 ms later sets up a rename after a 550 ms wait.
    Dim Since = Net48.TickCount64 - LastClickAt
    LastClickAt = Net48.TickCount64

    MyBase.OnItemLeftClicked(Sender, e)
    ' Every click cancels a rename that was set up earlier.
    Poised.Stop()

    ' If the second click came late, is a rename point
    If SlowSecond AndAlso Clicked.LastClickOnName AndAlso CanRenameItems AndAlso Since >= SystemInformation.DoubleClickTime Then
      Poising = Clicked
      ' The wait is longer than the double-click time. A further click that turns this into a
      ' double-click arrives first and stops the timer, either here or through the tile's
      ' Activated handler.
      Poised.Interval = SystemInformation.DoubleClickTime + 50
      Poised.Start()
    End If
  End Sub

  ''' <summary>The tile still selected after the wait is made an in place renaming.</summary>
  Private Sub Poised_Tick(Sender As Object, e As EventArgs) Handles Poised.Tick
    Poised.Stop()
    Dim Clicked = Poising
    Poising = Nothing
    ' The rename is dropped if, during the wait, the tile was removed by a relaying or the
    ' selection moved off it.
    If Clicked Is Nothing OrElse Clicked.IsDisposed OrElse Clicked.Parent IsNot Me OrElse Not Clicked.Selected Then Return

    RenameInPlace(Clicked)
  End Sub
#End Region

#Region "Line"
  ''' <summary>A full Width Tile's row width.</summary>
  Private Function LineRoom() As Integer
    ' Example: a 400 wide client with no padding gives 400 - 12 - 0 - 8 = 380. Lines are never
    ' narrower than 120.
    Return Math.Max(120, ClientSize.Width - 12 - Padding.Horizontal - 8)
  End Function

  ''' <summary>
  ''' -1 matches no real width, so the first laying always widens.
  ''' </summary>
  Dim Widened As Integer = -1 ' A RowLaid view's last widened room, No on the first laying

  Protected Overrides Sub OnResize(e As EventArgs)
    MyBase.OnResize(e)
    Rewiden()

    If Shelved.Count > 0 Then
      Try
        ' A resize can bring the end into view, so more tiles may be made. This is posted so it
        ' runs after the layout settles.
        If IsHandleCreated Then BeginInvoke(Sub() Grown())
      Catch ex As Exception
      End Try
    End If
  End Sub

  Private Sub Rewiden()
    ' Only full-width views resize their tiles, and only when the width actually changed.
    If Not FullWidth(_ViewMode) Then Return

    Dim Line = LineRoom()
    If Line = Widened Then Return

    Widened = Line
    SuspendLayout()
    For Each T In Controls.OfType(Of FileItemControl)()
      T.Widest = Line
    Next
    ResumeLayout()
  End Sub
#End Region

#Region "IconUpdate"
  ''' <summary> Gives back tile of FullPath or nothing if not IS YET laid.</summary>
  Public Function TileOf(FullPath As String) As FileItemControl
    If String.IsNullOrEmpty(FullPath) Then Return Nothing

    While True
      Dim T = Controls.OfType(Of FileItemControl)().FirstOrDefault(Function(C) C.Item IsNot Nothing AndAlso
                                                                               String.Equals(C.Item.IconPath, FullPath, StringComparison.OrdinalIgnoreCase))
      ' Batches are made until the tile exists or the shelve is empty, so asking for an entry far
      ' down makes every tile before it. Nothing means the path is not in the listing.
      If T IsNot Nothing OrElse Shelved.Count = 0 Then Return T
      LaidMore() ' yet to be laid
    End While
    Return Nothing
  End Function

  ''' <summary>Puts the tile of FullPath in an in-place rename.</summary>
  Public Sub RenameInPlacePath(FullPath As String)
    ' Unlike TileOf, this does not make shelved tiles; an entry not yet made is not renamed.
    Dim T = Controls.OfType(Of FileItemControl)().FirstOrDefault(Function(C) C.Item IsNot Nothing AndAlso
                                                                             String.Equals(C.Item.IconPath, FullPath, StringComparison.OrdinalIgnoreCase))
    If T IsNot Nothing Then RenameInPlace(T)
  End Sub

  ''' <summary>Makes the tile an in-place rename when it can made — a renaming in the panes whose items live elsewhere than the base-user files may be done too.</summary>
  Public Sub RenameInPlace(Tile As FileItemControl)
    ' A tile laid away while its menu was open is disposed, and is not renamed.
    If Tile Is Nothing OrElse Tile.IsDisposed OrElse Tile.Item Is Nothing OrElse Tile.Item.IsShellItem OrElse
       Not CanRenameItems Then Return

    Dim FullPath = Tile.Item.IconPath
    ' Settings files are never renamed in place.
    If String.IsNullOrEmpty(FullPath) OrElse Folder_Settings.IsSettingsFile(FullPath) Then Return

    ' FullPath is captured now, so committing renames the path the tile had when editing began.
    Tile.BeginRename(Function(NewName) Renamed(FullPath, NewName))
  End Sub

  ''' <summary>Renames the file — and, on a success, brings the followers to it, one of their icons may have changed name.</summary>
  Private Function Renamed(Full As String, NewName As String) As Boolean
    Dim Laying = TryCast(MyDesktop, Desktop_General)
    ' Releasing and Regained bracket the rename. The desktop lets go of the file first and regains
    ' it at the new path, or at the old path when the rename failed.
    Dim Back = Laying IsNot Nothing AndAlso Laying.Releasing(Full)
    Dim Done = ItemMenu.Renamed(Full, NewName, AddressOf RenameTarget, Sub() Rebuild())
    ' Example: "C:\D\a.txt" renamed to "b.txt" follows "C:\D\b.txt", unless ItemMenu.LastLanding
    ' names where it actually landed.
    Dim ToFollow = If(Done, If(ItemMenu.LastLanding <> "", ItemMenu.LastLanding, IO.Path.Combine(IO.Path.GetDirectoryName(Full), NewName)), Full)
    If Done Then Follow(ToFollow)
    If Back Then Laying.Regained(ToFollow)
    Return Done
  End Function

  ''' <summary>Selects the tile of Path only and brings it into view — it may have a new name.</summary>
  Private Sub Follow(FullPath As String)
    Dim Near As FileItemControl = Nothing
    ' Every other tile is deselected. If the path has no made tile, nothing stays selected.
    For Each T In Controls.OfType(Of FileItemControl)()
      Dim [On] = T.Item IsNot Nothing AndAlso String.Equals(T.Item.IconPath, FullPath, StringComparison.OrdinalIgnoreCase)
      T.Selected = [On]
      If [On] Then Near = T
    Next
    If Near IsNot Nothing Then ScrollIntoView(Near)
  End Sub
#End Region

#Region "Add"
  ''' <summary>Creates a new subfolder named Folder_ and the current date and time, with -n added while that name is taken, rebuilds and puts the new folder in an in-place rename.</summary>
  Public Sub AddFolder()
    If Not CanChangeItems Then Return
    If ClosedFolders.Closed(FolderPath) Then Return ' a locked folder takes no new folder

    Dim Path = FolderPath
    If String.IsNullOrEmpty(Path) OrElse Not IO.Directory.Exists(Path) Then Return

    ' The name is "Folder_" plus the time as yyMMdd_HHmmss. A taken name tries "-1" up to "-100".
    Dim Base = "Folder_" & Date.Now.ToString("yyMMdd_HHmmss")
    Dim FullPath = IO.Path.Combine(Path, Base) : Dim N = 0

    While (IO.File.Exists(FullPath) OrElse IO.Directory.Exists(FullPath)) AndAlso N < 100
      N += 1
      FullPath = IO.Path.Combine(Path, Base & "-" & N)
    End While

    Try
      IO.Directory.CreateDirectory(FullPath)
    Catch ex As Exception
      SuperMessages.MsgBox("Could not make " & IO.Path.GetFileName(FullPath) & ":" & vbCrLf & vbCrLf & ex.Message, "New", MessageBoxButtons.OK, MessageBoxIcon.Warning)
      Return
    End Try

    ' After the rebuild, a new folder whose tile is still on the shelve is not found, so it is
    ' neither selected nor renamed.
    Rebuild()
    Follow(FullPath)
    Dim T = Controls.OfType(Of FileItemControl)().FirstOrDefault(Function(C) C.Item IsNot Nothing AndAlso
                                                                             String.Equals(C.Item.IconPath, FullPath, StringComparison.OrdinalIgnoreCase))
    If T IsNot Nothing Then RenameInPlace(T)
  End Sub

  ''' <summary>Makes a New BrowsingShortcut named Name pointing at Address in this folder.</summary>
  Public Function AddWebShortcut(Name As String, Address As String) As String
    ' Returns "" on any refusal or failure. A message is shown only when the write fails.
    If Not CanChangeItems OrElse ClosedFolders.Closed(FolderPath) Then Return "" ' a locked folder takes no new shortcut

    Dim Path = FolderPath
    If String.IsNullOrEmpty(Path) OrElse Not IO.Directory.Exists(Path) Then Return ""

    Dim FullPath = WebShortcuts.Write(Path, Name, Address)
    If FullPath = "" Then SuperMessages.MsgBox("Could not make a shortcut to " & Address & ".", "New Shortcut", MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return ""

    Rebuild()
    Follow(FullPath)
    Return FullPath
  End Function

  ''' <summary>Asks for a program then drops a shortcut to it in this folder.</summary>
  Public Function AddProgramShortcut() As String
    If Not CanChangeItems OrElse ClosedFolders.Closed(FolderPath) Then Return "" ' a locked drive will not take the new program

    Dim Path = FolderPath
    If String.IsNullOrEmpty(Path) OrElse Not IO.Directory.Exists(Path) Then Return ""

    ' A cancelled choice returns "" with no message.
    Dim Exe = ProgramShortcuts.Choose(Me)
    If Exe = "" Then Return ""

    Dim FullPath = ProgramShortcuts.Write(Path, Exe)
    If FullPath = "" Then SuperMessages.MsgBox("Could not make a shortcut to " & IO.Path.GetFileName(Exe) & ".", "New Shortcut", MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return ""

    Rebuild()
    Follow(FullPath) ' land the selection on the new shortcut
    Return FullPath
  End Function

  ''' <summary>Lets the easy web Shortcuts of every missing WebShortcuts.Social site into this folder — the ones already here are kept. Returns how many were made.</summary>
  Public Function AddSocialSites() As Integer
    If Not CanChangeItems Then Return 0

    Dim Path = FolderPath
    If String.IsNullOrEmpty(Path) OrElse Not IO.Directory.Exists(Path) Then Return 0

    Dim Added As Integer = 0
    Dim Last As String = ""
    For Each Site As WebShortcuts.Site In WebShortcuts.Social
      ' A site already here, by name, is skipped. The pane rebuilds only when at least one
      ' shortcut was made.
      If WebShortcuts.Has(Path, Site.Name) Then Continue For

      Dim Full = WebShortcuts.Write(Path, Site.Name, Site.Address)
      If Full <> "" Then Added += 1 : Last = Full
    Next

    If Added > 0 Then
      Rebuild()
      Follow(Last) ' land the view on the last new shortcut
    End If

    Return Added
  End Function

#End Region

#Region "Icon Feedback"
  ''' <summary>Whether the Tile is shown where the user can see it — off-screen tiles don't fetch their not yet loaded icons.</summary>
  Private Function Onscreen(Tile As FileItemControl) As Boolean
    Try
      If Tile Is Nothing OrElse Tile.IsDisposed OrElse Not Tile.Visible Then Return False
      ' Tile bounds and ClientRectangle are both in the pane's client coordinates.
      Return ClientRectangle.IntersectsWith(Tile.Bounds)
    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>Cuts the laying of the previous folder short: bumps the generation so its still fetching icons are dropped, and empties the shelve.</summary>
  Protected Sub Restarting()
    ' Fetches started under an older Generation fail their check and are dropped.
    Generation += 1
    Shelved.Clear()
    ShelfKept = Nothing
  End Sub

  ''' <summary>Fires off the real icon of the file behind Tile.</summary>
  Private Sub AskForTheRealIcon(Item As FileItem, Tile As FileItemControl)
    If Item Is Nothing OrElse Item.IsShellItem Then Return ' a shell item brings its own icon

    Dim FullPath = Item.IconPath
    If String.IsNullOrEmpty(FullPath) Then Return

    ' The fetch is tied to the current laying. After a relaying, its result is discarded.
    Dim Generation_ = Generation ' a folder change drops the fetch
    ' Large icons are fetched at 64, every other layout at 32.
    Dim Size = If(LayoutForView() = ItemLayout.Large, 64, 32)

    IconLoader.Fetch(FullPath, Me,
                     Function() Generation = Generation_,
                     Sub(Large, Small) Item.UpgradeIcons(Large, Small),
                     Size,
                     Function() Onscreen(Tile),
                     True, False)

    If Not FullPath.EndsWith(".url", StringComparison.OrdinalIgnoreCase) Then Return
    Try
      Dim Address = Document_Web.AddressIn(FullPath)
      ' A site whose verdict is already known is not checked again.
      If Address = "" OrElse Favicons.Verdict(Address).HasValue Then Return

      Favicons.CheckLater(Address, Sub(Gone)
                                     ' The icon is fetched again only when the site was found gone
                                     ' and the same laying still stands.
                                     If Not Gone OrElse Generation <> Generation_ Then Return
                                     IconLoader.Fetch(FullPath, Me,
                                                      Function() Generation = Generation_,
                                                      Sub(Large, Small) Item.UpgradeIcons(Large, Small),
                                                      Size,
                                                      Function() Onscreen(Tile),
                                                      True, False)
                                   End Sub)
    Catch ex As Exception
    End Try
  End Sub

  Private Generation As Integer = 0

#End Region

#Region "Terminate"
  ''' <summary>Orders all the tiles to terminate, so they keep no file positions or timers in memory.</summary>
  Public Sub TerminateAll()
    For Each T In Controls.OfType(Of FileItemControl)()
      T.Terminate()
    Next
  End Sub
#End Region

#Region "Delete"
  ''' <summary>Throws the selected files away — a second call while the first still stands does nothing.</summary>
  Public Overridable Async Sub DeleteSelected()
    ' The flag is cleared in Finally, even on failure. A second call while the confirmation or the
    ' shell operation is awaited returns at once.
    If Deleting_ Then Return
    Deleting_ = True
    Try
      Await DeleteTiles()
    Finally
      Deleting_ = False
    End Try
  End Sub

  Private Async Function DeleteTiles() As Task
    If Not CanChangeItems Then Return

    Dim Doomed = DoomedTiles()
    If Doomed.Count = 0 Then Return
    ' Deletion is refused for a folder that cannot be modified, with the reason shown.
    If Not ShellFiles.CanModify(SourcePath) Then SuperMessages.MsgBox(ShellFiles.WhyNot(SourcePath), "Delete", MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return

    Dim Selection As New List(Of String)
    For Each T In Doomed
      If T.Item IsNot Nothing Then Selection.Add(T.Item.ItemPath)
    Next
    If Selection.Count = 0 Then Return

    ' A project folder is thrown away with its project files
    Selection = ItemMenu.WithProjects(Selection)

    Dim ForGood = ShellFiles.ForGoodAsked()
    ' When not deleting for good and everything can go to the Recycle Bin, no confirmation is
    ' asked. The paths are reported through SentToBin afterwards.
    Dim KeepChecked = Not ForGood AndAlso ShellFiles.AllRecyclable(Selection)

    If Not KeepChecked AndAlso Not SuperMessages.AskBox(If(ForGood, ForGoodPrompt(Doomed), DeletePrompt(Doomed)), "Delete", MessageBoxIcon.Warning) Then Return

    Dim Owner As IntPtr = IntPtr.Zero
    Try
      ' Without a form, the owner handle stays zero.
      Owner = FindForm.Handle
    Catch ex As Exception
    End Try

    Desktop_General.Discarding(Selection)

    Await ShellFiles.Perform(Owner, ShellFiles.Operations.DeleteItems, Selection, "", True, ForGood, True, False, Nothing, False)

    If KeepChecked Then ShellFiles.SentToBin(Selection)

    ' The pane rebuilds whatever the outcome of the deletion.
    Rebuild()
  End Function
#End Region

#Region "Send To Desktop"

  ''' <summary>Moves Going into the folder of the desktop Landing, then relists this pane.</summary>
  Private Async Sub SendToDesktop(Going As IList(Of String), Landing As Desktop_General)
    If Going Is Nothing OrElse Going.Count = 0 OrElse Landing Is Nothing Then Return

    Dim Into = Landing.DesktopFolderPath

    If Into = "" OrElse Not IO.Directory.Exists(Into) Then Return

    Dim Owner As IntPtr = IntPtr.Zero
    Try
      Owner = FindForm.Handle
    Catch ex As Exception
    End Try

    Await Moving(Owner, Going, Into)
    Rebuild() ' the moved files — even Those which did not land — leave this folder
  End Sub

  ''' <summary>Moves Going into the folder Into, letting go of their torrents and places first and reporting where they landed.</summary>
  Public Shared Async Function Moving(Owner As IntPtr, Going As IEnumerable(Of String), Into As String) As Task
    Dim P = Going.ToArray
    ' A BitTorrent download being moved is let go of first so it stops seeding
    Await ShellFiles.LetGoOfTorrents(Owner, P)
    ' LettingGoOf is paired with KeptAfter in Finally, so a move that throws still ends the hold.
    Thing_Place.LettingGoOf(P)
    Try
      Dim Outcome = Await ShellFiles.Perform(Owner, ShellFiles.Operations.MoveItems, P, Into, True, False, False, False, Nothing, False)
      ' A Nothing outcome reports no landing.
      If Outcome IsNot Nothing Then ItemMenu.Landed(Outcome.Landed)
    Finally
      Thing_Place.KeptAfter(P)
    End Try
  End Function
#End Region

#Region "New File"
  ''' <summary>Makes a new file of the given kind in FolderPath, opens it, and puts its tile in an in-place rename. When no tile shows it, the desktop opens the new file.</summary>
  Public Async Sub AddNew(Kind As NewFile)
    If Kind Is Nothing OrElse Not CanChangeItems OrElse ClosedFolders.Closed(FolderPath) Then Return

    Dim Path = FolderPath
    If String.IsNullOrEmpty(Path) OrElse Not IO.Directory.Exists(Path) Then Return

    Dim FullPath = ItemMenu.Free(Path, Kind)
    Try
      Kind.Make.Invoke(FullPath)
    Catch ex As Exception
      SuperMessages.MsgBox("Could not make " & IO.Path.GetFileName(FullPath) & ":" & vbCrLf & vbCrLf & ex.Message, "New", MessageBoxButtons.OK, MessageBoxIcon.Warning)
      Return
    End Try

    Rebuild()
    Dim Tile = Controls.OfType(Of FileItemControl)().FirstOrDefault(Function(T) T.Item IsNot Nothing AndAlso
                                                                                String.Equals(T.Item.IconPath, FullPath, StringComparison.OrdinalIgnoreCase))

    ' The new file's tile may still be on the shelve or filtered out. The desktop then opens the
    ' file itself.
    If Tile Is Nothing Then
      Dim Desktop = TryCast(MyDesktop, Desktop_General)
      If Desktop Is Nothing Then Return

      Await Desktop.OpenFresh(New FileItem(FullPath))
      Return
    End If

    For Each T In Controls.OfType(Of FileItemControl)()
      T.Selected = (T Is Tile)
    Next

    ScrollIntoView(Tile)
    Dim Beat = TryCast(MyDesktop, Desktop_General)
    If Beat IsNot Nothing Then
      Await Beat.OpenFresh(Tile.Item)

    ElseIf MyDesktop IsNot Nothing Then
      Await MyDesktop.TryOpenInline(Tile.Item)

    End If

    ' Opening is awaited, and meanwhile the pane may have been relaid. The rename happens only if
    ' this tile is still one of its children.
    If Not Tile.IsDisposed AndAlso Tile.Parent Is Me Then RenameInPlace(Tile)

  End Sub

#End Region

  ''' <summary>
  ''' UseDefault follows Preferences.ShowExtensions; the other two fix the choice for this pane and
  ''' are kept through ExtensionsKept.
  ''' </summary>
  Public Enum ExtensionChoice
    UseDefault = 0
    Always = 1
    Never = 2
  End Enum

End Class
