Imports System.Runtime.InteropServices
Imports FenreVel

''' <summary>A very basic text editor for converting text into other formats.</summary>
<Opens(FileKind.Text)>Public Class Document_Text_Simple
    Inherits Document_Text

    Protected WithEvents Editor As HighlightBox
    Private _IsDirty As Boolean = False            'whether the text has changed since it was saved
    Private Loading As Boolean = False
    Private Bar As MenuStrip
    Private SaveAs As ToolStripMenuItem = Nothing
    Private ReadOnly Finding As New FindMenu(Function() New PlainFindTarget(Editor))
    Private Const TextMargin As Integer = 10
    Private Const EM_SETRECT As Integer = &HB3
    Private Const WrapSlack As Integer = 6
    Private SoftWrap As Boolean = True
    Private WrapItem As ToolStripMenuItem = Nothing

    <StructLayout(LayoutKind.Sequential)>
    Private Structure RECT
        Public Left, Top, Right, Bottom As Integer
    End Structure

    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByRef lParam As RECT) As IntPtr
    End Function

    ''' <summary>
    ''' Editor is assigned before BuildBar, so the bar's handlers and the find target reach this
    ''' control.
    ''' </summary>
    Protected Overrides Function BuiltDisplay() As Control
        Editor = New HighlightBox
        BuildBar()
        With Editor
            .BorderStyle = BorderStyle.None
            .BackColor = Color.White
            .ForeColor = Color.Black
            .Font = New Font("Consolas", 10.5!)
            .AcceptsTab = True
            .DetectUrls = False
            ' When WrapsOnRequest is False the editor never wraps, and no View menu or slack
            ' is used.
            .WordWrap = SoftWrap AndAlso WrapsOnRequest
            .ScrollBars = RichTextBoxScrollBars.Both
        End With
        Return Editor
    End Function

    ''' <summary>The conversion entry for plain text.</summary>
    Public Shared Function ConvertsFile() As FileConversions.Entry
        Return TextConversion.EntryFor(TextForm.Plain)
    End Function

    Protected Overrides Sub Declare_Commands(ByVal Declared As Menu_Commands)
        MyBase.Declare_Commands(Declared)
        TextConversion.Add_To(Declared, Nothing)
    End Sub

    Private Sub BuildBar()
        Bar = New MenuStrip
        With Bar
            .AutoSize = False                                   'adding to toolbar won't fix the odd height of the menu
            .GripStyle = ToolStripGripStyle.Hidden
            .BackColor = Color.White
            .Font = New Font("Segoe UI", 9)
            .Padding = New Padding(0)
        End With
        Bar.Items.Add(Finding.Menu)
        If WrapsOnRequest Then
            WrapItem = New ToolStripMenuItem("Word Wrap") : AddHandler WrapItem.Click, Sub() WrapClicked()
            Dim BreakItem As New ToolStripMenuItem("Break Long Lines") : AddHandler BreakItem.Click, Sub() BreakLongLines()
            Dim ViewMenu As New ToolStripMenuItem("View")
            ViewMenu.DropDownItems.Add(WrapItem)
            ViewMenu.DropDownItems.Add(BreakItem)
            ' The check mark and Break Long Lines are refreshed on every open. Breaking lines
            ' changes the stored text, so it is off in View mode.
            AddHandler ViewMenu.DropDownOpening, Sub()
                                                     WrapItem.Checked = SoftWrap
                                                     BreakItem.Enabled = Not Editor.ReadOnly
                                                 End Sub
            Bar.Items.Add(ViewMenu)
        End If
        If IsButterfly Then
            SaveAs = New ToolStripMenuItem("Save As...") : AddHandler SaveAs.Click, Sub() RaiseSaveAsWanted()
            Bar.Items.Add(SaveAs)
        End If
    End Sub

    Public Overrides ReadOnly Property Toolbar As Control
        Get
            Return Bar
        End Get
    End Property

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finding is only disposed on an explicit dispose, not from the finalizer.
        If disposing Then Finding.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Public Overrides ReadOnly Property SupportedModes As DocumentMode()
        Get
            Return {DocumentMode.View, DocumentMode.Edit}
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultMode As DocumentMode
        Get
            ' A paste opens ready to edit, and so does a loaded file with no text in it.
            If IsButterfly Then Return DocumentMode.Edit
            If Item IsNot Nothing AndAlso Editor IsNot Nothing AndAlso Editor.TextLength = 0 Then Return DocumentMode.Edit
            Return DocumentMode.View
        End Get
    End Property

    Public Overrides Sub ApplyMode(ByVal Mode As DocumentMode)
        If Editor Is Nothing Then Exit Sub
        Editor.ReadOnly = Mode <> DocumentMode.Edit
        Editor.BackColor = Color.White                               'though it is always the page
        ' Changing mode also sets the wrap again and recomputes the margins.
        ApplySoftWrap()
        Finding.Allow(True, Not Editor.ReadOnly, "", "This document can only be read. Open it for editing to replace text.")
    End Sub

    Public Overrides Sub Quieten()
        MyBase.Quieten()
        Finding.Quiet()
    End Sub

    Public Overrides Sub Awaken()
        MyBase.Awaken()
        Finding.Awake()
    End Sub

    Private Sub ApplyMargins()                                      'keeps the long edges of the text from parking against the borders
        If Editor Is Nothing OrElse Not Editor.IsHandleCreated Then Exit Sub
        If Editor.ClientSize.Width <= 20 Then Exit Sub              'the viewer is tiny or collapsed

        ' While soft wrap is on, the right edge is pulled in by six character widths. Example:
        ' client width 800 and char width 8 give slack 48 and Right 742.
        Dim Slack As Integer = If(Editor.WordWrap AndAlso WrapsOnRequest, CInt(CharWidth() * WrapSlack), 0)
        Dim FormatRect As New RECT
        FormatRect.Left = TextMargin
        FormatRect.Top = TextMargin
        ' Right never drops below 20 and Bottom never below TextMargin, so a narrow viewer
        ' never gets an empty or inverted rectangle.
        FormatRect.Right = Math.Max(20, Editor.ClientSize.Width - TextMargin - Slack)
        FormatRect.Bottom = Math.Max(TextMargin, Editor.ClientSize.Height - TextMargin)

        ' EM_SETRECT sets the text's formatting rectangle in pixels from the current client
        ' size. That is why it is sent again on every resize, load and wrap change.
        SendMessage(Editor.Handle, EM_SETRECT, IntPtr.Zero, FormatRect)
        Editor.Invalidate()
    End Sub

    Protected Overridable ReadOnly Property WrapsOnRequest As Boolean
        Get
            Return True
        End Get
    End Property

    Private Sub WrapClicked()
        If Editor Is Nothing Then Exit Sub
        SoftWrap = Not SoftWrap
        ApplySoftWrap()
    End Sub

    Private Sub ApplySoftWrap()
        If Not WrapsOnRequest Then Exit Sub
        Editor.WordWrap = SoftWrap
        ApplyMargins()
    End Sub

    Private Function CharWidth() As Single           'average glyph width, so we can measure the usable text width
        ' Ten zeros are measured and divided by ten. NoPadding leaves out the extra padding
        ' TextRenderer adds, and a monospaced font makes one width stand for all glyphs.
        Return TextRenderer.MeasureText("0000000000", Editor.Font, New Size(Integer.MaxValue, Integer.MaxValue),
                                        TextFormatFlags.NoPadding).Width / 10.0!
    End Function

    Private Function WrapColumns() As Integer        'how many characters fit across the inside of the page
        Dim Across As Integer = Editor.ClientSize.Width - 2 * TextMargin
        ' This is the same width the soft wrap uses, less the same slack, so Break Long Lines
        ' cuts where the screen wraps. Example: width 800 and char width 8 give 780 across, 97
        ' characters, 91 columns. The result is never under 20.
        Return Math.Max(20, CInt(Math.Floor(Across / CharWidth())) - WrapSlack)
    End Function

    Private Sub BreakLongLines()                    'word wraps the stored text, so it stays wrapped after saving
        Dim StoredText As String = Editor.Text
        Dim WrappedText As String = Wrapped(StoredText, WrapColumns())
        ' The ordinal comparison means a text already wrapped is left alone, so it is not
        ' marked dirty and the caret stays put.
        If Not String.Equals(StoredText, WrappedText, StringComparison.Ordinal) Then
            ' The whole text is replaced through the selection, so it is an ordinary edit that
            ' marks the document dirty and that Undo can take back.
            Editor.SelectAll()
            Editor.SelectedText = WrappedText
            Editor.SelectionStart = 0
            Editor.ScrollToCaret()
        End If
    End Sub

    ''' <summary>
    ''' Splits on LF only and keeps any CR as the line's own ending, so every piece of a CRLF
    ''' line gets its CR back and the join restores CRLF. Lines no longer than Columns pass
    ''' through untouched.
    ''' </summary>
    Friend Shared Function Wrapped(ByVal Text As String, ByVal Columns As Integer) As String        'word wrapped copy of the text
        If String.IsNullOrEmpty(Text) Then Return Text
        Dim Lines As String() = Text.Split(CChar(vbLf))
        Dim Output As New List(Of String)
        For Each [Each] As String In Lines
            Dim Ending As String = If([Each].EndsWith(vbCr), vbCr, "")
            Dim LineBody As String = If(Ending.Length > 0, [Each].Substring(0, [Each].Length - 1), [Each])
            If LineBody.Length <= Columns Then
                Output.Add([Each])
                Continue For
            End If
            Dim Indent As String = LineBody.Substring(0, LineBody.Length - LineBody.TrimStart({" "c, CChar(vbTab)}).Length)      'hanging indent on wrapped lines
            Dim Remainder As String = LineBody.Substring(Indent.Length)
            ' A deep indent still leaves at least TextMargin (10) columns for words, so the
            ' loop always makes headway.
            Dim Room As Integer = Math.Max(TextMargin, Columns - Indent.Length)
            Do While Remainder.Length > Room
                ' LastIndexOf searches backward from index Room, so a space sitting exactly at
                ' Room still counts as fitting. Example: Columns 12, "one two three four"
                ' breaks at index 7, giving "one two" and then "three four".
                Dim Break As Integer = Remainder.LastIndexOf(" "c, Room)
                ' With no usable space before Room, the break falls to the first space after
                ' it, so an overlong word stays whole on an overlong line rather than being
                ' cut.
                If Break <= 0 Then Break = Remainder.IndexOf(" "c, Room)
                ' A remainder with no space at all is kept whole as the last line.
                If Break <= 0 Then Exit Do
                Output.Add(Indent & Remainder.Substring(0, Break).TrimEnd() & Ending)
                ' Only spaces are trimmed here, so the next piece starts at its first word and
                ' keeps the same hanging indent.
                Remainder = Remainder.Substring(Break).TrimStart(" "c)
            Loop
            ' A remainder the breaks used up adds no line of indent alone; a line of nothing but
            ' indent is kept as it was.
            If Remainder.Length > 0 OrElse Indent.Length = LineBody.Length Then Output.Add(Indent & Remainder & Ending)
        Next
        Return String.Join(vbLf, Output)
    End Function

    Private Sub Editor_SizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Editor.SizeChanged
        ApplyMargins()
    End Sub

    Private Sub Editor_HandleCreated(ByVal sender As Object, ByVal e As EventArgs) Handles Editor.HandleCreated
        ApplyMargins()                  'the width measure is only available once the text box exists
    End Sub

    Public Overrides Function BuildContextMenu(ByVal Paths As IList(Of String)) As ContextMenuStrip
        Dim Menu As ContextMenuStrip = MyBase.BuildContextMenu(Paths)
        ' Enabled states are taken once, when the menu is built. The actions still check
        ' Editor for Nothing, since the menu may be clicked later.
        If Menu.Items.Count > 0 Then Menu.Items.Add(New ToolStripSeparator)
        Dim Writable As Boolean = Editor IsNot Nothing AndAlso Not Editor.ReadOnly
        Dim Selected As Integer = If(Editor Is Nothing, 0, Editor.SelectionLength)             'the current selection, if any
        Dim Length As Integer = If(Editor Is Nothing, 0, Editor.TextLength)
        Dim CanUndo As Boolean = Editor IsNot Nothing AndAlso Editor.CanUndo
        Dim CanRedo As Boolean = Editor IsNot Nothing AndAlso Editor.CanRedo
        AddVerb(Menu, "Cut", Sub() Editor?.Cut(), Writable AndAlso Selected > 0)
        AddVerb(Menu, "Copy", Sub() Editor?.Copy(), Selected > 0)
        AddVerb(Menu, "Paste", Sub() Editor?.Paste(), Writable AndAlso Clipboard.ContainsText())
        Menu.Items.Add(New ToolStripSeparator)
        AddVerb(Menu, "Select All", Sub() Editor?.SelectAll(), Length > 0)
        If Selected > 0 Then
            Menu.Items.Add(New ToolStripSeparator)
            AddVerb(Menu, "Edit Selection", Sub() EditSelection(), True)              'opens a document holding just this selection, to save apart
            Dim Conversion As ToolStripMenuItem = TextConversions.MenuFor(
                Function() If(Editor Is Nothing, "", Editor.SelectedText),
                Function() If(Item Is Nothing OrElse Item.IsShellItem, "", IO.Path.GetDirectoryName(Item.FullName)),
                Function() Editor)
            ' MenuFor may give no entry, in which case nothing is added.
            If Conversion IsNot Nothing Then Menu.Items.Add(Conversion)
        End If
        Menu.Items.Add(New ToolStripSeparator)
        AddVerb(Menu, "Undo", Sub() Editor?.Undo(), Writable AndAlso CanUndo)
        AddVerb(Menu, "Redo", Sub() Editor?.Redo(), Writable AndAlso CanRedo)
        Return Menu
    End Function

    Private Shared Sub AddVerb(ByVal Menu As ContextMenuStrip, ByVal Caption As String, ByVal Does As Action, ByVal Enabled As Boolean)
        Dim Item As New ToolStripMenuItem(Caption) With {.Enabled = Enabled}
        AddHandler Item.Click, Sub() Does()             'the handler calls whatever action it was given
        Menu.Items.Add(Item)
    End Sub

    Private Sub Editor_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Editor.MouseUp     'the menu pops up at the cursor
        If e.Button = MouseButtons.Right Then
            Dim Shown As ContextMenuStrip = BuildContextMenu(New List(Of String))
            AddHandler Shown.Closed, Sub() Editor.BeginInvoke(Sub() Shown.Dispose())
            Shown.Show(Editor, e.Location)
        End If
    End Sub

    Protected Overrides Function LoadDocument(ByVal NewItem As FileItem) As Task(Of Boolean)
        If NewItem Is Nothing Then Return Task.FromResult(False)
        ' Loading stays set while the text is filled in, so TextChanged does not take the load
        ' for a user edit. Finally clears it even when the read fails.
        Loading = True
        Try
            ReadFrom(NewItem.FullName)
            Editor.SelectionStart = 0
            ApplyMargins()
            _IsDirty = False                                'just opened, not changed
            Return Task.FromResult(True)
        Catch ex As Exception
            SuperMessages.MsgBox("Could not open " & NewItem.Title & ":" & vbNewLine & vbNewLine & ex.Message,
                                 "Open", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return Task.FromResult(False)
        Finally
            Loading = False
        End Try
    End Function

    Public Overrides ReadOnly Property IsDirty As Boolean           'whether the text has changed since it was last saved
        Get
            Return _IsDirty
        End Get
    End Property

    Public Overrides Function SaveDocument() As Boolean
        ' Nothing is written for a paste, yet the save still counts as done.
        If IsButterfly Then Return True                 'a paste has no file to write until it is saved as one
        If Item Is Nothing Then Return False
        ' A shell item has no file path to write to, so the save reports failure.
        If Item.IsShellItem Then Return False
        ' A clean document reports success without touching the disc.
        If Not _IsDirty Then Return True
        Try
            WriteTo(Item.FullName)
            _IsDirty = False
            Return True
        Catch ex As Exception
            SuperMessages.MsgBox("Could not save " & Item.Title & ":" & vbNewLine & vbNewLine & ex.Message,
                                 "Save", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' An edit here is what SaveDocument checks before writing anything.
    ''' </summary>
    Private Sub Editor_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Editor.TextChanged
        If Not Loading Then _IsDirty = True             'only user edits mark it changed
    End Sub

    Protected Overridable Sub ReadFrom(ByVal FullPath As String)        'reading side of the file
        Editor.Text = IO.File.ReadAllText(FullPath)
    End Sub

    Protected Overridable Sub WriteTo(ByVal FullPath As String)         'writing side of the file
        ' UTF-8 without a byte order mark, the same encoding Blank, Snapshot and WriteAsFile
        ' use.
        IO.File.WriteAllText(FullPath, Editor.Text, New Text.UTF8Encoding(False))
    End Sub

    Public Overrides Function Blank() As NewFile        'plain text becomes .txt
        Return New NewFile("Plain", ".txt", Sub(FullPath) IO.File.WriteAllText(FullPath, "", New Text.UTF8Encoding(False)),
                      "Text", 0, "Text")
    End Function

    ''' <summary>The text carried with a butterfly here, nothing is kept in a file other than the notes.</summary>
    Private _Carried As String = Nothing
    Public Shared Function Carrying(ByVal Text As String) As Document_Text_Simple
        Return Carrying(Text, "")
    End Function
    Public Shared Function Carrying(ByVal Text As String, ByVal Source As String) As Document_Text_Simple
        ' A carrier made here always holds a string, never Nothing, even when Text is Nothing.
        Dim Carrier As New Document_Text_Simple With {._Carried = If(Text, "")}
        Carrier.Becomes("Pasted Text.txt", New System.Text.UTF8Encoding(False).GetBytes(If(Text, "")), Source)
        Return Carrier
    End Function

    ''' <summary>The text to drop to the desktop, as it reads now even with unsaved edits in the Notes.</summary>
    Public ReadOnly Property Carried As String
        Get
            ' The order matters. First the live editor text, then the loaded bytes when no
            ' text was carried, and only then the text given to Carrying.
            If IsButterfly AndAlso Editor IsNot Nothing Then Return Editor.Text                 'what the Notes show, even after editing
            If _Carried Is Nothing AndAlso IsButterfly AndAlso Buffer IsNot Nothing Then Return New Text.UTF8Encoding(False).GetString(Buffer)            'kept until the Notes have closed
            Return _Carried
        End Get
    End Property

    Protected Friend Overrides Sub Formats(ByVal Into As DataObject)                        'the butterfly as plain text wherever it is dropped
        Dim CarriedText As String = Carried
        ' When nothing is carried, the data object gets no text at all rather than an empty
        ' one.
        If CarriedText IsNot Nothing Then Into.SetText(CarriedText, TextDataFormat.UnicodeText)
    End Sub

    Public Overrides Function Written(ByVal ToFolder As String) As String               'the note becomes its own small text file
        Dim CarriedText As String = Carried
        ' An empty return means nothing was written.
        If CarriedText Is Nothing Then Return ""
        Return ItemMenu.PastedText(CarriedText, ToFolder)
    End Function

    Public Overrides ReadOnly Property AcceptsButterfly As Boolean       'open for the Notes of an unsaved paste
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function LoadButterfly() As Task(Of Boolean)           'the carried text as the living document
        Loading = True
        Try
            Editor.Text = New Text.UTF8Encoding(False).GetString(If(Buffer, Array.Empty(Of Byte)()))
            Editor.SelectionStart = 0
            ApplyMargins()
            _IsDirty = False                                'just opened, not changed
            Return Task.FromResult(True)
        Catch
            Return Task.FromResult(False)
        Finally
            Loading = False
        End Try
    End Function

    Public Overrides Function Snapshot() As Byte()         'the text as UTF-8, as it reads now
        ' Appending "" turns a Nothing from Carried into an empty string, so the bytes are
        ' never Nothing.
        Return New Text.UTF8Encoding(False).GetBytes(Carried & "")       'that may be different to when it was first opened
    End Function

    Public Overrides Function WriteAsFile(ByVal FullPath As String) As Boolean               'the text as it reads now, saved as its own file
        Try
            IO.File.WriteAllText(FullPath, Carried & "", New Text.UTF8Encoding(False))
            Return True
        Catch ex As Exception
            SuperMessages.MsgBox("Could not save " & IO.Path.GetFileName(FullPath) & ":" & vbNewLine &
                                 vbNewLine & ex.Message, "Save", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try
    End Function

    Protected Overrides Sub SavedAs()                   'saving it as its own file settles it
        _IsDirty = False
        ' Once saved, a paste has its file, so Save As is hidden.
        If SaveAs IsNot Nothing Then SaveAs.Visible = False
    End Sub

    ''' <summary>Opens the current selection as a document of its own.</summary>
    Private Sub EditSelection()                        'the new document saves apart through its own Save As
        Try
            If Editor Is Nothing OrElse Editor.SelectionLength = 0 Then Exit Sub
            ' The source name only labels the new document. A paste, a shell item and a real
            ' file are each named differently.
            Dim SourceName As String = If(IsButterfly, "a selection", If(Item Is Nothing OrElse Item.IsShellItem, "this document", Item.Title))
            Dim Carrier As Document_Text_Simple = Carrying(Editor.SelectedText, "selection from " & SourceName)     'named Pasted Text once opened
            ' The editor is copied to a local so the deferred call uses this control.
            ' BeginInvoke opens the new document only after the menu click has finished.
            Dim HostEditor As Control = Editor
            HostEditor.BeginInvoke(Sub()
                                       Dim Host As Desktop_General = Desktop_General.Around(HostEditor)
                                       If Host IsNot Nothing Then Host.OpenButterfly(Carrier)
                                   End Sub)
        Catch
            'the editor has been disposed before this event got to run
        End Try
    End Sub

    Public Overrides Sub Describing(ByVal Sheet As PropertySheet, ByVal Items As IList(Of FileItem))      'words, lines and characters of the text
        MyBase.Describing(Sheet, Items)
        ' Counts are only shown when exactly one item is described.
        If Sheet Is Nothing OrElse Items Is Nothing OrElse Items.Count <> 1 Then Exit Sub
        Dim Item As FileItem = Items(0)
        Dim Content As PropertyGroup = Sheet.GroupNamed("Content")
        ' For the file open here, the counts come from the editor, unsaved edits included.
        ' Paths are compared ignoring case.
        If Editor IsNot Nothing AndAlso Me.Item IsNot Nothing AndAlso String.Equals(Me.Item.FullName, Item.FullName, StringComparison.OrdinalIgnoreCase) Then
            Tally(Content, Editor.Text)
        Else
            Dim WordsRow As PropertyRow = Content.AddPending("Words")               'some other file, read from the disc
            Dim LinesRow As PropertyRow = Content.AddPending("Lines")
            Dim CharactersRow As PropertyRow = Content.AddPending("Characters")
            Dim FullPath As String = Item.FullName
            ' The rows are added as pending first and filled in when the read finishes.
            Task.Run(Sub()                   'not on the interface thread, an oversized text must never stall the properties
                         Try
                             Dim Text As String = IO.File.ReadAllText(FullPath)
                             WordsRow.Value = CountWords(Text).ToString("N0")
                             LinesRow.Value = CountLines(Text).ToString("N0")
                             CharactersRow.Value = Text.Length.ToString("N0")
                         Catch
                             WordsRow.Value = "(could not be read)"
                             LinesRow.Value = ""                                     'only the first row needs to say why
                             CharactersRow.Value = ""
                         End Try
                     End Sub)
        End If
    End Sub

    Private Shared Sub Tally(ByVal Group As PropertyGroup, ByVal Text As String)      'the same three numbers, counted over some text
        Group.Add("Words", CountWords(Text).ToString("N0"))
        Group.Add("Lines", CountLines(Text).ToString("N0"))             'with the editor here they are the tally as it stands rather than a disc read
        Group.Add("Characters", Text.Length.ToString("N0"))
    End Sub

    ''' <summary>
    ''' Example: "  two  words\n" gives 2. Tabs and line breaks separate words just as spaces
    ''' do.
    ''' </summary>
    Private Shared Function CountWords(ByVal Text As String) As Integer             'a word being run of characters that aren't whitespace
        If String.IsNullOrEmpty(Text) Then Return 0
        Dim Result As Integer = 0
        Dim InWord As Boolean = False
        For Index As Integer = 0 To Text.Length - 1
            If Char.IsWhiteSpace(Text(Index)) Then
                InWord = False
            ElseIf Not InWord Then
                InWord = True
                Result += 1
            End If
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Only LF counts, and a trailing LF adds no line. Example: "a\nb" and "a\nb\n" both give
    ''' 2, "\n" gives 1, and an empty text gives 0.
    ''' </summary>
    Private Shared Function CountLines(ByVal Text As String) As Integer             'counted by separator, the way a text box would measure it
        If String.IsNullOrEmpty(Text) Then Return 0
        Dim Result As Integer = 1
        For Index As Integer = 0 To Text.Length - 1
            If Text(Index) = vbLf Then Result += 1
        Next
        If Text.EndsWith(vbLf) Then Result -= 1     'the final break gets no more lines under it
        Return Result
    End Function

End Class
