Imports System.Drawing.Imaging
Imports System.IO
Imports System.Collections.Specialized
Imports System.Runtime.InteropServices
Imports FenreVel
Imports Microsoft.Win32

''' <summary>The one place the menu of any chosen set of items is built, and the items' shared verbs
''' (run, edit, cut, copy, paste, rename, delete, properties) are carried out.
''' Each document kind describes the menu for its items (<see cref="Document_Base.Menu_For"/>);
''' a choice of several kinds keeps only the chapters they share. A host adds its own commands
''' with its <c>Extras</c> callback.</summary>
Public NotInheritable Class ItemMenu
    ''' <summary>
    ''' It starts completed, so awaiting it before any work is set returns at once.
    ''' </summary>
    Private Shared _OneDriveWork As Task = Task.CompletedTask

    Public Shared Property OneDriveWork As Task
        Get
            Return _OneDriveWork
        End Get
        Set(value As Task)
            _OneDriveWork = value
        End Set
    End Property

    ''' <summary>What counts as runnable: the extensions the Shell runs rather than merely opens.</summary>
    Private Shared ReadOnly Runnable() As String = {".exe", ".com", ".scr", ".msi", ".msix", ".appx",
                                                    ".appref-ms", ".bat", ".cmd", ".ps1",
                                                    ".py", ".pyw", ".vbs", ".vbe", ".wsf", ".wsh", ".jse",
                                                    ".lnk", ".sln"}
    ''' <summary>The kinds that are text scripts.</summary>
    Private Shared ReadOnly Scripts() As String = {".bat", ".cmd", ".ps1", ".py", ".pyw", ".vbs", ".vbe",
                                                   ".wsf", ".wsh", ".jse"}

    ''' <summary>The Clipboard format that tells a cut from a copy.</summary>
    Private Const DropEffect As String = "Preferred DropEffect"
    ''' <summary>
    ''' These are the Shell's DROPEFFECT_COPY and DROPEFFECT_MOVE values.
    ''' </summary>
    Private Const EffectCopy As Integer = 1
    Private Const EffectMove As Integer = 2
    ''' <summary>The most bytes of text put on the Clipboard along with files.</summary>
    Private Const MostWords As Long = 2097152L
    ''' <summary>The most bytes of a picture put on the Clipboard along with its file.</summary>
    Private Const MostPicture As Long = 41943040L

    ''' <summary>
    ''' The private constructor means there are no instances; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

#Region "Building a menu"

    ''' <summary>
    ''' Builds a full context menu for one item or a group of items.
    ''' </summary>
    ''' <param name="Paths">The items concerned. Empty yields an empty menu.</param>
    ''' <param name="Owner">The control a prompt may be shown against.</param>
    ''' <param name="OnOpen">What to do on open.</param>
    ''' <param name="AfterChange">Reloads the host after an edit.</param>
    ''' <param name="CanChange">Whether the items can be changed.</param>
    ''' <param name="CanRename">Whether the items can be renamed.</param>
    ''' <param name="Renamer">A function called with (full path, new name) to carry out a rename the host
    ''' itself knows how to do.</param>
    ''' <param name="Namer">A function called with the full path to give the name shown for renaming.</param>
    ''' <param name="Editor">A function given the full path of a text file, to open it in the desktop's own
    ''' Editor.</param>
    Public Shared Function Build(Paths As IList(Of String), Owner As Control,
           OnOpen As Action(Of String), AfterChange As Action, Optional CanChange As Boolean = True,
           Optional CanRename As Boolean = True, Optional Renamer As Func(Of String, String, Boolean) = Nothing,
           Optional Namer As Func(Of String, String) = Nothing, Optional Into As String = "",
           Optional Editor As Action(Of String) = Nothing,
           Optional View As Document_Host = Nothing,
           Optional Extras As Action(Of Menu_Basic) = Nothing) As ContextMenuStrip
        Dim Menu As New ContextMenuStrip()
        ItemMenu.Populate(Menu.Items, Paths, Owner, OnOpen, AfterChange, CanChange, CanRename, Renamer, Namer,
                          Into, Editor, False, View, Extras)
        Return Menu
    End Function

    ''' <summary>Populates an existing collection of <see cref="ToolStripItem"/>s with the menu for
    ''' the items.</summary>
    ''' <param name="Extras">Lets a host add its own commands to the menu the items' kinds have built.</param>
    ''' <inheritdoc cref="Build" select="param|returns"/>
    Public Shared Sub Populate(Into As ToolStripItemCollection, Paths As IList(Of String), Owner As Control,
                               OnOpen As Action(Of String), AfterChange As Action,
                               Optional CanChange As Boolean = True, Optional CanRename As Boolean = True,
                               Optional Renamer As Func(Of String, String, Boolean) = Nothing,
                               Optional Namer As Func(Of String, String) = Nothing, Optional PasteInto As String = "",
                               Optional Editor As Action(Of String) = Nothing, Optional MenuBar As Boolean = False,
                               Optional View As Document_Host = Nothing, Optional Extras As Action(Of Menu_Basic) = Nothing)
        ' Nothing, or no paths, leaves Into untouched.
        If Paths Is Nothing OrElse Paths.Count = 0 Then Exit Sub

        ' A protected item cannot be changed or renamed from the menu.
        If Paths.Any(Function(One) ShellFiles.InProtected(One)) Then
            ' This overrides what the caller passed: one protected item locks the whole set.
            CanChange = False : CanRename = False
        End If

        ' Each kind's menu gets its own context.
        Dim Context As Func(Of MenuContext) =
            Function() New MenuContext(Paths, Owner, AfterChange) With {.OnOpen = OnOpen, .CanChange = CanChange,
                .CanRename = CanRename, .Renamer = Renamer, .Namer = Namer, .PasteInto = PasteInto, .Editor = Editor,
                .MenuBar = MenuBar, .View = View}
        Try
            Dim Kinds As List(Of Document_Base) = Describers(Paths)
            ' An empty list falls back to the menu of FileKind.Unknown, so a menu still appears.
            Dim Base As Document_Base = If(Kinds.Count > 0, Kinds(0), Document_Type_Registry.DescriberFor(FileKind.Unknown))
            Dim Menu As Menu_Basic = Base.Menu_For(Context())
            ' Items of several kinds keep only what their menus share.
            If Kinds.Count > 1 Then Menu.Keep_Common(Kinds.Skip(1).Select(Function(Other) Other.Menu_For(Context())))
            ' The host's own commands are added to the built menu.
            If Extras IsNot Nothing Then
                ' A failing Extras callback is reported, and the menu built so far is still
                ' populated.
                Try
                    Extras(Menu)
                Catch Ex As Exception
                    Menu_Basic.Say("A host's commands could not be added to the menu: " & Ex.Message)
                End Try
            End If
            ' Any failure before this line is swallowed and adds nothing to Into.
            Menu.Populate(Into)
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>Every kind of item in Paths, each once, in the order of the first item of each kind.
    ''' An item that is gone or cannot be described makes the list empty.</summary>
    Private Shared Function Describers(Paths As IList(Of String)) As List(Of Document_Base)
        Dim Found As New List(Of Document_Base)
        Try
            For Each One As String In Paths
                Dim Item As Document_Base
                ' One missing item empties the whole list, rather than describing only the rest.
                If Not (File.Exists(One) OrElse Directory.Exists(One)) Then Return New List(Of Document_Base)
                Item = Document_Type_Registry.DescriberFor(New FileItem(One))
                If Item Is Nothing Then Return New List(Of Document_Base)

                ' Kinds are told apart by runtime type, so several items of one kind give one
                ' entry. The first item's kind stays first and becomes the base menu.
                If Found.Any(Function(K) K.GetType() Is Item.GetType()) Then Continue For
                Found.Add(Item)
            Next
            Return Found
        Catch Ex As Exception
            Return New List(Of Document_Base)
        End Try
    End Function

    ''' <summary>A plain <see cref="ToolStripMenuItem"/> which does the given <see cref="Action"/>
    ''' when clicked.</summary>
    ''' <param name="Caption">The text.</param>
    ''' <param name="Does">The action done on click; also kept in the item's Tag.</param>
    Public Shared Function Verb(Caption As String, Does As Action,
                                Optional Enabled As Boolean = True, Optional Tip As String = "") As ToolStripMenuItem
        Dim Item As New ToolStripMenuItem(Caption) With {.Enabled = Enabled}
        ' Fire reads the action from the Tag to do it without a click.
        Item.Tag = Does
        If Tip <> "" Then Item.ToolTipText = Tip
        AddHandler Item.Click, Sub() Does()
        Return Item
    End Function

    ''' <summary>Empties an entire ToolStripItemCollection.</summary>
    Public Shared Sub Emptied(Items As ToolStripItemCollection)
        Menu_Render.Emptied(Items)
    End Sub

    ''' <summary>Does the <see cref="Action"/> kept in a <see cref="ToolStripItem"/>'s Tag.</summary>
    ''' <param name="Item">The item with the Action to be done.</param>
    Public Shared Sub Fire(Item As ToolStripItem)
        Dim Does = TryCast(Item?.Tag, Action)
        If Does IsNot Nothing Then Does()
    End Sub

#End Region

#Region "What anything can do"

    ''' <summary>Shows a path selected in Explorer.</summary>
    ''' <param name="FullPath">The item in the folder.</param>
    Public Shared Sub ShowInExplorer(FullPath As String)
        Try
            ' /select opens the parent folder with the item selected. Failures are silent.
            Process.Start(New ProcessStartInfo("explorer.exe",
                "/select,""" & FullPath & """") With {.UseShellExecute = True})
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>Whether something is a text script.</summary>
    ''' <param name="FullPath">The path to test.</param>
    Public Shared Function IsScript(FullPath As String) As Boolean
        Try
            ' A Nothing path ends in the Catch and gives False. A path with no extension gives "",
            ' so also False.
            Return Scripts.Contains(Path.GetExtension(FullPath).ToLowerInvariant())
        Catch Ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Opens a text script in Notepad.</summary>
    ''' <param name="FullPath">The script.</param>
    Friend Shared Sub EditInNotepad(FullPath As String)
        Try
            Process.Start(New ProcessStartInfo("notepad.exe",
                """" & FullPath & """") With {.UseShellExecute = True})
        Catch Ex As Exception
            SuperMessages.MsgBox("Could not open that:" & vbCrLf & vbCrLf & Ex.Message, "Edit", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>Whether something is runnable.</summary>
    ''' <param name="FullPath">The path to test.</param>
    ''' <seealso cref="Runnable"/>
    Public Shared Function IsRunnable(FullPath As String) As Boolean
        Try
            ' This is the same test against Runnable, so .lnk and .sln also count.
            Return Runnable.Contains(Path.GetExtension(FullPath).ToLowerInvariant())
        Catch Ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Runs a script or program, with its folder as working folder.</summary>
    ''' <param name="FullPath">The script.</param>
    Friend Shared Sub Run(FullPath As String)
        Try
            ' The Shell picks the handler by extension. The item's own folder is the working
            ' folder, so relative paths in a script resolve there.
            Process.Start(New ProcessStartInfo(FullPath) With {.UseShellExecute = True,
                                                               .WorkingDirectory = Path.GetDirectoryName(FullPath)})
        Catch Ex As Exception
            SuperMessages.MsgBox("Could not run that:" & vbCrLf & vbCrLf & Ex.Message, "Run", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>Opens an item out in the world, outside Desktop Minder: a file with its own
    ''' program, a folder in File Explorer.</summary>
    ''' <param name="IsFile">Whether the item is a file.</param>
    ''' <param name="FullPath">The item.</param>
    Public Shared Sub OpenWorld(IsFile As Boolean, FullPath As String)
        If IsFile Then
            Run(FullPath)
            Return
        End If
        Try
            Process.Start(New ProcessStartInfo("explorer.exe", """" & FullPath & """") With {.UseShellExecute = True})
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>The text of a set of plain text files: one file as it is, several one after another.
    ''' Nothing when a file is gone, is not plain text, or the lot grows too large.</summary>
    ''' <param name="Paths">The files whose text is meant.</param>
    Public Shared Function WordsOf(Paths As IEnumerable(Of String)) As String
        Try
            Dim Words As New List(Of String)
            Dim Total As Long = 0
            For Each One As String In Paths
                ' All or nothing: one blank, missing or non-text path gives "" for the whole set.
                If String.IsNullOrEmpty(One) OrElse Not File.Exists(One) Then Return ""
                If FileKinds.KindOf(One, False) <> FileKind.Text Then Return ""
                ' There is a limit to the size.
                Total += New FileInfo(One).Length
                ' Sizes are summed in bytes before the file is read. MostWords is 2097152 bytes (2
                ' × 1024 × 1024), so three 1 MiB files fail at the third.
                If Total > MostWords Then Return ""
                Words.Add(File.ReadAllText(One))
            Next
            ' Files are joined with a blank line between them. No paths at all give "".
            Return String.Join(vbCrLf & vbCrLf, Words)
        Catch Ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>Adds the content of the files to an outgoing <see cref="DataObject"/>: the text of
    ''' text files, the markup of a single RTF file, or a single picture no larger than
    ''' <paramref name="MostPictureBytes"/>.</summary>
    ''' <param name="Load">The Data Object to extend.</param>
    ''' <param name="Paths">The files' paths.</param>
    ''' <param name="MostPictureBytes">The largest picture file whose picture is offered too.</param>
    Public Shared Sub AddContents(Load As DataObject, Paths As IEnumerable(Of String),
                                  Optional MostPictureBytes As Long = MostPicture)
        Try
            Dim Items As List(Of String) = Paths.ToList()
            If Items.Count = 0 Then Exit Sub

            ' Plain text from a set of text files.
            Dim Words As String = WordsOf(Items)
            ' Text wins. An RTF file or a picture is offered only when the files give no plain
            ' text.
            If Words <> "" Then Load.SetText(Words) : Exit Sub

            ' A lone file of another kind keeps its content as its own kind.
            If Items.Count <> 1 OrElse Not File.Exists(Items(0)) Then Exit Sub
            ' This is reached only with one existing file. Several files that are not all text add
            ' no content, only the file list.
            Dim One As String = Items(0)

            If One.EndsWith(".rtf", StringComparison.OrdinalIgnoreCase) Then
                ' An RTF file over MostWords adds nothing and stops here, without trying the
                ' picture branch.
                If New FileInfo(One).Length <= MostWords Then Load.SetData(DataFormats.Rtf, File.ReadAllText(One))
                Exit Sub
            End If

            If FileKinds.KindOf(One, False) = FileKind.Picture Then
                ' The size is checked before reading. MostPicture is 41943040 bytes (40 × 1024 ×
                ' 1024).
                If New FileInfo(One).Length > MostPictureBytes Then Exit Sub
                ' Image.FromStream needs its stream for the life of the image. The bytes are read
                ' into memory and the picture is copied into a new Bitmap, so both can be disposed
                ' and the file is not kept open.
                Using Picture As New MemoryStream(File.ReadAllBytes(One))
                    Using Scene As Image = Image.FromStream(Picture)
                        Load.SetImage(New Bitmap(Scene))
                    End Using
                End Using
            End If
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>Raised after items have been put on the Clipboard.</summary>
    Public Shared Event Held As EventHandler

    ''' <summary>Puts items on the Clipboard as a cut (<paramref name="Moving"/>) or a copy.</summary>
    ''' <param name="Paths">The items concerned.</param>
    ''' <param name="Moving">Whether it is a cut or a copy.</param>
    Public Shared Sub Hold(Paths As IList(Of String), Moving As Boolean)
        Dim Source As IEnumerable(Of String)
        Dim HasVideo As Boolean
        Try
            ' A cut takes the items' projects along; a copy takes what the copy is made from.
            Source = Paths
            If Moving Then
                Source = WithProjects(Paths)
            Else
                Source = VideoFolder.CopySources(Paths, HasVideo)
            End If
            Dim Collection As New StringCollection
            For Each Item In Source : Collection.Add(Item) : Next
            Dim Load As New DataObject
            ' The array of paths SetFileDropList stores on Windows (Mono's keeps the collection).
            Load.SetData(DataFormats.FileDrop, Collection.Cast(Of String).ToArray())
            ' The content comes only with a copy.
            If Not Moving Then AddContents(Load, Source, MostPicture)
            ' The drop effect tells a cut from a copy.
            Dim MoveBytes As Byte() = BitConverter.GetBytes(If(Moving, EffectMove, EffectCopy))
            ' BitConverter writes the Integer as four little-endian bytes on Windows: a cut is 02
            ' 00 00 00 and a copy 01 00 00 00, which WasCut reads back.
            Load.SetData(DropEffect, New MemoryStream(MoveBytes))
            ' True keeps the data on the Clipboard after this process exits.
            Clipboard.SetDataObject(Load, True)
            Try
                ' A listener's failure is ignored; the Clipboard is already set by then.
                RaiseEvent Held(Nothing, EventArgs.Empty)
            Catch Ex As Exception
            End Try
        Catch Ex As Exception
        End Try
    End Sub

    Public Shared Function Waiting() As Boolean
        Return Handover.FromClipboard() IsNot Nothing
    End Function

    ''' <summary>Pastes whatever the Clipboard holds into <paramref name="ToFolder"/>, as the place
    ''' takes it.</summary>
    ''' <param name="ToFolder">The target folder.</param>
    ''' <param name="Owner">The Control a prompt may be shown against.</param>
    ''' <param name="AfterChange">Reloads the host after the change.</param>
    Public Shared Sub Paste(ToFolder As String, Owner As Control, AfterChange As Action)
        Dim Handoff As Handover = Handover.FromClipboard()
        If Handoff IsNot Nothing Then
            Dim Places As New Thing_Place(ToFolder, Nothing)
            Dim Context As New MenuContext(New List(Of String) From {ToFolder}, Owner, AfterChange)
            ' What the place would do unasked decides the keys; Ctrl is the fallback.
            Dim Act As Keys = If(Places.Takes(Handoff, Keys.None).Effect = DragDropEffects.Link, Keys.None, Keys.Control)
            ' Asking with no keys shows what the place does by default. A default link keeps
            ' Keys.None; anything else is tried with Keys.Control.
            If Places.Takes(Handoff, Act).Allowed Then
                Places.Take(Handoff, Act, Context)
                Return
            End If
            ' If this is refused too, nothing is pasted and nothing is said.
            If Places.Takes(Handoff, Keys.Control).Allowed Then
                Places.Take(Handoff, Keys.Control, Context)
            End If
        End If
    End Sub

    ''' <summary>The paths found in a copied text, or an empty list unless every line is an
    ''' existing path.</summary>
    ''' <param name="Text">The copied text.</param>
    Public Shared Function PathsIn(Text As String) As List(Of String)
        Dim Paths As New List(Of String)
        If String.IsNullOrWhiteSpace(Text) Then Return Paths
        Try
            Dim Lines As String() = Text.Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
            For Each Line As String In Lines
                ' Surrounding spaces and quotes are stripped, so CopyAsPath's output reads back: a
                ' quoted "C:\a b.txt" gives C:\a b.txt. Blank lines were already dropped by the
                ' split.
                Dim One As String = Line.Trim().Trim(""""c).Trim()
                If One = "" Then Continue For

                ' One bad line clears the list and stops. A relative path is refused rather than
                ' resolved against the current folder.
                If One.IndexOfAny(Path.GetInvalidPathChars()) >= 0 OrElse
                   Not Path.IsPathRooted(One) OrElse
                   (Not File.Exists(One) AndAlso Not Directory.Exists(One)) Then
                    Paths.Clear()
                    Exit For
                End If

                ' GetFullPath normalises the form, e.g. C:\a\..\b becomes C:\b.
                Paths.Add(Path.GetFullPath(One))
            Next
        Catch Ex As Exception
            Paths.Clear()
        End Try
        Return Paths
    End Function

    Public Shared Function PastedText(Text As String, ToFolder As String) As String
        If String.IsNullOrWhiteSpace(Text) Then Return ""

        ' The text is written as UTF-8 without a byte order mark.
        Return Made(ToFolder, New NewFile("Pasted Text", ".txt",
            Sub(Where) File.WriteAllText(Where, Text, New System.Text.UTF8Encoding(False)), "", 0, ""))
    End Function

    Public Shared Function PastedImage(Png As Byte(), ToFolder As String) As String
        If Png Is Nothing OrElse Png.Length = 0 Then Return ""

        Return Made(ToFolder, New NewFile("Pasted Image", ".png",
            Sub(Where) File.WriteAllBytes(Where, Png), "", 0, ""))
    End Function

    Private Shared Function Made(ToFolder As String, Kind As NewFile) As String
        ' No folder, or a missing one, gives "" and nothing is written.
        If String.IsNullOrEmpty(ToFolder) OrElse Not Directory.Exists(ToFolder) Then Return ""

        Dim NewPath As String = Free(ToFolder, Kind)
        Kind.Make.Invoke(NewPath)
        Return NewPath
    End Function

    ''' <summary>An unused path for a new item in a folder.</summary>
    ''' <param name="ToFolder">The folder.</param>
    ''' <param name="Kind">The kind to be created.</param>
    Public Shared Function Free(ToFolder As String, Kind As NewFile) As String
        Dim Called As String = Kind.NameNow()
        Dim Stem As String = Path.GetFileNameWithoutExtension(Called)
        ' The stem is cut by the kind's own extension, so a multi-dot extension stays whole. With
        ' ".tar.gz", "x.tar.gz" gives the stem "x", where GetFileNameWithoutExtension would give
        ' "x.tar".
        If Kind.Extension <> "" AndAlso Called.EndsWith(Kind.Extension, StringComparison.OrdinalIgnoreCase) Then _
            Stem = Called.Substring(0, Called.Length - Kind.Extension.Length)
        Dim Found As String = Path.Combine(ToFolder, Called)
        Dim i As Integer = 0

        ' Numbered names are tried in turn: "Pasted Text.txt", then "Pasted Text-1.txt",
        ' "Pasted Text-2.txt" and on, until one is free.
        While Taken(Found)
            i += 1
            Found = Path.Combine(ToFolder, Stem & "-" & i & Kind.Extension)
        End While
        Return Found
    End Function

    ''' <summary>Whether a path is taken.</summary>
    ''' <param name="Where">Where.</param>
    Private Shared Function Taken(Where As String) As Boolean
        Try
            ' A project name also counts as taken when its file exists, even without the project
            ' folder.
            If File.Exists(Where) OrElse Directory.Exists(Where) Then Return True
            ' An audio or video project name is taken when its file exists.
            Return (ProjectFolders.IsAudioProjectName(Where) OrElse ProjectFolders.IsVideoProjectName(Where)) AndAlso
                    File.Exists(ProjectFolders.FileOf(Where))
        Catch Ex As Exception
            ' A failed check counts the path as free.
            Return False
        End Try
    End Function

    ''' <summary>An unused name for a new item in a folder.</summary>
    ''' <param name="ToFolder">The folder.</param>
    ''' <param name="Stem">The basic name.</param>
    ''' <param name="Extension">The extension.</param>
    Public Shared Function NameFor(ToFolder As String, Stem As String, Extension As String) As String
        ' Make is left Nothing because nothing here runs it.
        Dim New_ As New NewFile(Stem, Extension, Nothing, "", 0, "")
        ' With no existing folder, the name is not checked for clashes.
        If String.IsNullOrEmpty(ToFolder) OrElse Not Directory.Exists(ToFolder) Then Return New_.NameNow()
        Return Path.GetFileName(Free(ToFolder, New_))
    End Function

#End Region

#Region "Cut, copy, and paste-checking"

    ''' <summary>Whether what is on the Clipboard has been cut (its drop effect is a move).</summary>
    Friend Shared Function WasCut() As Boolean
        Try
            Dim ClipData As IDataObject = Clipboard.GetDataObject()
            If ClipData Is Nothing OrElse Not ClipData.GetDataPresent(DropEffect) Then Return False

            Dim EffectData = TryCast(ClipData.GetData(DropEffect), MemoryStream)
            If EffectData Is Nothing Then Return False

            ' The position is reset because the stream may have been read before. Fewer than four
            ' bytes reads as not cut.
            Dim Effect As Byte() = New Byte(3) {}
            EffectData.Position = 0
            If EffectData.Read(Effect, 0, 4) < 4 Then Return False

            ' Only bit 2 is tested, so a drop effect of 3 (copy and move together) also reads as a
            ' cut. The bytes are read in the order Hold writes them.
            Return (BitConverter.ToInt32(Effect, 0) And EffectMove) = EffectMove
        Catch Ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Puts the items' paths on the Clipboard as text.</summary>
    ''' <param name="Paths">The items' paths.</param>
    Friend Shared Sub CopyAsPath(Paths As IList(Of String))
        ' With no paths the text is empty. Clipboard.SetText refuses an empty string, the
        ' exception is swallowed, and the Clipboard keeps what it held.
        Try
            ' Each path is quoted, one per line.
            Clipboard.SetText(String.Join(vbCrLf, Paths.Select(Function(P) """" & P & """")))
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>Renames an item, asking for the new name.</summary>
    ''' <param name="FullPath">The item.</param>
    ''' <param name="AfterChange">Reloads the host after the change.</param>
    ''' <param name="Namer">A function giving the name shown for the item.</param>
    Friend Shared Sub Rename(FullPath As String, AfterChange As Action,
                             Optional Renamer As Func(Of String, String, Boolean) = Nothing,
                             Optional Namer As Func(Of String, String) = Nothing)
        ' A folder's settings file is never renamed.
        If Folder_Settings.IsSettingsFile(FullPath) Then Exit Sub

        Try
            ' NowCalled is what the user sees and Inner is the real name. They differ when a Namer
            ' supplies the shown name.
            Dim NowCalled As String = If(Namer Is Nothing, Path.GetFileName(FullPath), Namer(FullPath))
            Dim Inner As String = Path.GetFileName(FullPath)

            ' A hidden extension need not be retyped.
            Dim Extension As String = ""
            Dim IsProject As Boolean = False
            Dim Shows_AsAFolder As Boolean = FileNames.ShownAsFolder(FullPath, Directory.Exists(FullPath))
            ' An extension is kept out of the box only when the user sees the real file name. A
            ' Namer's name is edited as given.
            If NowCalled = Inner AndAlso FileNames.Hides(Inner, Shows_AsAFolder, Preferences.ShowExtensions) Then
                ' A project folder shown as an item is edited under its shown name, and
                ' FileNames.Typed maps the answer back.
                IsProject = Directory.Exists(FullPath) AndAlso Not Shows_AsAFolder AndAlso
                            ProjectFolders.IsProjectName(Inner)
                If IsProject Then
                    NowCalled = FileNames.Shown(Inner, False, Preferences.ShowExtensions)
                Else
                    ' With extensions hidden, "report.txt" shows as "report". Typing "summary"
                    ' renames it to "summary.txt"; typing "summary.TXT" keeps that as typed.
                    Extension = Path.GetExtension(Inner)
                    NowCalled = FileNames.Shown(Inner, False, False)
                End If
            End If

            Dim NewName As String = SuperMessages.InputBox("New name:", "Rename", MessageBoxButtons.OKCancel, NowCalled).Trim()
            ' Cancelling, an empty box or an unchanged name renames nothing. The comparison is
            ' case-sensitive, so a change of case alone goes on.
            If NewName = "" OrElse NewName = NowCalled Then Exit Sub

            If IsProject Then NewName = FileNames.Typed(Inner, False, Preferences.ShowExtensions, NewName)
            If Extension <> "" AndAlso Not NewName.EndsWith(Extension, StringComparison.OrdinalIgnoreCase) Then _
                NewName &= Extension
            Renamed(FullPath, NewName, Renamer, AfterChange)
        Catch Ex As Exception
            SuperMessages.MsgBox("Could not rename that:" & vbCrLf & vbCrLf & Ex.Message, "Rename", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>The name a rename landed on when a conversion renamed it (see
    ''' <see cref="Renamed"/>).</summary>
    Public Shared Property LastLanding As String = ""

    ''' <summary>Tells why a rename was refused.</summary>
    Public Shared Property Refusing As Action(Of String) = Sub(Words) SuperMessages.MsgBox(Words, "Rename", MessageBoxButtons.OK, MessageBoxIcon.Warning)

    ''' <summary>Asks a plain yes-or-no question.</summary>
    Friend Shared ReadOnly PlainConfirming As Func(Of String, String, Boolean) = Function(Question, Title) SuperMessages.AskBox(Question, Title, MessageBoxIcon.Warning)

    ''' <summary>Performs a rename.</summary>
    ''' <param name="FullPath">The item concerned.</param>
    ''' <param name="NowCalled">The new name.</param>
    ''' <param name="Renamer">A function which itself does the rename, called with the path and new name;
    ''' it returns True when it did.</param>
    ''' <param name="AfterChange">Reloads the host after the change.</param>
    ''' <returns>Whether the item was renamed.</returns>
    Public Shared Function Renamed(FullPath As String, NowCalled As String, Optional Renamer As Func(Of String, String, Boolean) = Nothing, Optional AfterChange As Action = Nothing) As Boolean
        ' This check comes before LastLanding is cleared, so a refused settings file leaves the
        ' previous call's landing in place.
        If Folder_Settings.IsSettingsFile(FullPath) Then Return False
        LastLanding = ""
        Try
            NowCalled = If(NowCalled, "").Trim()
            If NowCalled = "" Then Return False
            ' A Renamer that returns False lets the ordinary rename go on.
            If Renamer IsNot Nothing AndAlso Renamer(FullPath, NowCalled) Then
                If AfterChange IsNot Nothing Then AfterChange()
                Return True
            End If

            ' A contact renames as a contact.
            If Document_Contact.RenamesAsContact(FullPath) Then
                If Not Document_Contact.Renamed(FullPath, NowCalled) Then Return False
                If AfterChange IsNot Nothing Then AfterChange()
                Return True
            End If

            ' A file held in its own project renames together with the project.
            Dim Project As String = ClaimedProject(FullPath)
            ' Project pairs are handled before the unchanged-name check. RenamedAsPair makes its
            ' own check against the carried file.
            If Project <> "" Then Return RenamedAsPair(FullPath, Project, NowCalled, AfterChange)

            ' The comparison is ordinal, so a change of case alone goes on to the rename below.
            If String.Equals(NowCalled, Path.GetFileName(FullPath), StringComparison.Ordinal) Then Return False
            ' A new extension may convert the file.
            If NowCalled.IndexOfAny(Path.GetInvalidFileNameChars()) < 0 Then
                ' Only a legal name is tried for conversion. Any outcome but Done or Refused falls
                ' through to a plain rename.
                Dim Landing As String = ""
                Select Case RenameConverts.Try_(FullPath, NowCalled, Landing)
                    Case RenameConverts.Outcome.Done
                        LastLanding = Landing
                        ' The old path's audio facts are dropped after a conversion.
                        AudioFacts.Forget(FullPath)
                        If AfterChange IsNot Nothing Then AfterChange()
                        Return True
                    Case RenameConverts.Outcome.Refused
                        Return False
                End Select
            End If

            If NowCalled.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
                SuperMessages.MsgBox("That name contains characters a file name cannot have.", "Rename", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If

            Dim Landing2 As String = Path.Combine(Path.GetDirectoryName(FullPath), NowCalled)
            ' A change of case alone lands on the item itself.
            Dim SamePath As Boolean = String.Equals(Landing2, FullPath, StringComparison.OrdinalIgnoreCase)
            ' Without SamePath, a case-only rename would find the item itself and be refused as a
            ' clash.
            If Not SamePath AndAlso (File.Exists(Landing2) OrElse Directory.Exists(Landing2)) Then
                SuperMessages.MsgBox("There is already something called " & NowCalled & " here.", "Rename", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If
            ' A file may not take a name whose layers' folder is already claimed by a picture.
            If Not SamePath AndAlso File.Exists(FullPath) AndAlso PictureProject.ClaimsFolder(ProjectFolders.ProjectOf(Landing2)) Then
                SuperMessages.MsgBox("There are layers kept here for a picture called " & NowCalled & ", so that name cannot be used until they are put away.", "Rename", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If

            ' The watcher lets go of the item's own change.
            FileChanges.LettingGo(FullPath)
            Try
                If Directory.Exists(FullPath) Then MoveFolder(FullPath, Landing2) Else File.Move(FullPath, Landing2)
            Catch Ex As Exception
                ' Kept undoes LettingGo, so the watcher sees changes to the item again.
                FileChanges.Kept(FullPath)
                ' Only a folder still at its old path gets its holders named. Busy shows while
                ' they are looked up, and the outer Catch shows the longer message.
                If Directory.Exists(FullPath) AndAlso (TypeOf Ex Is UnauthorizedAccessException OrElse TypeOf Ex Is IOException) Then
                    ' The folder refuses it: name what holds it.
                    Using New Busy(False)
                        Throw New IOException(Ex.Message & vbCrLf & vbCrLf & HandleHolders.WhyHeld(FullPath), Ex)
                    End Using
                End If
                Throw
            End Try
            ' Passing False, False means only a picture's layers' folder can be caught up here.
            For Each Warning As String In Carried(FullPath, Landing2, False, False)
                SuperMessages.MsgBox(Warning, "Rename", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Next
            ' Relocated is reported only after the move and its dependents' renames.
            FileChanges.Relocated(FullPath, Landing2)
            If AfterChange IsNot Nothing Then AfterChange()
            Return True
        Catch Ex As Exception
            SuperMessages.MsgBox("Could not rename that:" & vbCrLf & vbCrLf & Ex.Message, "Rename", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try
    End Function

    ''' <summary>Carries a rename along to what depends on the renamed item: forgets the facts gathered
    ''' about it and renames what is inside its project to match.</summary>
    ''' <param name="FullPath">The path just before the rename.</param>
    ''' <param name="Landing">The path right after it.</param>
    ''' <param name="WasVideo">Whether it is a video project.</param>
    ''' <param name="WasRecording">Whether it is a recording's project.</param>
    ''' <returns>The warnings to show.</returns>
    Friend Shared Function Carried(FullPath As String, Landing As String,
                                   WasVideo As Boolean, WasRecording As Boolean) As List(Of String)
        Dim Warnings As New List(Of String)
        ' FilePath is the old file and Name the new one, each found from either a file path or a
        ' project path.
        Dim FilePath As String = ProjectFolders.FileFor(FullPath), Name As String = ProjectFolders.FileFor(Landing)
        Dim Project As String = ProjectFolders.ProjectOf(FilePath), NewProject As String = ProjectFolders.ProjectOf(Name)
        AudioFacts.Forget(FullPath) : AudioFacts.Forget(FilePath)
        ' The old and new paths of both file and project are forgotten. Empty ones are skipped.
        For Each Old As String In New String() {FullPath, Landing, Project, NewProject}
            If String.IsNullOrEmpty(Old) Then Continue For
            Document_VideoProject.Forget(Old)
            Document_AudioProject.Forget(Old)
        Next

        ' CatchUp is given the old file's name. A non-empty result becomes a warning, and the
        ' rename itself stands.
        If WasRecording AndAlso NewProject <> "" Then
            Dim Mistake As String = AudioFolder.CatchUp(NewProject, Path.GetFileName(FilePath))
            If Mistake <> "" Then Warnings.Add("The recording was renamed, but what is inside its project could not be renamed to match:" & vbCrLf & vbCrLf & Mistake)
        End If

        If WasVideo AndAlso NewProject <> "" Then
            Dim Mistake As String = VideoFolder.CatchUp(NewProject, Path.GetFileName(FilePath))
            If Mistake <> "" Then Warnings.Add("The video was renamed, but what is inside its project could not be renamed to match:" & vbCrLf & vbCrLf & Mistake)
        End If

        If Not WasVideo AndAlso Not WasRecording AndAlso NewProject <> "" AndAlso ProjectFolders.IsPictureProjectName(NewProject) AndAlso Directory.Exists(NewProject) Then
            ' A picture's layers' folder follows its picture's name.
            Dim Mistake As String = PictureProject.CatchUp(NewProject, Path.GetFileName(FilePath))
            If Mistake <> "" Then Warnings.Add("The picture was renamed, but what is inside its layers' folder could not be renamed to match:" & vbCrLf & vbCrLf & Mistake)
        End If
        ' The warnings are returned, not shown, so the caller shows them after the move.
        Return Warnings
    End Function

    ''' <summary>The project folder that claims an item: an audio or video project with instructions,
    ''' or a picture's layers' folder; "" when none.</summary>
    ''' <param name="PathOfEither">The path of a file or a project.</param>
    Public Shared Function ClaimedProject(PathOfEither As String) As String
        Try
            Dim Project As String = ProjectFolders.ProjectFor(PathOfEither)
            ' An audio or video folder counts only when it has instructions. Without them, the
            ' picture check below still runs.
            If Project <> "" AndAlso Directory.Exists(Project) AndAlso
                    ((ProjectFolders.IsAudioProjectName(Project) AndAlso AudioFolder.InstructionsOf(Project) <> "") OrElse
                     (ProjectFolders.IsVideoProjectName(Project) AndAlso VideoFolder.InstructionsOf(Project) <> "")) Then
                Return Project
            End If
        Catch Ex As Exception
        End Try
        ' A picture's layers' folder.
        Try
            ' A picture project's own path is its layers' folder, with trailing separators
            ' trimmed. Any failure in either check gives "".
            Dim Layers As String = If(ProjectFolders.IsPictureProjectName(PathOfEither),
                PathOfEither.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar),
                ProjectFolders.ProjectOf(PathOfEither))
            If Layers <> "" AndAlso PictureProject.ClaimsFolder(Layers) Then Return Layers
        Catch Ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>The items together with the projects their files are claimed by.</summary>
    ''' <param name="Paths">The items.</param>
    Public Shared Function WithProjects(Paths As IEnumerable(Of String)) As List(Of String)
        Dim Found As New List(Of String)
        Dim Seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each Item As String In If(Paths, Array.Empty(Of String)())
            If String.IsNullOrEmpty(Item) Then Continue For
            Found.Add(Item)
            ' Seen ignores case and trailing separators, so a project the user picked is not added
            ' a second time.
            Seen.Add(Item.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar))
        Next
        ' ToArray takes a snapshot because Found grows inside the loop. Adding to a List while
        ' enumerating it would throw.
        For Each Item As String In Found.ToArray()
            Try
                ' Only files pull in their projects. A picked folder is kept as it is.
                If Not File.Exists(Item) Then Continue For
                Dim Project As String = ClaimedProject(Item)
                If Project <> "" AndAlso Seen.Add(Project) Then Found.Add(Project)
            Catch Ex As Exception
            End Try
        Next
        Return Found
    End Function

    ''' <summary>Moves a folder; a change of case alone goes by way of a temporary name.</summary>
    Private Shared Sub MoveFolder(From_ As String, To_ As String)
        ' The move is direct unless the names differ only by case. Identical names also move
        ' directly.
        If Not String.Equals(From_, To_, StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(From_, To_, StringComparison.Ordinal) Then
            Directory.Move(From_, To_)
            Exit Sub
        End If

        ' A case-only rename goes in two steps.
        Dim Holding As String = From_ & ".dmcase"
        ' The holding name adds ".dmcase": C:\Work\song becomes C:\Work\song.dmcase, then
        ' C:\Work\Song.
        Directory.Move(From_, Holding)
        Try
            Directory.Move(Holding, To_)
        Catch Ex As Exception
            ' Put it back where it was.
            Try
                ' If the way back fails too, the folder stays under the holding name, and the
                ' first error is rethrown.
                Directory.Move(Holding, From_)
            Catch
            End Try
            Throw
        End Try
    End Sub

    ''' <summary>Renames a pair: a project folder and the file it carries (a picture and its layers'
    ''' folder, or a recording or video and its project).</summary>
    ''' <param name="FullPath">The item the user renamed.</param>
    ''' <param name="Project">The project folder of the pair.</param>
    ''' <param name="NowCalled">The new name.</param>
    ''' <param name="AfterChange">Reloads the host after the change.</param>
    ''' <returns>Whether the pair was renamed.</returns>
    Private Shared Function RenamedAsPair(FullPath As String, Project As String, NowCalled As String,
            AfterChange As Action) As Boolean
        Dim Carry As String = ProjectFolders.FileOf(Project)
        Dim Inner As String = Path.GetFileName(Carry)
        Dim IsVideo As Boolean = ProjectFolders.IsVideoProjectName(Project)
        Dim IsAudio As Boolean = ProjectFolders.IsAudioProjectName(Project)
        ' This is True when the user renamed the project entry. The new name is then turned into
        ' the carried file's name.
        Dim UserNamedTheProject As Boolean = ProjectFolders.IsProjectName(FullPath)
        Dim Name As String = NowCalled
        If UserNamedTheProject Then Name = ProjectFolders.FileNameOf(If(ProjectFolders.IsProjectName(NowCalled),
                NowCalled, ProjectFolders.TypedName(Project, Preferences.ShowExtensions, NowCalled)))

        ' An unchanged name (exact case) returns False without a message.
        If Name = "" OrElse String.Equals(Name, Inner, StringComparison.Ordinal) Then Return False
        If Name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
            Refusing.Invoke("That name contains characters a file name cannot have.")
            Return False
        End If
        ' The carried file keeps its kind.
        If Not String.Equals(Path.GetExtension(Name), Path.GetExtension(Inner), StringComparison.OrdinalIgnoreCase) Then
            Refusing.Invoke(Inner & " is being edited, so it cannot be changed to another kind of file." & vbCrLf & vbCrLf &
                     "Accept or forget the changes first.")
            Return False
        End If
        ' A name is needed before the extension.
        If Path.GetFileNameWithoutExtension(Name).Trim() = "" Then
            Refusing.Invoke("A name is needed before " & Path.GetExtension(Name) & ".")
            Return False
        End If

        Dim Landing As String = Path.Combine(Path.GetDirectoryName(Carry), Name)
        Dim LandingProject As String = ProjectFolders.ProjectOf(Landing)
        ' A project can exist without its file; then only the folder moves.
        Dim CarryWasThere As Boolean = File.Exists(Carry)
        ' A case-only change skips the clash check, which would find the pair itself.
        If Not String.Equals(Landing, Carry, StringComparison.OrdinalIgnoreCase) Then
            ' Both the new file name and its project name must be free.
            For Each Other As String In {Landing, LandingProject}
                If File.Exists(Other) OrElse Directory.Exists(Other) Then
                    Refusing.Invoke("There is already something called " & Path.GetFileName(Other) & " here.")
                    Return False
                End If
            Next
        End If

        ' The watcher lets go of the pair's own changes.
        FileChanges.LettingGo(Project)
        If CarryWasThere Then FileChanges.LettingGo(Carry)

        Try
            ' The folder moves first and the file second. If the file's move fails, the folder is
            ' moved back below.
            MoveFolder(Project, LandingProject)
            If CarryWasThere Then
                Try
                    File.Move(Carry, Landing)
                Catch Ex As Exception
                    ' Put the folder back, so the pair stays together.
                    Try
                        MoveFolder(LandingProject, Project)
                    Catch
                    End Try
                    Throw
                End Try
            End If
        Catch Ex As Exception
            ' These undo both LettingGo calls.
            FileChanges.Kept(Project)
            If CarryWasThere Then FileChanges.Kept(Carry)
            If Directory.Exists(Project) AndAlso (TypeOf Ex Is UnauthorizedAccessException OrElse TypeOf Ex Is IOException) Then
                ' The folder refuses it: name what holds it.
                Using New Busy(False)
                    Throw New IOException(Ex.Message & vbCrLf & vbCrLf & HandleHolders.WhyHeld(Project), Ex)
                End Using
            End If
            Throw
        End Try

        For Each Warning As String In Carried(Project, LandingProject, IsVideo, IsAudio)
            SuperMessages.MsgBox(Warning, "Rename", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Next
        ' The entry the user acted on is reported first. A renamed project, or a folder whose file
        ' is missing, relocates the folder before the file. A renamed file relocates itself before
        ' its folder.
        If UserNamedTheProject OrElse Not CarryWasThere Then
            FileChanges.Relocated(Project, LandingProject)
            If CarryWasThere Then FileChanges.Relocated(Carry, Landing)
        Else
            FileChanges.Relocated(Carry, Landing)
            FileChanges.Relocated(Project, LandingProject)
        End If
        If AfterChange IsNot Nothing Then AfterChange()
        Return True
    End Function

    ''' <summary>Reports each move whose origin is gone and whose landing place exists.</summary>
    ''' <param name="Moved">The origin &rarr; new placement.</param>
    Friend Shared Sub Landed(Moved As IReadOnlyDictionary(Of String, String))
        If Moved Is Nothing Then Exit Sub
        For Each Pair As KeyValuePair(Of String, String) In Moved
            Try
                ' A move whose origin still exists, or whose landing is missing, is not reported.
                ' A failure on one pair does not stop the rest.
                If File.Exists(Pair.Key) OrElse Directory.Exists(Pair.Key) Then Continue For
                If File.Exists(Pair.Value) OrElse Directory.Exists(Pair.Value) Then _
                        FileChanges.Relocated(Pair.Key, Pair.Value)
            Catch Ex As Exception
            End Try
        Next
    End Sub

#End Region

#Region "Deleting"

    ''' <summary>Asks a yes-or-no question before a change.</summary>
    Public Shared Property Confirming As Func(Of String, String, Boolean) = PlainConfirming

    ''' <summary>Whether every item of a set may be deleted, and there is at least one.</summary>
    ''' <param name="Paths">The items.</param>
    Public Shared Function CanDelete(Paths As IEnumerable(Of String)) As Boolean
        If Paths Is Nothing Then Return False
        Dim Some As Boolean = False
        For Each One As String In Paths
            ' Blank entries are skipped, so a set of only blanks gives False.
            If String.IsNullOrEmpty(One) Then Continue For
            ' A folder's settings file and a protected item are never deleted.
            If Folder_Settings.IsSettingsFile(One) Then Return False
            If ShellFiles.InProtected(One) Then Return False
            Some = True
        Next
        Return Some
    End Function

    Friend Shared Sub DeleteProject(PathOfEither As String, Owner As Control, AfterChange As Action)
        Dim Project As String = ClaimedProject(PathOfEither)
        If Project = "" Then Exit Sub
        ' The deleted project is forgotten.
        Delete({Project}, Owner, Sub()
                                     ' This runs only when Deleting reaches its end. A declined
                                     ' prompt forgets nothing.
                                     Document_AudioProject.Forget(Project)
                                     Document_VideoProject.Forget(Project)
                                     If AfterChange IsNot Nothing Then AfterChange()
                                 End Sub, Called:="the project of """ & ProjectFolders.FileNameOf(Project) & """")
    End Sub

    ''' <summary>Clears the read-only, hidden and system attributes of copies.</summary>
    ''' <param name="Copies">The copies' full paths.</param>
    Public Shared Sub Unmarked(Copies As IEnumerable(Of String))
        Dim Queried As FileAttributes = FileAttributes.ReadOnly Or FileAttributes.Hidden Or FileAttributes.System
        For Each One As String In If(Copies, Array.Empty(Of String)())
            Try
                ' Folders are skipped, since File.Exists is False for them.
                If String.IsNullOrEmpty(One) OrElse Not File.Exists(One) Then Continue For

                Dim Attributes As FileAttributes = File.GetAttributes(One)
                If (Attributes And Queried) = 0 Then Continue For
                Dim Kept As FileAttributes = Attributes And Not Queried
                ' Normal is valid only alone, so it is set when nothing else is left.
                ' ReadOnly|Hidden becomes Normal; ReadOnly|Archive becomes Archive.
                File.SetAttributes(One, If(Kept = 0, FileAttributes.Normal, Kept))
            Catch Ex As Exception
            End Try
        Next
    End Sub

#End Region

#Region "Native bridge"

    ''' <summary>Native constants for the Shell's Properties dialog.</summary>
    Private Const SEE_MASK_INVOKEIDLIST As UInteger = &HC
    Private Const SW_SHOW As Integer = 5

    ''' <summary>Shell execute info.</summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure SHELLEXECUTEINFO
        ''' <summary>
        ''' Field order and types follow the native SHELLEXECUTEINFOW, which the call reads by
        ''' position.
        ''' </summary>
        Public cbSize As Integer
        Public fMask As UInteger
        Public hwnd As IntPtr
        <MarshalAs(UnmanagedType.LPWStr)> Public lpVerb As String
        <MarshalAs(UnmanagedType.LPWStr)> Public lpFile As String
        <MarshalAs(UnmanagedType.LPWStr)> Public lpParameters As String
        <MarshalAs(UnmanagedType.LPWStr)> Public lpDirectory As String
        Public nShow As Integer
        Public hInstApp As IntPtr
        Public lpIDList As IntPtr
        <MarshalAs(UnmanagedType.LPWStr)> Public lpClass As String
        Public hkeyClass As IntPtr
        Public dwHotKey As UInteger
        Public hIcon As IntPtr
        Public hProcess As IntPtr
    End Structure

    <DllImport("shell32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function ShellExecuteEx(ByRef Info As SHELLEXECUTEINFO) As Boolean
    End Function

    ''' <summary>Shows the Shell's Properties dialog of an item.</summary>
    ''' <param name="FullPath">The item.</param>
    ''' <param name="Owner">The control whose form owns the dialog.</param>
    Friend Shared Sub Properties(FullPath As String, Owner As Control)
        Try
            Dim Info As New SHELLEXECUTEINFO
            ' cbSize must be the structure's size, or ShellExecuteEx rejects it.
            Info.cbSize = Marshal.SizeOf(Of SHELLEXECUTEINFO)(Info)
            Info.lpVerb = "properties"
            Info.lpFile = FullPath
            Info.nShow = SW_SHOW
            ' The "properties" verb is carried out through this mask.
            Info.fMask = SEE_MASK_INVOKEIDLIST
            Try
                ' An owner without a form leaves hwnd zero, and the dialog shows unowned.
                Info.hwnd = Owner.FindForm().Handle
            Catch Ex As Exception
            End Try
            ' The result is not checked, so a failure shows nothing.
            ShellExecuteEx(Info)
        Catch Ex As Exception
        End Try
    End Sub

#End Region

#Region "Telling — what an item itself declares"

    ''' <summary>Applies a pinning wish to each item in the background, then tells the context it
    ''' changed.</summary>
    ''' <param name="Context">The menu's context.</param>
    ''' <param name="Paths">The items.</param>
    ''' <param name="Wish">The wish to apply.</param>
    Friend Shared Async Function Telling(Context As MenuContext, Paths As List(Of String),
                                         Wish As Pinning.Wishes) As Task
        Try
            Using New Busy(True)
                ' Pinning runs off the UI thread while Busy is shown.
                Await Task.Run(Sub()
                                   For Each Item As String In Paths
                                       Pinning.Choose(Item, Wish)
                                   Next
                               End Sub)
            End Using
        Catch Ex As Exception
        End Try
        ' Changed runs even when pinning failed.
        Context.Changed()
    End Function

#End Region

#Region "Editing a Shortcut's Properties"

    ''' <summary>Opens a shortcut in the desktop's own view for editing: a reference as a reference,
    ''' anything else as a link.</summary>
    ''' <param name="FullPath">The shortcut's path, as clicked.</param>
    ''' <param name="Owner">The control whose desktop view opens it.</param>
    Friend Shared Async Sub EditShortcut(FullPath As String, Owner As Control)
        ' Errors are swallowed, since an Async Sub has no caller to await it.
        Try
            If String.IsNullOrEmpty(FullPath) OrElse Not Shortcuts.IsShortcut(FullPath) Then Exit Sub
            ' Nothing opens without a desktop holding the owner.
            If Desktop_General.Holding(Owner) Is Nothing Then Exit Sub

            Dim Into As Document_Host = Desktop_General.ViewOf(Owner)
            If Into Is Nothing Then Exit Sub

            Await Into.OpenDocument(New FileItem(FullPath),
                If(Reference.Names(FullPath), GetType(Document_Reference), GetType(Document_Link)), Nothing)
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>Opens a script in the desktop's own text view, or in Notepad when that cannot.</summary>
    ''' <param name="FullPath">The script's path, as clicked.</param>
    ''' <param name="Owner">The control whose desktop view opens it.</param>
    Friend Shared Async Sub EditScript(FullPath As String, Optional Owner As Control = Nothing)
        Try
            Dim Into As Document_Host = If(Owner Is Nothing, Nothing, Desktop_General.ViewOf(Owner))
            ' Notepad takes over when there is no view, when OpenDocument returns False, or when
            ' it throws.
            If Into IsNot Nothing AndAlso
                    Await Into.OpenDocument(New FileItem(FullPath), GetType(Document_Text_Simple), Nothing) Then Exit Sub
        Catch Ex As Exception
        End Try
        EditInNotepad(FullPath)
    End Sub

#End Region

#Region "Sending to the Bin"

    ''' <summary>Sends items to the Recycle Bin or deletes them permanently, with their projects,
    ''' then calls <paramref name="Finished"/> in any case.</summary>
    ''' <param name="Paths">The items picked.</param>
    Friend Shared Async Sub Delete(Paths As IList(Of String), Owner As Control,
                                AfterChange As Action, Optional Finished As Action = Nothing,
                                Optional Called As String = "", Optional View As Document_Host = Nothing)
        Try
            Await Deleting(Paths, Owner, AfterChange, Called, View)
        Finally
            ' Finished runs whether or not Deleting completes. Its own error is ignored.
            Try
                If Finished IsNot Nothing Then Finished()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>The body behind <see cref="Delete"/>.</summary>
    Private Shared Async Function Deleting(Asked As IList(Of String), Owner As Control,
                                            AfterChange As Action, Called As String, View As Document_Host) As Task

        ' CanDelete checks only the asked items, not the projects added next.
        If Not CanDelete(Asked) Then Exit Function

        ' The items' projects go with them.
        Dim Paths As IList(Of String) = WithProjects(Asked)

        Dim Parent As String = ""
        Try
            ' Only the first item's folder is checked for the right to change it.
            Parent = Path.GetDirectoryName(Paths(0))
        Catch
        End Try
        If Parent <> "" AndAlso Not ShellFiles.CanModify(Parent) Then
            SuperMessages.MsgBox(ShellFiles.WhyNot(Parent), "Delete", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Function
        End If
        ' The prompt's subject: a lone item's name, or the count.
        Dim Subject As String = If(Asked.Count = 1,
            If(Called <> "", Called, """" & Path.GetFileName(Asked(0)) & """"),
            Asked.Count.ToString() & " items")
        Dim Fast As Boolean = ShellFiles.ForGoodAsked()
        ' Whatever can all go to the Bin is not asked about.
        Dim Soft As Boolean = Not Fast AndAlso ShellFiles.AllRecyclable(Paths)
        ' The prompt is skipped only when every item can go to the Bin and no permanent delete was
        ' asked for. It names the asked items, e.g. "3 items", not the projects added to them.
        If Not Soft AndAlso Not DeleteAsks.Allowed(View, Paths,
                If(Fast, "Permanently delete ", "Delete ") & Subject & "?" & vbCrLf & vbCrLf &
                If(Fast,
                "This cannot be undone: the Recycle Bin is skipped, so they are deleted for good.",
                ShellFiles.DeleteNote(Paths)), Fast) Then Exit Function
        Dim Handle As IntPtr = IntPtr.Zero
        Try
            ' With no owner form, Handle stays zero.
            Handle = Owner.FindForm().Handle
        Catch Ex As Exception
        End Try
        Using New Busy(True)
            ' Discarding is told before the Shell removes the items.
            Desktop_General.Discarding(Paths)
            Await ShellFiles.Perform(Handle, ShellFiles.Operations.DeleteItems, Paths, "", True, Fast, True, False, Nothing, False)
        End Using
        ' Only a soft delete is recorded as sent to the Bin.
        If Soft Then ShellFiles.SentToBin(Paths)

        ' A refused prompt or a folder that cannot be changed exits before this, so AfterChange is
        ' not called.
        If AfterChange IsNot Nothing Then AfterChange()
    End Function

#End Region

End Class
