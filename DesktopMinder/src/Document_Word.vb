Imports FenreVel
Imports FenreVel.WordHtml


''' <summary>
''' Opens a Word document (.doc, .docx) in the web editor, and saves it
''' back as a Word document.
''' </summary>
<Opens(FileKind.Word)>
Public Class Document_Word
    Inherits Document_Formatted


#Region "The parts"

    Private Box As HtmlBox

    Private Waiting As Label

    ''' <summary>
    ''' The yellow line that warns that Track Changes is on in the document.
    ''' </summary>
    Private TrackBar As Label

    ''' <summary>
    ''' The blue line for plain notices, such as where a save kept the original.
    ''' </summary>
    Private Status As Label

    ''' <summary>
    ''' The document's own menu bar.
    ''' </summary>
    Private Bar As MenuStrip

    ''' <summary>
    ''' The document's menu for find and replace.
    ''' </summary>
    ''' <remarks>
    ''' For a document opened for reading only Find is allowed.
    ''' </remarks>
    Private ReadOnly Finding As New FindMenu(Function() New HtmlFindTarget(Box))

    Friend ReadOnly Property FindItems As FindMenu
        Get
            Return Finding
        End Get
    End Property

    ''' <summary>
    ''' The menu for restoring earlier versions.
    ''' </summary>
    ''' <remarks>
    ''' Its entries are worked out again each time it drops open.
    ''' </remarks>
    Private WithEvents RestoreMenu As ToolStripMenuItem

    ''' <summary>
    ''' Every item in the Insert menu, enabled only while editing.
    ''' </summary>
    Private ReadOnly InsertItems As New List(Of ToolStripItem)


    ''' <summary>
    ''' The document as read, and the folder its pictures were put in.
    ''' </summary>
    Private Docx As WordHtmlDocument
    Private Older As LegacyWordDocument
    Private Media As String = ""

    ''' <summary>
    ''' Whether the letter has been opened.
    ''' </summary>
    Private Loaded As Boolean = False

    ''' <summary>
    ''' The mode to apply once the document is loaded.
    ''' </summary>
    Private Wanted As DocumentMode = DocumentMode.View


#End Region

#Region "Setting things before showing"

    ''' <summary>
    ''' The tag changes waiting for saving, keyed by the tag's key.
    ''' </summary>
    Private ReadOnly Pending As New Dictionary(Of String, WordTag)(
        StringComparer.OrdinalIgnoreCase)

#End Region

#Region "Items in the app"


    ''' <summary>
    ''' Documents that have already been backed up this session.
    ''' </summary>
    Private Shared ReadOnly Backed As New HashSet(Of String)(
        StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The size, in characters, beyond which the letter is written on its own
    ''' thread.
    ''' </summary>
    Private Const Big = 800000

    ''' <summary>
    ''' The selector that finds the caret inside a note or a comment.
    ''' </summary>
    Private Const InsideAny As String = "aside.footnote, aside.endnote, aside.comment"

    Public Shared Property HandedOver As Action(Of String, String) = AddressOf HandOver

    ''' <summary>
    ''' If the default program cannot be started either, a second message says so. Any error
    ''' showing it is ignored.
    ''' </summary>
    Private Shared Sub HandOver(FullPath As String, Why As String)
        Try
            MessageBox.Show(Why & vbCrLf & vbCrLf &
                "It is being opened in its default program instead.",
                IO.Path.GetFileName(FullPath),
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Process.Start(New ProcessStartInfo(FullPath) With {.UseShellExecute = True})

        Catch ex As Exception
            Try
                MessageBox.Show("It could not be opened in its default program either: " &
                    ex.Message, IO.Path.GetFileName(FullPath),
                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Catch

            End Try
        End Try
    End Sub


    Public Shared Property Asked As Func(Of String, String, Boolean) = AddressOf AskAboutIt

    Private Shared Function AskAboutIt(Question As String, Title As String) As Boolean
        ' No is the default button.
        Return MessageBox.Show(Question, Title,
            MessageBoxButtons.YesNo, MessageBoxIcon.Question,
            MessageBoxDefaultButton.Button2) = DialogResult.Yes
    End Function


    Shared Sub New()
        ' Set once for the type, so every editor of this kind uses the same environment.
        HtmlBox.EnvironmentSource = Function() SharedEnvironment()
    End Sub


    Public Overrides Function Blank() As NewFile
        Return Nothing
    End Function

#End Region

#Region "The interface"

    ''' <summary>
    ''' The modes a letter can be shown in.
    ''' </summary>
    Public Overrides ReadOnly Property SupportedModes As DocumentMode()
        Get
            Return New DocumentMode() {DocumentMode.View, DocumentMode.Edit}
        End Get
    End Property

    Public Overrides Function VerbCaption(Mode As DocumentMode) As String
        Select Case Mode
            Case DocumentMode.View : Return "Read"
            Case Else : Return MyBase.VerbCaption(Mode)
        End Select
    End Function

    ''' <summary>
    ''' A letter opens for reading unless the document is new and blank -
    ''' then it opens for editing.
    ''' </summary>
    Public Overrides ReadOnly Property DefaultMode As DocumentMode
        Get
            ' Before loading, the mode is always View.
            If Loaded AndAlso Docx IsNot Nothing AndAlso Docx.IsBlank Then
                Return DocumentMode.Edit
            Else
                Return DocumentMode.View
            End If
        End Get

    End Property

    ''' <summary>
    ''' A letter's title - the title it carries in its properties.
    ''' </summary>
    ''' <remarks>
    ''' A letter with no title of its own, or one that can not be read,
    ''' falls back on the default title of the file.
    ''' </remarks>
    Public Overrides Function TitleOf(Subject As FileItem) As String
        Dim Fallback As String = MyBase.TitleOf(Subject)
        Try
            ' A shell item has no file to read a title from.
            If Subject Is Nothing OrElse Subject.IsShellItem Then Return Fallback

            Dim Title As String = WordTags.QuickTitle(Subject.FullName).Trim

            If Title = "" Then Return Fallback Else Return Title
        Catch

            Return Fallback
        End Try
    End Function

    Protected Overrides Function BuiltDisplay() As Control
        Dim Holds = MyBase.BuiltDisplay()

        ' The editor starts read-only; only Use and ApplyMode lift that.
        Box = New HtmlBox With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .LookScope = HtmlScope.Paragraph,
            .Tables = False
        }

        AddHandler Box.Changed, Sub() MarkDirty()

        AddHandler Box.LinkActivated, AddressOf OnLinkActivated

        AddHandler Box.PictureRefused, AddressOf OnPictureRefused

        AddHandler Box.ShortcutPressed, AddressOf OnShortcut


        Holds.Controls.Add(Box)

        'The highlight colours, taken from the engine that keeps and writes them.
        Box.HighlightPalette = WordHighlight.All.Select(Function(H) New HtmlHighlight(H.Caption, ColorTranslator.FromHtml(H.Color), H.ClassName)).ToList

        Box.PictureDetails = False


        Box.AddContextEntry(New HtmlContextEntry("Insert Footnote",
            Sub() NewFootnote(), Nothing))

        Box.AddContextEntry(New HtmlContextEntry("Insert Endnote",
            Sub() NewEndnote(), Nothing))

        Box.AddContextEntry(New HtmlContextEntry("Insert Comment",
            Sub() NewComment(), Nothing))


        TrackBar = NewLine(Color.FromArgb(255, 244, 214))

        Status = NewLine(Color.FromArgb(232, 240, 250))

        ' Docking starts with the last control added. TrackBar, added after Status, sits above
        ' it, and Box, added first, fills what is left.
        Holds.Controls.Add(Status)

        Holds.Controls.Add(TrackBar)


        'The word that is kept on the screen while the letter opens.
        Waiting = New Label With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleCenter,
            .ForeColor = Color.DimGray,
            .BackColor = Color.White,
            .Font = New Font("Segoe UI", 10),
            .Text = "Opening...",
            .Visible = False
        }
        Holds.Controls.Add(Waiting)
        ' The Waiting label fills the display and is brought in front, covering the editor
        ' until the document is shown.
        Waiting.BringToFront()


        BuildBar()
        Return Holds
    End Function

    ''' <summary>
    ''' A notice line above the document, hidden until it has something
    ''' to say, and hidden again when clicked.
    ''' </summary>
    Private Shared Function NewLine(Shade As Color) As Label
        Dim Notice = New Label With {
            .Dock = DockStyle.Top,
            .AutoSize = False,
            .Height = 26,
            .BackColor = Shade,
            .ForeColor = Color.FromArgb(60, 50, 30),
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(10, 0, 10, 0),
            .Font = New Font("Segoe UI", 9),
            .Cursor = Cursors.Hand,
            .Visible = False
        }

        AddHandler Notice.Click, Sub() DirectCast(Notice, Control).Visible = False

        Return Notice
    End Function


    ''' <summary>
    ''' Builds the document's menu bar - Find, Document and Insert.
    ''' </summary>
    Private Sub BuildBar()

        Bar = New MenuStrip
        With Bar
            .AutoSize = False
            .GripStyle = ToolStripGripStyle.Hidden
            .BackColor = Color.White
            .Font = New Font("Segoe UI", 9)
            .Padding = New Padding(0)
        End With
        Bar.Items.Add(Finding.Menu)


        'The Document menu.
        Dim FileMenu As New ToolStripMenuItem("Document")

        Dim SaveAsItem As New ToolStripMenuItem("Save As Word Document...")

        AddHandler SaveAsItem.Click, Sub() SaveAs()

        'The earlier versions of the document, worked out as this drops open.
        RestoreMenu = New ToolStripMenuItem("Restore Previous Version")

        ' The placeholder gives the menu an entry before it first drops open.
        RestoreMenu.DropDownItems.Add(New ToolStripMenuItem("(none yet)") With {.Enabled = False})

        FileMenu.DropDownItems.Add(SaveAsItem)

        FileMenu.DropDownItems.Add(New ToolStripSeparator)

        FileMenu.DropDownItems.Add(RestoreMenu)
        Bar.Items.Add(FileMenu)

        Dim InsertMenu As New ToolStripMenuItem("Insert")

        Dim InsertFootnote As New ToolStripMenuItem("Footnote")

        Dim InsertEndnote As New ToolStripMenuItem("Endnote")

        Dim InsertComment As New ToolStripMenuItem("Comment")

        AddHandler InsertFootnote.Click, Sub() NewFootnote()

        AddHandler InsertEndnote.Click, Sub() NewEndnote()

        AddHandler InsertComment.Click, Sub() NewComment()

        InsertMenu.DropDownItems.AddRange(New ToolStripItem() {InsertFootnote, InsertEndnote,
            New ToolStripSeparator, InsertComment})

        InsertItems.AddRange(New ToolStripItem() {InsertFootnote, InsertEndnote, InsertComment})

        Refit()

        Bar.Items.Add(InsertMenu)
    End Sub

    Private Sub Refit()

        'Inserting is only possible while the open letter is being edited.
        For Each InsertItem In InsertItems
            ' Insert is enabled only once a document is loaded and the editor is not
            ' read-only.
            InsertItem.Enabled = Loaded AndAlso Box IsNot Nothing AndAlso Not Box.ReadOnly

        Next

        'Find is always there, but only does anything with the letter open.
        Dim Built = Loaded AndAlso Box IsNot Nothing
        ' Find works once the document is loaded; Replace works only while editing.
        Finding.Allow(Built, Built AndAlso Not Box.ReadOnly,
            "Find is there once the document has opened.",
            "This document can only be read. Open it for editing to replace text.")

    End Sub

    Public Overrides ReadOnly Property Toolbar As Control
        Get
            Return Bar
        End Get
    End Property


    Private Sub RestoreMenu_DropDownOpening(sender As Object, e As EventArgs) Handles RestoreMenu.DropDownOpening

        ' The list is rebuilt each time, so backups made since the last opening show up.
        RestoreMenu.DropDownItems.Clear()

        'As many as this letter has - or none.
        Dim These = If(Item Is Nothing, New List(Of WordBackup), WordBackups.ListFor(Item.FullName))

        If These.Count = 0 Then
            RestoreMenu.DropDownItems.Add(New ToolStripMenuItem("(none yet)") With {.Enabled = False})

            Return

        End If


        For Each Version In These
            Dim This = Version
            Dim Choice As New ToolStripMenuItem(This.Taken.ToString("g") &
                "   (" & Math.Max(1, This.Size \ 1024).ToString("N0") & " KB)")

            AddHandler Choice.Click, Sub() RestoreFrom(This)

            RestoreMenu.DropDownItems.Add(Choice)

        Next

    End Sub

#End Region

#Region "The background worker"

    ''' <summary>
    ''' A letter read on a background thread.
    ''' </summary>
    Private NotInheritable Class Read_
        Public Docx As WordHtmlDocument
        Public Older As LegacyWordDocument
        Public Problem As String = ""
        Public Failure As LegacyFailure = WordHtml.LegacyFailure.None
    End Class

    ''' <summary>
    ''' Reads the letter, ready for the display to be put on. Run on its own
    ''' thread.
    ''' </summary>
    Private Shared Function ReadFile(FullPath As String, Where As String) As Read_
        Dim Made As New Read_

        Try
            Dim These As New WordOpenOptions With {.MediaFolder = Where}

            If String.Equals(IO.Path.GetExtension(FullPath), ".doc", StringComparison.OrdinalIgnoreCase) Then
                ' A .doc opens through LegacyWordDocument. Its Inner document is the one that
                ' is edited, while saving goes through Older. Every other extension opens as a
                ' .docx.
                Made.Older = LegacyWordDocument.TryOpen(FullPath, Made.Problem, Made.Failure, These)
                If Made.Older IsNot Nothing Then Made.Docx = Made.Older.Inner

            Else
                Made.Docx = WordHtmlDocument.Open(FullPath, These)

            End If

        Catch ex As Exception

            ' Any exception becomes a Problem failure, so the caller shows a message instead
            ' of the exception leaving the task.
            Made.Problem = ex.Message

            Made.Failure = LegacyFailure.Other

        End Try

        Return Made
    End Function

    ''' <summary>
    ''' A new, unused folder for a letter's pictures.
    ''' </summary>
    Private Shared Function NewMediaFolder() As String
        ' Each read gets its own folder, named by a 32-digit GUID, so a reread never writes
        ' into the folder the shown document still uses.
        Return IO.Path.Combine(IO.Path.GetTempPath(), "Desktop Minder",
            "Word", Guid.NewGuid().ToString("N"))
    End Function

    ''' <summary>
    ''' Clears the folder of pictures when it is no longer in use.
    ''' </summary>
    Private Sub DropMedia()
        ' Deleting can fail while files are still in use. That failure is ignored, and Media
        ' is cleared either way.
        If Media = "" Then Return
        Try
            If IO.Directory.Exists(Media) Then IO.Directory.Delete(Media, True)
        Catch

        End Try
        Media = ""
    End Sub

#End Region

#Region "Loading and saving"

    Protected Overrides Async Function LoadDocument(NewItem As FileItem) As Task(Of Boolean)
        If NewItem Is Nothing Then Return False

        Try
            Return Await Present(NewItem)

        Catch ex As Exception
            Complain("Could not show " & NewItem.Title & ":" & vbCrLf & vbCrLf & ex.Message)

            Return False

        End Try
    End Function

    ''' <summary>
    ''' Reads the letter on its own thread and shows it in the editor.
    ''' </summary>
    Protected Overrides Async Function Present(NewItem As FileItem) As Task(Of Boolean)
        Loaded = False
        Waiting.Text = "Opening " & NewItem.Title & "..."
        Waiting.Visible = True
        Waiting.BringToFront()

        Dim Where = NewMediaFolder()

        Dim Made = Await Task.Run(Function() ReadFile(NewItem.FullName, Where))

        ' The window may have closed during the read, or the read may have failed. The
        ' pictures folder is then deleted, and Older disposed, because Use never took them
        ' over.
        If IsDisposed OrElse Made.Docx Is Nothing Then
            Try
                If IO.Directory.Exists(Where) Then IO.Directory.Delete(Where, True)
            Catch
            End Try
        End If
        If IsDisposed Then
            Made.Older?.Dispose()

            Return False
        End If

        If Made.Docx Is Nothing Then
            Waiting.Visible = False

            Select Case Made.Failure
                Case LegacyFailure.WordMissing
                    ' Only these two failures pass the file to its default program. Any other
                    ' failure just shows the problem.
                    HandedOver.Invoke(NewItem.FullName, "Microsoft Word is not installed on this computer, and it is needed to open a Word 97-2003 document (.doc).")

                Case LegacyFailure.HasMacros
                    HandedOver.Invoke(NewItem.FullName, "This document contains macros, which editing it here would delete.")

                Case Else
                    Complain("Could not open " & NewItem.Title & ":" & vbCrLf & vbCrLf & Made.Problem)

            End Select

            Return False
        End If

        Return Await Use(Made, Where)
    End Function

    ''' <summary>
    ''' Puts a letter that has been read into the editor.
    ''' </summary>
    Private Async Function Use(Made As Read_, Where As String) As Task(Of Boolean)
        ' Inserting and Find are switched off while the document is swapped. The old document
        ' and its pictures go before the new ones are taken.
        Loaded = False
        Refit()

        Older?.Dispose()
        DropMedia()

        ' Use also clears the pending tag changes, so after Save As they have gone into the
        ' copy only.
        Docx = Made.Docx
        Older = Made.Older
        Media = Where
        Pending.Clear()

        Box.Styles = Docx.ParagraphStyles.Select(Function(S) New HtmlStyle(S.Name, S.Tag, S.ClassName)).ToList
        ' With no pictures folder, the editor gets no base folder.
        Box.BaseFolder = If(IO.Directory.Exists(Media), Media, "")
        Box.Html = Docx.Html

        Try
            Await Box.WhenReady()

        Catch ex As Exception
            ' Without the editor (no WebView2 runtime) the letter is shown nowhere, yet it is
            ' loaded, so what needs no page (saving as Word, tags, versions) goes on.
            Waiting.Visible = False
            Complain("The editor could not start: " & ex.Message)

        End Try

        Box.ReadOnly = Wanted <> DocumentMode.Edit
        Waiting.Visible = False

        If Docx.TrackChangesOn Then
            TrackBar.Text = "Track Changes is on in this document. Changes you make here are not tracked."
            TrackBar.Visible = True
        Else
            TrackBar.Visible = False
        End If

        ' Clearing the changed flag after the page is set means loading never leaves the
        ' document marked as changed. Loaded comes after that, then Refit enables the menus.
        MarkClean()
        Loaded = True
        Refit()
        RaiseTitleChanged()

        Return True
    End Function

    Public Overrides Sub ApplyMode(Mode As DocumentMode)
        ' Before loading, the mode is only recorded; Use applies it.
        Wanted = Mode
        If Loaded AndAlso Box IsNot Nothing Then
            Box.ReadOnly = Mode <> DocumentMode.Edit
            Refit()
            If Mode = DocumentMode.Edit Then
                Box.FocusEditor()
            End If
        End If
    End Sub

    Public Overrides Sub Quieten()
        MyBase.Quieten()
        Finding.Quiet()
        Try
            If Box IsNot Nothing Then Box.Visible = False
        Catch

        End Try
    End Sub

    Public Overrides Sub Awaken()
        MyBase.Awaken()
        Finding.Awake()
        Try
            ' Until a document is loaded, the editor sits behind the Waiting label.
            If Box IsNot Nothing Then Box.Visible = True
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' The letter moved while open - the documents read from it are told
    ''' where it went.
    ''' </summary>
    Public Overrides Sub Relocated(OldPath As String, NewPath As String)
        Try
            ' Docx and Older are each moved only when their source is the old path.
            If Docx IsNot Nothing AndAlso
                    String.Equals(Docx.SourcePath, OldPath, StringComparison.OrdinalIgnoreCase) Then
                Docx.MovedTo(NewPath)
            End If

            If Older IsNot Nothing AndAlso
                    String.Equals(Older.SourcePath, OldPath, StringComparison.OrdinalIgnoreCase) Then
                Older.MovedTo(NewPath)
            End If

        Catch

        End Try
    End Sub

    ''' <summary>
    ''' A link in the letter was clicked - left to the default program when it
    ''' is a web or mail link.
    ''' </summary>
    Private Sub OnLinkActivated(Address As String)
        ' Links starting with "#" point inside the document and are left alone. Only http,
        ' https and mailto links go to the shell; every other kind is ignored.
        If String.IsNullOrWhiteSpace(Address) OrElse Address.StartsWith("#") Then Return

        Try
            If Address.StartsWith("http:", StringComparison.OrdinalIgnoreCase) OrElse
                    Address.StartsWith("https:", StringComparison.OrdinalIgnoreCase) OrElse
                    Address.StartsWith("mailto:", StringComparison.OrdinalIgnoreCase) Then

                Process.Start(New ProcessStartInfo(Address) With {.UseShellExecute = True})

            End If
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' A picture could not be added - says why.
    ''' </summary>
    Private Sub OnPictureRefused(Why As String)
        Try
            MessageBox.Show(Me.Face?.FindForm(), Why,
                "Picture", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' The tag changes waiting to be written.
    ''' </summary>
    Public ReadOnly Property PendingTags As IReadOnlyCollection(Of WordTag)
        Get
            ' A new list is returned, so callers cannot change what is pending.
            Return Pending.Values.ToList()
        End Get
    End Property

    ''' <summary>
    ''' Changes tags of this letter, to be written with the next save.
    ''' </summary>
    ''' <remarks>
    ''' Each change is held as a copy, so that nothing else can change it
    ''' before it is written.
    ''' </remarks>
    Public Sub ChangeTags(Changes As IEnumerable(Of WordTag))
        If Changes Is Nothing Then Return

        Dim Anything As Boolean = False
        For Each Change In Changes
            ' Keys are matched without regard to case, so a later change to the same tag
            ' replaces the earlier one.
            Pending(Change.Key) = Change.Copy
            Anything = True

            If String.Equals(Change.Key, "title", StringComparison.OrdinalIgnoreCase) Then
                RaiseTitleChanged()
            End If
        Next

        'So that it is written, just as any edit of the letter is.
        If Anything Then MarkDirty()
    End Sub

    ''' <summary>
    ''' A new key for a note or a comment.
    ''' </summary>
    Private Shared Function NewName() As String
        ' The key is "new" plus 8 hex digits, such as "new3f2a9c1b". SaveDocument relies on
        ' the "new" prefix.
        Return "new" & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>
    ''' Text made safe to go into the letter's HTML.
    ''' </summary>
    Private Shared Function Escaped(Text As String) As String
        ' "&" is replaced first so the entities added after it are not escaped again. "a<b"
        ' gives "a&lt;b", not "a&amp;lt;b". Nothing becomes "".
        Return (If(Text, "").Replace("&", "&amp;").Replace("<", "&lt;").
            Replace(">", "&gt;").Replace("""", "&quot;"))
    End Function

    ''' <summary>
    ''' The initials of the name of the person leaving a comment.
    ''' </summary>
    Private Shared Function InitialsOf(Name As String) As String
        Dim Made As New System.Text.StringBuilder
        ' Words are split at spaces and hyphens, and only those starting with a letter or
        ' digit count. "Mary-Jane van Dyke" gives "MJVD", "(Admin) John" gives "J", and at
        ' most 4 letters are kept.
        For Each Part In If(Name, "").Split({" "c, "-"c},
            StringSplitOptions.RemoveEmptyEntries)
            If Char.IsLetterOrDigit(Part(0)) Then
                Made.Append(Char.ToUpperInvariant(Part(0)))
            End If
        Next

        If Made.Length <= 4 Then Return Made.ToString
        Return Made.ToString(0, 4)
    End Function

    ''' <summary>
    ''' Adds a footnote at the caret.
    ''' </summary>
    Public Function NewFootnote() As Task(Of Boolean)
        Return NewNote(False)
    End Function

    ''' <summary>
    ''' Adds an endnote at the caret.
    ''' </summary>
    Public Function NewEndnote() As Task(Of Boolean)
        Return NewNote(True)
    End Function

    ''' <summary>
    ''' Whether the letter was opened from a .doc and will be saved as one
    ''' again.
    ''' </summary>
    Public ReadOnly Property IsLegacy As Boolean
        Get
            Return Older IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' The notices shown above the document just now.
    ''' </summary>
    Public ReadOnly Property Notices As String
        Get
            Dim Lines As New List(Of String)
            If TrackBar IsNot Nothing AndAlso TrackBar.Visible Then Lines.Add(TrackBar.Text)

            If Status IsNot Nothing AndAlso Status.Visible Then Lines.Add(Status.Text)

            Return String.Join(vbLf, Lines)

        End Get
    End Property

    Private Sub Say(Words As String)
        If Status IsNot Nothing Then
            Status.Text = Words

            ' Empty words hide the line.
            Status.Visible = Words <> ""

        End If
    End Sub

    ''' <summary>
    ''' The options for writing the letter - a backup is made the first time
    ''' in a session, and always for a .doc.
    ''' </summary>
    Private Function Options(FullPath As String, Optional Backup As Boolean = True) As WordSaveOptions
        Return New WordSaveOptions With {
            .AuthorName = SystemTools.UserDisplayName(),
            .BaseFolder = Media,
            .BackupFolder = If(Backup AndAlso (IsLegacy OrElse Not Backed.Contains(FullPath)),
                WordBackups.Folder, ""),
            .TagChanges = Pending.Values.ToList()
        }
    End Function

    ''' <summary>
    ''' Runs a save - on its own thread when the letter is big, keeping the
    ''' window responsive meanwhile.
    ''' </summary>
    Private Function Blocking(Work As Func(Of WordWriteResult)) As WordWriteResult
        ' Size is measured on the HTML as read, not on the editor's page. Below Big characters
        ' the save runs right here. Above it, the save runs on another thread while the window
        ' keeps handling messages every 15 ms, so other handlers can run before this returns.
        ' An exception in Work comes back from Result wrapped in an AggregateException.
        If Docx Is Nothing OrElse Docx.Html.Length < Big Then
            Return Work()
        End If

        Dim Moved = Task.Run(Work)
        Do Until Moved.IsCompleted
            Application.DoEvents()
            Threading.Thread.Sleep(15)

        Loop
        Return Moved.Result
    End Function

    ''' <summary>
    ''' The letter's HTML as it is to be written - the editor's when it has
    ''' been changed.
    ''' </summary>
    Private Function PageNow() As String
        ' The editor's page is only used once it has been changed. While it reports Stale,
        ' this waits up to one second, handling messages every 5 ms, then takes the page
        ' either way.
        If Box IsNot Nothing AndAlso Box.Modified Then
            Dim Limit = DateTime.UtcNow.AddSeconds(1)
            Do While Box.Stale AndAlso DateTime.UtcNow < Limit
                Application.DoEvents()
                Threading.Thread.Sleep(5)
            Loop
            Return Box.Html
        End If
        ' Callers check that Docx is set before calling this.
        Return Docx.Html
    End Function

    ''' <summary>
    ''' Writes the letter's changes back to where it was opened - as a Word document.
    ''' </summary>
    Public Overrides Function SaveDocument() As Boolean

        ' With nothing loaded or nothing changed there is nothing to write, and that counts as
        ' success.
        If Item Is Nothing OrElse Not Loaded OrElse Docx Is Nothing Then Return True

        If Not IsDirty Then Return True


        Dim FullPath = Item.FullName
        ' The page is taken here, on the UI thread, because the save may run on another thread
        ' that must not touch the editor.
        Dim Portrait = PageNow()
        ' Modified is cleared before writing, so edits made while the save runs set it again.
        Dim Edited = Box IsNot Nothing AndAlso Box.Modified
        If Edited Then Box.Modified = False

        Dim Result As WordWriteResult
        Using New Busy(False)
            Result = Blocking(Function() As WordWriteResult
                                  ' Options is evaluated inside Work, so it runs on whichever
                                  ' thread does the save.
                                  If Older IsNot Nothing _
                                      Then Return Older.Save(Portrait, Options(FullPath))
                                  Return Docx.Save(Portrait, FullPath, Options(FullPath))
                              End Function)
        End Using

        If Not Result.Succeeded Then
            If Edited Then Box.Modified = True

            SuperMessages.MsgBox("Could not save " & Item.Title & ":" & vbCrLf & vbCrLf & Result.Message,
                "Save", MessageBoxButtons.OK, MessageBoxIcon.Warning)

            Return False

        End If

        If Result.BackupPath <> "" Then
            ' The path is only recorded once a backup really exists, so a save that made none
            ' tries again next time. Backed is Shared, so it covers every window in the
            ' process, with paths compared without regard to case.
            Backed.Add(FullPath)
            Say("Original kept as " & Result.BackupPath &
                "   (Document > Restore Previous Version)")
        End If


        ' Edits made while the save ran set Modified again and keep the document marked
        ' changed.
        If Box Is Nothing OrElse Not Box.Modified Then MarkClean()

        'A note made this time gets its real number once read again.
        If Portrait.Contains("data-footnote-id=""new") OrElse
           Portrait.Contains("data-endnote-id=""new") Then Reread()

        Return True

    End Function

    ''' <summary>
    ''' Shows the document's properties.
    ''' </summary>
    ''' <remarks>
    ''' The properties of a .doc are only read with Word, in the background.
    ''' </remarks>
    Public Overrides Sub Describing(Sheet As PropertySheet, Items As IList(Of FileItem))
        MyBase.Describing(Sheet, Items)

        ' Properties are shown for a single selected file only.
        If Sheet Is Nothing OrElse Items Is Nothing OrElse Items.Count <> 1 Then Return

        Dim FullPath = Items(0)?.FullName
        If Items(0) Is Nothing OrElse Items(0).IsShellItem OrElse
           Items(0).IsFolder Then Return

        If String.Equals(IO.Path.GetExtension(FullPath), ".doc",
            StringComparison.OrdinalIgnoreCase) Then

            ' The rows appear at once as pending and are filled in from the background.
            Dim Rows As New Dictionary(Of String, PropertyRow)(StringComparer.OrdinalIgnoreCase)

            For Each Row In FactRows
                Rows(Row.Item2) = Sheet.GroupNamed(Row.Item1).AddPending(Row.Item2)
            Next

            Task.Run(Sub()
                         Dim Tags As WordTagSet = Nothing

                         Try
                             ' Word is only used when it is installed. If the read fails or
                             ' Word is missing, every row shows "(needs Word)". A fact the
                             ' document lacks shows as empty.
                             If WordDoc.IsWordAvailable Then Tags = WordTags.Read(FullPath)

                         Catch

                         End Try

                         For Each Row In Rows
                             Dim This = Row
                             Dim Fact = If(Tags Is Nothing, Nothing,
                                 Tags.Facts.FirstOrDefault(Function(F) String.Equals(F.Caption, This.Key,
                                     StringComparison.OrdinalIgnoreCase)))

                             This.Value.Value = If(Fact IsNot Nothing, Fact.Value,
                                 If(Tags Is Nothing, "(needs Word)", ""))

                         Next
                     End Sub)

        Else

            'A .docx is read here, with no Word brought up.
            Try
                For Each Fact In WordTags.Read(FullPath).Facts
                    Sheet.GroupNamed(Fact.Group).Add(Fact.Caption, Fact.Value)
                Next

            Catch ex As Exception
                ' Any failure to read a .docx shows a single row instead of the facts.
                Sheet.GroupNamed("Document").Add("Properties", "(could not be read)")

            End Try
        End If

        ' The open letter's own tags can be changed here; they are written with its next save.
        If Loaded AndAlso Docx IsNot Nothing AndAlso Item IsNot Nothing AndAlso
           String.Equals(FullPath, Item.FullName, StringComparison.OrdinalIgnoreCase) Then TagGroup(Sheet)
    End Sub

    ''' <summary>
    ''' The letter's tags as rows to type in, each showing the change still waiting for the save.
    ''' </summary>
    Private Sub TagGroup(Sheet As PropertySheet)
        Dim Group = Sheet.GroupNamed("Tags")
        Group.StartsOpen = True
        For Each Found In WordTags.Read(Docx.SourcePath).Tags
            Dim Tag = If(PendingTags.FirstOrDefault(Function(P) String.Equals(P.Key, Found.Key, StringComparison.OrdinalIgnoreCase)), Found)
            Group.AddText(Tag.Caption, Tag.Value, Function(Typed)
                                                      Dim Changed = Tag.Copy()
                                                      Changed.Value = Typed
                                                      ChangeTags({Changed})
                                                      Return ""
                                                  End Function, True)
        Next
        Sheet.Lead("Tags")
    End Sub


    ''' <summary>
    ''' Pairs of group and caption; captions are matched to facts without regard to case.
    ''' </summary>
    Private Shared ReadOnly FactRows() As (String, String) = {
            ("Document", "Created"),
            ("Document", "Modified"),
            ("Document", "Last modified by"),
            ("Document", "Revision"),
            ("Document", "Last printed"),
            ("Document", "Template"),
            ("Document", "Program"),
            ("Content", "Pages"),
            ("Content", "Words"),
            ("Content", "Characters"),
            ("Content", "Lines"),
            ("Content", "Paragraphs")}


    ''' <summary>
    ''' Passes a shortcut pressed in the editor on to the frame.
    ''' </summary>
    Private Sub OnShortcut(Shortcut As Keys)
        Try
            ' Shortcuts only reach a Frame. BeginInvoke lets the frame act after the editor's
            ' event has returned.
            Dim Owner = TryCast(Box.FindForm(), Frame)
            If Owner Is Nothing Then Return

            Box.BeginInvoke(New Action(Sub()
                                           Owner.Pressed(Shortcut)

                                       End Sub))
        Catch

        End Try

    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            Finding.Dispose()
            ' Errors from Older are ignored so the pictures folder is still deleted.
            Try
                Older?.Dispose()
            Catch
            End Try

            DropMedia()
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

#Region "Search tools support specific"

    ''' <summary>
    ''' The document's tags.
    ''' </summary>
    Public Async Function ReadTags() As Task(Of WordTagSet)
        If Item Is Nothing Then Return Nothing
        Dim FullPath = Item.FullName
        ' The tags are read from the file on disk, so changes still pending are not included.
        Return Await Task.Run(Function() WordTags.Read(FullPath))
    End Function

    ''' <summary>
    ''' Whether a note or comment can be made here - only while editing, and
    ''' not inside another note or comment.
    ''' </summary>
    Private Async Function Ready_(What As String) As Task(Of Boolean)
        If Not Loaded OrElse Box Is Nothing OrElse Box.ReadOnly Then
            Say("A " & What & " is made in Edit.")

            Return False

        End If


        ' Notes and comments are never nested.
        If Await Box.CaretInAsync(InsideAny) Then
            Say("A " & What & " cannot go inside a footnote, an endnote or a comment.")

            Return False

        End If

        Return True

    End Function

    ''' <summary>
    ''' Adds a footnote or an endnote at the caret.
    ''' </summary>
    ''' <remarks>
    ''' A mark goes where the caret is, and an empty panel for the note goes
    ''' into the notes section, both with the same new key.
    ''' </remarks>
    Private Async Function NewNote(Endnote As Boolean) As Task(Of Boolean)
        Dim What As String = If(Endnote, "endnote", "footnote")
        If Await Ready_(What) = False Then Return False

        Dim Key = NewName()

        'The mark that sends the reader to the note.
        Dim Mark = "<sup class=""" & What & "-ref"" data-" & What & "-id=""" & Key &
            """ contenteditable=""false"">*</sup>"

        Dim Placed = Await Box.InsertInlineAsync(Mark)
        ' The mark is refused when the caret is not in the text.
        If Placed = False Then
            Say("Click in the words where the " & What & " goes, then choose it again.")

            Return False

        End If

        'Where the note itself goes.
        Dim Panel = "<aside class=""" & What & """ data-" & What & "-id=""" & Key &
            """><p><br></p></aside>"

        ' The section is named from the kind of note, "footnotes" or "endnotes".
        Return Await Box.InsertIntoSectionAsync(Panel, What & "s", Not Endnote, True)

    End Function

    ''' <summary>
    ''' Makes a comment on the words at the caret or in the selection.
    ''' </summary>
    Public Async Function NewComment() As Task(Of Boolean)
        If Await Ready_("comment") = False Then Return False

        Dim Key = NewName()

        Dim User = SystemTools.UserDisplayName()


        ' The start and end marks enclose the words. The ref mark follows them, and all three
        ' share the comment's key.
        Dim Before = "<data class=""w-x comment-start"" data-comment-id=""" & Key & """></data>"

        Dim After = "<data class=""w-x comment-end"" data-comment-id=""" & Key &
            """></data><data class=""w-x comment-ref"" data-comment-id=""" & Key & """></data>"

        Dim Wrapped = Await Box.InsertAroundAsync(Before, After, True)
        If Not Wrapped Then
            Say("Click in, or select, the words the comment is about, then choose it again.")

            Return False

        End If

        Dim Panel = "<aside class=""comment"" data-comment-id=""" & Key &
            """ data-author=""" & Escaped(User) & """ data-initials=""" & Escaped(InitialsOf(User)) &
            """ data-date=""" & Date.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ", Globalization.CultureInfo.InvariantCulture) &
            """><p><br></p></aside>"

        Return Await Box.InsertBlockAfterAsync(Panel, True)

    End Function

    ''' <summary>
    ''' Reads the open document again and shows it, keeping the scroll
    ''' position.
    ''' </summary>
    Private Async Sub Reread()
        Try
            Dim Subject = Item
            If Subject Is Nothing OrElse Not Loaded Then Return

            Dim Where = NewMediaFolder()

            Dim Made = Await Task.Run(Function() ReadFile(Subject.FullName, Where))

            ' Nothing read here is shown if the window closed, the user has edited since the
            ' save, or another file is now open; the new reading would overwrite those edits.
            ' The reading and its pictures folder are dropped, because Use never took them
            ' over.
            If Made.Docx Is Nothing OrElse IsDisposed OrElse IsDirty OrElse
               Item Is Nothing OrElse
               Not String.Equals(Item.FullName, Subject.FullName, StringComparison.OrdinalIgnoreCase) Then

                Made.Older?.Dispose()
                Try
                    If IO.Directory.Exists(Where) Then IO.Directory.Delete(Where, True)
                Catch
                End Try
                Return
            End If

            ' The scroll position is read before Use replaces the page, since the new page
            ' starts at the top. A reply that is not a whole number, or a position of 0, means
            ' no scroll is restored.
            Dim Position = Await Box.Probe("String(Math.round(document.getElementById('doc').contentWindow.scrollY))")
            ' Use applies Wanted, so it is set from the editor as it is now; rereading then
            ' keeps Read or Edit as the user left it.
            Wanted = If(Box.ReadOnly, DocumentMode.View, DocumentMode.Edit)
            Dim Top As Integer
            If Await Use(Made, Where) AndAlso Integer.TryParse(Position, Top) AndAlso
               Top > 0 Then
                Await Box.Probe("document.getElementById('doc').contentWindow.scrollTo(0," & Top & ");''")
            End If

        Catch

        End Try
    End Sub

#End Region

#Region "Save and Restore"

    ''' <summary>
    ''' Saves the letter as a Word document under a name the user picks.
    ''' </summary>
    Private Async Sub SaveAs()
        Try
            If Item Is Nothing OrElse Not Loaded OrElse Docx Is Nothing Then Return

            Dim Dialog As New SaveFileDialog

            With Dialog
                .Title = "Save As Word Document"
                .Filter = "Word Document (*.docx)|*.docx"
                .DefaultExt = "docx"
                .AddExtension = True
                .OverwritePrompt = True
                .InitialDirectory = IO.Path.GetDirectoryName(Item.FullName)
                ' A .doc is offered under its own name, because the new .docx extension
                ' already makes it a different file. A .docx gets " (copy)", so the default
                ' does not overwrite the original.
                .FileName = IO.Path.GetFileNameWithoutExtension(Item.FullName) &
                    If(IsLegacy, "", " (copy)") & ".docx"
            End With

            Dim Target As String

            Using Dialog
                If Dialog.ShowDialog(Me.Face?.FindForm()) <> Windows.Forms.DialogResult.OK Then Return
                Target = Dialog.FileName
            End Using

            'The same file is just a save.
            If String.Equals(Target, Item.FullName, StringComparison.OrdinalIgnoreCase) Then
                SaveDocument()

                Return
            End If

            Await SaveCopy(Target)

        Catch ex As Exception
            SuperMessages.MsgBox("Could not save the copy: " & ex.Message,
                "Save As", MessageBoxButtons.OK, MessageBoxIcon.Warning)

        End Try
    End Sub

    ''' <summary>
    ''' Saves the letter, with every change in hand, under another name.
    ''' </summary>
    ''' <remarks>
    ''' This window then shows the original as it was last saved, and the
    ''' copy is opened.
    ''' </remarks>
    Public Async Function SaveCopy(Target As String) As Task(Of Boolean)

        If Item Is Nothing OrElse Not Loaded OrElse Docx Is Nothing Then Return False

        Dim Portrait = PageNow()

        Dim Original = Item

        Dim Result As WordWriteResult

        Using New Busy(False)
            ' A copy goes to a new file, so no backup is asked for. A .doc is also written
            ' through Docx here, so its copy is always a .docx.
            Result = Blocking(Function() Docx.Save(Portrait, Target, Options(Target, False)))
        End Using

        If Not Result.Succeeded Then

            SuperMessages.MsgBox("Could not save " & IO.Path.GetFileName(Target) & ":" & vbCrLf & vbCrLf & Result.Message,
                "Save As", MessageBoxButtons.OK, MessageBoxIcon.Warning)

            Return False

        End If

        ' Present reads the original from disk, so edits not yet saved stay only in the copy.
        ' Wanted is set so the original reopens in the same mode.
        Wanted = If(Box Is Nothing OrElse Box.ReadOnly, DocumentMode.View, DocumentMode.Edit)

        Await Present(Original)

        Say("Saved as " & Target & ". This window shows " &
            Original.Title & " as it was last saved.")

        'Its copy is opened.
        RaiseActivated(New FileItem(Target))

        Return True
    End Function

#End Region

#Region "Restores"

    ''' <summary>
    ''' Asks, then puts back an earlier version of the letter.
    ''' </summary>
    Private Async Sub RestoreFrom(Version As WordBackup)
        Try
            If Item Is Nothing Then Return

            Dim Caption = "Replace " & Item.Title & " with the version from " &
                Version.Taken.ToString("g") & "?" & vbCrLf & vbCrLf &
                "The document as it is now is kept first, so this can be undone."

            If IsDirty Then Caption &= vbCrLf & vbCrLf & "Changes made in this window and not yet saved will be lost."

            ' Nothing is restored unless the user says Yes.
            If Not Asked.Invoke(Caption, "Restore Previous Version") Then Return

            Await Restore(Version)
        Catch ex As Exception
            SuperMessages.MsgBox("Could not restore the earlier version: " & ex.Message,
                "Restore", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Puts the letter back as it was, keeping the version it replaces.
    ''' </summary>
    Public Async Function Restore(Version As WordBackup) As Task(Of Boolean)
        If Item Is Nothing Then Return False

        Dim FullPath = Item.FullName

        ' The restore runs on the UI thread, and the file on disk is replaced before the
        ' window reloads it.
        Dim Result = WordBackups.Restore(FullPath, Version)
        If Not Result.Succeeded Then

            SuperMessages.MsgBox(Result.Message,
                "Restore", MessageBoxButtons.OK, MessageBoxIcon.Warning)

            Return False

        End If

        ' The window's unsaved edits are given up here; RestoreFrom warned about them before
        ' asking.
        MarkClean()
        If Box IsNot Nothing Then Box.Modified = False

        ' A restored version always opens for reading, whatever mode was in use.
        Wanted = DocumentMode.View

        Await Present(Item)

        Say("Restored the version from " & Version.Taken.ToString("g") &
            ". The one it replaced is kept as " & Result.BackupPath)

        Return True
    End Function

#End Region

End Class
