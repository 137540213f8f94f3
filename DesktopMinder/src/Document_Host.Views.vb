' Hosts one document view at a time in a panel, with a header tab strip, a close button and a row
' of back, up and ahead arrows, and keeps the Trail and Onward place lists, saved postures and
' parked or stored views that let a user move between views. A view comes and goes through
' Discard, which saves its posture, unhooks its events and then rests, parks or disposes it before
' clearing the header, the folder watch and visibility. Handed later gives a saved posture back
' when the same place is shown again. Events the current view raises are relayed to the host's
' holder. A FolderEars watch on the subject's folder drops the view through Vanishing once its
' file or folder no longer exists.
Imports FenreVel

Partial Public Class Document_Host
	Inherits Panel
	Implements IHelpTopic


#Region "Header"


	Private ReadOnly Header As New Panel
	Private ReadOnly Verbs As New Panel
	Private WithEvents Strip As New ViewTabs
	Private WithEvents cmd_Close As New Button
	Private WithEvents cmd_Back As New Button
	Private WithEvents cmd_BackDocument As New Button
	Private WithEvents cmd_Ahead As New Button
	Private ReadOnly Tips As New ToolTip
	''' <summary>
	''' Places behind the current view, as Whereabouts strings; Onward holds the places ahead.
	''' ForgetTrail prunes both, and Standing uses them to decide which postures survive the cap.
	''' </summary>
	Private ReadOnly Trail As New List(Of String)
	Private ReadOnly Onward As New List(Of String)
	''' <summary>
	''' Reset to "" by ForgetTrail, as Stepping is reset to False.
	''' </summary>
	Private ListedIn As String = ""
	Private Stepping As Boolean = False
	Private ReadOnly Headings As New Dictionary(Of String, String)(System.StringComparer.OrdinalIgnoreCase) '  every view's great name, keyed by its Whereabouts
	Private ReadOnly Postures As New Dictionary(Of String, String)(System.StringComparer.OrdinalIgnoreCase)  ' held facets blobs (Document_Base.Posture), keyed by where the view stood
	''' <summary>
	''' While True, Retire skips Leaving().
	''' </summary>
	Private Retreating As Boolean = False
	Private Advancing As Boolean = False
	''' <summary>
	''' Views kept alive after leaving the screen. Those with KeptApart set survive ReleaseParked
	''' and are left out of ParkedPages.
	''' </summary>
	Private ReadOnly Parked As New List(Of Document_Base)
	''' <summary>
	''' Butterfly views, keyed case-insensitively by Identity. A butterfly discarded without Keep is
	''' removed from it, and ForgetTrail counts a trail place found among its keys as still live.
	''' </summary>
	Private ReadOnly Store As New Dictionary(Of String, Document_Base)(System.StringComparer.OrdinalIgnoreCase)
	''' <summary>
	''' Set only by OnViewNavigated, and only for views that are neither butterflies nor kept apart.
	''' </summary>
	Private LastFile As String = ""
	Private Travelling As Boolean = False

	Private WithEvents Holding As New Timer With {.Interval = 450}

	''' <summary>
	''' While True, the Back and Ahead click handlers do nothing.
	''' </summary>
	Private Unfolded As Boolean = False

	''' <summary>
	''' Built with Vanishing as its callback; Watching points it at the subject's folder or stops
	''' it.
	''' </summary>
	Private ReadOnly Ears As New FolderEars(Me, AddressOf Vanishing)
	Private Subject As String = ""        	'what the window's watching on-screen, "" means watching nothing
	''' <summary>
	''' Shadows the inherited Control.Site, so inside this class Site means this DropSite and not
	''' the component's designer site.
	''' </summary>
	Private Shadows Site As DropSite
	''' <summary>
	''' Bumped just before the current view is dropped by Retire, OnViewVanished or Vanishing.
	''' </summary>
	Private Generation As Integer = 0
	''' <summary>
	''' Makes Waylaid true; Returned clears it.
	''' </summary>
	Friend Lent As Boolean = False			'its not ours; we gave it up
	Private Trashing As Boolean = False
	Private Regain As String = ""
	''' <summary>
	''' Changes only when the current view's AllowMode accepts a mode in SetMode.
	''' </summary>
	Private CurrentMode As DocumentMode = DocumentMode.View

#End Region

	Public Sub New()
		BackColor = Color.Transparent
		Visible = False
		' Attaches drag and drop with ThingUnder as the hit test; the Lit and Redrawn callbacks go
		' through Current?. so they do nothing while no view is shown.
		Site = DropSite.Attach(Me, Nothing, AddressOf ThingUnder, Sub(Found As Thing_Base) Current?.Lit(Found), Sub() Current?.Redrawn(), Nothing)
		FileChanges.Listening()
		LibraryLive.Start()
		SiteMender.Listen()
		AddHandler FileChanges.Moved, AddressOf Heard_Moved
		AddHandler FileChanges.Gone, AddressOf Heard_Gone
		AddHandler FileChanges.Releasing, AddressOf Heard_Releasing
		AddHandler FileChanges.Stayed, AddressOf Heard_Stayed
		' Leaves a 10 pixel gap above the header.
		Padding = New Padding(0, 10, 0, 0)
		Strip.Dock = DockStyle.Fill
		With cmd_Close
			.Dock = DockStyle.Right
			.Width = 34
			.Name = "Close"
			.AccessibleName = "Close"
			.Text = "X"
			.FlatStyle = FlatStyle.Flat
			.FlatAppearance.BorderSize = 0
			.UseVisualStyleBackColor = True
		End With
		With Header
			.Dock = DockStyle.Top
			.Height = 28
			.BackColor = Color.Gainsboro
		End With
		With Verbs
			.Dock = DockStyle.Top
			.Height = 26
			.BackColor = Color.White
		End With
		With cmd_Back
			.Dock = DockStyle.Left
			.Width = 30
			.Name = "Back"
			.AccessibleName = "Back"
			.Text = BackGlyph
			.Font = New Font(SettingsShortcuts.GlyphFace(), 10, FontStyle.Regular, GraphicsUnit.Point)
			.TextAlign = ContentAlignment.MiddleCenter
			.FlatStyle = FlatStyle.Flat
			.FlatAppearance.BorderSize = 0
			.UseVisualStyleBackColor = True
			' Back starts disabled, as does Ahead; BackDocument also starts hidden.
			.Enabled = False
		End With
		Tips.SetToolTip(cmd_Back, "Back (hold for the list)")
		GlyphButtons.Keep(cmd_Back)
		With cmd_BackDocument
			.Dock = DockStyle.Left
			.Width = 30
			.Name = "BackDocument"
			.AccessibleName = UpToPreviousName
			.Text = BackDocumentGlyph
			.Font = New Font(SettingsShortcuts.GlyphFace(), 10, FontStyle.Regular, GraphicsUnit.Point)
			.TextAlign = ContentAlignment.MiddleCenter
			.FlatStyle = FlatStyle.Flat
			.FlatAppearance.BorderSize = 0
			.UseVisualStyleBackColor = True
			.Enabled = False
			.Visible = False
		End With
		Tips.SetToolTip(cmd_BackDocument, UpToPreviousTip)
		GlyphButtons.Keep(cmd_BackDocument)
		With cmd_Ahead
			.Dock = DockStyle.Left
			.Width = 30
			.Name = "Ahead"
			.AccessibleName = "Ahead"
			.Text = AheadGlyph
			.Font = New Font(SettingsShortcuts.GlyphFace(), 10, FontStyle.Regular, GraphicsUnit.Point)
			.TextAlign = ContentAlignment.MiddleCenter
			.FlatStyle = FlatStyle.Flat
			.FlatAppearance.BorderSize = 0
			.UseVisualStyleBackColor = True
			.Enabled = False
		End With
		Tips.SetToolTip(cmd_Ahead, "Ahead (hold for the list)")
		GlyphButtons.Keep(cmd_Ahead)
		'Strip fills what's left of the header, the close x is docked to its right first
		'so the tab strip is what really has to give (not a tab) when the window is crowded.
		Header.Controls.Add(Strip)
		Header.Controls.Add(cmd_Close)
		' Docking runs from the last added control back, so Back takes the left edge, then Ahead,
		' then BackDocument.
		Verbs.Controls.Add(cmd_BackDocument)
		Verbs.Controls.Add(cmd_Ahead)
		Verbs.Controls.Add(cmd_Back)

		' Header is added last so it takes the top edge, with Verbs docked just below it.
		Controls.Add(Verbs)
		Controls.Add(Header)
	End Sub

#Region "Document"

	<System.ComponentModel.Browsable(False)>
	<System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
	Public ReadOnly Property HasDocument() As Boolean
		Get
			Return Current IsNot Nothing
		End Get
	End Property

	<System.ComponentModel.Browsable(False)>
	<System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
	Public ReadOnly Property CurrentDocument() As Document_Base
		Get
			Return Current
		End Get
	End Property

	''' <summary>
	''' Maps a point in host coordinates to the view's own coordinates by way of screen coordinates.
	''' With no view it returns Nothing, and with a view but no Face the view itself is the target.
	''' </summary>
	Private Function ThingUnder(ByVal At As Point) As Thing_Base
		Dim View As Document_Base = Current
		If View Is Nothing Then Return Nothing
		Dim Face As Control = View.Face
		If Face Is Nothing Then Return View
		Return View.ThingAt(Face.PointToClient(PointToScreen(At)))
	End Function

	Private Shared Function Placed(ByVal Where As String) As String      'the postures key for a Whereabouts (canonical: no trailing separator)
		' Trims trailing separators, so "C:\Docs\" and "C:\Docs" share one key, and Nothing
		' becomes "".
		Return If(Where, "").TrimEnd("\"c, "/"c)
	End Function

	''' <summary>
	''' Records the leaving view's posture under its canonical place, and an empty posture erases
	''' any stale entry. Once more than 48 postures are held, every entry whose key is on neither
	''' Trail nor Onward is dropped. Any exception is swallowed.
	''' </summary>
	Private Sub Standing(ByVal Putting As Document_Base)
		Try
			Dim Place As String = Placed(Putting.Whereabouts)
			If Place = "" Then Exit Sub
			Dim Blob As String = Putting.Posture
			If Blob = "" Then
				Postures.Remove(Place)
			Else
				Postures(Place) = Blob
			End If
			If Postures.Count <= 48 Then Exit Sub
			For Each Kept As String In Postures.Keys.ToList
				If Not Trail.Any(Function(P As String) P = Kept) AndAlso Not Onward.Any(Function(P As String) P = Kept) Then Postures.Remove(Kept)
			Next
		Catch
		End Try
	End Sub

	''' <summary>
	''' Gives a saved posture back to a newly shown view. The entry is removed before Restore, so
	''' each saved posture is applied at most once. Shell items and items without a full name are
	''' skipped.
	''' </summary>
	Private Sub Handed(ByVal Showing As Document_Base, ByVal Item As FileItem)
		Try
			If Item Is Nothing OrElse Item.IsShellItem OrElse Item.FullName = "" Then Exit Sub
			Dim Place As String = Placed(Item.FullName)
			Dim Blob As String = Nothing
			If Not Postures.TryGetValue(Place, Blob) Then Exit Sub
			Postures.Remove(Place)
			Showing.Restore(Item.FullName, Blob)
		Catch
		End Try
	End Sub

	<System.ComponentModel.Browsable(False)>
	<System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
	Public ReadOnly Property Headed() As String
		Get
			Return Strip.Title
		End Get
	End Property

	''' <summary>
	''' Tries, in order: a butterfly's file name without extension, the view's non-blank TitleOf,
	''' and then the item's own Title, or "" when there is no item. An exception in the first two
	''' falls through to the last.
	''' </summary>
	Private Shared Function Heading(ByVal View As Document_Base, ByVal Item As FileItem) As String	'the header title for one view
		Try
			If View IsNot Nothing AndAlso View.IsButterfly Then Return IO.Path.GetFileNameWithoutExtension(View.ButterflyName)
			If View IsNot Nothing AndAlso Item IsNot Nothing Then
				Dim Title As String = View.TitleOf(Item)
				If Not String.IsNullOrWhiteSpace(Title) Then Return Title
			End If
		Catch
		End Try
		Return If(Item Is Nothing, "", Item.Title)
	End Function

	Private Sub Retitled()   'a changed nature of view reads its title in again
		Try
			If Current Is Nothing OrElse Current.IsDisposed OrElse Current.Item Is Nothing Then Exit Sub
			Dim Title As String = Heading(Current, Current.Item)
			' A blank title never overwrites the strip, and an unchanged one is not set again.
			If Title <> "" AndAlso Strip.Title <> Title Then Strip.Title = Title
			Tipped(Current.Address)
		Catch
		End Try
	End Sub

	<System.ComponentModel.Browsable(False)>
	<System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
	Public ReadOnly Property TabsOffered() As String
		Get
			Return Strip.Offered
		End Get
	End Property

	<System.ComponentModel.Browsable(False)>
	<System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
	Public ReadOnly Property TabLit() As String
		Get
			Return Strip.Lit
		End Get
	End Property

	Public Function ClickTab(ByVal Words As String) As Boolean
		Return Strip.Choose(Words)                              'a pick going with the words you can read on screen
	End Function

	<System.ComponentModel.Browsable(False)>
	<System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
	Public ReadOnly Property Tip() As String
		Get
			Try
				Return Strip.Tip
			Catch
				Return ""
			End Try
		End Get
	End Property

	''' <summary>
	''' Returns False only when SaveIfDirty refuses. A Document_App view is closed through
	''' CloseProgram and returns at once, so Release is not acted on for it. With no view, Release
	''' still frees parked views and trails.
	''' </summary>
	Public Function CloseDocument(Optional ByVal Release As Boolean = False) As Boolean
		If Current Is Nothing Then
			' In a single-line If every colon-separated statement belongs to the If, so all three
			' calls run only when Release is set.
			If Release Then ReleaseParked() : ForgetTrail() : DeleteAsks.Forget(Me)
			Return True
		End If
		If Not SaveIfDirty() Then Return False
		Dim Program As Document_App = TryCast(Current, Document_App)
		If Program IsNot Nothing Then
			Program.CloseProgram()
			Return True
		End If
		Using HoldingStill()
			' Retire runs inside the Held object's Using block, which is disposed as soon as
			' Retire returns.
			Retire(Release)
		End Using
		If Release Then ReleaseParked() : ForgetTrail() : DeleteAsks.Forget(Me)
		Return True
	End Function

	' The header's buttons. A press held until the list unfolded does not step as well.
	Private Async Sub cmd_Back_Click(sender As Object, e As EventArgs) Handles cmd_Back.Click
		If Unfolded Then Exit Sub
		Try : Await Back() : Catch : End Try
	End Sub

	Private Async Sub cmd_Ahead_Click(sender As Object, e As EventArgs) Handles cmd_Ahead.Click
		If Unfolded Then Exit Sub
		Try : Await GoAhead() : Catch : End Try
	End Sub

	' Up: a listed document goes up to its folder (Up steps through pages first), any other to
	' the previous document.
	Private Async Sub cmd_BackDocument_Click(sender As Object, e As EventArgs) Handles cmd_BackDocument.Click
		Try
			If IsListed Then Await Up() Else Await BackDocument()
		Catch
		End Try
	End Sub

	' The close x puts the document away; an unsaved butterfly is asked about first.
	Private Async Sub cmd_Close_Click(sender As Object, e As EventArgs) Handles cmd_Close.Click
		Try
			If Current IsNot Nothing AndAlso Current.IsButterfly Then Await CloseButterfly() Else Await Dismiss()
		Catch
		End Try
	End Sub

	' A right-click on the strip shows the document's menu for that facet, or its own.
	Private Sub Strip_FacetMenuAsked(Key As String, Where As Point) Handles Strip.FacetMenuAsked
		Dim Menu As ContextMenuStrip = Current?.FacetMenu(Key)
		If Menu IsNot Nothing Then Menu.Show(Strip, Where)
	End Sub

	Private Sub ForgetTrail()
		Try
			' A place counts as live while a stored view is keyed by it or a parked view stands at
			' it.
			Dim Live As Func(Of String, Boolean) = Function(Place As String) Store.ContainsKey(If(Place, "")) OrElse ParkedAt(Place) IsNot Nothing
			' Each dead place is visited once, case-insensitively, to drop its heading and posture
			' before both lists are pruned.
			For Each Gone As String In Trail.Concat(Onward).Where(Function(Place As String) Not Live(Place)).Distinct(System.StringComparer.OrdinalIgnoreCase).ToList
				Headings.Remove(Gone)
				Postures.Remove(Gone)
			Next
			Trail.RemoveAll(Function(Place As String) Not Live(Place))
			Onward.RemoveAll(Function(Place As String) Not Live(Place))
			Siblings = Nothing
			ListedIn = ""
			Stepping = False
			Refit()
		Catch
		End Try
	End Sub

	Private Sub ReleaseParked()
		' Iterates a copy because views are removed along the way. Living KeptApart views stay;
		' disposed ones are removed like the rest.
		For Each View As Document_Base In Parked.ToList
			Try
				If View.KeptApart AndAlso Not View.IsDisposed Then Continue For
				Parked.Remove(View)
				' Unhooked before Dispose, so this view's Vanished event no longer reaches
				' OnParkedVanished.
				RemoveHandler View.Vanished, AddressOf OnParkedVanished
				View.Dispose()
			Catch
			End Try
		Next
	End Sub

	Public ReadOnly Property ParkedPages() As Integer
		Get
			Return Parked.Where(Function(Held As Document_Base) Not Held.IsDisposed AndAlso Not Held.KeptApart).Count
		End Get
	End Property

	Private Function HoldingStill() As Held
		' Uses the host itself when it is visible or has no parent, and otherwise its parent.
		Return New Held(If(Visible OrElse Parent Is Nothing, CType(Me, Control), Parent))
	End Function

	Private Sub Retire(Optional ByVal Release As Boolean = False)
		If Current Is Nothing Then Exit Sub
		' Keep is passed as True, so the view's posture is saved and the view may be parked.
		If Not Retreating Then Leaving()
		Generation += 1
		Discard(True, Release)
	End Sub
#End Region

#Region "Keys"

	''' <summary>
	''' First offers the key to the view's key map. It is consumed only when a verb is mapped, the
	''' focused control does not claim the key (Leaves), and the view's Keyed accepts it. Ctrl+V is
	''' then offered as a clipboard handover unless a text box or browser has focus, and is consumed
	''' only when Takes allows it. Everything else goes to the base class.
	''' </summary>
	Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
		If Current IsNot Nothing Then
			Dim Kind As EditorKind = Current.KeyMapKind
			If Kind <> EditorKind.None Then
				Dim Verb As KeyVerb = KeyMap.VerbOf(Kind, keyData)
				If Verb <> KeyVerb.None AndAlso Not KeyMap.Leaves(WithFocus(msg, Me), keyData) AndAlso Current.Keyed(Verb) Then Return True
			End If
		End If
		If keyData = (Keys.Control Or Keys.V) AndAlso Current IsNot Nothing Then
			Dim Focused As Control = WithFocus(msg, Me)
			If Not (TypeOf Focused Is TextBoxBase OrElse TypeOf Focused Is WebBrowserBase) Then
				Dim Pasted As Handover = Handover.FromClipboard()
				If Pasted IsNot Nothing AndAlso Current.Takes(Pasted, Keys.Control).Allowed Then
					Current.Take(Pasted, Keys.Control, New MenuContext(Pasted.Files(), Me, Sub() Current?.Redrawn()))
					Return True
				End If
			End If
		End If
		Return MyBase.ProcessCmdKey(msg, keyData)
	End Function

	Friend Shared Function WithFocus(ByRef msg As Message, Within As Control) As Control
		' The control owning the message's window is used when KeyMap.Leaves accepts it with no
		' key. Otherwise the ActiveControl chain is followed down from the form, and with no form
		' the loop never runs and Nothing is returned.
		Dim Found As Control = Control.FromChildHandle(msg.HWnd)
		If Found IsNot Nothing AndAlso KeyMap.Leaves(Found, Keys.None) Then Return Found
		Dim Deepest As Control = Within.FindForm()
		Do While TypeOf Deepest Is ContainerControl AndAlso CType(Deepest, ContainerControl).ActiveControl IsNot Nothing
			Deepest = CType(Deepest, ContainerControl).ActiveControl
		Loop
		Return Deepest
	End Function

#End Region

#Region " Movement "

	''' <summary>
	''' Keep saves the posture before anything else changes. Give only rests the view. A butterfly
	''' is rested when kept, and otherwise leaves Store and is disposed. Any other view is parked
	''' only when kept, not released and Worth it, and is otherwise disposed. The host is then reset
	''' to its empty state and hidden.
	''' </summary>
	Private Sub Discard(ByVal Keep As Boolean, Optional ByVal Release As Boolean = False, Optional ByVal Give As Boolean = False)
		If Current Is Nothing Then Exit Sub
		If Keep Then Standing(Current)
		Try
			Current.Quieten()
		Catch
		End Try
		Try                                              'moving on, the focus inside the view goes with it
			Dim TheForm As Form = FindForm()
			Dim InView As Control = Current.Display
			Dim InTool As Control = Tool
			Dim Focused As Control = CType(TheForm, ContainerControl)?.ActiveControl
			' Focus is cleared only when it sits inside the view's display or the Tool, so it is
			' not left on a control that is about to be removed.
			If Focused IsNot Nothing AndAlso ((InView IsNot Nothing AndAlso (Focused Is InView OrElse InView.Contains(Focused))) OrElse (InTool IsNot Nothing AndAlso (Focused Is InTool OrElse InTool.Contains(Focused)))) Then CType(TheForm, ContainerControl).ActiveControl = Nothing
		Catch
		End Try
		' Every handler is unhooked, so a departing view, parked or rested, no longer drives the
		' header or raises host events.
		RemoveHandler Current.Activated, AddressOf OnViewActivated
		RemoveHandler Current.Navigated, AddressOf OnViewNavigated
		RemoveHandler Current.LauncherWanted, AddressOf OnViewLauncherWanted
		RemoveHandler Current.DeleteWanted, AddressOf OnViewDeleteWanted
		RemoveHandler Current.DismissWanted, AddressOf OnViewDismissWanted
		RemoveHandler Current.SaveAsWanted, AddressOf OnViewSaveAsWanted
		RemoveHandler Current.SelectionChanged, AddressOf RaiseSubjectChanged
		RemoveHandler Current.Vanished, AddressOf OnViewVanished		'when the current one goes away, we hear
		RemoveHandler Current.BackChanged, AddressOf Refit
		RemoveHandler Current.TitleChanged, AddressOf Retitled
		RemoveHandler Current.FacetsChanged, AddressOf OnViewFacetsChanged
		Unwielded()
		Controls.Remove(Current.Display)
		If Give Then
			Try
				Current.Rested()
			Catch
			End Try
		ElseIf Current.IsButterfly Then
			If Keep Then
				Try
					Current.Rested()
				Catch
				End Try
			Else
				Store.Remove(Current.Identity)
				Current.Dispose()
			End If
		ElseIf Keep AndAlso Not Release AndAlso Worth(Current) Then
			Park(Current)
		Else
			Current.Dispose()			'discarded for good? Then it goes for good.
		End If
		Current = Nothing
		Site.Rebind(Nothing, AddressOf ThingUnder)
		' Watching("") stops the folder watch.
		Watching("")
		Strip.Title = ""
		Tipped("")                            	' no view, no tip
		Refit()
		ClearModeTabs()								'no view, no modes

		'no view, not visible at all
		Visible = False
		RaiseSubjectChanged()
		' Runs last, after the host is empty and hidden.
		Unstranding()

	End Sub

	Private Sub Unstranding()
		Try
			' BeginInvoke needs a window handle, so nothing is posted before one exists or after
			' disposal.
			If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
			' Only a living parked view that is kept apart gives cause to post Unstranded. It runs
			' after the current call has unwound.
			If Not Parked.Any(Function(Held As Document_Base) Not Held.IsDisposed AndAlso Held.KeptApart) Then Exit Sub
			BeginInvoke(New Action(AddressOf Unstranded))
		Catch
		End Try
	End Sub

	Private Function Waylaid() As Boolean
		' True while any of these holds: a view is showing, the host is disposed, travelling,
		' trashing, lent, or holding a place to regain.
		Return IsDisposed OrElse Current IsNot Nothing OrElse Travelling OrElse Trashing OrElse Lent OrElse Regain <> ""
	End Function

#End Region

#Region "What the view tells"

	' The view shows an item to work on: the host's holder hears it.
	Private Sub OnViewActivated(ByVal Item As FileItem)
		RaiseEvent ItemActivated(Item)
	End Sub

	' The view moved within itself (a folder into a subfolder, a page to another): the header,
	' the tip, the watch and the last file follow it.
	Private Sub OnViewNavigated(ByVal FullPath As String)
		If Current Is Nothing Then Exit Sub
		' Tip, watch and title follow the new path in that order, before the arrows are refitted
		' and the subject event is raised.
		If Not Current.IsButterfly AndAlso Not Current.KeptApart AndAlso Not String.IsNullOrEmpty(FullPath) Then LastFile = FullPath
		Tipped(If(FullPath, ""))
		Watching(If(FullPath, ""))
		Retitled()
		Refit()
		RaiseSubjectChanged()
	End Sub

	Private Sub OnViewLauncherWanted(ByVal FullPath As String)
		RaiseEvent LauncherWanted(FullPath)
	End Sub

	Private Async Sub OnViewDeleteWanted()
		Try : Await Trash() : Catch : End Try
	End Sub

	Private Async Sub OnViewDismissWanted()
		Try : Await Dismiss() : Catch : End Try
	End Sub

	' The showing view went away by itself: it is dropped as a vanished file's view is.
	Private Sub OnViewVanished()
		If Current Is Nothing Then Exit Sub
		Generation += 1
		Discard(False)
	End Sub

	' The view's facets changed: the strip is built again and the mode marked.
	Private Sub OnViewFacetsChanged()
		Try
			If Current Is Nothing OrElse Current.IsDisposed Then Exit Sub
			BuildModeTabs(Current)
			Strip.Mark(CurrentMode)
		Catch
		End Try
	End Sub

	' A parked view kept apart let go of itself: it leaves the parked views and both trails.
	Private Sub OnParkedVanished()
		' Sweeps every disposed parked view, not only the one that raised the event, and drops its
		' place from both lists, ignoring case.
		For Each View As Document_Base In Parked.Where(Function(Held As Document_Base) Held.IsDisposed).ToList
			Parked.Remove(View)
			RemoveHandler View.Vanished, AddressOf OnParkedVanished
			Dim Place As String = View.Whereabouts
			If Not String.IsNullOrEmpty(Place) Then
				Trail.RemoveAll(Function(P As String) String.Equals(P, Place, StringComparison.OrdinalIgnoreCase))
				Onward.RemoveAll(Function(P As String) String.Equals(P, Place, StringComparison.OrdinalIgnoreCase))
			End If
		Next
		Refit()
	End Sub

	' The view takes the mode, if it allows it; the strip marks the mode in force.
	Private Sub SetMode(ByVal Mode As DocumentMode)
		If Current Is Nothing Then Exit Sub
		Try
			If Current.AllowMode(Mode) Then
				CurrentMode = Mode
				Current.ApplyMode(Mode)
			End If
			' The strip is marked even when the view refuses, so the mark shows the mode still in
			' force.
			Strip.Mark(CurrentMode)
		Catch
		End Try
	End Sub

	' A way station chosen from the unfolded list of the back or ahead arrow.
	Private Async Sub Travel(ByVal Place As Waypoint)
		Try
			If Place.Go IsNot Nothing Then Await Place.Go.Invoke()
		Catch
		End Try
	End Sub

	' Unfolds the list of places behind (or ahead of) the arrow, nearest first.
	Private Sub Unfold(ByVal Arrow As Button)
		If Arrow Is Nothing OrElse Not Arrow.Enabled Then Exit Sub
		' Documented(True) lists the places behind and Documented(False) those ahead; an empty
		' list shows no menu.
		Dim Spots As List(Of Waypoint) = Documented(Arrow Is cmd_Back)
		If Spots.Count = 0 Then Exit Sub
		Dim Menu As New ContextMenuStrip
		Dim Faces As New List(Of KeyValuePair(Of ToolStripMenuItem, String))
		For Each Spot As Waypoint In Spots
			Menu.Items.Add(Entry(Spot, Faces))
		Next
		Menu.Show(Arrow, New Point(0, Arrow.Height))
		' The entries are dressed only after the menu is showing.
		Dress(Menu, Faces)
	End Sub

#End Region

#Region "Finish"

	Protected Sub RaiseSubjectChanged()
		RaiseEvent SubjectChanged()
	End Sub

#End Region

#Region "Extra bits to protect things from going away without cause"

	Private Sub Watching(ByVal FullPath As String)
		Subject = If(FullPath, "")
		Dim Dir As String = ""
		Try
			' For "C:\Docs\a.txt" the watch goes on "C:\Docs". A root path yields no folder, and a
			' malformed one throws and leaves Dir "", and either way the watch stops.
			If Subject <> "" Then Dir = System.IO.Path.GetDirectoryName(Subject)
		Catch
		End Try
		If String.IsNullOrEmpty(Dir) Then Ears.Stop_() : Exit Sub
		Ears.Watch(Dir, False)
	End Sub

	Private Sub Vanishing()			   'the view's whereabouts is gone (file or folder vanished); close just as if the user did
		If Current IsNot Nothing AndAlso Subject <> "" Then
			Try
				' The path is checked again, so a watch event for a path that still exists, or one
				' that cannot be checked, keeps the view.
				If IO.File.Exists(Subject) OrElse IO.Directory.Exists(Subject) Then Exit Sub
			Catch
				Exit Sub
			End Try
			Generation += 1
			Discard(False)
		End If
	End Sub

	Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
		MyBase.OnVisibleChanged(e)
		' Ears hears only of becoming visible; hiding is not passed on.
		If Visible Then Ears.Shown()
	End Sub

	Friend Sub Returned()
		Lent = False
		' With no view showing, giving the host back may post Unstranded through Unstranding.
		If Current Is Nothing Then Unstranding()
	End Sub


#End Region

End Class
