Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

''' <summary>
''' The trunk of the program's web tree: every document that is shown as a
''' web page inside the one shared WebView2 environment.
''' 
''' <para>It gathers up the part of the work every page shares: a
''' <see cref="DocumentSurface"/> to hold the page and the label that
''' explains a failure, and the construction, the full-screen handling and
''' the navigation rules of the browser the page lives inside.</para>
''' </summary>
Public MustInherit Class Document_Formatted
	Inherits Document_Base

	Private Shared Environment_ As CoreWebView2Environment
	Private Shared Starting As Task(Of CoreWebView2Environment)

	''' <summary>
	''' The host name a page is loaded under. Resources mapped to this
	''' host are identified as our own files, and nothing else.
	''' </summary>
	Protected Const WebHost As String = "https://app.norbenia/"

	''' <summary>
	''' Where the browser's profile data is kept. Shared by every web page
	''' in the program.
	''' </summary>
	Private Shared Function UserDataFolder() As String
		Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Norbenia", "Desktop Minder", "WebView2")
	End Function

	''' <summary>
	''' The folder of website files the web host maps to. Read from the
	''' disk, so a website may be changed without rebuilding this program.
	''' </summary>
	Protected Shared ReadOnly Property WebFolder() As String
		Get
			Return IO.Path.Combine(Application.StartupPath, "Web")
		End Get
	End Property

	''' <summary>
	''' The browser control the page lives in.
	''' </summary>
	Protected WithEvents Browser As WebView2

	''' <summary>
	''' Shows the user why the page could not be presented.
	''' </summary>
	Private Excuse As Label

	''' <summary>
	''' A flag that shows whether any changes were made during an editing session.
	''' </summary>
	Private _IsDirty As Boolean = False

	''' <summary>
	''' A copy in memory of the document's text. Updated each time new text
	''' is reported by the web page.
	''' </summary>
	Private Mirror As String = ""

	''' <summary>
	''' Holds both the web page and the label that explains a failure.
	''' </summary>
	Private Surface As DocumentSurface = Nothing

	''' <summary>
	''' Raised with the link under the pointer, or empty when the pointer
	''' is not over a link.
	''' </summary>
	Public Shared Event Hovering(Where As String)

	''' <summary>
	''' The find menu that belongs to this page.
	''' </summary>
	Private PageFindMenu As FindMenu = Nothing

	''' <summary>
	''' The stage that the web page is shown on while in full screen.
	''' </summary>
	Private Stage_ As FenreVel.Stage = Nothing

	''' <summary>
	''' True while the browser was muted because the page was put to rest.
	''' </summary>
	Private Hushed As Boolean = False

	''' <summary>
	''' The address the browser was sent toward. Any other address a navigation
	''' begins was not chosen, and is stopped unless it is allowed otherwise.
	''' </summary>
	Private Intended As String = ""

	''' <summary>
	''' After a while has passed without a NavigationCompleted event, the 'Loading'
	''' hourglass disappears on its own. A back stop for pages that fail quietly,
	''' or for pages that never finish loading.
	''' </summary>
	Private WithEvents Patience As New Timer With {.Interval = 20000}

	''' <summary>
	''' The hourglass shown while the page is loading.
	''' </summary>
	Private Hourglass As FenreVel.Busy

	''' <summary>
	''' Runs inside every web page, ahead of the page's own scripts. When a
	''' file is pasted or dropped into a text field and carries no text of its
	''' own, it stops the event and asks the program for the text instead.
	''' Whether the program holds such text is told to the script through its
	''' 'text' and 'drag' flags.
	''' </summary>
	Private Const PasteHelper As String = "(function(){" &
	"if(window.__dmPaste)return;" &
	"var P=window.__dmPaste={text:false,drag:false};" &
	"function has(c,t){return Array.prototype.indexOf.call(c.types,t)>=0;}" &
	"document.addEventListener('paste',function(e){" &
	"try{var c=e.clipboardData;" &
	"if(P.text&&c&&c.files&&c.files.length>0&&!has(c,'text/plain')){" &
	"e.preventDefault();e.stopImmediatePropagation();" &
	"window.chrome.webview.postMessage('dm-paste-text');}}catch(x){}" &
	"},true);" &
	"function box(e){" &
	"var c=e.dataTransfer;if(!c||!has(c,'Files'))return null;" &
	"if(!(has(c,'text/plain')||P.drag))return null;" &
	"var n=(e.composedPath&&e.composedPath()[0])||e.target;" &
	"if(n&&n.nodeType!==1)n=n.parentElement;" &
	"if(!n||!n.closest)return null;" &
	"var i=n.closest('textarea,input');" &
	"if(i){if(i.tagName==='TEXTAREA')return i;" &
	"var t=(i.getAttribute('type')||'text').toLowerCase();" &
	"return /^(text|search|url|email|tel)$/.test(t)?i:null;}" &
	"return n.isContentEditable?n:null;}" &
	"document.addEventListener('dragover',function(e){" &
	"try{if(box(e)){e.preventDefault();e.stopImmediatePropagation();" &
	"e.dataTransfer.dropEffect='copy';}}catch(x){}" &
	"},true);" &
	"document.addEventListener('drop',function(e){" &
	"try{var f=box(e);if(!f)return;" &
	"e.preventDefault();e.stopImmediatePropagation();f.focus();" &
	"if(f.isContentEditable&&document.caretRangeFromPoint){" &
	"var r=document.caretRangeFromPoint(e.clientX,e.clientY);" &
	"if(r){var s=window.getSelection();" &
	"s.removeAllRanges();s.addRange(r);}}" &
	"var w=e.dataTransfer.getData('text/plain');" &
	"if(w)document.execCommand('insertText',false,w);" &
	"else window.chrome.webview.postMessage('dm-drop-text');}catch(x){}" &
	"},true);" &
	"})();"

	''' <summary>
	''' True while the clipboard handlers are attached.
	''' </summary>
	Private Told As Boolean = False

	''' <summary>
	''' Text selected within the web page.
	''' </summary>
	Private _SelectedWords As String = ""

	''' <summary>
	''' Presents the item in the browser. True when it is shown.
	''' </summary>
	Protected MustOverride Function Present(NewItem As FileItem) As Task(Of Boolean)

	''' <summary>
	''' Builds and returns the browser and the label that explains a failure.
	''' </summary>
	Protected Overrides Function BuiltDisplay() As Control
		Browser = FenreVel.ShownWhenReady(New WebView2())
		Excuse = New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter,
								 .ForeColor = Color.DimGray, .Font = New Font("Segoe UI", 10.0!), .Visible = False}
		Browser.Dock = DockStyle.Fill
		Browser.DefaultBackgroundColor = Color.White

		Surface = New DocumentSurface()
		Surface.Controls.Add(Browser)
		' Added second, the label sits behind the browser until Complain brings it forward.
		Surface.Controls.Add(Excuse)
		Return Surface
	End Function

	''' <summary>
	''' True when the browser is finished being set up and ready.
	''' </summary>
	Protected ReadOnly Property Ready() As Boolean
		Get
			' CoreWebView2 stays Nothing until EnsureCoreWebView2Async has completed.
			Return Browser IsNot Nothing AndAlso Browser.CoreWebView2 IsNot Nothing
		End Get
	End Property

	''' <summary>
	''' Options used to create the browser environment.
	''' </summary>
	Private Shared Function Options_() As CoreWebView2EnvironmentOptions
		Return New CoreWebView2EnvironmentOptions With {.AreBrowserExtensionsEnabled = True}
	End Function

	''' <summary>
	''' Reloads the page. May be overridden by a page that needs to be rebuilt.
	''' </summary>
	Public Overridable Sub Reload()
		Try
			If Ready Then
				' Reloaded is an Async Sub, so this returns before extensions are installed again.
				Reloaded()
			End If
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Passes the link under the pointer on to whoever listens.
	''' </summary>
	Private Sub OnHoverChanged(ByVal sender As Object, ByVal e As Object)
		Try
			If Browser Is Nothing OrElse Not Browser.Visible Then Return
			' A hidden browser reports nothing. A missing status text is sent as empty, so
			' listeners clear.
			RaiseEvent Hovering(If(Browser.CoreWebView2.StatusBarText, ""))
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Informs of when audio is playing in a web page or not.
	''' </summary>
	Private Sub OnPageSounding(ByVal sender As Object, ByVal e As Object)
		Try
			Announce(Browser.CoreWebView2 IsNot Nothing AndAlso Browser.CoreWebView2.IsDocumentPlayingAudio)
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Said whenever the page begins or stops making sound. When it begins,
	''' the music player pauses and the page becomes the program's sound
	''' source; when it stops, the page gives that up.
	''' </summary>
	Public Sub Announce(ByVal Playing As Boolean)
		If Playing Then
			Try
				Jukebox.Existing?.Pause()
			Catch ex As Exception
			End Try
			Sound.Began(Me, AddressOf PausePlayback)
		Else
			Sound.Gone(Me)
		End If
	End Sub

	Public Sub PausePlayback()
		Try
			If Not Ready Then Return
			Browser.CoreWebView2.ExecuteScriptAsync("document.querySelectorAll('video,audio').forEach(function (m) { try { m.pause(); } catch (e) {} });")
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Marks function keys and the page's find keys as input keys, so that
	''' they reach the KeyDown handler of the browser.
	''' </summary>
	Private Sub OnBrowserPreviewKey(ByVal sender As Object, ByVal e As PreviewKeyDownEventArgs)
		If (Not IsFunctionKey(e.KeyCode)) AndAlso Not IsFindKey(e.KeyData) Then Return
		e.IsInputKey = True
	End Sub

	''' <summary>
	''' Called when a key is pressed while the web page has the focus. Find
	''' keys go to the page's find menu, F5 reloads, and other function keys
	''' are handed to the main window.
	''' </summary>
	Private Sub OnBrowserKey(ByVal sender As Object, ByVal e As KeyEventArgs)
		' Find keys are checked before function keys because F3 and Shift+F3 fall inside the F1 to
		' F12 range. Reversing the order would send them to the main window instead of the find
		' menu.
		If IsFindKey(e.KeyData) Then
			e.Handled = True : e.SuppressKeyPress = True
			' The key is copied before BeginInvoke, which runs the find menu after this key event
			' has finished.
			Dim Pressed As Keys = e.KeyData
			Try
				Browser.BeginInvoke(Sub() FindKey(Pressed))
			Catch ex As Exception
			End Try
			Return
		End If

		If Not IsFunctionKey(e.KeyCode) Then Return
		e.Handled = True : e.SuppressKeyPress = True
		' F5 is kept by the page and never handed to the main window.
		If e.KeyCode = Keys.F5 Then Reload() : Return
		Try
			Dim MainWindow As Frame = TryCast(Browser.FindForm(), Frame)
			Dim Pressed As Keys = e.KeyData
			If MainWindow IsNot Nothing Then Browser.BeginInvoke(Sub() MainWindow.Pressed(Pressed))
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Returns the page's own find menu, building it on first use.
	''' </summary>
	Protected Function PageFinder() As FindMenu
		If PageFindMenu Is Nothing Then
			' Browser is read each time the factory runs, not when the menu is built.
			PageFindMenu = New FindMenu(Function() As IFindTarget
											   Return New WebFindTarget(Browser)
										   End Function)
		End If
		Return PageFindMenu
	End Function

	''' <summary>
	''' True when the page owns its own find menu, and is not left to
	''' the shared one.
	''' </summary>
	Protected Overridable ReadOnly Property OwnsFindKeys() As Boolean
		Get
			' True only after PageFinder has been called once.
			Return PageFindMenu IsNot Nothing
		End Get
	End Property

	''' <summary>
	''' Hands a find key to the page's find menu. False when the page has none.
	''' </summary>
	Friend Overridable Function FindKey(ByVal Pressed As Keys) As Boolean
		Return PageFindMenu IsNot Nothing AndAlso PageFindMenu.Handle(Pressed)
	End Function

	''' <summary>
	''' The find menu whose replace item decides whether Ctrl+H belongs to
	''' the page.
	''' </summary>
	Protected Overridable Function KeyedMenu() As FindMenu
		Return PageFindMenu
	End Function

	''' <summary>
	''' True when the key is one of the find keys the page claims for itself.
	''' </summary>
	Private Function IsFindKey(ByVal Pressed As Keys) As Boolean
		If Not OwnsFindKeys Then Return False
		' Ctrl+H is claimed only while replace is enabled. Otherwise it passes through untouched.
		If Pressed = (Keys.Control Or Keys.H) Then
			Dim Menu As FindMenu = KeyedMenu()
			Return Menu IsNot Nothing AndAlso Menu.ReplaceItem.Enabled
		End If
		Return Pressed = (Keys.Control Or Keys.F) OrElse Pressed = Keys.F3 OrElse Pressed = (Keys.Shift Or Keys.F3)
	End Function

	''' <summary>
	''' True for the keys F1 to F12, which are handed back to the main window
	''' for its shortcuts.
	''' </summary>
	Private Shared Function IsFunctionKey(Code As Keys) As Boolean
		' KeyCode carries no modifiers, so Shift+F3 or Ctrl+F5 also count here.
		Return Code >= Keys.F1 AndAlso Code <= Keys.F12
	End Function

	''' <summary>
	''' True when the web page is displaying in full screen mode or not.
	''' </summary>
	Public ReadOnly Property IsFullScreen() As Boolean
		Get
			Return Stage_ IsNot Nothing AndAlso Not Stage_.IsDisposed
		End Get
	End Property

	''' <summary>
	''' Moves the browser onto a stage of its own when the page goes full
	''' screen, and closes the stage when the page leaves full screen.
	''' </summary>
	Private Sub OnFullScreenChanged(ByVal sender As Object, ByVal e As Object)
		Try
			Dim FullScreen As Boolean = Ready AndAlso Browser.CoreWebView2.ContainsFullScreenElement
			' The event can arrive with no change, or after the browser is gone, when Ready makes
			' FullScreen False. Either way nothing is done when the state already matches.
			If FullScreen = IsFullScreen Then Return
			If FullScreen Then
				Dim NewStage = New FenreVel.Stage(Onscreen)
				NewStage.Host(Browser)
				' Home runs however the stage closes, whether the page left full screen or the
				' user closed the stage.
				AddHandler NewStage.FormClosed, Sub() Home()
				' Set before Show, so a change event raised while the stage opens sees full screen
				' already in place.
				Stage_ = NewStage
				NewStage.Show(Onscreen?.FindForm())
				Browser.Focus()
			Else
				' Reached only when IsFullScreen is True, so Stage_ is set. Closing it raises
				' FormClosed, which runs Home.
				Stage_.Close()
			End If
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Puts the browser back on its surface once the full screen stage closes.
	''' </summary>
	Private Sub Home()
		' Cleared first, so IsFullScreen is False even when the rest returns early or fails.
		Stage_ = Nothing
		Try
			If IsDisposed OrElse Surface Is Nothing OrElse Surface.IsDisposed Then Return
			Browser.Dock = DockStyle.Fill
			Surface.Controls.Add(Browser)
			Browser.BringToFront()
			' When the user closed the stage while the page was still full screen, the page is
			' told to leave it. The change event this raises finds IsFullScreen already False and
			' returns.
			If Ready AndAlso Browser.CoreWebView2.ContainsFullScreenElement Then Browser.CoreWebView2.ExecuteScriptAsync("if (document.fullscreenElement) document.exitFullscreen();")
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Calls for the page to be concealed, even when its construction is still unfinished.
	''' </summary>
	Public Overrides Sub Quieten()
		' Each later step has its own Try, so one failure does not skip the rest.
		Loading(False)
		If PageFindMenu IsNot Nothing Then
			PageFindMenu.Quiet()
		End If
		RaiseEvent Hovering("")
		Try
			' Closing the stage puts the browser back on its surface before it is hidden.
			If IsFullScreen Then Stage_.Close()
		Catch ex As Exception
		End Try
		Try
			If Ready Then Browser.CoreWebView2.Stop()
		Catch ex As Exception
		End Try
		Try
			Browser.Visible = False
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Said to a page that is no longer seen: the browser is muted and the
	''' page's media paused.
	''' </summary>
	Public Overrides Sub Rested()
		Try
			If Not Ready Then Return
			Browser.CoreWebView2.IsMuted = True
			' Hushed records that the mute was set here, so Awaken undoes only this mute.
			Hushed = True
			Browser.CoreWebView2.ExecuteScriptAsync("document.querySelectorAll('video,audio').forEach(function (m) { try { m.pause(); } catch (e) {} });")
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' A document with a browser is kept alive rather than built again.
	''' </summary>
	Public Overrides ReadOnly Property KeepsAlive As Boolean
		Get
			Return True
		End Get
	End Property

	''' <summary>
	''' Pulls the page into view again, and unmutes it when it was muted
	''' on resting.
	''' </summary>
	Public Overrides Sub Awaken()
		If PageFindMenu IsNot Nothing Then PageFindMenu.Awake()
		Try
			' The browser stays hidden while a complaint is shown.
			If Ready AndAlso Not Excuse.Visible Then Browser.Visible = True
		Catch ex As Exception
		End Try
		If Hushed Then
			Hushed = False
			Try
				If Ready Then Browser.CoreWebView2.IsMuted = False
			Catch ex As Exception
			End Try
		End If
	End Sub

	''' <summary>
	''' Used to tell the user why the page will not be presented to them.
	''' </summary>
	Protected Sub Complain(ByVal Why As String)
		If Excuse IsNot Nothing Then
			Excuse.Text = Why
			Excuse.Visible = True
			Excuse.BringToFront()
		End If
	End Sub

	''' <summary>
	''' Tells the web page to navigate to the address specified.
	''' </summary>
	Protected Sub Visit(ByVal Address As String)
		' Set before Navigate, because NavigationStarting compares the address against it.
		Intended = Address
		' Without the engine there is nowhere to go; the complaint already says why.
		If Ready Then Browser.CoreWebView2.Navigate(Address)
	End Sub

	''' <summary>
	''' The address a web page loads under to display a file rather than
	''' a web address. Assembled as a URI, so a file name with spaces or
	''' other unusual characters navigates correctly.
	''' </summary>
	Protected Shared Function FileAddress(ByVal FullPath As String) As String
		Return New Uri(FullPath).AbsoluteUri
	End Function

	''' <summary>
	''' True when an address may be opened inside the page, rather than
	''' handed on elsewhere.
	''' </summary>
	Protected Overridable Function Follows(Uri As String) As Boolean
		Return False
	End Function

	''' <summary>
	''' True when the page guards itself: its resources are filtered through
	''' Admits, data addresses are refused, and autofill is off.
	''' </summary>
	Protected Overridable ReadOnly Property Guarded() As Boolean
		Get
			Return False
		End Get
	End Property

	''' <summary>
	''' Tells the browser if the resources loaded should be allowed to load.
	''' </summary>
	Protected Overridable Function Admits(Uri As String) As Boolean
		Return True
	End Function

	''' <summary>
	''' Blocks every resource that Admits refuses.
	''' </summary>
	Private Sub OnResourceWanted(sender As Object, e As CoreWebView2WebResourceRequestedEventArgs)
		Try
			If Admits(e.Request.Uri) Then Return
			' A 403 with no content stops the resource.
			e.Response = Browser.CoreWebView2.Environment.CreateWebResourceResponse(Nothing, 403, "Blocked", "")
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Lets a navigation proceed when its address is the stated destination, a
	''' blank page, text contained inside the address (data:), a file of the
	''' program's own web host, or one the page follows. Every other navigation
	''' is stopped, and handed on unless the page itself went to a non-web address.
	''' </summary>
	Private Sub Browser_NavigationStarting(ByVal sender As Object, ByVal e As CoreWebView2NavigationStartingEventArgs) Handles Browser.NavigationStarting
		' WebHost ends with a slash, so a host such as app.norbenia.other does not pass as our own.
		' about: always passes, and data: passes only on an unguarded page. Every navigation that
		' passes turns on the hourglass.
		If e.Uri = Intended OrElse e.Uri.StartsWith("about:", StringComparison.OrdinalIgnoreCase) OrElse
		   (Not Guarded AndAlso e.Uri.StartsWith("data:", StringComparison.OrdinalIgnoreCase)) OrElse
		   e.Uri.StartsWith(WebHost, StringComparison.OrdinalIgnoreCase) OrElse Follows(e.Uri) Then
			Loading(True)
			Return
		End If
		e.Cancel = True
		' A page that moves itself, without the user, to something other than a web address is
		' only stopped.
		If Not e.IsUserInitiated AndAlso Not (e.Uri.StartsWith("https://", StringComparison.OrdinalIgnoreCase) OrElse e.Uri.StartsWith("http://", StringComparison.OrdinalIgnoreCase)) Then Return
		Hand(e.Uri)
	End Sub

	Private Sub Browser_NavigationCompleted(ByVal sender As Object, ByVal e As CoreWebView2NavigationCompletedEventArgs) Handles Browser.NavigationCompleted
		Loading(False)
		' A document that loads removes any earlier complaint.
		If e.IsSuccess AndAlso Excuse IsNot Nothing Then Excuse.Visible = False
	End Sub

	''' <summary>
	''' Turns on the 'Loading' hourglass and its back stop, or turns both off.
	''' </summary>
	Private Sub Loading(ByVal On_ As Boolean)
		If On_ Then
			If Hourglass Is Nothing Then Hourglass = New FenreVel.Busy(True)
		ElseIf Hourglass IsNot Nothing Then
			Hourglass.Dispose()
			Hourglass = Nothing
		End If
		' Stopping and restarting gives each new navigation a full 20 seconds.
		Patience.Stop()
		If On_ Then Patience.Start()
	End Sub

	Private Sub Patience_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Patience.Tick
		' Loading(False) also stops the timer, so each start ticks at most once.
		Loading(False)
	End Sub

	''' <summary>
	''' A new window is never opened. A link the user chose to open in one is
	''' opened in the page when the page follows it, and handed on otherwise.
	''' </summary>
	Private Sub OnNewWindowRequested(ByVal sender As Object, ByVal e As CoreWebView2NewWindowRequestedEventArgs)
		' Handled without a new window means no window opens. A request the user did not start is
		' dropped.
		e.Handled = True
		If Not e.IsUserInitiated Then Return
		If Follows(e.Uri) Then
			Visit(e.Uri)
		Else
			Hand(e.Uri)
		End If
	End Sub

	''' <summary>
	''' True when an address may be handed on outside the page. A page that
	''' returns False has the address refused with an explanation instead.
	''' </summary>
	Protected Overridable Function Releases(ByVal Address As String) As Boolean
		Return True
	End Function

	''' <summary>
	''' Opens a web address inside the program, as an Internet shortcut kept in
	''' a temporary folder. False when the address is not a web address, or the
	''' shortcut could not be made. Shortcuts older than a week are removed.
	''' </summary>
	Protected Overridable Function Shows(Address As String) As Boolean
		Try
			If Not (Address.StartsWith("https://", StringComparison.OrdinalIgnoreCase) OrElse Address.StartsWith("http://", StringComparison.OrdinalIgnoreCase)) Then
				Return False
			End If

			Dim Target As Uri = Nothing
			If Not Uri.TryCreate(Address, UriKind.Absolute, Target) Then Return False

			Dim Directory As String = IO.Path.Combine(IO.Path.GetTempPath(), "Desktop Minder", "Links")
			IO.Directory.CreateDirectory(Directory)
			For Each Taken In IO.Directory.EnumerateFiles(Directory, "*.url")
				' Each old shortcut is deleted in its own Try, so one locked file does not stop
				' the rest.
				If IO.File.GetLastWriteTime(Taken) < DateTime.Now.AddDays(-7) Then
					Try
						IO.File.Delete(Taken)
					Catch ex As Exception
					End Try
				End If
			Next
			' The low 24 bits of the hash give exactly six hex digits, even for a negative hash.
			' For example, host example.org with a hash of &H12ABCDEF gives "example.org abcdef".
			' String hashes in .NET change between runs, so the same address gets another name in
			' a later run. It keeps the same name, and overwrites its file, within one run.
			Dim Name As String = Target.Host & " " &
								(Address.GetHashCode() And &HFFFFFF).ToString("x6")
			Dim Path As String = IO.Path.Combine(Directory, Name & ".url")
			' An Internet shortcut file holds a section header and a URL line.
			IO.File.WriteAllText(Path, "[InternetShortcut]" & vbCrLf &
										"URL=" & Address & vbCrLf)
			RaiseActivated(New FileItem(Path))
			Return True
		Catch ex As Exception
			' Any failure returns False, and Hand then opens the address outside.
			Return False
		End Try
	End Function

	''' <summary>
	''' Keeps a magnet link from leaving for another program.
	''' </summary>
	Private Sub OnLeavingForAnotherProgram(ByVal sender As Object, ByVal e As CoreWebView2LaunchingExternalUriSchemeEventArgs)
		Try
			' On a guarded page, or for any other scheme, the launch is left to the browser.
			If Guarded OrElse Not Keeps(e.Uri) Then Return
			e.Cancel = True
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Takes care of a magnet link: it becomes a small shortcut in Downloads,
	''' for the user to start when they choose. True when the address was a
	''' magnet link.
	''' </summary>
	Private Function Keeps(ByVal Address As String) As Boolean
		If String.IsNullOrEmpty(Address) OrElse Not Address.StartsWith("magnet:", StringComparison.OrdinalIgnoreCase) Then Return False
		Dim Shortcut As String = TorrentFolder.SaveMagnet(Address, "")
		If Shortcut = "" Then
			Torrenting.Say.Invoke("The magnet link could not be saved in Downloads.", True)
		Else
			Torrenting.Say.Invoke("Saved " & IO.Path.GetFileName(Shortcut) & " in " &
						   IO.Path.GetFileName(IO.Path.GetDirectoryName(Shortcut)) &
						   ": open it and choose Download.", True)
		End If
		' True even when saving failed, so the link counts as dealt with and is opened nowhere
		' else.
		Return True
	End Function

	''' <summary>
	''' Deals with an address the page does not open itself: a magnet link is
	''' kept, an address the page does not release is refused, and any other
	''' is shown in the program or, failing that, opened outside.
	''' </summary>
	Private Sub Hand(ByVal Address As String)
		' Magnet links are tested first. A guarded page skips this step.
		If Not Guarded AndAlso Keeps(Address) Then Return
		If Not Releases(Address) OrElse OnDisk(Address) Then
			Complain("This link does not go to a web page, so it has not been opened:" + vbCrLf + vbCrLf + Address)
		ElseIf Not Shows(Address) Then
			OpenOutside(Address)
		End If
	End Sub

	''' <summary>
	''' True when the address is not a whole address, or names a file or a
	''' network share rather than something a program is registered to open.
	''' </summary>
	Private Shared Function OnDisk(ByVal Address As String) As Boolean
		Dim Target As Uri = Nothing
		' A null, empty or relative address counts as on disk, so it is refused.
		If String.IsNullOrEmpty(Address) OrElse Not Uri.TryCreate(Address, UriKind.Absolute, Target) Then Return True
		Return Target.IsFile OrElse Target.IsUnc
	End Function

	Private Shared Sub OpenOutside(ByVal Address As String)
		Try
			' UseShellExecute is needed to open an address with its registered program. .NET
			' leaves it False by default.
			Process.Start(New ProcessStartInfo(Address) With {.UseShellExecute = True})
		Catch ex As Exception
		End Try
	End Sub

	Private Sub OnWebMessage(ByVal sender As Object, ByVal e As CoreWebView2WebMessageReceivedEventArgs)
		Dim Message As String
		Try
			' Throws when the page posted something other than a string, such as a JSON object.
			' That message is ignored.
			Message = e.TryGetWebMessageAsString()
		Catch ex As Exception
			Return
		End Try
		If Message Is Nothing Then Return
		' The split is at the first colon only. "content:a:b" gives the name content and the
		' payload "a:b", and "dirty" gives the name dirty with an empty payload.
		Dim Cut As Integer = Message.IndexOf(":"c)
		Dim Name As String = If(Cut < 0, Message, Message.Substring(0, Cut))
		Dim Payload As String = If(Cut < 0, "", Message.Substring(Cut + 1))
		Select Case Name
			Case "content"
				' Any reported content marks the document dirty, even when it matches what was
				' saved.
				Mirror = Payload
				_IsDirty = True
				_TypedIn = True
			Case "dirty"
				_IsDirty = True
			Case "dm-paste-text"
				PasteWords()
			Case "dm-drop-text"
				DropWords()
			Case Else
				FromPage(Name, Payload)
		End Select
	End Sub

	''' <summary>
	''' Tells the page's paste helper whether the clipboard holds files with
	''' text, and whether the current drag carries words. Fires when the
	''' browser gets the focus, when a navigation completes, and when the
	''' program takes hold of or carries a load.
	''' </summary>
	Private Sub TellClipboard(ByVal Sender As Object, ByVal E As EventArgs)
		Try
			' Can be reached from outside events after the browser is gone, hence these checks.
			If Not Ready OrElse IsDisposed Then Return
			' True only when the clipboard holds both text and a file list.
			Dim Files As Boolean = Clipboard.ContainsText() AndAlso Clipboard.ContainsFileDropList()
			Dim Dragged As Boolean = Handover.CarriedWords <> ""
			' The guard leaves alone a page where the paste helper has not run.
			Browser.CoreWebView2.ExecuteScriptAsync("window.__dmPaste&&(window.__dmPaste.text=" & If(Files, "true", "false") & ",window.__dmPaste.drag=" & If(Dragged, "true", "false") & ")")
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Puts the words of a dragged load into the current field or editing point.
	''' </summary>
	Private Sub DropWords()
		Try
			If Not Ready Then Return
			Dim Text As String = Handover.LastCarriedWords
			If String.IsNullOrEmpty(Text) Then Return
			Browser.CoreWebView2.ExecuteScriptAsync("document.execCommand('insertText',false," & System.Text.Json.JsonSerializer.Serialize(Text) & ")")
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Puts the clipboard's text into the current field or editing point.
	''' </summary>
	Private Sub PasteWords()
		Try
			If Not Ready Then Return
			Dim Text As String = Clipboard.GetText()
			If String.IsNullOrEmpty(Text) Then Return
			Browser.CoreWebView2.ExecuteScriptAsync("document.execCommand('insertText',false," & System.Text.Json.JsonSerializer.Serialize(Text) & ")")
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Receives a message posted by the page that is not handled here.
	''' Name is the text before the first colon, Payload the text after it.
	''' </summary>
	Protected Overridable Sub FromPage(ByVal Name As String, ByVal Payload As String)
	End Sub

	''' <summary>
	''' Runs the expression on the web page, and returns the answer. Empty when
	''' the page is not ready, or when the answer could not be read.
	''' </summary>
	Public Function Probe(ByVal Expression As String) As Task(Of String)
		Return Collect(Expression)
	End Function

	''' <summary>
	''' A script for an editable page: it posts back the text the expression
	''' gives each time the user changes the page, keeping the mirror current.
	''' </summary>
	Protected Shared Function ReportingScript(ByVal Expression As String) As String
		' Expression is inserted as script, and must give text. The 'content:' prefix is split off
		' at its first colon, so colons in the text survive.
		Return "(function(){" &
			   "  document.addEventListener('input', function(){" &
			   "    window.chrome.webview.postMessage('content:' + (" & Expression & "));" &
			   "  }, true);" &
			   "})();"
	End Function

	''' <summary>
	''' The text of the document as last known.
	''' </summary>
	Protected Property Text_() As String
		Get
			Return Mirror
		End Get
		Set(value As String)
			Mirror = value
			' Setting the text leaves the dirty flag alone.
			_TypedIn = False
		End Set
	End Property

	''' <summary>
	''' Set when the text was reported by the page after the user typed, and
	''' cleared whenever the program sets the text itself.
	''' </summary>
	Private _TypedIn As Boolean = False
	Protected ReadOnly Property TypedIn() As Boolean
		Get
			Return _TypedIn
		End Get
	End Property

	''' <summary>
	''' Records that the document is the same as the text saved to disk.
	''' </summary>
	Protected Sub MarkClean()
		_IsDirty = False
	End Sub

	''' <summary>
	''' Records that the document is no longer the same as what was saved.
	''' </summary>
	Protected Sub MarkDirty()
		_IsDirty = True
	End Sub

	''' <summary>
	''' True when changes made in the web page have not yet been saved to disk.
	''' </summary>
	Public Overrides ReadOnly Property IsDirty() As Boolean
		Get
			Return _IsDirty
		End Get
	End Property

	''' <summary>
	''' Text selected in the browser when its menu was last asked for.
	''' </summary>
	Protected Property SelectedWords() As String
		Get
			Return _SelectedWords
		End Get
		Set(value As String)
			_SelectedWords = value
		End Set
	End Property

    ''' <summary>
    ''' The path a save goes to. The file being displayed by default, and may
    ''' be overridden by a leaf that saves somewhere else.
    ''' </summary>
    Protected Overridable ReadOnly Property SavedAt As String
        Get
            Return Item.FullName
        End Get
    End Property

    ''' <summary>
    ''' The bytes written for the text on saving. UTF-8 without a byte order
    ''' mark by default; a leaf that saves anything else overrides it.
    ''' </summary>
    Protected Overridable Function SavedBytes(ByVal Text As String) As Byte()
        ' No byte order mark is written, and Nothing writes an empty file.
        Return (New System.Text.UTF8Encoding(False)).GetBytes(If(Text, ""))
    End Function

	''' <summary>
	''' Writes the document to disk when it holds unsaved changes. Returns True
	''' when it was saved, or when there is nothing to save. False when there is
	''' no item, or the write fails.
	''' </summary>
	Public Overrides Function SaveDocument() As Boolean
		If Item Is Nothing Then Return False
		' Nothing unsaved returns True without touching the disk.
		If Not _IsDirty Then Return True
		Try
			IO.File.WriteAllBytes(SavedAt(), SavedBytes(Mirror))
			' Cleared only after the write succeeds, so a failed save stays dirty and can be tried
			' again.
			_IsDirty = False
			Return True
		Catch ex As Exception
			FenreVel.SuperMessages.MsgBox("Could not save " & Item.Title & ":" + vbCrLf + vbCrLf & ex.Message, "Save", MessageBoxButtons.OK, MessageBoxIcon.Warning)
			Return False
		End Try
	End Function

	''' <summary>
	''' True when the page keeps the browser's own context menu, and gets the
	''' paste helper and the login helper.
	''' </summary>
	Protected Overridable ReadOnly Property PageOwnsMenu() As Boolean
		Get
			Return False
		End Get
	End Property

	''' <summary>
	''' Called when the page is right clicked. Unless the page owns its menu,
	''' the browser's menu is replaced by the program's own, shown where the
	''' user clicked.
	''' </summary>
	Private Sub OnContextMenuRequested(ByVal sender As Object, ByVal e As CoreWebView2ContextMenuRequestedEventArgs)
		If PageOwnsMenu Then
			' The clipboard flags are refreshed before the browser's own menu offers a paste.
			TellClipboard(Me, EventArgs.Empty)
			Return
		End If

		e.Handled = True

		Try
			' The selection is read now, because the menu is built later.
			SelectedWords = If(e.ContextMenuTarget.HasSelection, e.ContextMenuTarget.SelectionText, "")
		Catch ex As Exception
			SelectedWords = ""
		End Try

		' The point arrives in browser pixels, while the menu is laid down
		' in the scale the browser is shown at, which is not always one.
		Dim Scale As Double = FenreVel.Net48.DeviceDpi(Browser) / 96.0R
		' For example, at 144 DPI the scale is 1.5, and a click at (100, 40) becomes (150, 60).
		Dim Point As New Point(CInt(e.Location.X * Scale), CInt(e.Location.Y * Scale))
		Later(Sub()
				  Dim Menu As ContextMenuStrip = BuildContextMenu(New List(Of String))
				  ' The menu is made anew each time, so it goes once it closes.
				  AddHandler Menu.Closed, Sub() Later(Sub() Menu.Dispose())
				  Menu.Show(Browser, Point)
			  End Sub)
	End Sub

	''' <summary>
	''' Frees the resources of this document, the browser control among them.
	''' </summary>
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			' Stops the back stop timer and frees the hourglass, so no tick runs on a disposed
			' document.
			Loading(False)
			Sound.Gone(Me)
			If PageFindMenu IsNot Nothing Then
				PageFindMenu.Dispose()
				PageFindMenu = Nothing
			End If
			' These handlers sit on objects outside this document, so they are removed here. The
			' browser's own handlers go with the browser.
			If Told Then
				RemoveHandler ItemMenu.Held, AddressOf TellClipboard
				RemoveHandler Handover.Carrying, AddressOf TellClipboard
				Told = False
			End If
		End If
		If disposing AndAlso Browser IsNot Nothing Then
			Try
				Browser.Dispose()
			Catch ex As Exception
			End Try
		End If
		MyBase.Dispose(disposing)
	End Sub

	''' <summary>
	''' The one CoreWebView2 environment all browsers in the program share,
	''' created on first use.
	''' </summary>
	Public Shared Async Function SharedEnvironment() As Task(Of CoreWebView2Environment)
		' Once the environment exists, later callers return it at once.
		If Environment_ IsNot Nothing Then Return Environment_
		' Callers that arrive while creation is under way all await the same task, so only one
		' environment is created. A folder of Nothing uses the installed WebView2 runtime.
		If Starting Is Nothing Then Starting = CoreWebView2Environment.CreateAsync(Nothing, UserDataFolder(), Options_())
		Dim Attempt As Task(Of CoreWebView2Environment) = Starting
		Try
			Environment_ = Await Attempt
		Catch
			' A failed creation is forgotten, so a later caller tries again.
			If Starting Is Attempt Then Starting = Nothing
			Throw
		End Try
		Return Environment_
	End Function

	''' <summary>
	''' Makes the browser usable, setting it up on the shared environment when
	''' it is not yet. False when the browser could not be started.
	''' </summary>
	Protected Async Function EnsureBrowser() As Task(Of Boolean)
		' Returns before anything below runs, so handlers are attached once per browser. Calling
		' the setup a second time would attach every handler twice.
		If Ready Then Return True
		Try
			If Environment_ Is Nothing Then Await SharedEnvironment()
			Await Browser.EnsureCoreWebView2Async(Environment_)

			Dim Settings As CoreWebView2Settings = Browser.CoreWebView2.Settings
			' The browser's menu stays on only for pages that own it. The rest are replaced in
			' OnContextMenuRequested.
			Settings.AreDefaultContextMenusEnabled = PageOwnsMenu
			Settings.IsStatusBarEnabled = False
			' With the browser's own shortcuts off, keys such as Ctrl+F and F5 reach the key
			' handlers below instead of the browser.
			Settings.AreBrowserAcceleratorKeysEnabled = False
			Settings.IsSwipeNavigationEnabled = False
			Settings.IsPasswordAutosaveEnabled = Not Guarded AndAlso Not WebLogins.InUse
			Settings.IsGeneralAutofillEnabled = Not Guarded

			' The files of the web folder are served under the program's own
			' host name.
			Browser.CoreWebView2.SetVirtualHostNameToFolderMapping("app.norbenia",
				WebFolder, CoreWebView2HostResourceAccessKind.Allow)
			If Guarded Then
				' Every request of every kind raises WebResourceRequested, so Admits sees them
				' all.
				Browser.CoreWebView2.AddWebResourceRequestedFilter("*",
					CoreWebView2WebResourceContext.All)
				AddHandler Browser.CoreWebView2.WebResourceRequested, AddressOf OnResourceWanted
			End If

			AddHandler Browser.CoreWebView2.WebMessageReceived, AddressOf OnWebMessage
			If PageOwnsMenu Then
				' Scripts added this way run on documents created after they are added, ahead of
				' the page's own scripts. They must therefore be in place before the first Visit.
				Await Browser.CoreWebView2.AddScriptToExecuteOnDocumentCreatedAsync(PasteHelper)
				Await Browser.CoreWebView2.AddScriptToExecuteOnDocumentCreatedAsync("(function(){if(window.top!==window||window.__dmLogin)return;var L=window.__dmLogin={told:'',sent:''};function seen(e){try{if(!e||e.disabled||e.readOnly)return false;return e.getClientRects().length>0&&getComputedStyle(e).visibility!=='hidden';}catch(x){return false;}}function kind(e){return (e.getAttribute('type')||'text').toLowerCase();}function named(e){return /^(text|email|tel)$/.test(kind(e));}function says(e,loose){var c=(e.getAttribute('autocomplete')||'').toLowerCase();var n=(e.name||e.id||'').toLowerCase();return c.indexOf('username')>=0||/^(identifier|username|user|userid|login|loginfmt)$/.test(n)||(loose&&(n==='email'||kind(e)==='email'));}function pass(){var a=document.querySelectorAll('input[type=password]');for(var i=0;i<a.length;i++)if(seen(a[i]))return a[i];return null;}function user(p){var a=((p&&p.form)||document).querySelectorAll('input');var f=null;for(var i=0;i<a.length;i++){if(a[i]===p)break;if(named(a[i])&&seen(a[i]))f=a[i];}return f;}function alone(){var a=document.querySelectorAll('input');for(var i=0;i<a.length;i++)if(named(a[i])&&seen(a[i])&&says(a[i],false))return a[i];return null;}function kept(p){var a=((p&&p.form)||document).querySelectorAll('input');for(var i=0;i<a.length;i++){var e=a[i];if(e!==p&&e.value&&kind(e)!=='password'&&!seen(e)&&says(e,true))return e.value;}return '';}function who(p){var f=user(p);return f?f.value:kept(p);}function look(){var p=pass();var k=p?'p':(alone()?'u':'');if(!k){L.told='';return;}if(k!==L.told){L.told=k;window.chrome.webview.postMessage('dm-login-form:'+(p?who(p):''));}}function put(e,v){if(!e||e.value||!v)return false;Object.getOwnPropertyDescriptor(HTMLInputElement.prototype,'value').set.call(e,v);e.dispatchEvent(new Event('input',{bubbles:true}));e.dispatchEvent(new Event('change',{bubbles:true}));return true;}L.fill=function(h,u,w){try{if(location.protocol!=='https:'||location.hostname.toLowerCase().replace(/^www\./,'')!==h)return 0;var n=0;var p=pass();if(p){var s=who(p);if(s&&u&&s.toLowerCase()!==u.toLowerCase())return 0;if(put(user(p),u))n++;if(put(p,w))n++;}else if(put(alone(),u))n++;return n;}catch(x){return 0;}};function used(){try{var p=pass();if(!p||!p.value)return;var m=JSON.stringify({u:who(p)||'',p:p.value});if(m===L.sent)return;L.sent=m;window.chrome.webview.postMessage('dm-login-used:'+m);}catch(x){}}document.addEventListener('submit',used,true);document.addEventListener('click',function(e){try{var n=e.target&&e.target.closest?e.target.closest('button,input[type=submit],input[type=button],[role=button],a'):null;if(n)used();}catch(x){}},true);document.addEventListener('keydown',function(e){if(e.key==='Enter')used();},true);var T=0;function soon(){if(T)return;T=setTimeout(function(){T=0;try{look();if(L.sent&&!pass()){L.sent='';window.chrome.webview.postMessage('dm-login-gone');}}catch(x){}},500);}function start(){soon();try{new MutationObserver(soon).observe(document.documentElement,{childList:true,subtree:true,attributes:true,attributeFilter:['style','class','hidden','type']});}catch(x){}}if(document.readyState==='loading')document.addEventListener('DOMContentLoaded',start);else start();})();")
				AddHandler Browser.GotFocus, AddressOf TellClipboard
				AddHandler Browser.CoreWebView2.NavigationCompleted, AddressOf TellClipboard
				AddHandler ItemMenu.Held, AddressOf TellClipboard
				AddHandler Handover.Carrying, AddressOf TellClipboard
				' Told lets Dispose remove the two handlers that are attached to objects outside
				' this document.
				Told = True
			End If
			AddHandler Browser.CoreWebView2.ContextMenuRequested, AddressOf OnContextMenuRequested
			AddHandler Browser.CoreWebView2.NewWindowRequested, AddressOf OnNewWindowRequested
			AddHandler Browser.CoreWebView2.LaunchingExternalUriScheme, AddressOf OnLeavingForAnotherProgram
			AddHandler Browser.CoreWebView2.StatusBarTextChanged, AddressOf OnHoverChanged
			AddHandler Browser.CoreWebView2.ContainsFullScreenElementChanged, AddressOf OnFullScreenChanged
			AddHandler Browser.CoreWebView2.IsDocumentPlayingAudioChanged, AddressOf OnPageSounding
			AddHandler Browser.PreviewKeyDown, AddressOf OnBrowserPreviewKey
			AddHandler Browser.KeyDown, AddressOf OnBrowserKey
			Await WebExtensions.InstallAll(Browser.CoreWebView2.Profile)
			Return True
		Catch ex As Exception
			' Any failure in setup, including extension installation, leaves the browser unusable
			' and shows this message.
			Complain("This needs the WebView2 runtime, which could not be started." + vbCrLf + vbCrLf & ex.Message)
			Return False
		End Try
	End Function

	''' <summary>
	''' Installs the browser extensions again, then reloads the page.
	''' </summary>
	Private Async Sub Reloaded()
		Try
			Await WebExtensions.InstallAll(Browser.CoreWebView2.Profile)
			' Readiness is checked again after the await.
			If Ready Then Browser.CoreWebView2.Reload()
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Loads the document into the browser, and returns True when the page
	''' presented it.
	''' </summary>
	Protected Overrides Async Function LoadDocument(NewItem As FileItem) As Task(Of Boolean)
		If NewItem Is Nothing Then Return False
		' Without the engine (no WebView2 runtime) the complaint says why nothing is drawn, and
		' the document is still read, so what needs no page (saving, converting) goes on.
		Await EnsureBrowser()
		Try
			Return Await Present(NewItem)
		Catch ex As Exception
			Complain("Could not show " & NewItem.Title & ":" + vbCrLf + vbCrLf & ex.Message)
			Return False
		End Try
	End Function

    ''' <summary>
    ''' Opens an address in the page, and waits until the navigation completes.
    ''' Returns True when it succeeded; False when the page is not ready, the
    ''' navigation could not begin, or it failed.
    ''' </summary>
    ''' <param name="Address">Address to navigate to.</param>
    ''' <returns>True when the page completed loading successfully.</returns>
    Protected Async Function VisitAndWait(Address As String) As Task(Of Boolean)
        If Not Ready Then Return False
        Dim Finished As New TaskCompletionSource(Of Boolean)
        ' The handler detaches itself when the first navigation completes.
        Dim OnPageLoaded As EventHandler(Of CoreWebView2NavigationCompletedEventArgs) = Nothing
        OnPageLoaded = Sub(Sender As Object, Args As CoreWebView2NavigationCompletedEventArgs)
                           RemoveHandler Browser.NavigationCompleted, OnPageLoaded
                           Finished.TrySetResult(Args.IsSuccess)
                       End Sub
        ' Attached before Visit, so a navigation that completes at once is not missed. It answers
        ' with the first completion that arrives, whichever navigation that belongs to.
        AddHandler Browser.NavigationCompleted, OnPageLoaded
        Try
            Visit(Address)
        Catch ex As Exception
            ' Detached here because no completion will come for a navigation that never began.
            RemoveHandler Browser.NavigationCompleted, OnPageLoaded
            Return False
        End Try
        Return Await Finished.Task
    End Function

	''' <summary>
	''' Runs the JavaScript in the web page, and returns what it answers, or empty
	''' when there is no page, or the script failed.
	''' </summary>
	Protected Async Function Run(ByVal Script As String) As Task(Of String)
		If Not Ready Then Return ""
		Try
			' The answer is JSON text. Undefined comes back as "null".
			Return Await Browser.ExecuteScriptAsync(Script)
		Catch ex As Exception
			Return ""
		End Try
	End Function

	''' <summary>
	''' Runs the expression on the page, and returns the text it gives. Empty when
	''' the page has no value, or the result could not be read.
	''' </summary>
	Protected Async Function Collect(ByVal Expression As String) As Task(Of String)
		Dim Result As String = Await Run(Expression)
		If String.IsNullOrEmpty(Result) Then Return ""
		Try
			' The script's answer arrives as JSON. A string answer "abc" arrives as "\"abc\"" and
			' comes back as abc. The answer null gives Nothing, returned as empty. A number such
			' as 42 makes Deserialize throw, so it also returns empty.
			Return If(System.Text.Json.JsonSerializer.Deserialize(Of String)(Result), "")
		Catch ex As Exception
			Return ""
		End Try
	End Function

End Class
