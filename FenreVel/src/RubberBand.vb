' Runs a mouse-driven drag and draws a translucent rectangle over a control while it lasts. Begin
' starts a timer. Each tick polls the pointer and the primary button through the shared delegates
' and raises Dragged with the pointer in owner client coordinates while the button stays down. The
' caller answers by passing a rectangle to Show, which clips it and moves a borderless Marquee
' form there. Once the button is seen up, Release sends one last Dragged, and Finish stops the
' timer, disposes the marquee and raises Ended.
Imports System.Runtime.InteropServices

Public NotInheritable Class RubberBand
	Implements IDisposable

    Delegate Sub DraggedEventHandler(Spot As Point)
	Event Dragged As DraggedEventHandler

    Delegate Sub EndedEventHandler()
	Event Ended As EndedEventHandler

    <DllImport("user32.dll")>
    Private Shared Function GetAsyncKeyState(Key As Integer) As Short

    End Function

    ''' <summary>
    ''' These shared properties serve every instance and can be replaced, so the pointer source,
    ''' button test and modifier source can change without touching the drag logic.
    ''' </summary>
    Public Shared Property PointerNow As Func(Of Point) =
		Function() Control.MousePosition
	Public Shared Property ButtonHeld As Func(Of Boolean) =
        Function()
            ' Picks the button code that is primary under the system's swap setting, then tests
            ' the high bit of the returned state, which is set while that button is down.
            Return (GetAsyncKeyState(If(SystemInformation.MouseButtonsSwapped, 2, 1)) And 32768) <> 0
        End Function

    Public Shared Property Modifiers As Func(Of Keys) =
		Function() Control.ModifierKeys

	Private ReadOnly Owner_ As Control
	Private WithEvents Tick As Timer
	Private Band As Marquee
	Private _Active As Boolean
	Private Finishing As Boolean

	''' <summary>
	''' The band is drawn over Owner, and the pointer is polled about 60 times a second while a
	''' drag is on.
	''' </summary>
	Public Sub New(Owner As Control)
		Owner_ = Owner
		Tick = New Timer With {.Interval = 16}
	End Sub

    Public ReadOnly Property Active As Boolean
        Get
            Return _Active
        End Get
    End Property

	Public Sub Begin()
		' Calling Begin again during a drag does nothing, so the timer is never restarted
		' mid-drag.
		If Not _Active Then
			_Active = True
			Tick.Start()
		End If
	End Sub

	Public Sub Show(Box As Rectangle)
        Try
            If Not _Active OrElse Owner_.IsDisposed Then Exit Sub ' Ignore requests to draw if not active or disposed

            ' For example, a Box of (-10, 5, 50, 20) in a 100×100 client area becomes (0, 5, 40,
            ' 20).
            Dim Rectangle = Drawing.Rectangle.Intersect(Box, Owner_.ClientRectangle) ' Limit the drawing region to the owner's client area

            If Rectangle.Width <= 0 OrElse Rectangle.Height <= 0 Then ' If empty after limiting
                ' The marquee is only hidden here, not disposed, so a later non-empty box reuses
                ' it.
                If Band IsNot Nothing Then Band.Hide()
                Exit Sub
            End If

            If Band Is Nothing Then
                ' Created on the first visible box and owned by the owner's form, so it stays
                ' above that form.
                Band = New Marquee With {
                    .Owner = Owner_.FindForm
                }
            End If

            Band.Bounds = Owner_.RectangleToScreen(Rectangle) ' Sets the intended draw location
            If Not Band.Visible Then Band.Show()
            Band.Invalidate() ' Redraws the band even if the bounds are unchanged
        Catch ex As Exception

        End Try
	End Sub

	Public Sub Finish()
		' Finishing blocks re-entry, for example an Ended handler calling Finish or Release, which
		' would otherwise raise Ended twice.
		If _Active AndAlso Not Finishing Then
			Finishing = True
			Tick.Stop()
			' The timer and marquee are torn down before Ended fires, so handlers run after the
			' band is already gone.
			Hidden()
			Try
				RaiseEvent Ended()
			Finally
				' Reset in Finally so the object is inactive and can Begin again even if an Ended
				' handler throws.
				_Active = False
				Finishing = False
			End Try
		End If
	End Sub

	Public Sub Release()
		If _Active AndAlso Not Finishing Then
			Try
				' Reports the release position as a last Dragged before Ended, so handlers can
				' settle on the final point.
				If Not Owner_.IsDisposed Then RaiseEvent Dragged(Owner_.PointToClient(PointerNow.Invoke()))
			Catch ex As Exception

			End Try
			Finish()
		End If
	End Sub

	Private Sub Tick_Tick(sender As Object, e As EventArgs) Handles Tick.Tick
		Try
			' Order matters here. An inactive band just stops ticking. A disposed owner ends
			' without a final Dragged. A released button goes through Release so the last position
			' is reported.
			If Not _Active Then
				Tick.Stop() : Exit Sub
			ElseIf Owner_.IsDisposed Then
				Finish() : Exit Sub
			ElseIf Not ButtonHeld.Invoke() Then
				Release() : Exit Sub
			Else
				RaiseEvent Dragged(Owner_.PointToClient(PointerNow.Invoke()))
			End If
		Catch ex As Exception

		End Try
	End Sub

	Private Sub Hidden()
		Try
			If Band IsNot Nothing Then
				Band.Hide() : Band.Dispose()
			End If
		Catch ex As Exception

		End Try
		' Cleared even if hiding threw, so the next Show builds a fresh marquee.
		Band = Nothing
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		' Clears the flag directly instead of going through Finish, so disposal never raises
		' Ended.
		_Active = False
		Tick.Stop() : Tick.Dispose()
		Hidden()
	End Sub

	''' <summary>
	''' Borderless, translucent top-level form that does not take focus and serves as the visible
	''' band; Show sets its screen bounds.
	''' </summary>
	Private NotInheritable Class Marquee
		Inherits Form
		Public Sub New()
			FormBorderStyle = Windows.Forms.FormBorderStyle.None
			ShowInTaskbar = False
			StartPosition = Windows.Forms.FormStartPosition.Manual
			BackColor = Color.FromArgb(0, 120, 215)
			Opacity = 0.3
			Size = New Size(1, 1) ' Weird size in exchange for known correct behavior
		End Sub
		Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
			Get
				Return True
			End Get
		End Property
		Protected Overrides ReadOnly Property CreateParams As CreateParams
			Get
				Dim Param As CreateParams = MyBase.CreateParams
				' Adds three extended window style bits to the base parameters before the window
				' is created.
				Param.ExStyle = Param.ExStyle Or &H8000000 Or &H80 Or &H20
				Return Param
			End Get
		End Property
		Protected Overrides Sub OnPaint(e As PaintEventArgs)
			MyBase.OnPaint(e)
			Using Pen As New Pen(Color.FromArgb(0, 84, 153))
                ' Subtracting 1 keeps the right and bottom edges of the outline inside the form,
                ' because DrawRectangle spans one pixel beyond the given width and height.
                e.Graphics.DrawRectangle(Pen, 0, 0, Width - 1, Height - 1)
            End Using
		End Sub
	End Class
End Class
