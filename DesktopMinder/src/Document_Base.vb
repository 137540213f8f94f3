Imports System.ComponentModel
Imports System.IO
Imports System.Threading

Public MustInherit Class Document_Base
    Inherits Thing_Base
    Implements IDisposable

    Private _Item As FileItem

    Private Disposed As Boolean = False
    Private _Display As Control = Nothing

    Public Const SeeThrough As Boolean = False
    Public Const SeeThroughOpacity As Integer = 62

    Protected MustOverride Function BuiltDisplay() As Control
    Protected MustOverride Function LoadDocument(NewItem As FileItem) As Task(Of Boolean)
    Public MustOverride ReadOnly Property IsDirty As Boolean
    Public MustOverride Function SaveDocument() As Boolean


    Public Event Activated(Item As FileItem)

    Protected Sub RaiseActivated(NewItem As FileItem)
        RaiseEvent Activated(NewItem)
    End Sub

    ' Raised when this document's title (its FileItem's Caption) may have changed —
    ' so a hosting pane can refresh its header without reaching into the document.
    Public Event TitleChanged()

    Protected Sub RaiseTitleChanged()
        RaiseEvent TitleChanged()
    End Sub

    ' Raised when this document's item no longer exists at its path — file deleted,
    ' renamed, or moved outside Minder.
    Public Event Vanished()

    Protected Sub RaiseVanished()
        RaiseEvent Vanished()
    End Sub

    ' Raised when the document moves to a new current path.
    Public Event Navigated(FullPath As String)

    Protected Sub RaiseNavigated(FullPath As String)
        RaiseEvent Navigated(FullPath)
    End Sub

    ' Raised when the document asks the pane to open a path in its default program.
    Public Event LauncherWanted(FullPath As String)

    Protected Sub RaiseLauncherWanted(FullPath As String)
        RaiseEvent LauncherWanted(FullPath)
    End Sub

    ' Raised when the document asks its holder to delete what it holds.
    Public Event DeleteWanted()

    Protected Sub RaiseDeleteWanted()
        RaiseEvent DeleteWanted()
    End Sub

    ' Raised when the document asks its holder to let go of it.
    Public Event DismissWanted()

    Protected Sub RaiseDismissWanted()
        RaiseEvent DismissWanted()
    End Sub

    ' Raised when the document asks its holder to save it somewhere else.
    Public Event SaveAsWanted()

    Protected Sub RaiseSaveAsWanted()
        RaiseEvent SaveAsWanted()
    End Sub


    Public Overridable ReadOnly Property HasPages As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable Sub HostShowsUp(Shown As Boolean)
    End Sub

    ' Whether there is an earlier page of the document to go back to.
    Public Overridable ReadOnly Property CanGoBack As Boolean
        Get
            Return False
        End Get
    End Property

    ' Makes the step Back through the paging of the document, when it can go there:
    ' True when it stepped, False when not.
    Public Overridable Function GoBack() As Boolean
        Return False
    End Function

    ' Whether there is a later page of the document to go ahead to.
    Public Overridable ReadOnly Property CanGoAhead As Boolean
        Get
            Return False
        End Get
    End Property

    ' Makes the step Ahead through the paging of the document, when it can go there:
    ' True when it stepped, False when not.
    Public Overridable Function GoAhead() As Boolean
        Return False
    End Function

    ' The full paths of the file or files the document is showing, or Nothing when
    ' it holds no file.
    Public Overridable Function ShownPaths() As IReadOnlyList(Of String)
        Return Nothing
    End Function

    Public Overridable Function WayBack() As Task(Of IList(Of Waypoint))
        Return Task.FromResult(CType(New List(Of Waypoint), IList(Of Waypoint)))
    End Function

    Public Overridable Function WayAhead() As Task(Of IList(Of Waypoint))
        Return Task.FromResult(CType(New List(Of Waypoint), IList(Of Waypoint)))
    End Function

    Public Overridable ReadOnly Property KeepsAlive As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property KeptApart As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property HoldsFile As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable Sub Awaken()
    End Sub

    Public Overridable Sub Rested()
    End Sub

    ' The Back lists changed while the document was showing.
    Public Event BackChanged()

    Protected Sub RaiseBackChanged()
        RaiseEvent BackChanged()
    End Sub

    Public Overridable Sub Quieten()
    End Sub

    Public Overridable ReadOnly Property Toolbar As Control
        Get
            Return Nothing
        End Get
    End Property


    Public ReadOnly Property IsDisposed As Boolean
        Get
            Return Disposed
        End Get
    End Property

    ''' <summary>
    ''' Disposed is set before the inner Dispose runs, so a second call, including one made from
    ''' inside an override, does nothing. Errors from the override are swallowed so the
    ''' finalizer is still suppressed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Disposed Then
            Disposed = True
            Try
                Dispose(True)
            Catch
            End Try
            GC.SuppressFinalize(Me)
        End If
    End Sub

    ''' <summary>
    ''' The toolbar and the display each sit in their own Try, so a failure freeing the toolbar
    ''' still lets the display be freed. Toolbar is read here, at disposal time, so an
    ''' override's current bar is the one freed.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If disposing Then
            Try
                Dim Bar As Control = Toolbar
                If Bar IsNot Nothing AndAlso Not Bar.IsDisposed Then
                    Bar.Dispose()
                End If
            Catch
            End Try
            Try
                If _Display IsNot Nothing AndAlso Not _Display.IsDisposed Then
                    _Display.Dispose()
                End If
            Catch
            End Try
        End If
    End Sub

    ' The document's control, built on first asking, on the drawing thread only.
    Public ReadOnly Property Display As Control
        Get
            ' The thread check comes before BuiltDisplay, so the subclass never builds a
            ' control off the drawing thread. If BuiltDisplay returns Nothing, nothing is
            ' cached and the next read tries again.
            If _Display Is Nothing Then
                WhereItDraws()
                _Display = BuiltDisplay()
                If _Display IsNot Nothing Then
                    _Display.Dock = DockStyle.Fill
                    ' Displayed runs once, only for a built control, and only after it is
                    ' docked to fill its host.
                    Displayed()
                End If
            End If
            Return _Display
        End Get
    End Property

    Protected ReadOnly Property Onscreen As Control
        Get
            Return _Display
        End Get
    End Property

    ' Runs Does on the thread that owns the display: at once when already there,
    ' posted otherwise. False when there is no display to run it on.
    Protected Function Ashore(Does As Action) As Boolean
        ' Any error, including one thrown by Does when it runs inline, ends in False.
        Try
            Dim Shown As Control = _Display
            If Shown Is Nothing OrElse Shown.IsDisposed Then Return False
            Dim Target As Control = Reachable(Shown)
            ' With no handle on the control or its form there is nothing to post to. Does then
            ' runs inline, but only on the drawing thread; elsewhere it is dropped and False
            ' returned.
            If Target Is Nothing Then
                If Not OnDrawingThread Then Return False
                Does()
            ElseIf Target.InvokeRequired Then
                ' BeginInvoke only queues the call, so this returns True before Does has run.
                Target.BeginInvoke(Does)
            Else
                Does()
            End If
            Return True
        Catch
            Return False
        End Try
    End Function

    ' Always posts Does to the display's thread; False when it can't be reached.
    Protected Function Later(Does As Action) As Boolean
        ' Unlike Ashore, this never runs Does inline, even on the drawing thread. It needs a
        ' handle to post through.
        Try
            Dim Shown As Control = _Display
            If Shown Is Nothing OrElse Shown.IsDisposed Then Return False
            Dim Target As Control = Reachable(Shown)
            If Target Is Nothing Then Return False
            Target.BeginInvoke(Does)
            Return True
        Catch
            Return False
        End Try
    End Function

    ' The control itself when its handle exists, else its form when that has one.
    Protected Shared Function Reachable(Onto As Control) As Control
        If Onto Is Nothing OrElse Onto.IsDisposed Then Return Nothing
        ' BeginInvoke needs a created handle. A control that has not been shown yet can still
        ' be reached through a form that has one.
        If Onto.IsHandleCreated Then Return Onto
        Dim Host As Form = Onto.FindForm()
        If Host Is Nothing OrElse Host.IsDisposed OrElse Not Host.IsHandleCreated Then Return Nothing
        Return Host
    End Function

    Protected Shared ReadOnly Property OnDrawingThread As Boolean
        Get
            Dim Drawer As Thread = Drawing
            ' While Drawing is unset, every thread counts as the drawing thread, so the checks
            ' that use this property let all threads pass.
            Return Drawer Is Nothing OrElse Thread.CurrentThread Is Drawer
        End Get
    End Property

    Protected Overridable Sub Displayed()
    End Sub

    Public Shared Property Drawing As Thread = Nothing

    Private Shared Sub WhereItDraws()
        If Not OnDrawingThread Then
            Throw New InvalidOperationException("A document's Display was asked for on thread " & Thread.CurrentThread.ManagedThreadId & ", but a document can only build its control on the thread that draws (" & If(Drawing Is Nothing, "none", Drawing.ManagedThreadId.ToString()) & ").")
        End If
    End Sub

    Public Overridable ReadOnly Property Address As String
        Get
            ' An in-memory document shows "Not saved yet", plus its origin after a semicolon
            ' when one is known.
            If _Identity <> "" Then Return "Not saved yet" & If(_Origin <> "", "; " & _Origin, "")
            If Item Is Nothing OrElse Item.IsShellItem Then Return ""
            Return If(Item.FullName, "")
        End Get
    End Property

    Public Overridable ReadOnly Property Whereabouts As String
        Get
            ' For an in-memory document this is the "memory:" identity, not a path.
            If _Identity <> "" Then Return _Identity
            If Item Is Nothing OrElse Item.IsShellItem Then Return ""
            Return If(Item.FullName, "")
        End Get
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overridable ReadOnly Property Tally As String
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' This event is shared, so one handler hears every document; the sender tells which one
    ''' changed.
    ''' </summary>
    Public Shared Event TallyChanged As EventHandler

    Protected Sub RaiseTallyChanged()
        RaiseEvent TallyChanged(Me, EventArgs.Empty)
    End Sub

    Public Overridable Function Posture() As String
        Return ""
    End Function

    Public Overridable Sub Restore(Where As String, Said As String)
    End Sub


    Public ReadOnly Property Item() As FileItem
        Get
            Return _Item
        End Get
    End Property

    Public ReadOnly Property DocumentFace() As Image
        Get
            Return _DocumentFace
        End Get
    End Property

    ' The icon of the document's item, cached until the size, qualifier or
    ' DocumentFaces version changes.
    Public Function GetIcon(Optional Qualifier As String = "", Optional Side As Integer = 32) As Image
        ' _Item is read once, so a Stands or Landed during the call cannot mix two items'
        ' paths.
        Dim _Item_ As FileItem = _Item
        If _Item_ Is Nothing OrElse _Item_.IsShellItem OrElse IsButterfly Then Return Nothing
        ' For example, an IconPath of "C:\a.txt" at side 32 with no qualifier gives the key
        ' "C:\a.txt|32|". Any change of item, size or qualifier misses the cache.
        Dim WantedKey As String = _Item_.IconPath & "|" & Side.ToString & "|" & Qualifier
        Dim Version As Integer = DocumentFaces.Version
        ' A new DocumentFaces.Version drops the cached face even when the key still matches.
        If _DocumentFace IsNot Nothing AndAlso _FaceVersion = Version _
           AndAlso _FaceAsked = WantedKey Then Return _DocumentFace
        ' Folders need a DirectoryInfo and files a FileInfo, as decided by IsFolder.
        Dim Member As FileSystemInfo =
            CType(If(Not _Item_.IsFolder,
                CType(New FileInfo(_Item_.IconPath), FileSystemInfo),
                New DirectoryInfo(_Item_.IconPath)), FileSystemInfo)
        Dim Face As Image = DocumentFaces.GetIcon(Member, Side, Qualifier)
        _DocumentFace = Face
        _FaceVersion = Version
        _FaceAsked = WantedKey
        Return Face
    End Function

    Friend Sub Stands(For_ As FileItem)
        ' The item is swapped without raising any event. A cached icon is still replaced,
        ' because GetIcon's key holds the icon path.
        _Item = For_
    End Sub

    Private _DocumentFace As Image = Nothing
    Private _FaceVersion As Integer = -1
    Private _FaceAsked As String = "" 'Icon path, size and qualifier, as asked.


    Private _Identity As String = "" 'Empty for a document backed by a file.

    Private _Buffer() As Byte = Nothing

    Private _ButterflyName As String = ""
    Private _Origin As String = ""

    Public ReadOnly Property IsButterfly As Boolean
        Get
            Return _Identity <> ""
        End Get
    End Property

    Public ReadOnly Property Identity As String
        Get
            Return _Identity
        End Get
    End Property

    Public ReadOnly Property Buffer As Byte()
        Get
            Return _Buffer
        End Get
    End Property

    Public ReadOnly Property ButterflyName As String
        Get
            Return _ButterflyName
        End Get
    End Property

    Public Property Origin As String
        Get
            Return _Origin
        End Get
        Set(value As String)
            ' Nothing is stored as an empty string.
            _Origin = If(value, "")
        End Set
    End Property

    ' Makes this an in-memory document of the given name and bytes.
    Friend Sub Becomes(Name As String, Bytes As Byte(), Optional Source As String = "")
        ' A blank name becomes "Butterfly" and missing bytes become an empty array, so Buffer
        ' is never Nothing after this call.
        _ButterflyName = If(String.IsNullOrWhiteSpace(Name), "Butterfly", Name)
        _Buffer = If(Bytes, System.Array.Empty(Of Byte)())
        _Origin = If(Source, "")
        ' A fresh Guid on every call gives the document an identity unlike any other, such as
        ' "memory:" plus 32 hex digits, then "/notes.txt". A non-empty identity is what marks
        ' the document as in-memory everywhere else.
        _Identity = "memory:" & Guid.NewGuid().ToString("N") & "/" & _ButterflyName
    End Sub

    Public Overridable ReadOnly Property AcceptsButterfly As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property AttachesAsFile As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property Extension As String
        Get
            ' An in-memory document takes its extension from its name, so "notes.txt" gives
            ' ".txt".
            If _Identity <> "" Then Return Path.GetExtension(_ButterflyName)
            If _Item Is Nothing OrElse _Item.IsShellItem Then Return ""
            Return Path.GetExtension(_Item.FullName)
        End Get
    End Property

    Private _RemainsChanged As Boolean

    Public Property RemainsChanged As Boolean
        Get
            Return _RemainsChanged
        End Get
        Set(value As Boolean)
            _RemainsChanged = value
        End Set
    End Property

    ' Whether an in-memory document holds changes not yet written anywhere.
    Public ReadOnly Property IsChanged As Boolean
        Get
            ' A file-backed document always reports False here, whatever IsDirty says.
            Return _Identity <> "" AndAlso (RemainsChanged OrElse IsDirty)
        End Get
    End Property


    ' Whether this in-memory document stands for the item: its own item, or one named by its
    ' identity. A document backed by a file matches nothing here.
    Public Function Matching(Wanted As FileItem) As Boolean
        If Wanted Is Nothing OrElse _Identity = "" Then Return False
        Return ReferenceEquals(Wanted, _Item) OrElse String.Equals(Wanted.FullName, _Identity, StringComparison.OrdinalIgnoreCase)
    End Function

    Friend Function ButterflyItem() As FileItem
        If _Identity = "" Then Return Nothing
        ' The item is made once and kept. Later calls return the same FileItem, and a
        ' file-backed document gets Nothing.
        If _Item Is Nothing Then _Item = New FileItem(_ButterflyName,
            "", Nothing, "Butterfly", Nothing)
        Return _Item
    End Function


    Protected Overridable Function LoadButterfly() As Task(Of Boolean)
        Return Task.FromResult(False)
    End Function

    Public Overridable Function Snapshot() As Byte()
        Return _Buffer
    End Function

    Public Overridable Function WriteAsFile(FullPath As String) As Boolean
        Return False
    End Function

    ' The in-memory document has been saved to FullPath and now stands for that file.
    Friend Sub Landed(FullPath As String)
        ' The identity is cleared first so IsButterfly is already False. SavedAs runs last so
        ' overrides see the finished file-backed state.
        _Identity = ""
        _Buffer = Nothing
        _ButterflyName = ""
        _Origin = ""
        RemainsChanged = False
        _Item = New FileItem(FullPath)
        SavedAs()
    End Sub

    Protected Overridable Sub SavedAs()
    End Sub

    Protected Friend Overridable Sub Formats(Into As DataObject)
    End Sub

    Public Overridable Function Written(ToFolder As String) As String
        Return ""
    End Function

    Public Overrides Function Takes(Load As Handover, Held As Keys) As Landing
        Return Landing.No(Caption & " takes nothing dropped on it")
    End Function

    Public Overridable Function ThingAt(At As Point) As Thing_Base
        Return Me
    End Function

    ' Redraws this document's view.
    Friend Sub Redrawn()
        RefreshView()
    End Sub

    Public Overridable Sub Lit(Thing As Thing_Base)
    End Sub

    Friend ReadOnly Property Face As Control
        Get
            Return _Display
        End Get
    End Property

    Public Overridable Sub Relocated(OldPath As String, NewPath As String)
    End Sub

    Public Overrides ReadOnly Property Caption As String
        Get
            Dim Title As String = TitleOf(Item)
            If Title <> "" Then Return Title
            ' With no title, the type name stands in; for example "Document_Text_View" becomes
            ' "Text View".
            Return Me.GetType().Name.Replace("Document_", "").Replace("_"c, " "c)
        End Get
    End Property

    ' The folder that holds the document's file, as a place; none for a shell item.
    Public Overrides ReadOnly Property Within As Thing_Base
        Get
            If Item Is Nothing OrElse Item.IsShellItem Then Return Nothing
            Try
                Dim Folder As String = Path.GetDirectoryName(Item.FullName)
                ' A root path has no parent folder, so it has no place to sit within.
                If String.IsNullOrEmpty(Folder) Then Return Nothing
                Return New Thing_Place(Folder, Nothing)
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Public Overridable Function TitleOf(Subject As FileItem) As String
        If Subject Is Nothing Then Return ""
        Try
            ' The trailing separator is trimmed so a folder path such as "C:\Docs\" yields
            ' "Docs" rather than an empty name. Any error, including a missing FullName, gives
            ' "".
            Return Path.GetFileName(Subject.FullName.TrimEnd(Path.DirectorySeparatorChar))
        Catch
            Return ""
        End Try
    End Function

    Public Overridable Function Blank() As NewFile
        Return Nothing
    End Function

    Public Overridable Function FolderKindText() As String
        Return ""
    End Function

    Public Overridable Function Columns() As IEnumerable(Of FolderColumn)
        Return System.Array.Empty(Of FolderColumn)()
    End Function

    Public Overridable Sub Describing(Sheet As PropertySheet, Items As IList(Of FileItem))
        ' Only a single item gives its title to the sheet; none or several leave the sheet as
        ' it is.
        If Sheet Is Nothing OrElse Items Is Nothing OrElse Items.Count <> 1 Then Return
        Dim Title As String = TitleOf(Items(0))
        If Title <> "" Then Sheet.Title = Title
    End Sub

    Public Overridable Function SelectedItems() As IList(Of FileItem)
        If _Item Is Nothing Then Return New List(Of FileItem)
        Return New List(Of FileItem) From {_Item}
    End Function

    Public Overridable Function OwnSubject() As PropertySheet
        Return Nothing
    End Function

    Public Event SelectionChanged()

    Protected Sub RaiseSelectionChanged()
        RaiseEvent SelectionChanged()
    End Sub

    Public Overridable ReadOnly Property SupportedModes As DocumentMode()
        Get
            ' This is a one-element array holding the enum's zero value, not an empty one, so
            ' DefaultMode can always index it.
            Return New DocumentMode(0) {}
        End Get
    End Property

    ' Whether the document's file exists and is marked read-only.
    Public ReadOnly Property IsReadOnlyFile As Boolean
        Get
            Try
                ' In-memory documents, shell items and missing files never count as read-only,
                ' and any error reading attributes gives False.
                If _Identity <> "" OrElse _Item Is Nothing OrElse _Item.IsShellItem Then Return False
                Dim FullPath As String = _Item.FullName
                If String.IsNullOrEmpty(FullPath) OrElse Not File.Exists(FullPath) Then Return False
                Return CBool(File.GetAttributes(FullPath).HasFlag(FileAttributes.ReadOnly))
            Catch
                Return False
            End Try
        End Get
    End Property

    ' The modes the document supports, minus Edit for a read-only file.
    Public Function OfferedModes() As DocumentMode()
        Dim Supported As DocumentMode() = SupportedModes
        ' If Supported holds only Edit and the file is read-only, the result is empty.
        If Supported Is Nothing Then Return System.Array.Empty(Of DocumentMode)()
        If Not IsReadOnlyFile Then Return Supported
        Return Supported.Where(Function(M) M <> DocumentMode.Edit).ToArray()
    End Function

    ' The mode the document first comes up in — its default when that is offered,
    ' else the first mode on offer.
    Public Function StartingMode() As DocumentMode
        Dim Offered As DocumentMode() = OfferedModes()
        Dim Wanted As DocumentMode = DefaultMode
        ' When nothing is on offer, the default is returned anyway, even if it is Edit on a
        ' read-only file.
        If Offered.Length = 0 OrElse Offered.Contains(Wanted) Then Return Wanted
        Return Offered(0)
    End Function

    ' The mode it most likes to be presented in
    Public Overridable ReadOnly Property DefaultMode As DocumentMode
        Get
            ' An override of SupportedModes must return at least one mode, or this indexing
            ' throws.
            Return SupportedModes(0)
        End Get
    End Property

    Public Overridable Sub ApplyMode(Mode As DocumentMode)
    End Sub

    Public Overridable ReadOnly Property KeyMapKind As EditorKind
        Get
            Return EditorKind.None
        End Get
    End Property

    Public Overridable Function Keyed(Verb As FenreVel.KeyVerb) As Boolean
        Return False
    End Function

    Public Overridable Function AllowMode(Mode As DocumentMode) As Boolean
        Return True
    End Function

    Public Overridable Function MayLeave() As Boolean
        Return True
    End Function

    Public Overridable Function Facets() As IList(Of Facet)
        Return System.Array.Empty(Of Facet)()
    End Function

    Public Overridable ReadOnly Property FacetsWithModes As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property FacetNow As String
        Get
            Return ""
        End Get
    End Property

    Public Overridable Sub ApplyFacet(Key As String)
    End Sub

    Public Overridable Function FacetMenu(Key As String) As ContextMenuStrip
        Return Nothing
    End Function

    Public Event FacetsChanged()

    Protected Sub RaiseFacetsChanged()
        RaiseEvent FacetsChanged()
    End Sub

    Public Overridable Function TitleOfPlace(FullPath As String) As String
        Return ""
    End Function

    Public Overridable Function BuildContextMenu(Paths As IList(Of String)) As ContextMenuStrip
        ' Onscreen is Nothing until Display has been built, so a menu built earlier gets no
        ' control to sit over.
        Return ItemMenu.Build(Paths, Onscreen, AddressOf ActivatePath, AddressOf RefreshView, True, True, Nothing, Nothing, PasteInto(), RenameEditor(), DeleteAsks.ViewAbove(Onscreen), Sub(Laid As Menu_Basic) Extras_For(Laid, Paths))
    End Function

    Protected Overridable Sub Extras_For(Laid As Menu_Basic, Paths As IList(Of String))
    End Sub

    Protected Overridable Function RenameEditor() As Action(Of String)
        Return Nothing
    End Function

    Public Overridable Function Badge(Side As Integer) As Image
        Return Nothing
    End Function

    Public Overridable Function Thumbnail(FullPath As String, Side As Integer, Optional OrIcon As Boolean = True) As Image
        ' A document's own badge wins over the shell's picture for the path.
        Dim Own As Image = Badge(Side)
        If Own IsNot Nothing Then Return Own
        Return FileItem.ShellPicture(FullPath, Side, OrIcon)
    End Function

    Protected Overrides Sub Declare_Commands(Declared As Menu_Commands)
        GeneralCommands.Add_To(Declared)
    End Sub

    Protected Overridable Sub ActivatePath(FullPath As String)
        ' Errors from making the FileItem or from the Activated handlers are swallowed, so a
        ' menu click never throws.
        Try
            RaiseActivated(New FileItem(FullPath))
        Catch
        End Try
    End Sub

    Protected Overridable Sub RefreshView()
    End Sub

    Protected Overridable Function PasteInto() As String
        Return ""
    End Function

    Public Overridable Function HelpTopic(Mode As DocumentMode) As String
        Return HelpPages.ForDocument(Me, Mode)
    End Function

    Public Overridable Function VerbCaption(Mode As DocumentMode) As String
        Return Mode.ToString()
    End Function

    Public Async Function OpenAsButterfly() As Task(Of Boolean)
        If _Identity = "" Then Return False
        ' Reading Display forces the control to be built, and throws off the drawing thread,
        ' before anything is loaded. A file-backed document returns False before that.
        Dim Built As Control = Display
        ButterflyItem()
        Return Await LoadButterfly()
    End Function

    Public Async Function Open(NewItem As FileItem) As Task(Of Boolean)
        ' The control is built first. _Item is set before LoadDocument so the loader and
        ' anything it calls see the new item.
        Dim Built As Control = Display
        _Item = NewItem
        Return Await LoadDocument(NewItem)
    End Function
End Class
