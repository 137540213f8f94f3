Option Strict On
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Linq
Imports System.Windows.Forms
Imports DesktopMinder

''' <summary>A pane over a folder of notes, to jot one down and come
''' back to it, showing the notes in a tall slim column.</summary>
Public NotInheritable Class NotesPane : Inherits FileViewer

	Public Sub New(ByVal NewHost As IPlugInHost, ByVal NotesFolder As String)
		MyBase.New
		MultiSelect = True
		Host = NewHost
		Folder = NotesFolder
		Opener = Function(Item As FileItem) Host.OpenDocument(Item.ItemPath)
		ViewMode = PaneView.List
		Populate(Folder)
	End Sub
	Private ReadOnly Host As IPlugInHost, Folder As String
	Private Shared ReadOnly Plus As Bitmap = PlusSign()		'	drawn
	Public Overrides ReadOnly Property HelpTopic() As String
		Get
			Return "Panels/10.Notes"
		End Get
	End Property

	Protected Overrides Function LeadingItem() As FileItem
	'	A leading tile, not a file, to take a new note, shown with a plus sign.
		Return New FileItem("New Note", "::newnote", Plus, "", Nothing)
	End Function
Protected Overrides Function IsInert(Item As FileItem) As Boolean
	Return Item IsNot Nothing AndAlso Item.IsShellItem
End Function

Public Overrides Sub OnItemLeftClicked(sender As Object, e As EventArgs)
		Dim Tile As FileItemControl = TryCast(sender, FileItemControl)
		' A tile for which IsInert is true opens the kinds menu instead of being opened as a file.
		If Tile IsNot Nothing AndAlso IsInert(Tile.Item) Then
			ChooseKind(Tile)
		Else
			MyBase.OnItemLeftClicked(sender, e)
		End If
	End Sub

	Public Overrides ReadOnly Property DropDefault() As DragDropEffects?
		Get
			Return DragDropEffects.Copy
		End Get
	End Property

	Public Function KindsMenu() As ContextMenuStrip
		Dim Result As New ContextMenuStrip
		' Offers only Text-group blanks with .txt or .html, sorted by Rank. Each handler captures
		' its own Kind.
		For Each Kind As NewFile In (From B As NewFile In Document_Type_Registry.Blanks()
			Where B.Group = "Text" AndAlso (B.Extension = ".txt" OrElse B.Extension = ".html") Order By B.Rank)
			Dim Item As New ToolStripMenuItem(Kind.Caption)
			AddHandler Item.Click, Sub() MakeNoteOf(Kind)
			Result.Items.Add(Item)
		Next
		Return Result
	End Function
	Private Sub ChooseKind(ByVal Tile As Control)
		Try
			Dim Menu As ContextMenuStrip = KindsMenu()
			' Disposal is deferred so the menu is not disposed inside its own Closed handler.
			AddHandler Menu.Closed, Sub() Menu.BeginInvoke(New Action(Sub() Menu.Dispose()))
			'	Dispose later on the UI thread, once the menu has finished closing.
			Menu.Show(Tile, New Point(0, Tile.Height))
		Catch ex As Exception
		End Try
	End Sub

	'	Get or set what delegate to call when typing a new note over the pane, null for the standard dialog.
	Public Shared Property Taking As Action(Of Control, String, String, Action)

	Public Sub MakeNoteOf(ByVal Kind As NewFile)
		'	Make a new note of the given kind in a default name, add it to the list of notes and open it.
		Try
			If Kind Is Nothing OrElse Not Directory.Exists(Folder) Then Return
			' For text, no file exists until the dialog saves. The dialog renumbers again if the
			' name is taken by then.
			Dim Name As String = NoteNames.Fresh(Folder, DateTime.Now, Kind.Extension)

			If String.Equals(Kind.Extension, ".txt", StringComparison.OrdinalIgnoreCase) Then
			'	Take a plain text note by typing in the dialog, or in whatever Taking sets.
				Dim Subject As String = ""
				Try
					' Any failure leaves the subject empty, and the dialog is then titled plain
					' "Note".
					Subject = Host.ViewTitle()
				Catch ex As Exception
				End Try
				Dim ShowNote As Action = Sub()
											Rebuild()
										End Sub
				' Taking is shared, so setting it replaces the dialog for every pane.
				If Taking IsNot Nothing Then
					Taking.Invoke(Me, Name, Subject, ShowNote)
				Else
					NoteDialog.Open(Me, Name, Subject, ShowNote)
				end if

			Else
			'	Make other kinds by their own maker and open them.
				Kind.Make.Invoke(Name)
				Rebuild()
				Host.OpenDocument(Name)
			End If
		Catch ex As Exception
			MessageBox.Show(Me, ex.Message, "New Note", MessageBoxButtons.OK, MessageBoxIcon.Error)
		End Try
	End Sub
	Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
		If keyData = (Keys.Control Or Keys.V) OrElse
			keyData = (Keys.Shift Or Keys.Insert) Then
		'	Paste shortcuts, caught here before the tiles take them.
			If Not RenamingNote() Then
				PasteNote()
				Return True
			End If		'	else let the text box of a name being edited take the paste
		End If
		Return MyBase.ProcessCmdKey(msg, keyData)
	End Function
	Private Function RenamingNote() As Boolean
		Try
			Return TypeOf Me.FindForm()?.ActiveControl Is TextBox
		Catch ex As Exception
			Return False
		End Try
	End Function

	Public Sub PasteNote()
		Try
			If Not Directory.Exists(Folder) Then Return
			' Text becomes a note only when the clipboard holds no image and no file list. Other
			' content goes to ItemMenu's pending paste.
			If Clipboard.ContainsText AndAlso Not Clipboard.ContainsImage AndAlso
					Not Clipboard.ContainsFileDropList() Then
				Dim Name As String = ItemMenu.PastedText(Clipboard.GetText(), Folder)
				' An empty name means no note was made, so nothing is opened.
				If Name <> "" Then
					Rebuild()
					Host.OpenDocument(Name)
				End If
			ElseIf ItemMenu.Waiting() Then
				ItemMenu.Paste(Folder, Me, Sub() Rebuild())
			End If
		Catch ex As Exception
			MessageBox.Show(Me, ex.Message, "Paste", MessageBoxButtons.OK, MessageBoxIcon.Error)
		End Try
	End Sub
	''' <summary>
	''' Drawn once and shared by all panes. Both strokes cross at the centre point 8,8.
	''' </summary>
	Private Shared Function PlusSign() As Bitmap
	'	Draw a plus sign, 16 by 16, for the new note tile.
		Dim Result As New Bitmap(16, 16)
		Using Drawing As Graphics = Graphics.FromImage(Result)
			Drawing.SmoothingMode = SmoothingMode.AntiAlias
			Using Pen As New Pen(Color.SeaGreen, 2.5F)
				Drawing.DrawLine(Pen, 8, 3, 8, 13)
				Drawing.DrawLine(Pen, 3, 8, 13, 8)
			End Using
		End Using
		Return Result
	End Function
End Class
