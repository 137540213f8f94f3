Imports System.ComponentModel
Imports System.Drawing.Drawing2D

''' <summary>
''' The speed graph: the speed that the downloads are moving at, laid out on a
''' time ruler. The speed down is drawn as a filled area, the speed up as a line.
''' Moving the ruler only draws again from the moments already kept; where the
''' moments lie too far apart, no line is drawn across the gap.
''' </summary>
Public Class SpeedTrack
	Inherits FenreVel.LayerBasic

	''' <summary>How much time is shown to start with: five minutes.</summary>
	Public Const FirstSpan As Double = 300

	''' <summary>How many seconds without a moment break the line: a line is not drawn across a time that is lost.</summary>
	Private Const GapSeconds As Double = 3.5

	Private _Series As SpeedSeries = Nothing
	Private Updating As Boolean = False
	Public ReadOnly Property Following As Boolean = True
	Private Wanted As Double = FirstSpan

	''' <summary>The column that the mouse points at, or -1.</summary>
	Private HoverX As Integer = -1
	Private _HoverText As String = ""
	Private _Peak As Double = 0

	Private Const LinePad As Integer = 2

	Private Shared ReadOnly DownInk As Color = Color.FromArgb(52, 152, 219)
	Private Shared ReadOnly UpInk As Color = Color.FromArgb(214, 160, 90)

	Public Sub New()
		TakesFiles = False
		AllowDrop = False
		ShowRuler = True
		AutoHeight = False
		Height = 112
		LayerName = "Speed"

		'it is not told to show less than ten seconds: one second is not any measure of a speed
		View.MinimumSpan = 10
		Updating = True
		Try
			View.SetLimits(0, FirstSpan)
			View.SetRange(0, FirstSpan)
		Finally
			Updating = False
		End Try
		AddHandler View.Changed, AddressOf ViewMoved
	End Sub

	Protected Overrides Sub Dispose(disposing As Boolean)
		If disposing Then
			Try
				RemoveHandler View.Changed, AddressOf ViewMoved
			Catch ex As Exception
			End Try
		End If
		MyBase.Dispose(disposing)
	End Sub

	''' <summary>The speed that is drawn for; setting it follows the live end again.</summary>
	<Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
	Public Property Series As SpeedSeries
		Get
			Return _Series
		End Get
		Set(value As SpeedSeries)
			_Series = value
			_Following = True
			Feed()
		End Set
	End Property

	''' <summary>The words shown for the moment under the mouse.</summary>
	Public ReadOnly Property HoverText As String
		Get
			Return _HoverText
		End Get
	End Property

	''' <summary>The speed at the top of the lane.</summary>
	Public ReadOnly Property PeakShown As Double
		Get
			Return _Peak
		End Get
	End Property

	''' <summary>A moving of the ruler itself: the span that is wanted, and whether the live end is followed.</summary>
	Private Sub ViewMoved()
		If Updating Then Exit Sub
		' Wanted is the span the live range goes back to, never below MinimumSpan. Below, an end
		' within 0.5 of Maximum still counts as the live end.
		Wanted = Math.Max(View.MinimumSpan, View.Span)

		'the live end is followed while the end of the range is held up to it
		_Following = View.Finish >= View.Maximum - 0.5
		Invalidate()
	End Sub

	''' <summary>The limits of the ruler from the moments kept, with the range held to the live end while it is followed.</summary>
	Public Sub Feed()
		Dim current As SpeedSeries.Sample? = If(_Series Is Nothing, Nothing, _Series.Newest())
		Dim oldest As SpeedSeries.Sample? = If(_Series Is Nothing, Nothing, _Series.Oldest())

		' Changes the view makes now are not a move by the user: ViewMoved skips them, so Wanted
		' and Following are kept.
		Updating = True
		Try
			If current Is Nothing Then
				'nothing has been taken yet: the range that is already shown is held
			Else
				' The end is one second past the newest moment, so the newest is not on the very
				' edge. Newest at 3600 gives an end of 3601.
				Dim finish = current.Value.Seconds + 1
				' At least five minutes are always on the ruler: oldest at 3550 and end 3601 give
				' a start of 3301.
				Dim first = Math.Min(oldest.Value.Seconds, finish - FirstSpan)

				View.SetLimits(first, finish)
				View.Position = finish - 1

				'while looking back, the range is held wherever the ruler is pushed
				If _Following Then View.SetRange(finish - Wanted, finish)
			End If
		Finally
			Updating = False
		End Try

		Invalidate()
	End Sub

	''' <summary>Clicks do nothing on the speed track.</summary>
	Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
	End Sub

	Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
	End Sub

	Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
	End Sub

	Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
		HoverAt(e.X)
	End Sub

	Protected Overrides Sub OnMouseLeave(e As EventArgs)
		HoverX = -1
		_HoverText = ""
		HideTip()
		Invalidate()
	End Sub

	''' <summary>The moment that is under the mouse is told of, and the speed that it is down and up at.</summary>
	Public Sub HoverAt(X As Integer)
		Dim told As String = ""
		If _Series IsNot Nothing AndAlso X >= LaneBounds.Left AndAlso X < LaneBounds.Right Then
			' The reach below is 3.5 seconds or three columns, whichever is more: 600 seconds on
			' 400 columns is 1.5 a column, so 4.5.
			Dim moment = FromPixel(X)

			'the moments can lie apart, so the nearest within the gap or a few columns is taken
			Dim reading = _Series.Nearest(moment, Math.Max(GapSeconds, (View.Span / Math.Max(1, LaneBounds.Width)) * 3))
			If reading IsNot Nothing Then
				' The mark goes to the column of the moment found, not of the mouse.
				HoverX = CInt(ToPixel(reading.Value.Seconds))
				told = FenreVel.LayerBasic.TimeText(reading.Value.Seconds, 1) & "   Down " & RateText(reading.Value.Down) & "   Up " & RateText(reading.Value.Up)
			Else
				HoverX = X
			End If
		Else
			HoverX = -1
		End If
		' The tip is only shown again when its words change.
		If told <> _HoverText Then
			_HoverText = told
			ShowTip(told)
		End If
		Invalidate()
	End Sub

	''' <summary>A speed, as the size of the bytes that are moving a second, with the slash on the end of it.</summary>
	Public Shared Function RateText(BytesPerSecond As Double) As String
		Return TorrentList.SizeText(CLng(Math.Max(0, BytesPerSecond))) & "/s"
	End Function

	Protected Overrides ReadOnly Property HeaderAction As String
		Get
			Return "Speed of the downloads; Ctrl+wheel zooms, Shift+wheel slides"
		End Get
	End Property

	Protected Overrides Function ItemTip(Item As FenreVel.StretchItem, Grip As FenreVel.StretchGrip, At As Point) As String
		Return ""
	End Function

	''' <summary>The speed at the top of the lane: the biggest speed in it, rounded up to 1, 2 or 5 times a power of ten, and never below 16384.</summary>
	Private Shared Function RoundedUp(Value As Double) As Double
		Dim floor As Double = 16384
		' With no speed shown, or a small one, the top stays at 16384, so the scale in Runs always
		' has a top above zero.
		If Value <= floor Then Return floor
		' For 37000 the power of ten is 10000; 1 and 2 times it fall short, so 50000 is given.
		Dim ten = Math.Pow(10, Math.Floor(Math.Log10(Value)))
		For Each multiple In New Double() {1, 2, 5, 10}
			If multiple * ten >= Value Then Return multiple * ten
		Next
		Return 10 * ten
	End Function

	Protected Overrides Sub DrawBackground(G As Graphics)
		MyBase.DrawBackground(G)
		Dim lane = LaneBounds
		' Seven seconds are fetched past each side, so a run enters and leaves at the edges
		' instead of starting inside the lane.
		Dim beats As SpeedSeries.Sample() = If(_Series Is Nothing, Array.Empty(Of SpeedSeries.Sample)(), _Series.Between(View.Start - GapSeconds * 2, View.Finish + GapSeconds * 2))

		'take the biggest of the speeds that fall in the time that is shown, that the height goes by what is seen
		Dim biggest As Double = 0
		For Each beat In beats
			If beat.Seconds < View.Start OrElse beat.Seconds > View.Finish Then Continue For
			biggest = Math.Max(biggest, Math.Max(beat.Down, beat.Up))
		Next
		_Peak = RoundedUp(biggest)

		Dim usable = Math.Max(8, lane.Height - 6)
		Dim baseline As Single = lane.Bottom - 3

		'lines at half and at the top of the lane, with the speed at the top written by it
		Using ink As New Pen(Color.FromArgb(60, 255, 255, 255))
			G.DrawLine(ink, lane.Left, baseline - usable \ 2, lane.Right, baseline - usable \ 2)
			G.DrawLine(ink, lane.Left, baseline - usable, lane.Right, baseline - usable)
		End Using
		TextRenderer.DrawText(G, RateText(_Peak), Font, New Rectangle(lane.Right - 90, lane.Top, 86, 14), Color.FromArgb(150, 150, 150), TextFormatFlags.Right Or TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)

		' Shown when no moment falls within seven seconds of the range shown, even when moments
		' are kept elsewhere.
		If beats.Length = 0 Then
			TextRenderer.DrawText(G, "Nothing has been downloaded yet.", Font, New Rectangle(lane.Left + 8, lane.Top + lane.Height \ 2 - 8, lane.Width - 16, 16), Color.FromArgb(150, 150, 150), TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis)
			Exit Sub
		End If

		' The moments past the sides lie outside the lane; the clip keeps them off the wall, and
		' it is reset at the end so the rest can draw there.
		G.SetClip(lane)

		'the speed up is drawn as a line, the speed down over it as a filled area
		Dim down = Runs(beats, lane, baseline, usable, Function(B) B.Down)
		Dim up = Runs(beats, lane, baseline, usable, Function(B) B.Up)

		Using drawn As New Pen(Color.FromArgb(210, UpInk), 1)
			For Each line In up
				' A run of one point has no line to draw.
				If line.Count >= 2 Then G.DrawLines(drawn, line.ToArray())
			Next
		End Using
		Using filler As New SolidBrush(Color.FromArgb(90, DownInk))
			Using drawn As New Pen(DownInk, 1.5F)
				For Each line In down
					If line.Count < 2 Then Continue For
					Dim area As New List(Of PointF)(line)
					' The area is closed down to the baseline under the last point and then the
					' first.
					area.Add(New PointF(line(line.Count - 1).X, baseline))
					area.Add(New PointF(line(0).X, baseline))
					G.FillPolygon(filler, area.ToArray())
					G.DrawLines(drawn, line.ToArray())
				Next
			End Using
		End Using
		G.ResetClip()
	End Sub

	''' <summary>The speeds as runs of points: where moments fall in the same column, one point is kept for them, the highest; where a gap passes that no moment was taken at, the run is brought down to the baseline and a new one begins.</summary>
	Private Function Runs(Beats As SpeedSeries.Sample(), Lane As Rectangle, Baseline As Single, Room As Integer, Pick As Func(Of SpeedSeries.Sample, Double)) As List(Of List(Of PointF))
		Dim found As New List(Of List(Of PointF))()
		Dim run As List(Of PointF) = Nothing
		' Pixels for each byte a second. Room 100 and a top of 50000 give 0.002, so 25000 a second
		' stands 50 pixels up.
		Dim most As Double = If(_Peak > 0, Room / _Peak, 0)

		Dim before As Double = Double.MinValue
		Dim beside As Integer = Integer.MinValue

		For Each beat In Beats
			Dim side As Integer = CInt(ToPixel(beat.Seconds))
			' Capped at the top of the lane: moments past the sides are not counted in the peak
			' and may be higher.
			Dim rise As Single = CSng(Baseline - Math.Min(Room, Pick(beat) * most))

			' Moments at 10 and 15 are 5 seconds apart, more than 3.5, so the run breaks between
			' them.
			If run Is Nothing OrElse beat.Seconds - before > GapSeconds Then

				'close the run that came before by bringing it down to the baseline
				If run IsNot Nothing Then run.Add(New PointF(beside + 1, Baseline))

				run = New List(Of PointF)()
				found.Add(run)

				' Only a run after a gap rises from the baseline; the first one starts at its own
				' height.
				If before <> Double.MinValue Then run.Add(New PointF(side - 1, Baseline))
				run.Add(New PointF(side, rise))
			ElseIf side = beside Then

				'another moment in the same column keeps the highest of them
				Dim last = run(run.Count - 1)
				' Y grows downward, so the smaller Y is the higher speed.
				If rise < last.Y Then run(run.Count - 1) = New PointF(side, rise)
			Else
				run.Add(New PointF(side, rise))
			End If

			before = beat.Seconds
			beside = side
		Next

		Return found
	End Function

	Protected Overrides Sub DrawOverlay(G As Graphics)
		MyBase.DrawOverlay(G)

		Dim lane = LaneBounds
		If HoverX >= lane.Left AndAlso HoverX < lane.Right Then
			Using mark As New Pen(Color.FromArgb(160, 255, 255, 255))
				G.DrawLine(mark, HoverX, lane.Top, HoverX, lane.Bottom)
			End Using
			If _HoverText <> "" Then
				TextRenderer.DrawText(G, _HoverText, Font, New Rectangle(lane.Left + 6, lane.Top + 1, Math.Max(10, lane.Width - 100), 14), Color.Gainsboro, TextFormatFlags.Left Or TextFormatFlags.NoPadding Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
			End If
		End If

		'the name and the speed down and the speed up go on the wall at the left of the lane
		DrawOwnHeader(G)
	End Sub

	''' <summary>The name and the speed down and the speed up, on the wall at the left of the graph.</summary>
	Private Sub DrawOwnHeader(G As Graphics)
		' The wall is 104 wide, the same as the LeftInset of the ruler in SpeedStrip; the words
		' are fit to 94 of it.
		Dim header As New Rectangle(0, 0, 104, ClientSize.Height)
		Using wall As New SolidBrush(FenreVel.StretchableContainer.Shade(BackColor, -6))
			G.FillRectangle(wall, header)
		End Using
		Using parting As New Pen(FenreVel.StretchableContainer.Shade(BackColor, 30))
			G.DrawLine(parting, 103, 0, 103, ClientSize.Height)
			G.DrawLine(parting, 0, ClientSize.Height - 1, 104, ClientSize.Height - 1)
		End Using

		Dim current As SpeedSeries.Sample? = If(_Series Is Nothing, Nothing, _Series.Newest())
		Const Cut As TextFormatFlags = TextFormatFlags.Left Or TextFormatFlags.NoPadding Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine
		DrawLine(G, 0, "Speed", ForeColor, Cut)
		DrawLine(G, 1, "Down " & If(current Is Nothing, "-", RateText(current.Value.Down)), DownInk, Cut)
		DrawLine(G, 2, "Up " & If(current Is Nothing, "-", RateText(current.Value.Up)), UpInk, Cut)

		If Not _Following Then DrawLine(G, 3, "Looking back", Color.FromArgb(150, 150, 150), Cut)
	End Sub

	Private Sub DrawLine(G As Graphics, Index As Integer, Words As String, Ink As Color, Flags As TextFormatFlags)
		Dim spacing = LineStep()
		Using face As Font = CaptionFont(Words, Font)
			TextRenderer.DrawText(G, Words, face, New Rectangle(6, 28 + Index * spacing, 94, spacing - LinePad), Ink, Flags)
		End Using
	End Sub

	''' <summary>A face for the words, made smaller by half points until they fit the wall, but not below six points.</summary>
	Public Shared Function CaptionFont(Words As String, Base As Font) As Font
		Dim size = Base.SizeInPoints
		Const one As TextFormatFlags = TextFormatFlags.Left Or TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine
		Do
			' Each try makes a new Font; the one that fits is given back, and the caller must
			' dispose it.
			Dim face As New Font(Base.FontFamily, size, Base.Style, GraphicsUnit.Point)
			' At six points it is given back even if still too wide, which ends the loop.
			If size <= 6 OrElse TextRenderer.MeasureText(Words, face, New Size(Integer.MaxValue, Integer.MaxValue), one).Width <= 94 Then Return face
			face.Dispose()
			size -= 0.5F
		Loop
	End Function

	Private Function LineStep() As Integer
		Return Math.Max(16, TextRenderer.MeasureText("Ag", Font, New Size(Integer.MaxValue, Integer.MaxValue), TextFormatFlags.NoPadding Or TextFormatFlags.SingleLine).Height) + LinePad
	End Function

	''' <summary>The height that the name and the speeds on the wall need.</summary>
	Public ReadOnly Property HeaderNeeds As Integer
		Get
			' 28 down, four lines (name, down, up, looking back) and 4 to spare; the looking back
			' line is counted even when it is not shown.
			Return 28 + 4 * LineStep() + 4
		End Get
	End Property

End Class
