' Builds the editor's right-click menu and maps picture addresses between the virtual host and
' files on disk. When WebView2 asks for a context menu, OnContextMenu reads the one-shot context
' flags gathered for that click and resets each, so each flag affects only this menu. It then
' suppresses the menu, leaves it alone, or rewrites it by inserting custom entries, ground paste
' and insert choices, a table submenu, Delete and picture tools around the browser's own items,
' with TidyPictureMenu and TidySeparators trimming the rest. Every menu action is queued through
' BeginInvoke, and one lazily created WebView2 environment is shared by all instances.
Imports System.ComponentModel
Imports System.IO
Imports Microsoft.Web.WebView2.Core

Partial Public Class HtmlBox
    Inherits UserControl

    ' The editing surface.

    ' Preparing.  Set once the editor begins to stand up, so the
    ' surface is raised only once, soon as the host handle exists.

    ' The feature support level.  Read the support level when kicking
    ' off the publishing and set this up, for disabling features we
    ' do not support

    ' Ready or not

    ' Base location for pictures

    ' The folder under the base location given by the current document.
    ' Can be set to '' for a root level of documents.

    ' Context: the picture the context click hit, '' when none.

    ' Context: True when the context click hit media at all, a
    ' picture, or an HTML entity rendered as an image such as a math
    ' SVG.  Other media do not open in a browser, so show Delete but
    ' not the picture tools.

    ' Context: the image align class the context click hit, around and
    ' one

    ' True as we offer picture information and align

    ' Context: True when the context click was over the ground

    ' True when we should offer pasting at the start of the ground

    ' Context: A context click is open, which closes any other
    ' selector or other opener

    ' Context: moment the most recent context interest went live, so a
    ' stale flag cannot survive a missed menu

    ' Support for tables

    ' Context: the context click landed in a table cell or header.
    ' The table settings are offered only when True

    ' Context: the table row contains a header cell

    ' Context: the table column's first cell is a header cell

    ' Context: Save of the cliks to show

    ' The address prefix for the folder tree

    ' The single WebView2 environment all HtmlBox instances share.

    ' Table Only editor

    ' True when a context click can put a menu's content into the
    ' document

    ' Context: The original location of the current image

    ' Context: Adding the miss-match image handling

    ' The items placed by the clipboard formats

    Private Sub OnContextMenu(sender As Object, e As CoreWebView2ContextMenuRequestedEventArgs)
        ' The scenery flag only counts if it was raised under 3 seconds ago; for example, set 1.2
        ' seconds before the click it covers the menu, set 5 seconds before it does not, and it is
        ' cleared in both cases.
        Dim Covered As Boolean = _ContextScenery AndAlso (Date.UtcNow - _ContextSceneryAt).TotalSeconds < 3
        ' Each context flag is copied to a local and then reset, so a value gathered for one click
        ' cannot carry over to the next menu.
        _ContextScenery = False
        Dim Align As String = _ContextAlign
        _ContextAlign = ""
        Dim Ground As Boolean = _ContextGround
        _ContextGround = False
        Dim Cell As Boolean = _ContextCell
        Dim HeadingRow As Boolean = _ContextHeadingRow
        Dim HeadingColumn As Boolean = _ContextHeadingColumn
        _ContextCell = False
        _ContextHeadingRow = False
        _ContextHeadingColumn = False
        Dim IsPicture As Boolean
        If Covered Then
            ' The media flag is normally reset further down, but that code does not run on this
            ' path, so it is cleared here.
            _ContextMedia = False
            Try
                ' An emptied list marked as handled leaves nothing to show, so no menu appears
                ' over the covered area.
                e.MenuItems.Clear()
                e.Handled = True
            Catch
            End Try
        ElseIf _Support = TextSupport.Formatted Then
            IsPicture = False
            Try
                IsPicture = e.ContextMenuTarget.Kind = CoreWebView2ContextMenuTargetKind.Image
                If IsPicture Then
                    Dim Source As String = ""
                    Try
                        ' SourceUri can come back as Nothing, which is turned into "" so
                        ' TidyPictureMenu then leaves the browser's save item in place.
                        Source = If(e.ContextMenuTarget.SourceUri, "")
                    Catch
                    End Try
                    ' Picture items are trimmed whether or not the editor is locked; the locked
                    ' branch below only tidies separators afterwards.
                    TidyPictureMenu(e.MenuItems, Browser.CoreWebView2.Environment, Source)
                End If
            Catch
            End Try
            If _Locked Then
                Try
                    If IsPicture Then
                        TidySeparators(e.MenuItems)
                    End If
                Catch
                End Try
            Else
                Try
                    Dim Env As CoreWebView2Environment = Browser.CoreWebView2.Environment
                    ' Insertion point for everything added at the top of the menu; it grows by one
                    ' for each top-level item placed, so custom items keep their order ahead of
                    ' the browser's items.
                    Dim At As Integer = 0
                    Dim HasSelection As Boolean = False
                    Dim Groups As Dictionary(Of String, CoreWebView2ContextMenuItem)
                    Dim Media As Boolean
                    Dim DeleteAt As Integer
                    Try
                        HasSelection = e.ContextMenuTarget.HasSelection
                    Catch
                    End Try
                    ' Reset on every unlocked menu so ContextPicture never reports a picture from
                    ' an earlier click.
                    _ContextPicture = ""
                    Try
                        If e.ContextMenuTarget.Kind = CoreWebView2ContextMenuTargetKind.Image Then
                            _ContextPicture = If(e.ContextMenuTarget.SourceUri, "")
                        End If
                    Catch
                    End Try
                    ' Case-insensitive keys, so entries whose group names differ only in case
                    ' share one submenu, placed where the first entry of that group would have
                    ' gone.
                    Groups = New Dictionary(Of String, CoreWebView2ContextMenuItem)(StringComparer.OrdinalIgnoreCase)
                    For Each Entry As HtmlContextEntry In _ContextEntries
                        ' An entry is skipped when its Wanted check returns False, when it needs a
                        ' selection and there is none, or when it needs a picture and the click
                        ' was not on one.
                        If Entry.Wanted IsNot Nothing AndAlso Not Entry.Wanted.Invoke() Then Continue For
                        If Entry.NeedsSelection AndAlso Not HasSelection Then Continue For
                        If Entry.NeedsPicture AndAlso _ContextPicture = "" Then Continue For
                        Dim Item As CoreWebView2ContextMenuItem = Env.CreateContextMenuItem(Entry.Caption, Nothing, CoreWebView2ContextMenuItemKind.Command)
                        ' The action is held in a local so each handler runs its own entry's
                        ' action.
                        Dim Act = Entry.Action
                        AddHandler Item.CustomItemSelected,
                            Sub(s As Object, a As Object)
                                Try
                                    ' BeginInvoke queues the action on the control's thread
                                    ' instead of running it inside the menu callback; if it
                                    ' throws, the choice is dropped silently.
                                    BeginInvoke(Act)
                                Catch
                                End Try
                            End Sub
                        If Entry.Group <> "" Then
                            Dim Group As CoreWebView2ContextMenuItem = Nothing
                            If Not Groups.TryGetValue(Entry.Group, Group) Then
                                Group = Env.CreateContextMenuItem(Entry.Group, Nothing, CoreWebView2ContextMenuItemKind.Submenu)
                                Groups(Entry.Group) = Group
                                e.MenuItems.Insert(At, Group)
                                At += 1
                            End If
                            Group.Children.Add(Item)
                        Else
                            e.MenuItems.Insert(At, Item)
                            At += 1
                        End If
                    Next
                    ' Paste is added only for clicks on the ground and is greyed out unless
                    ' HtmlClip.Offered() returns True.
                    If Ground AndAlso _PasteOnGround Then
                        Dim Paste As CoreWebView2ContextMenuItem = Env.CreateContextMenuItem("Paste", Nothing, CoreWebView2ContextMenuItemKind.Command)
                        Paste.IsEnabled = HtmlClip.Offered()
                        AddHandler Paste.CustomItemSelected,
                            Sub(s As Object, a As Object)
                                Try
                                    BeginInvoke(New Action(Sub() PasteOnTheGround()))
                                Catch
                                End Try
                            End Sub
                        e.MenuItems.Insert(At, Paste)
                        At += 1
                    End If
                    If Ground AndAlso _InsertOnGround Then
                        Dim InsertMenu As CoreWebView2ContextMenuItem = Env.CreateContextMenuItem("Insert", Nothing, CoreWebView2ContextMenuItemKind.Submenu)
                        ' Each pair is a caption and the tag passed to InsertOnTheGround; the tag
                        ' is kept in a per-iteration local so each item inserts its own element.
                        For Each Pair As String() In New String()() {New String() {"Header", "h1"}, New String() {"Paragraph", "p"}, New String() {"Aside", "aside"}, New String() {"Quote", "blockquote"}, New String() {"Table", "table"}, New String() {"Image", "img"}}
                            Dim Tag As String = Pair(1)
                            Dim InsertItem As CoreWebView2ContextMenuItem = Env.CreateContextMenuItem(Pair(0), Nothing, CoreWebView2ContextMenuItemKind.Command)
                            AddHandler InsertItem.CustomItemSelected,
                                Sub(s As Object, a As Object)
                                    Try
                                        BeginInvoke(New Action(Sub() InsertOnTheGround(Tag)))
                                    Catch
                                    End Try
                                End Sub
                            InsertMenu.Children.Add(InsertItem)
                        Next
                        e.MenuItems.Insert(At, InsertMenu)
                        At += 1
                    End If
                    If Cell AndAlso _Tables Then
                        Try
                            Dim TableMenu As CoreWebView2ContextMenuItem = Env.CreateContextMenuItem("Table", Nothing, CoreWebView2ContextMenuItemKind.Submenu)
                            ' Each row holds caption, verb, item kind and checked state; only the
                            ' two heading check boxes take a checked value, from the flags read at
                            ' the top.
                            Dim Rows As (String, HtmlVerb, CoreWebView2ContextMenuItemKind, Boolean)() = {
                                ("Insert Row Above", HtmlVerb.InsertRowAbove, CoreWebView2ContextMenuItemKind.Command, False),
                                ("Insert Row Below", HtmlVerb.InsertRowBelow, CoreWebView2ContextMenuItemKind.Command, False),
                                ("Insert Column Left", HtmlVerb.InsertColumnLeft, CoreWebView2ContextMenuItemKind.Command, False),
                                ("Insert Column Right", HtmlVerb.InsertColumnRight, CoreWebView2ContextMenuItemKind.Command, False),
                                ("", HtmlVerb.Bold, CoreWebView2ContextMenuItemKind.Separator, False),
                                ("Delete Row", HtmlVerb.DeleteRow, CoreWebView2ContextMenuItemKind.Command, False),
                                ("Delete Column", HtmlVerb.DeleteColumn, CoreWebView2ContextMenuItemKind.Command, False),
                                ("", HtmlVerb.Bold, CoreWebView2ContextMenuItemKind.Separator, False),
                                ("Heading Row", HtmlVerb.HeadingRow, CoreWebView2ContextMenuItemKind.CheckBox, HeadingRow),
                                ("Heading Column", HtmlVerb.HeadingColumn, CoreWebView2ContextMenuItemKind.CheckBox, HeadingColumn),
                                ("", HtmlVerb.Bold, CoreWebView2ContextMenuItemKind.Separator, False),
                                ("Delete Table", HtmlVerb.DeleteTable, CoreWebView2ContextMenuItemKind.Command, False)}
                            If _TableOnly Then
                                ' With the table-only option, the last two rows, the final
                                ' separator and Delete Table, are dropped, so twelve rows become
                                ' ten ending at Heading Column.
                                Rows = Rows.Take(Rows.Length - 2).ToArray()
                            End If
                            For Each Row In Rows
                                Dim TableItem As CoreWebView2ContextMenuItem = Env.CreateContextMenuItem(Row.Item1, Nothing, Row.Item3)
                                If Row.Item3 = CoreWebView2ContextMenuItemKind.CheckBox Then
                                    TableItem.IsChecked = Row.Item4
                                End If
                                ' Separators get no handler, so only real commands and check boxes
                                ' perform a verb.
                                If Row.Item3 <> CoreWebView2ContextMenuItemKind.Separator Then
                                    Dim Verb As HtmlVerb = Row.Item2
                                    AddHandler TableItem.CustomItemSelected,
                                        Sub(s As Object, a As Object)
                                            Try
                                                BeginInvoke(New Action(Sub() Perform(Verb)))
                                            Catch
                                            End Try
                                        End Sub
                                End If
                                TableMenu.Children.Add(TableItem)
                            Next
                            e.MenuItems.Insert(At, TableMenu)
                            At += 1
                        Catch
                        End Try
                    End If
                    If At > 0 Then
                        ' The separator goes at At but At is not advanced, which is why the Delete
                        ' search below starts at At + 1.
                        e.MenuItems.Insert(At, Env.CreateContextMenuItem("", Nothing, CoreWebView2ContextMenuItemKind.Separator))
                    End If
                    Media = False
                    Try
                        Dim Kind As CoreWebView2ContextMenuTargetKind = e.ContextMenuTarget.Kind
                        ' Image, video and audio targets count as media; the media flag adds
                        ' entity-rendered images the browser does not report as images.
                        Media = Kind = CoreWebView2ContextMenuTargetKind.Image OrElse Kind = CoreWebView2ContextMenuTargetKind.Video OrElse Kind = CoreWebView2ContextMenuTargetKind.Audio
                    Catch
                    End Try
                    Media = Media OrElse _ContextMedia
                    _ContextMedia = False
                    DeleteAt = -1
                    If Media OrElse HasSelection Then
                        ' The search starts just past the custom block and its separator, or at 0
                        ' when nothing was added.
                        Dim Place As Integer = If(At > 0, At + 1, 0)
                        Dim DeleteItem As CoreWebView2ContextMenuItem
                        For Index As Integer = Place To e.MenuItems.Count - 1
                            ' Place ends up just after the last browser clipboard item; for
                            ' example, with At 3 and clipboard items at 5, 6 and 7, Delete goes at
                            ' 8, and with none found it stays at 4.
                            If ClipboardEntries.Contains(e.MenuItems(Index).Name) Then
                                Place = Index + 1
                            End If
                        Next
                        DeleteItem = Env.CreateContextMenuItem("Delete", Nothing, CoreWebView2ContextMenuItemKind.Command)
                        AddHandler DeleteItem.CustomItemSelected,
                            Sub(s As Object, a As Object)
                                Try
                                    BeginInvoke(New Action(Sub() Send("hb.deleteHere(true);")))
                                Catch
                                End Try
                            End Sub
                        e.MenuItems.Insert(Place, DeleteItem)
                        DeleteAt = Place
                    End If
                    ' Open File is offered only for a picture whose address PictureIsMissing
                    ' reports as missing, when missing-picture replacement is on and the clicked
                    ' source is known.
                    If IsPicture AndAlso _ReplaceMissing AndAlso _ContextSrc <> "" AndAlso PictureIsMissing(_ContextPicture) Then
                        ' The source is copied now because the field can change before the queued
                        ' action runs.
                        Dim Original As String = _ContextSrc
                        Dim OpenFile As CoreWebView2ContextMenuItem = Env.CreateContextMenuItem("Open File...", Nothing, CoreWebView2ContextMenuItemKind.Command)
                        AddHandler OpenFile.CustomItemSelected,
                            Sub(s As Object, a As Object)
                                Try
                                    BeginInvoke(New Action(Sub() ReplaceMissingPicture(Original)))
                                Catch
                                End Try
                            End Sub
                        ' Open File goes straight after Delete when Delete was added, otherwise at
                        ' the end of the menu.
                        Dim OpenAt As Integer = If(DeleteAt >= 0, DeleteAt + 1, e.MenuItems.Count)
                        e.MenuItems.Insert(OpenAt, OpenFile)
                        If DeleteAt >= 0 Then
                            ' OpenAt is DeleteAt + 1 here, so DeleteAt keeps its value and the
                            ' picture tools below are inserted in front of Open File, pushing it
                            ' after Align.
                            DeleteAt = OpenAt - 1
                        End If
                    End If
                    If IsPicture AndAlso _PictureDetails Then
                        ' Tracing Delete at 8 and Open File at 9 gives separator 9, Image Info 10,
                        ' Align 11 and Open File 12; without Delete, Open File and then the tools
                        ' are appended at the end.
                        Dim InfoAt As Integer = If(DeleteAt >= 0, DeleteAt + 1, e.MenuItems.Count)
                        Dim Info As CoreWebView2ContextMenuItem = Env.CreateContextMenuItem("Image Info...", Nothing, CoreWebView2ContextMenuItemKind.Command)
                        AddHandler Info.CustomItemSelected,
                            Sub(s As Object, a As Object)
                                Try
                                    BeginInvoke(New Action(Sub() ShowPictureInfo()))
                                Catch
                                End Try
                            End Sub
                        Dim AlignMenu As CoreWebView2ContextMenuItem = Env.CreateContextMenuItem("Align", Nothing, CoreWebView2ContextMenuItemKind.Submenu)
                        For Each Side As String In New String() {"Left", "Center", "Right"}
                            Dim Choice As CoreWebView2ContextMenuItem = Env.CreateContextMenuItem(Side, Nothing, CoreWebView2ContextMenuItemKind.Radio)
                            ' A side is checked only when it matches the align class read for this
                            ' click exactly, including case.
                            Choice.IsChecked = String.Equals(Align, Side, StringComparison.Ordinal)
                            AddHandler Choice.CustomItemSelected,
                                Sub(s As Object, a As Object)
                                    Try
                                        BeginInvoke(New Action(Sub() AlignPicture(Side)))
                                    Catch
                                    End Try
                                End Sub
                            AlignMenu.Children.Add(Choice)
                        Next
                        e.MenuItems.Insert(InfoAt, Env.CreateContextMenuItem("", Nothing, CoreWebView2ContextMenuItemKind.Separator))
                        e.MenuItems.Insert(InfoAt + 1, Info)
                        e.MenuItems.Insert(InfoAt + 2, AlignMenu)
                    End If
                    If IsPicture Then
                        ' Removing and inserting items can leave separators at the edges or side
                        ' by side, so they are cleaned up last.
                        TidySeparators(e.MenuItems)
                    End If
                Catch
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes the browser's own save, copy-location, magnify and share picture items and, when an
    ''' address is known, puts a save command of this control in the save item's old place.
    ''' </summary>
    Private Sub TidyPictureMenu(Items As IList(Of CoreWebView2ContextMenuItem), Env As CoreWebView2Environment, Address As String)
        Dim SaveAt As Integer = -1
        Dim Save As CoreWebView2ContextMenuItem
        For Index As Integer = 0 To Items.Count - 1
            ' The browser's save item is taken out only when there is an address to hand to the
            ' replacement; with an empty address it stays.
            If Items(Index).Name = "saveImageAs" AndAlso Address <> "" Then
                SaveAt = Index
                Items.RemoveAt(Index)
                Exit For
            End If
        Next
        ' Walking backwards keeps indexes of items not yet visited valid as items are removed.
        For Index As Integer = Items.Count - 1 To 0 Step -1
            Select Case Items(Index).Name
                Case "copyImageLocation"
                    Items.RemoveAt(Index)
                Case "moreTools"
                    Dim Empty As Boolean = False
                    Try
                        Dim Children As IList(Of CoreWebView2ContextMenuItem) = Items(Index).Children
                        ' Within the more-tools submenu only the magnify and share children are
                        ' removed; the submenu itself goes when nothing is left or its children
                        ' cannot be read.
                        For Child As Integer = Children.Count - 1 To 0 Step -1
                            If Children(Child).Name = "magnifyImage" OrElse Children(Child).Name = "share" Then
                                Children.RemoveAt(Child)
                            End If
                        Next
                        Empty = Children.Count = 0
                    Catch
                        Empty = True
                    End Try
                    If Empty Then
                        Items.RemoveAt(Index)
                    End If
            End Select
        Next
        If Address <> "" Then
            Save = Env.CreateContextMenuItem("Save image as...", Nothing, CoreWebView2ContextMenuItemKind.Command)
            AddHandler Save.CustomItemSelected,
                Sub(s As Object, a As Object)
                    Try
                        BeginInvoke(New Action(Sub() SaveImageAs(Address)))
                    Catch
                    End Try
                End Sub
            ' SaveAt is -1 when no save item was found, which puts the new item at the top;
            ' clamping to Count keeps the index valid when later removals shortened the list.
            Items.Insert(Math.Min(Math.Max(SaveAt, 0), Items.Count), Save)
        End If
    End Sub

    ''' <summary>
    ''' Removes separators that lead, trail or follow another separator.
    ''' </summary>
    Private Shared Sub TidySeparators(Items As IList(Of CoreWebView2ContextMenuItem))
        For Index As Integer = Items.Count - 1 To 0 Step -1
            If Items(Index).Kind = CoreWebView2ContextMenuItemKind.Separator Then
                ' Count is read fresh on each pass, so trailing runs vanish one by one; [A, S, S]
                ' becomes [A, S] and then [A], and [S, S, A] loses the second and then the first
                ' separator.
                If Index = 0 OrElse Index = Items.Count - 1 OrElse Items(Index - 1).Kind = CoreWebView2ContextMenuItemKind.Separator Then
                    Items.RemoveAt(Index)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Maps an image MIME type to a file extension, ignoring case; Nothing and unknown types give
    ''' "".
    ''' </summary>
    Private Shared Function ExtensionOf(Kind As String) As String
        Select Case If(Kind, "").ToLowerInvariant()
            Case "image/png"
                Return ".png"
            Case "image/jpeg", "image/jpg"
                Return ".jpg"
            Case "image/gif"
                Return ".gif"
            Case "image/webp"
                Return ".webp"
            Case "image/bmp"
                Return ".bmp"
            Case "image/svg+xml"
                Return ".svg"
            Case "image/x-icon", "image/vnd.microsoft.icon"
                Return ".ico"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Moves keyboard focus to the browser control, then asks the page script to focus the editing
    ''' surface.
    ''' </summary>
    Public Sub FocusEditor()
        Browser.Focus()
        Send("hb.focus();")
    End Sub

    ''' <summary>
    ''' Hides the inherited Focus so callers reach the editing surface; it always reports True
    ''' whether or not focus arrived.
    ''' </summary>
    Public Shadows Function Focus() As Boolean
        FocusEditor()
        Return True
    End Function

    Protected Overrides Sub OnGotFocus(e As EventArgs)
        MyBase.OnGotFocus(e)
        ' Focus landing on the user control itself is passed on to the editor.
        FocusEditor()
    End Sub

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        ' Design mode never starts the editor, so the designer shows the bare control.
        If Not Starting AndAlso Not DesignMode Then
            Starting = True
            Prepare()
        End If
    End Sub

    ''' <summary>
    ''' The first call starts creating the environment with a fixed user data folder under the local
    ''' application data folder; every later call gets that same task, whether it is finished,
    ''' pending or failed.
    ''' </summary>
    Private Shared Function OwnedEnvironment() As Threading.Tasks.Task(Of CoreWebView2Environment)
        If OwnEnvironment Is Nothing Then
            Dim Folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Norbenia", "FenreVel", "WebView2")
            OwnEnvironment = CoreWebView2Environment.CreateAsync(Nothing, Folder, Nothing)
        End If
        Return OwnEnvironment
    End Function

    ''' <summary>
    ''' Builds the address the page resolves relative picture paths against, with "" when there is
    ''' no usable base folder.
    ''' </summary>
    Private Function BaseAddress() As String
        If _BaseFolder = "" OrElse Not Directory.Exists(_BaseFolder) Then
            Return ""
        End If
        Dim Root As String = "https://" & VirtualHost & "/"
        If _DocumentFolder = "" Then
            Return Root
        End If
        Try
            ' A trailing separator is added before the prefix test so a sibling folder whose name
            ' only starts with the base folder's name does not match.
            Dim BasePath As String = Path.GetFullPath(_BaseFolder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim FolderPath As String = Path.GetFullPath(_DocumentFolder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            ' A document folder outside the base folder falls back to the host root.
            If Not FolderPath.StartsWith(BasePath, StringComparison.OrdinalIgnoreCase) Then
                Return Root
            End If
            Dim Rest As String = FolderPath.Substring(BasePath.Length).Replace(Path.DirectorySeparatorChar, "/"c)
            ' Each segment is escaped on its own; with base C:\Pics and document folder C:\Pics\My
            ' Trip, Rest is "My Trip/" and the result is the root plus "My%20Trip/", the trailing
            ' slash coming from the empty last segment.
            Return Root & String.Join("/", Rest.Split("/"c).Select(Function(Part) Uri.EscapeDataString(Part)))
        Catch
            Return Root
        End Try
    End Function

    ''' <summary>
    ''' Hidden from the designer and never serialized, since it only reflects the latest context
    ''' click.
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property ContextPicture As String
        Get
            Return _ContextPicture
        End Get
    End Property

    ''' <summary>
    ''' Turns a virtual-host picture address back into a full file path inside the base folder, or
    ''' "" when it cannot be mapped.
    ''' </summary>
    Public Function PictureFile(Address As String) As String
        Dim Location As Uri = Nothing
        If _BaseFolder = "" OrElse String.IsNullOrWhiteSpace(Address) OrElse Not Uri.TryCreate(Address, UriKind.Absolute, Location) Then
            Return ""
        End If
        ' Addresses on any other host are never mapped to local files.
        If Not String.Equals(Location.Host, VirtualHost, StringComparison.OrdinalIgnoreCase) Then
            Return ""
        End If
        Try
            Dim BasePath As String = Path.GetFullPath(_BaseFolder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            ' The path is passed through WithoutGeneration, unescaped and given native separators;
            ' for example, "/My%20Trip/a.png" becomes "My Trip\a.png".
            Dim Relative As String = Uri.UnescapeDataString(WithoutGeneration(Location.AbsolutePath).TrimStart("/"c)).Replace("/"c, Path.DirectorySeparatorChar)
            Dim Full As String = Path.GetFullPath(Path.Combine(BasePath, Relative))
            ' After normalizing, the path must still sit under the base folder and the file must
            ' exist; "..", a missing file or any exception gives "".
            If Full.StartsWith(BasePath, StringComparison.OrdinalIgnoreCase) AndAlso File.Exists(Full) Then
                Return Full
            End If
        Catch
        End Try
        Return ""
    End Function

End Class
