' Shows one image, scaled to fit and centred, on a borderless black form that covers the screen of
' a given control, or the primary screen if none is given. Callers can host other controls on it
' and float one strip along the bottom. Two timers drive the form. One polls the cursor to hide
' the pointer and the strip when the mouse rests. The other polls a few keys through user32, so
' they still work while a hosted control has focus. Key presses report Toggled and Skipped to the
' owner, and a double-click or F11 closes the form. Closing stops both timers and shows the
' pointer again.
<System.ComponentModel.DesignerCategory("Code")>
Partial Public Class Stage
	Inherits Form

	Public Event Toggled()
	Public Event Skipped(ByVal Forward As Boolean)

	Private _Picture As Image = Nothing
	''' <summary>
	''' Polls the cursor four times a second. Hidden records whether Cursor.Hide is in effect, so
	''' Hide and Show stay paired.
	''' </summary>
	Private WithEvents Still As New Timer With {.Interval = 250}
	Private Hidden As Boolean = False
	Private LastAt As Point = Point.Empty
	Private LastMoved As Long = Net48.TickCount64
	''' <summary>
	''' Only the most recent Float is tracked here. An earlier floated control stays in Controls but
	''' is no longer placed or hidden.
	''' </summary>
	Private Floating As Control = Nothing
	Private Const Lingers As Integer = 5000

	Private WithEvents Escaping As New Timer With {.Interval = 100}
	Private Const VK_ESCAPE As Integer = &H1B
	Private Const VK_SPACE As Integer = &H20
	Private Const VK_LEFT As Integer = &H25
	Private Const VK_RIGHT As Integer = &H27
	Private ReadOnly Watched() As Integer = {VK_ESCAPE, VK_SPACE, VK_LEFT, VK_RIGHT}
	''' <summary>
	''' Keys that were down at the last poll, so a held key acts once and not on every 100 ms tick.
	''' </summary>
	Private ReadOnly WasDown As New HashSet(Of Integer)
	''' <summary>
	''' Set when the form is built and used for the half-second grace period in Escaping_Tick.
	''' </summary>
	Private ReadOnly Raised As Long = Net48.TickCount64

	Public Sub New(ByVal Over As Control)
		MyBase.New
		SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
		FormBorderStyle = Windows.Forms.FormBorderStyle.None
		ShowInTaskbar = False
		BackColor = Color.Black
		KeyPreview = True
		Text = "Full Screen"
		Dim Screen As Screen = If(Over Is Nothing, Screen.PrimaryScreen, Screen.FromControl(Over))
		' Manual placement lets the Bounds set below hold, instead of the default start position.
		StartPosition = Windows.Forms.FormStartPosition.Manual
		Bounds = Screen.Bounds
		Still.Start()
		Escaping.Start()
	End Sub

	Public Sub Host(ByVal ParamArray Parts() As Control)
		For Each Part In Parts
			If Part IsNot Nothing Then
				Controls.Add(Part)
			End If
		Next
	End Sub

	Public Sub Float(ByVal Part As Control)
		If Part Is Nothing Then
			Exit Sub
		End If
		Floating = Part
		Part.Dock = Windows.Forms.DockStyle.None
		Controls.Add(Part)
		Part.BringToFront()
		' Placement happens before showing, so the strip first appears already at the bottom edge.
		Placed()
		Surfaced()
	End Sub

	Private Sub Placed()
		If Floating Is Nothing Then
			Exit Sub
		End If
		' The strip keeps its own height and spans the full width. For example, a 1920x1080 client
		' and a 60-high strip give bounds (0, 1020, 1920, 60).
		Floating.Bounds = New Rectangle(0, ClientSize.Height - Floating.Height, ClientSize.Width, Floating.Height)
	End Sub

	Protected Overrides Sub OnResize(ByVal e As EventArgs)
		MyBase.OnResize(e)
		Placed()
	End Sub


	Private Sub Surfaced()
		If Floating Is Nothing OrElse Floating.Visible Then
			Exit Sub
		End If
		Floating.Visible = True
		' The strip is brought to the front again so it stays above parts hosted after it.
		Floating.BringToFront()
	End Sub

	Private Sub Submerged()
		If Floating Is Nothing OrElse Not Floating.Visible Then
			Exit Sub
		End If
		Floating.Visible = False
	End Sub

	<System.ComponentModel.Browsable(False)>
	<System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
	Public Property Picture As Image
		Get
			Return _Picture
		End Get
		Set(ByVal value As Image)
			_Picture = value
			Invalidate()
		End Set
	End Property

	Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
		e.Graphics.Clear(Color.Black)
		Dim Image As Image = _Picture
		If Image Is Nothing OrElse Image.Width <= 0 OrElse Image.Height <= 0 Then
			Exit Sub
		End If
		Try
			' The smaller ratio keeps the whole image inside the form. For a 1920x1080 client and
			' an 800x600 image, the ratios are 2.4 and 1.8, so the image is drawn at 1440x1080 at
			' x 240, y 0.
			Dim Factor As Double = Math.Min(CDbl(ClientSize.Width) / CDbl(Image.Width), CDbl(ClientSize.Height) / CDbl(Image.Height))
			Dim Width As Integer = Math.Max(1, CInt(Image.Width * Factor))
			Dim Height As Integer = Math.Max(1, CInt(Image.Height * Factor))
			e.Graphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
			e.Graphics.DrawImage(Image, (ClientSize.Width - Width) \ 2, (ClientSize.Height - Height) \ 2, Width, Height)
		Catch ex As Exception
		End Try
	End Sub

	Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
		MyBase.OnKeyDown(e)
		Select Case e.KeyCode
			Case Keys.PageDown
				RaiseEvent Skipped(True)
			Case Keys.PageUp
				RaiseEvent Skipped(False)
			' These keys are marked handled but do nothing here, because Escaping_Tick acts on
			' them. Acting here as well would handle each press twice.
			Case Keys.Escape, Keys.Space, Keys.Left, Keys.Right
			Case Keys.F11
				Close()
			Case Else
				' Other keys are left unhandled so they reach the focused control.
				Exit Sub
		End Select
		e.Handled = True
	End Sub

	Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
		MyBase.OnMouseDoubleClick(e)
		Close()
	End Sub

	<System.Runtime.InteropServices.DllImport("user32.dll")>
	Private Shared Function GetAsyncKeyState(ByVal Key As Integer) As Short
	End Function

	<System.Runtime.InteropServices.DllImport("user32.dll")>
	Private Shared Function GetForegroundWindow() As IntPtr
	End Function

	Private Function OverAnEdge(ByVal Local As Point) As Boolean
		For Each Child As Control In Controls
			' Filled and undocked children are skipped, and the floating strip is undocked by
			' Float. So only visible edge-docked parts keep the pointer shown.
			If Child.Dock = Windows.Forms.DockStyle.Fill OrElse Child.Dock = Windows.Forms.DockStyle.None OrElse Not Child.Visible Then
				Continue For
			End If
			If Child.Bounds.Contains(Local) Then
				Return True
			End If
		Next
		Return False
	End Function

	''' <summary>
	''' Shows the pointer and the floating strip again when the mouse moves, and hides both once it
	''' has rested for Lingers, unless it rests over a part docked to an edge.
	''' </summary>
	Private Sub Still_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Still.Tick
		Dim At As Point = Cursor.Position
		If At <> LastAt Then
			LastAt = At
			LastMoved = Net48.TickCount64
			Reveal()
			Surfaced()
		ElseIf Not Hidden AndAlso Net48.TickCount64 - LastMoved >= Lingers AndAlso Not OverAnEdge(PointToClient(At)) Then
			Cursor.Hide()
			Hidden = True
			Submerged()
		End If
	End Sub

	''' <summary>
	''' Watches Escape, Space, Left and Right even while a hosted window has the keyboard: Escape
	''' closes the stage, Space toggles, Left and Right skip. A key counts as it goes down, while the
	''' stage is in front, and not in the first half second, so the key that raised the stage does
	''' nothing.
	''' </summary>
	Private Sub Escaping_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Escaping.Tick
		Dim Front As Boolean
		Try
			Front = GetForegroundWindow() = Handle
		Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
			' Without user32 (Mono) the keys cannot be watched.
			Escaping.Stop()
			Return
		End Try
		For Each Key As Integer In Watched
			' The high bit of the result means the key is down right now.
			Dim Down As Boolean = (GetAsyncKeyState(Key) And &H8000) <> 0
			If Not Down Then
				WasDown.Remove(Key)
			ElseIf WasDown.Add(Key) AndAlso Front AndAlso Net48.TickCount64 - Raised >= 500 Then
				Select Case Key
					' Returns at once so no further keys are handled after Close.
					Case VK_ESCAPE : Close() : Return
					Case VK_SPACE : RaiseEvent Toggled()
					Case VK_LEFT : RaiseEvent Skipped(False)
					Case VK_RIGHT : RaiseEvent Skipped(True)
				End Select
			End If
		Next
	End Sub

	Private Sub Reveal()
		If Not Hidden Then
			Exit Sub
		End If
		Cursor.Show()
		Hidden = False
	End Sub

	Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
		Still.Stop()
		Escaping.Stop()
		' Shows the pointer again if the timer hid it, so it is not left hidden once the form is
		' gone.
		Reveal()
		MyBase.OnFormClosed(e)
	End Sub

End Class
