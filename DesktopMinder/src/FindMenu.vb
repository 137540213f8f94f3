Imports System.Windows.Forms

''' <summary>
''' The conventional Find... submenu of the Tools strip, click to summon the FindDialog
''' </summary>
Public NotInheritable Class FindMenu
	Implements System.IDisposable

	''' <summary>
	''' Why the <see cref="FindDialog"/> cannot replace in a read-only document.
	''' </summary>
	Public Const ReadOnlyReason As String = "This document can only be read. Open it for editing to replace text."

	Private ReadOnly Make As Func(Of IFindTarget)
	Private Box As FindDialog = Nothing
	Private Disposed As Boolean
	''' <summary>
	''' The same four keys that Handle takes. These items only fire them while the menu is on a
	''' strip.
	''' </summary>
	Private ReadOnly Finding As New Shortcut("Find...", Keys.Control Or Keys.F)
	Private ReadOnly Onward As New Shortcut("Find Next", Keys.F3)
	Private ReadOnly Backward As New Shortcut("Find Previous", Keys.Shift Or Keys.F3)
	Private ReadOnly Replacing As New Shortcut("Replace...", Keys.Control Or Keys.H)
	Private Watched As ToolStrip = Nothing
	Private WatchedUnder As Control = Nothing
	Private ReadOnly Highlighting As New ToolStripMenuItem("Highlight All")
	''' <summary>
	''' The Find menu, to be placed on a strip
	''' </summary>
	Public ReadOnly Menu As New ToolStripMenuItem("Find")
	''' <summary>
	''' There is nothing that can be searched right now
	''' </summary>
	Private Dark As Boolean = False
	''' <summary>
	''' The host tells us it is not the "top" thing right now
	''' </summary>
	Private SetAside As Boolean = False
	''' <summary>
	''' Empty while the matching action is allowed.
	''' </summary>
	Private FindWhy As String = ""
	Private ReplaceWhy As String = ""


    Private Looking As String = ""

	''' <summary>
	''' Still on screen?
	''' </summary>
	Private Function OnShow() As Boolean
		Dim Owner_ As ToolStrip = Menu.Owner
		' A menu not yet on a strip counts as shown, so its shortcuts still work.
		If Owner_ Is Nothing Then Return True
		Return Owner_.Visible AndAlso Owner_.TopLevelControl IsNot Nothing
	End Function

	''' <summary>
	''' Keep track of the strip holding the Find menu and its parent, to react when
	''' either is hidden or shown while the find dialog is open
	''' </summary>
	Private Sub Watching()
		' The same owner means the handlers are already in place.
		If Watched Is Menu.Owner Then Return
		Unwatch()
		Watched = Menu.Owner
		If Watched Is Nothing Then Return
		AddHandler Watched.VisibleChanged, AddressOf Shown
		AddHandler Watched.ParentChanged, AddressOf Moved
		' Hooks the strip's current parent right away and rechecks suspension.
		Moved(Watched, EventArgs.Empty)
	End Sub

	Private Sub Moved(ByVal sender As Object, ByVal e As EventArgs)
		' Only the strip's direct parent is watched, not the containers higher up.
		If WatchedUnder IsNot Nothing Then RemoveHandler WatchedUnder.VisibleChanged, AddressOf Shown
		WatchedUnder = If(Watched Is Nothing, Nothing, Watched.Parent)
		If WatchedUnder IsNot Nothing Then AddHandler WatchedUnder.VisibleChanged, AddressOf Shown
        Hold()
	End Sub

	''' <summary>
	''' Stop watching for Show and Hide
	''' </summary>
	Private Sub Unwatch()
		Try
			If WatchedUnder IsNot Nothing Then RemoveHandler WatchedUnder.VisibleChanged, AddressOf Shown
			If Watched IsNot Nothing Then
				RemoveHandler Watched.VisibleChanged, AddressOf Shown
				RemoveHandler Watched.ParentChanged, AddressOf Moved
			End If
        Catch ex As Exception
        End Try
        WatchedUnder = Nothing
		Watched = Nothing
	End Sub

	''' <summary>
	''' See if we need to suppress the FindDialog
	''' </summary>
	Private Sub Shown(ByVal sender As Object, ByVal e As EventArgs)
		Hold()
	End Sub

	''' <summary>
	''' A bare menu strip to carry the Find menu
	''' </summary>
	''' <remarks>For a shared (not tabbed) FindDialog toolbar</remarks>
	Public Shared Function NewBar() As MenuStrip
		Return New MenuStrip With {.AutoSize = False, .GripStyle = ToolStripGripStyle.Hidden, .BackColor = Color.White, .Font = New Font("Segoe UI", 9), .Padding = New Padding(0)}
	End Function

	''' <summary>
	''' A Panel that contains a MenuStrip that shows the Find menu
	''' </summary>
	''' <remarks>For use in Shared FindDialog bar</remarks>
	Public Function Holder() As Control
		Dim Bar As MenuStrip = NewBar()
		Bar.Dock = DockStyle.Fill
		Bar.Items.Add(Menu)
		' The text width plus 22 pixels. For example, if "Find" measures 28, the panel is 50 wide.
		Dim Holding As New Panel With {.Dock = DockStyle.Left, .BackColor = Color.White, .Width = TextRenderer.MeasureText(Menu.Text, Bar.Font).Width + 22}
		Holding.Controls.Add(Bar)
		Return Holding
	End Function


	Public Sub New(ByVal MakeTarget As Func(Of IFindTarget))
		Me.Make = MakeTarget

		' All four shortcuts share OnShow, so their keys pass through while the strip is hidden or
		' detached.
		For Each Assign In {Finding, Onward, Backward, Replacing}
			Assign.Wanted = AddressOf OnShow
		Next

		AddHandler Menu.OwnerChanged, AddressOf Watching
		AddHandler Finding.Click, Sub() Seeker().Summon(False)
		AddHandler Onward.Click, Sub() Seeker().FindNext(False)
		AddHandler Backward.Click, Sub() Seeker().FindNext(True)
		AddHandler Replacing.Click, Sub() Seeker().Summon(True)
		AddHandler Highlighting.Click, AddressOf ToggleHighlight
		Menu.DropDownItems.AddRange(New ToolStripItem() {Finding, Onward, Backward, New ToolStripSeparator, Replacing, New ToolStripSeparator, Highlighting})
		' Refreshed each time the menu opens. It is unchecked when no live dialog exists.
		AddHandler Menu.DropDownOpening, Sub() Highlighting.Checked = Box IsNot Nothing AndAlso Not Box.IsDisposed AndAlso Box.Highlighting
	End Sub

	''' <summary>
	''' Whether to enable or disable the shortcut and menu item
	''' </summary>
	''' <param name="CanFind">host's text can be searched (is not empty)</param>
	''' <param name="CanReplace">text is not only read</param>
	''' <param name="FindReason">Tooltip for the find items when they are off</param>
	''' <param name="ReplaceReason">Tooltip for Replace... when it is off</param>
	Public Sub Allow(ByVal CanFind As Boolean, ByVal CanReplace As Boolean, Optional ByVal FindReason As String = "", Optional ByVal ReplaceReason As String = "")
		Dark = Not CanFind
		Hold()
		FindWhy = If(CanFind, "", FindReason)
		ReplaceWhy = If(CanReplace, "", ReplaceReason)
		For Each Key As ToolStripMenuItem In {Finding, Onward, Backward, Highlighting}
			Key.Enabled = CanFind
			Key.ToolTipText = FindWhy
		Next
		' Replace is off whenever find is off, and its tooltip then gives the find reason.
		Replacing.Enabled = If(Not CanFind, False, CanReplace)
		Replacing.ToolTipText = If(Not CanFind, FindWhy, ReplaceWhy)
	End Sub

	''' <summary>
	''' The host is set aside: suppress the FindDialog
	''' </summary>
	Public Sub Quiet()
		SetAside = True
		Hold()
	End Sub

	''' <summary>
	''' The host is back on top: let the FindDialog show again
	''' </summary>
	Public Sub Awake()
		SetAside = False
		Hold()
	End Sub

	''' <summary>
	''' Suppress the FindDialog while it shouldn't show
	''' </summary>
	''' <remarks>It is suppressed while nothing can be searched, while the host is set aside,
	''' or while the strip holding the Find menu is hidden.</remarks>
	Private Sub Hold()
		If Box Is Nothing OrElse Box.IsDisposed Then Return
        ' Suspended if nothing can be searched, if the host is set aside, or if the owning strip
        ' is hidden.
        Box.Suspended = Dark OrElse SetAside OrElse (Menu.Owner IsNot Nothing AndAlso Not Menu.Owner.Visible)
	End Sub

	''' <summary>
	''' Handle Ctrl+F, F3, Shift+F3, and Ctrl+H
	''' </summary>
	''' <param name="Pressed">The pressed-down key-code data</param>
	''' <returns> Pressed is one of Find..., Find Next, Find Previous, Replace..., so it was handled</returns>
	''' <remarks>The shortcuts are handled here as well as through .Click when the menu is dropped,
	''' to allow this to be used by a bare KeyDown handler</remarks>
	Public Function Handle(ByVal Pressed As Keys) As Boolean
		' Returns True for all four keys even when the item is disabled, so the caller still
		' suppresses the key press.
		Select Case Pressed
			Case Keys.Control Or Keys.F : If Finding.Enabled Then Seeker().Summon(False)
			Case Keys.F3 : If Onward.Enabled Then Seeker().FindNext(False)
			Case Keys.Shift Or Keys.F3 : If Backward.Enabled Then Seeker().FindNext(True)
			Case Keys.Control Or Keys.H : If Replacing.Enabled Then Seeker().Summon(True)
			Case Else : Return False
		End Select
		Return True
	End Function

    Public Sub Retarget(ByVal Kind As String)
        ' Looking starts empty, so Retarget("") does nothing. A new kind drops the dialog, and the
        ' next Seeker builds one over a fresh target from Make.
        If Kind = Looking Then Return
        Looking = Kind
        Try
            If Box IsNot Nothing AndAlso Not Box.IsDisposed Then Box.Dispose()
        Catch ex As Exception
        End Try
        Box = Nothing
    End Sub

    ''' <summary>
    ''' Replace... we push to the Editing menu
    ''' </summary>
    Public ReadOnly Property ReplaceItem() As ToolStripMenuItem
        Get
            Return Replacing
        End Get
    End Property

    ''' <summary>
    ''' The find dialog if it has been made, else Nothing
    ''' </summary>
    Public ReadOnly Property Existing() As FindDialog
        Get
            If Box IsNot Nothing AndAlso Not Box.IsDisposed Then Return Box
            Return Nothing
        End Get
    End Property

	''' <summary>
	''' The find dialog, made when first needed
	''' </summary>
	Public Function Seeker() As FindDialog
		' A new dialog takes the current suspension at once, so it never shows while it should be
		' held.
		If Box Is Nothing OrElse Box.IsDisposed Then Box = New FindDialog(Make()) : Hold()
		Return Box
	End Function

	''' <summary>
	''' Flick the Off/On state of the option to mark each result
	''' </summary>
	Private Sub ToggleHighlight()
		Dim Finder As FindDialog = Seeker()
		' With no pattern, highlighting is turned on and the dialog opens to ask for one, instead
		' of toggling.
		If Finder.HasPattern Then
			Finder.Highlighting = Not Finder.Highlighting
		Else
			Finder.Highlighting = True
			Finder.Summon(False)
		End If
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		If Disposed Then Return
		Disposed = True
		' Handlers are removed before the dialog is disposed. Dispose does nothing a second time.
		Unwatch()
		Try
			If Box IsNot Nothing AndAlso Not Box.IsDisposed Then Box.Dispose()
		Catch ex As Exception
		End Try
		Box = Nothing
	End Sub

    ''' <summary>
    ''' A menu item whose shortcut key is taken only while it is wanted
    ''' </summary>
    Private NotInheritable Class Shortcut : Inherits ToolStripMenuItem
        Public Wanted As Func(Of Boolean) = Nothing

        Public Sub New(ByVal Caption As String, ByVal Keys As Keys)
            MyBase.New(Caption)
            ShortcutKeys = Keys
        End Sub

        Protected Overrides Function ProcessCmdKey(ByRef m As Message, ByVal keyData As Keys) As Boolean
            ' Returning False leaves the key unclaimed, so it goes on to other handlers.
            If Wanted IsNot Nothing AndAlso Not Wanted() Then Return False
            Return MyBase.ProcessCmdKey(m, keyData)
        End Function
    End Class

End Class
