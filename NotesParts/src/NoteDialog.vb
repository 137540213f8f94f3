Option Strict On
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports DesktopMinder

''' <summary>A place for free typing that is waiting to become a note.
''' It gets your typing from the start, needing no click before
''' typing.  Ctrl+Enter, the Save button or closing the window sends
''' the words to a new note file and closes, doing nothing for empty
''' words; Escape and the Cancel button discard them.</summary>
Public NotInheritable Class NoteDialog : Inherits Form

	''' <summary>
	''' Shows the dialog without waiting and returns it at once; the note is written only when the
	''' window closes.
	''' </summary>
	Public Shared Function Open(ByVal Owner As Control, ByVal Where As String, ByVal Subject As String,
				After As Action) As NoteDialog

		'	After may be null for no call-back on saving.

		Dim Dialog As New NoteDialog(Where, Subject, After)
		' If showing with the owner fails, the dialog is still shown, only without an owner.
		Try
			Dim Form As Form = Owner?.FindForm()
			If Form IsNot Nothing Then
				Dialog.Show(Form)				'	to stay above the owning form
			Else
				Dialog.Show()
			End If
		Catch ex As Exception
			Dialog.Show()
		End Try
		' Focus is set after showing so typing reaches the box without a click.
		Dialog.Words.Focus()
		Return Dialog
	End Function

	Private Sub New(ByVal NewWhere As String, ByVal Subject As String, ByVal NewAfter As Action)
		Mybase.New
		Me.Text = If(Subject = "", "Note", "Note about " & Subject)
		StartPosition = FormStartPosition.CenterParent
		ClientSize = New Size(440, 280)
		MinimumSize = New Size(300, 200)
		ShowInTaskbar = False
		' The form sees keys before the text box, which takes Return, so Ctrl+Enter and Escape
		' reach OnKeyDown.
		KeyPreview = True

		Dim Save As Button = New Button With {.Text = "Save", .AutoSize = True}
		Dim Cancel As Button = New Button With {.Text = "Cancel", .AutoSize = True}
		Dim Buttons As FlowLayoutPanel = New FlowLayoutPanel With {
			.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft,
			.Height = 40, .Padding = New Padding(6)}
		' With right-to-left flow, the first button added sits rightmost, so Cancel ends up to the
		' right of Save.
		Buttons.Controls.Add(Cancel)
		Buttons.Controls.Add(Save)
		AddHandler Save.Click, Sub() Finish(True)
		AddHandler Cancel.Click, Sub() Finish(False)

		FindKeys.Attach(Words, True)
		Where = NewWhere
		After = NewAfter
		Controls.Add(Words)
		Controls.Add(Buttons)
		' Docking works from the back of the z-order, so the bottom bar is placed first and the
		' filled box takes the space that is left.
		Buttons.SendToBack()
		Words.BringToFront()
	End Sub

	Private ReadOnly Where As String, After As Action
	Private ReadOnly Words As TextBox = New TextBox With {
		.Multiline = True, .AcceptsReturn = True, .AcceptsTab = False,
		.WordWrap = True, .ScrollBars = ScrollBars.Vertical,
		.Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 10.5F)}
	Private Discarding As Boolean = False, Saved As Boolean = False

	Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
		If e.Control AndAlso e.KeyCode = Keys.Enter Then
			' Suppressed so the Enter does not also put a line break into the box.
			e.SuppressKeyPress = True
			Finish(True)
		ElseIf e.KeyCode = Keys.Escape Then
			e.SuppressKeyPress = True
			Finish(False)
		Else
			MyBase.OnKeyDown(e)
		End If
	End Sub

	Private Sub Finish(ByVal Keeping As Boolean)
		' Set before Close, because OnFormClosing reads it to choose between saving and
		' discarding.
		Discarding = Not Keeping
		Me.Close()
	End Sub

	<Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
	Public Property Typed As String
		Get
			Return Words.Text
		End Get
		Set
			Words.Text = Value
		End Set
	End Property

	Public Sub Keep()
		Finish(True)
	End Sub

	Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
		'	Assure saving.  Every way of closing runs here.
		MyBase.OnFormClosing(e)
		' Saved stops a second write if closing runs again after a save. Text that is empty or
		' only spaces is never written.
		If Not Discarding AndAlso Not Saved AndAlso Words.Text.Trim() <> "" Then
			Try
				Dim Dest As String = Where, Number As Integer = 2
				' Numbering always starts from the name in Where, so "a.txt" becomes "a (2).txt",
				' then "a (3).txt", never "a (2) (3).txt".
				While File.Exists(Dest)         '	avoid overwriting, rename as "xyz (#)"
					Dest = Path.Combine(Path.GetDirectoryName(Where), Path.GetFileNameWithoutExtension(Where) & " (" & Number & ")" & Path.GetExtension(Where))
					Number += 1
				End While

				File.WriteAllText(Dest, Words.Text, New UTF8Encoding(False))
				Saved = True
				' Called only after a successful write.
				After?.Invoke()
			Catch ex As Exception
				MessageBox.Show(Me, "The note could not be saved: " & ex.Message, "Note", MessageBoxButtons.OK, MessageBoxIcon.Warning)
				' Keeps the window open so the typing is not lost. Cancel or Escape still closes
				' without saving.
				e.Cancel = True
			End Try
		End If
	End Sub
End Class
