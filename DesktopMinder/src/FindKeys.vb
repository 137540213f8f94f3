Imports System.Runtime.CompilerServices
Imports System.Windows.Forms

''' <summary>
''' Ctrl+F, F3, Shift+F3, Ctrl+H, wired onto any text box
''' </summary>
''' <remarks>
''' Owns the box, its <see cref="FindMenu"/>, and the <see cref="TextBoxFindTarget"/>.
''' That way attaching keys to the box itself, rather than to some host panel's method
''' </remarks>
Public NotInheritable Class FindKeys
    Implements System.IDisposable

    ''' <summary>
    ''' Keyed weakly by the box, so an attachment never keeps a box alive, and each box gets at most
    ''' one live attachment.
    ''' </summary>
    Private Shared ReadOnly Wired As New ConditionalWeakTable(Of TextBoxBase, FindKeys)
    ''' <summary>
    ''' Holds every undisposed attachment weakly, so only its box keeps it alive, until Dispose
    ''' removes it. Others scans it to find dialogs on the same form.
    ''' </summary>
    Private Shared ReadOnly Live As New List(Of WeakReference(Of FindKeys))

    Private Shared Function Gone(ByVal Ref As WeakReference(Of FindKeys)) As Boolean
        Dim Other As FindKeys = Nothing
        Return Not Ref.TryGetTarget(Other)
    End Function

	''' <summary>
	''' Why replacing is off when the <see cref="TextBox"/> cannot be edited.
	''' </summary>
	Public Const ReadOnlyReason As String = "This box can only be read, so there is nothing to replace."
	Private WithEvents Box As TextBoxBase
    Private ReadOnly Menu As FindMenu
	Private Disposed As Boolean
	Private Target As TextBoxFindTarget
	Private ReadOnly Clipboard_ As Boolean

	''' <summary>
	''' The dialog we last heard from, so its close is only hooked once
	''' </summary>
	Private Lit As FindDialog
	Private ReadOnly Above As New List(Of Control)

	Private Sub New(ByVal Editor As TextBoxBase, ByVal ClipboardSeeds As Boolean)
		Box = Editor
		Clipboard_ = ClipboardSeeds
		Menu = New FindMenu(Function() As IFindTarget
								' This runs whenever the menu makes a new dialog, so Target always
								' belongs to the newest dialog.
								Target = New TextBoxFindTarget(Editor) With {.SeedsFromClipboard = Clipboard_}
								Return Target
							End Function)
		Live.RemoveAll(AddressOf Gone)
		Live.Add(New WeakReference(Of FindKeys)(Me))
		' Find is always allowed here. Replace follows ReadOnly from the start, and then on every
		' ReadOnlyChanged.
		Allowing()
		AddHandler Box.ParentChanged, AddressOf Moved
		Watching()
	End Sub

    ''' <summary>
    ''' Give a text box the Ctrl+F, F3, Shift+F3 and Ctrl+H keys
    ''' </summary>
    ''' <param name="ClipboardSeeds">Let the search pattern be seeded from the clipboard</param>
	Public Shared Function Attach(ByVal Editor As TextBoxBase, Optional ClipboardSeeds As Boolean = True) As FindKeys
		If Editor Is Nothing OrElse Editor.IsDisposed Then Return Nothing
		Dim Existing As FindKeys = Nothing
		' A disposed attachment is not handed back. A fresh one replaces it.
		If Wired.TryGetValue(Editor, Existing) AndAlso Not Existing.Disposed Then Return Existing
		Existing = New FindKeys(Editor, ClipboardSeeds)
		Wired.Remove(Editor) : Wired.Add(Editor, Existing)
		Return Existing
	End Function
    ''' <summary>
    ''' The attachment to this editor, Nothing if there is none
    ''' </summary>
    Public Shared Function Current(ByVal Editor As TextBoxBase) As FindKeys
        Dim Existing As FindKeys = Nothing
        If Editor IsNot Nothing AndAlso Wired.TryGetValue(Editor, Existing) AndAlso Not Existing.Disposed Then
            Return Existing
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The find-and-replace menu, so this box's state can be charted into a panel's FindBar
    ''' </summary>
    Public ReadOnly Property Finder() As FindMenu
        Get
            Return Menu
        End Get
    End Property


	Public ReadOnly Property IsDisposed As Boolean
		Get
			Return Disposed
		End Get
	End Property

	Private Sub Allowing()
		Menu.Allow(True, Not Box.ReadOnly, "", ReadOnlyReason)
	End Sub

	Private Sub Box_ReadOnlyChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Box.ReadOnlyChanged
		Allowing()
	End Sub

	''' <summary>
	''' Take F3, Ctrl+F, Shift+F3, Ctrl+H, then ask the menu to take it
	''' </summary>
	Private Sub Box_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Box.KeyDown
		If Disposed Then Return
		' Other dialogs on this form are hidden before Handle summons ours, so only one stays
		' open.
		If e.KeyData = (Keys.Control Or Keys.F) OrElse e.KeyData = (Keys.Control Or Keys.H) Then Others()
		If Menu.Handle(e.KeyData) Then
			e.Handled = True
			e.SuppressKeyPress = True
			' Runs after Handle because Handle may have just made the dialog.
			Tracking()
		End If
	End Sub

	''' <summary>
	''' Several dialogs can be open, so leave only our own finder open
	''' </summary>
	Private Sub Others()
		Dim Form_ As Form = Box.FindForm
		' Loops over a copy of Live, so the loop is not broken if the list changes while dialogs
		' hide.
		For Each Ref As WeakReference(Of FindKeys) In Live.ToArray
			Dim Other As FindKeys = Nothing
			' A reference comparison. Boxes without a form all match each other's Nothing form, so
			' their dialogs still hide one another.
			If Not Ref.TryGetTarget(Other) OrElse Other Is Me OrElse Other.Disposed OrElse Other.Box Is Nothing OrElse CObj(Other.Box.FindForm) IsNot Form_ Then Continue For
			Dim Existing As FindDialog = Other.Menu.Existing
			If Existing IsNot Nothing AndAlso Existing.Visible Then Existing.Hide()
		Next
	End Sub

	''' <summary>
	''' Connect a search's close and keep track, so replace, background searches
	''' stop highlighting when the search box closes
	''' </summary>
	Private Sub Tracking()
		Dim Dialog As FindDialog = Menu.Existing
		If Dialog Is Nothing OrElse Not Dialog.Visible Then
			If Target IsNot Nothing Then Target.Settle()
		End If
		' Lit makes sure each dialog gets the close hook once. A newly made dialog gets its own
		' hook.
		If Dialog IsNot Nothing AndAlso Dialog IsNot Lit Then
			Lit = Dialog
			AddHandler Dialog.VisibleChanged, Sub() If Not Dialog.Visible AndAlso Target IsNot Nothing Then Target.Settle()
		End If
	End Sub

	''' <summary>
	''' Watch every container above the box, any of which can hide it
	''' </summary>
	Private Sub Watching()
		' Old handlers are dropped first, so rewatching after a move never doubles them.
		Unwatch()
		If Box Is Nothing Then Return
		Dim Parent_ As Control = Box.Parent
		While Parent_ IsNot Nothing
			AddHandler Parent_.VisibleChanged, AddressOf Shown
			AddHandler Parent_.ParentChanged, AddressOf Moved
			Above.Add(Parent_)
			Parent_ = Parent_.Parent
		End While
	End Sub

	''' <summary>
	''' Stop watching the containers above our Box
	''' </summary>
	Private Sub Unwatch()
		For Each Parent_ As Control In Above
			RemoveHandler Parent_.VisibleChanged, AddressOf Shown
			RemoveHandler Parent_.ParentChanged, AddressOf Moved
		Next
		Above.Clear()
	End Sub

	''' <summary>
	''' The parent chain changed, so it is watched again and visibility is checked again.
	''' </summary>
	Private Sub Moved(ByVal sender As Object, ByVal e As EventArgs)
		If Disposed Then Return
		Watching()
		Shown(sender, e)
	End Sub

	Private Sub Shown(ByVal sender As Object, ByVal e As EventArgs)
		If Disposed OrElse Box Is Nothing Then Return
		' Visible is false when any container above is hidden, so this follows the whole chain.
		If Box.Visible Then Menu.Awake() Else Menu.Quiet()
	End Sub

	Private Sub Box_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Box.VisibleChanged
		Shown(sender, e)
	End Sub

	Private Sub Box_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Box.Disposed
		Dispose()
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		If Disposed Then Return
		' Set first, so events raised during teardown return early.
		Disposed = True
		Live.RemoveAll(Function(Ref As WeakReference(Of FindKeys))
						   Dim Other As FindKeys = Nothing
						   Return Not Ref.TryGetTarget(Other) OrElse Other Is Me
					   End Function)
		Try
            Unwatch()
            If Box IsNot Nothing Then RemoveHandler Box.ParentChanged, AddressOf Moved
        Catch ex As Exception
        End Try
        Try
            Menu.Dispose()
        Catch ex As Exception
        End Try
        ' Clearing the WithEvents field also detaches the Handles handlers.
        Box = Nothing
	End Sub

End Class
