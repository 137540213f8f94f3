Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Drawing.Drawing2D

''' <summary>One month shown as six week rows of seven day cells. Lays the month
'''   out through CalendarLayout and paints the banded rows of ledger chips, raises
'''   the events the view acts on, and focuses for the keyboard.</summary>
<DesignerCategory("Code")>
Public NotInheritable Class CalendarGrid
    Inherits Control

    '''<summary>A day number chosen - by a click or a step with the keyboard.</summary>
    Public Event DayChosen(ByVal Which As Date)

    '''<summary>A meeting clicked, the one the view is to show.</summary>
    Public Event EntryChosen(ByVal Entry As CalendarEvent)

    '''<summary>A step to the month before or after the one being shown, by minus one or one.</summary>
    Public Event MonthStepped(ByVal By As Integer)

    '''<summary>The height of the row of weekday names.</summary>
    Private Const HeaderHeight As Integer = 22

    '''<summary>A day row's numeral band.</summary>
    Private Const BandHeight As Integer = 20

    '''<summary>One ledger line, a chip's height.</summary>
    Private Const LineHeight As Integer = 17

    '''<summary>One chip as painted, the meeting it stands for, and the piece of the layout it came from.</summary>
    Private NotInheritable Class Chip
        Public Rect As Rectangle
        Public Entry As CalendarEvent
        Public Piece As CalendarSegment
    End Class

    Private _Month As Date = New Date(2000, 1, 1)
    Private _OnDay As Date = Date.Today
    Private _FirstDay As DayOfWeek = DayOfWeek.Sunday
    Private _First As Date = New Date(2000, 1, 1)
    Private _Selected As Date = New Date(2000, 1, 1)
    Private _Events As List(Of CalendarEvent) = New List(Of CalendarEvent)
    Private _Calendars As IDictionary(Of String, CalendarInfo) = New Dictionary(Of String, CalendarInfo)

    ' The chips and the more markers as they last lay out, to hit test and to paint.
    Private ReadOnly Chips As List(Of Chip) = New List(Of Chip)
    Private ReadOnly MoreSpots As List(Of KeyValuePair(Of Rectangle, Integer)) = New List(Of KeyValuePair(Of Rectangle, Integer))

    ' The type, the day numbers, in bold.
    Private ReadOnly Bold As Font

    ' The hover tips, and the meeting they name.
    Private ReadOnly Tips As ToolTip = New ToolTip()
    Private Pointed As CalendarEvent = Nothing

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.Selectable, True)
        Font = New Font("Segoe UI", 8.5!)
        Bold = New Font("Segoe UI", 8.5!, FontStyle.Bold)
        BackColor = SystemColors.Window

        AddHandler DesktopColors.Changed, AddressOf ColorsChanged
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            RemoveHandler DesktopColors.Changed, AddressOf ColorsChanged
            Bold.Dispose()
            Tips.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The colors changed; repaint once the message loop gets to it.
    Private Sub ColorsChanged()
        Try
            ' BeginInvoke needs a handle. The Catch covers the handle going away between the check
            ' and the call.
            If IsHandleCreated AndAlso Not IsDisposed Then BeginInvoke(Sub() Invalidate(True))
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>Set the month set out - the month shown, the day taken as today,
    '''   and the weekday the calendar opens on - and lay it out.</summary>
    Public Sub SetMonth(ByVal Month As Date, ByVal OnDay As Date, ByVal FirstDay As DayOfWeek)
        ' Only the year and month matter to InMonth, so the day is pinned to the 1st.
        _Month = New Date(Month.Year, Month.Month, 1)
        _OnDay = OnDay.Date
        _FirstDay = FirstDay
        _First = CalendarLayout.FirstCell(_Month, FirstDay)
        ' The selection survives a change of month only if it lies in the new month. Otherwise it
        ' goes to today if today is shown, else to the 1st.
        If Not InMonth(_Selected) Then _Selected = If(InMonth(_OnDay), _OnDay, _Month)
        Relayout()
        Invalidate()
    End Sub

    ''' <summary>Set the events that load on the month.</summary>
    Public Sub SetEvents(ByVal Events As IList(Of CalendarEvent), ByVal Calendars As IDictionary(Of String, CalendarInfo))
        ' The list is copied, so later changes to the caller's list do not show until SetEvents
        ' runs again.
        _Events = If(Events Is Nothing, New List(Of CalendarEvent), New List(Of CalendarEvent)(Events))
        _Calendars = If(Calendars, New Dictionary(Of String, CalendarInfo))
        Relayout()
        Invalidate()
    End Sub

    ''' <summary>Whether a day falls in the month set out.</summary>
    Private Function InMonth(ByVal Which As Date) As Boolean
        Return Which.Year = _Month.Year AndAlso Which.Month = _Month.Month
    End Function

    ''' <summary>The day selected, the one that reads differently from the others.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SelectedDay As Date
        Get
            Return _Selected
        End Get
        Set(ByVal value As Date)
            SelectDay(value)
        End Set
    End Property

    ' The height of one day row: the remaining space split into six.
    Private Function CellHeight() As Integer
        ' Integer division can leave a few pixels unpainted at the bottom. With Height 401, rows
        ' are (401 - 22) \ 6 = 63 high and one pixel is spare.
        Return Math.Max(0, (Height - HeaderHeight) \ CalendarLayout.Rows)
    End Function

    ' The number of ledger lines one day row takes, under the numeral band.
    Private Function LinesFit() As Integer
        ' The 2 keeps the last chip off the cell's bottom rule. A 63 pixel row gives (63 - 20 - 2)
        ' \ 17 = 2 lines.
        Return Math.Max(0, (CellHeight() - BandHeight - 2) \ LineHeight)
    End Function

    ''' <summary>The rectangle of one day cell, its row beneath the weekday names.</summary>
    Public Function CellRect(ByVal Row As Integer, ByVal Col As Integer) As Rectangle
        ' Multiplying before dividing spreads the leftover pixels, so columns differ by at most
        ' one and the last ends at Width. With Width 500, column 0 spans 0 to 71 and column 6
        ' spans 428 to 500.
        Dim Left As Integer = Col * Width \ 7
        Dim Right As Integer = (Col + 1) * Width \ 7
        Dim Top As Integer = HeaderHeight + Row * CellHeight()
        Return New Rectangle(Left, Top, Right - Left, CellHeight())
    End Function

    ' The day a cell stands for.
    Private Function CellDate(ByVal Row As Integer, ByVal Col As Integer) As Date
        Return _First.AddDays(Row * 7 + Col)
    End Function

    ' Lay the events out on the grid. When some do not fit, the more markers take a
    ' line of their own, so the events are placed again with one line fewer.
    Private Sub Relayout()
        Chips.Clear()
        MoreSpots.Clear()
        ' When the control is too small, the lists stay empty and hit tests find no chip.
        If Width <= 0 OrElse Height <= HeaderHeight Then Exit Sub

        ' A first pass may leave days with more events than lines. The "N more" marker then needs
        ' a line of its own, so events are placed again with one line fewer, and the marker takes
        ' the freed line at index Fit. Fit never goes below zero.
        Dim Fit As Integer = LinesFit()
        Dim Layout As CalendarPlaced = CalendarLayout.Place(_Events, _First, Fit)
        If Layout.HasMore Then
            Fit = Math.Max(Fit - 1, 0)
            Layout = CalendarLayout.Place(_Events, _First, Fit)
        End If

        For Each Piece As CalendarSegment In Layout.Segments
            Dim Cell As Rectangle = CellRect(Piece.Row, Piece.Col)
            ' The bar runs to the right edge of the last cell it spans, so it covers the rules
            ' between days.
            Dim End_ As Rectangle = CellRect(Piece.Row, Piece.Col + Piece.Span - 1)
            Dim Top As Integer = Cell.Top + BandHeight + Piece.Lane * LineHeight
            Chips.Add(New Chip With {.Rect = New Rectangle(Cell.Left, Top, End_.Right - Cell.Left, LineHeight),
                .Entry = Piece.Entry, .Piece = Piece})
        Next

        For CellRow As Integer = 0 To 5
            For CellCol As Integer = 0 To 6
                Dim More As Integer = Layout.More(CellRow, CellCol)
                If More > 0 Then
                    Dim Cell As Rectangle = CellRect(CellRow, CellCol)
                    MoreSpots.Add(New KeyValuePair(Of Rectangle, Integer)(New Rectangle(Cell.Left,
                        Cell.Top + BandHeight + Fit * LineHeight, Cell.Width, LineHeight), More))
                End If
            Next
        Next
    End Sub

    ''' <summary>The day of the cell under the point, if any.</summary>
    Public Function DayAt(ByVal At As Point) As Date?
        For CellRow As Integer = 0 To 5
            For CellCol As Integer = 0 To 6
                If CellRect(CellRow, CellCol).Contains(At) Then
                    Return CellDate(CellRow, CellCol)
                End If
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>The meeting under the point, the one laid topmost.</summary>
    Public Function EntryAt(ByVal At As Point) As CalendarEvent
        ' Chips are painted in list order, so later ones lie on top. Searching from the end finds
        ' the topmost.
        For Index As Integer = Chips.Count - 1 To 0 Step -1
            If Chips(Index).Rect.Contains(At) Then Return Chips(Index).Entry
        Next
        Return Nothing
    End Function

    ''' <summary>What the hover tip says about the meeting under the point - the
    '''   dates it covers for one of a day or more, the start and end time for a
    '''   timed one within a day, then its title.</summary>
    Public Function TipFor(ByVal At As Point) As String
        Dim Entry As CalendarEvent = EntryAt(At)
        If Entry Is Nothing Then Return ""
        ' This test must match the one in OnPaint, so the tip describes a bar as dates and a dot
        ' as times.
        If Entry.AllDay OrElse Entry.LastDay > Entry.Start.Date Then
            Dim From As String = Entry.Start.ToString("MMM d", Globalization.CultureInfo.CurrentCulture)
            Dim Through As String = Entry.LastDay.ToString("MMM d", Globalization.CultureInfo.CurrentCulture)
            Return If(From = Through, From, From & " - " & Through) & "  " & Entry.Title
        End If
        Return Entry.Start.ToString("t", Globalization.CultureInfo.CurrentCulture) & " - " _
            & Entry.Finish.ToString("t", Globalization.CultureInfo.CurrentCulture) & "  " & Entry.Title
    End Function

    ' Take the day as the selection, rolling to the month it falls in if it is not shown.
    Private Sub SelectDay(ByVal NewDay As Date)
        ' Rolled is worked out before the selection changes. The day is kept even when it falls
        ' outside the month, since SetMonth only resets a selection that lies outside the new
        ' month.
        Dim Chosen As Date = NewDay.Date
        Dim Rolled As Boolean = Not InMonth(Chosen)
        _Selected = Chosen
        Invalidate()
        ' DayChosen is raised before MonthStepped. Each month step is one month, toward
        ' whichever side of the shown month the day falls, repeated until its month is reached.
        RaiseEvent DayChosen(Chosen)
        If Rolled Then
            Dim Steps As Integer = (Chosen.Year - _Month.Year) * 12 + Chosen.Month - _Month.Month
            For Index As Integer = 1 To Math.Abs(Steps)
                RaiseEvent MonthStepped(Math.Sign(Steps))
            Next
            If InMonth(Chosen) Then _Selected = Chosen
            Invalidate()
        End If
    End Sub

    ''' <summary>Take one step of a key: a day with the left and right arrows, a
    '''   week with the up and down, a month with the page keys, and back to
    '''   today with the home key.</summary>
    Public Sub PressKey(ByVal Key As Keys)
        Select Case Key
            Case Keys.Left : SelectDay(_Selected.AddDays(-1))
            Case Keys.Right : SelectDay(_Selected.AddDays(1))
            Case Keys.Up : SelectDay(_Selected.AddDays(-7))
            Case Keys.Down : SelectDay(_Selected.AddDays(7))
            ' AddMonths clamps to the month's last day, so January 31 steps to the end of
            ' February.
            Case Keys.PageUp : SelectDay(_Selected.AddMonths(-1))
            Case Keys.PageDown : SelectDay(_Selected.AddMonths(1))
            Case Keys.Home : SelectDay(_OnDay)
        End Select
    End Sub

    ''' <summary>Take the scroll wheel as one step, turned upward to the month
    '''   before and downward to the month after.</summary>
    Public Sub Wheel(ByVal Delta As Integer)
        ' Any nonzero delta is one month. A positive delta, the wheel turned away from the user,
        ' goes back a month.
        If Delta <> 0 Then RaiseEvent MonthStepped(If(Delta < 0, 1, -1))
    End Sub

    ' So the arrow and page keys reach the grid rather than the form above it.
    Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
        ' Modifiers are masked off, so a Shift or Ctrl arrow also reaches OnKeyDown, which matches
        ' on KeyCode alone.
        Select Case keyData And Not Keys.Modifiers
            Case Keys.Left, Keys.Right, Keys.Up, Keys.Down, Keys.PageUp, Keys.PageDown, Keys.Home
                Return True
        End Select
        Return MyBase.IsInputKey(keyData)
    End Function

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        Select Case e.KeyCode
            Case Keys.Left, Keys.Right, Keys.Up, Keys.Down, Keys.PageUp, Keys.PageDown, Keys.Home
                PressKey(e.KeyCode)
                e.Handled = True
        End Select
    End Sub

    Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        Wheel(e.Delta)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button <> MouseButtons.Left Then Exit Sub
        ' Focus is taken so the arrow and page keys reach the grid after a click.
        Focus()
        Dim Chosen As Date? = DayAt(e.Location)
        Dim Entry As CalendarEvent = EntryAt(e.Location)
        ' The day under the point is selected first, then the meeting. For a bar, that day may be
        ' any day it covers.
        If Chosen.HasValue Then SelectDay(Chosen.Value)
        If Entry IsNot Nothing Then RaiseEvent EntryChosen(Entry)
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        Dim Entry As CalendarEvent = EntryAt(e.Location)
        ' The tip is set again only when the meeting under the pointer changes, so it does not
        ' restart on every move.
        If ReferenceEquals(Entry, Pointed) Then Exit Sub
        Pointed = Entry
        Tips.SetToolTip(Me, If(Entry Is Nothing, "", TipFor(e.Location)))
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        Relayout()
    End Sub

    ' The look of one event's calendar, by the account behind it.
    Private Function InfoOf(ByVal Entry As CalendarEvent) As CalendarInfo
        Dim Info As CalendarInfo = Nothing
        If Entry.CalendarId IsNot Nothing AndAlso _Calendars.TryGetValue(Entry.CalendarId, Info) Then Return Info
        ' Events with no calendar id, or an id not in the map, fall back to steel blue with white
        ' text.
        Return New CalendarInfo With {.Background = Color.SteelBlue, .Foreground = Color.White}
    End Function

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim G As Graphics = e.Graphics
        G.Clear(BackColor)
        If Width <= 0 OrElse Height <= HeaderHeight Then Exit Sub

        Dim TextFlags As TextFormatFlags = TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPadding

        Using Rule As Pen = New Pen(Color.Gainsboro)
            ' The row of weekday names, the week starting on the day the view chose.
            For DayCol As Integer = 0 To 6
                ' The Mod 7 wraps past Saturday. With Monday first, column 6 gives (1 + 6) Mod 7 =
                ' 0, Sunday.
                Dim Name As String = Globalization.CultureInfo.CurrentCulture.DateTimeFormat.GetAbbreviatedDayName(CType(CInt(_FirstDay + DayCol) Mod 7, DayOfWeek))
                Dim Cell As Rectangle = CellRect(0, DayCol)
                TextRenderer.DrawText(G, Name, Bold, New Rectangle(Cell.Left, 0, Cell.Width, HeaderHeight), SystemColors.ControlText, TextFlags Or TextFormatFlags.HorizontalCenter)
            Next
            G.DrawLine(Rule, 0, HeaderHeight - 1, Width, HeaderHeight - 1)

            ' Each day, its numeral set in the band above its events.
            For CellRow As Integer = 0 To 5
                For CellCol As Integer = 0 To 6
                    Dim Cell As Rectangle = CellRect(CellRow, CellCol)
                    Dim Day As Date = CellDate(CellRow, CellCol)
                    G.DrawRectangle(Rule, Cell.Left, Cell.Top, Cell.Width, Cell.Height)
                    Dim Band As Rectangle = New Rectangle(Cell.Left + 4, Cell.Top + 2, 18, 16)
                    ' Both sides are midnight values, since _OnDay is taken as .Date and cells
                    ' come from _First by whole days.
                    If Day = _OnDay Then
                        ' Today, its numeral on a disc of the accent color.
                        Using Accent As Brush = New SolidBrush(DesktopColors.Selection)
                            G.SmoothingMode = SmoothingMode.AntiAlias
                            G.FillEllipse(Accent, New Rectangle(Cell.Left + 3, Cell.Top + 1, 18, 18))
                            G.SmoothingMode = SmoothingMode.Default
                        End Using
                        TextRenderer.DrawText(G, Day.Day.ToString(), Bold, New Rectangle(Cell.Left + 3, Cell.Top + 1, 18, 18), DesktopColors.SelectionText, TextFlags Or TextFormatFlags.HorizontalCenter)
                    Else
                        TextRenderer.DrawText(G, Day.Day.ToString(), If(InMonth(Day), Bold, Font), Band, If(InMonth(Day), SystemColors.ControlText, Color.Gray), TextFlags)
                    End If
                Next
            Next
        End Using

        ' The chips: a meeting of a day or more as a bar of its color across the days
        ' it covers, open at an edge where it runs on; a timed meeting within a day as
        ' a dot of its color with its start time.
        For Each Drawn As Chip In Chips
            Dim Info As CalendarInfo = InfoOf(Drawn.Entry)
            Dim Entry As CalendarEvent = Drawn.Entry
            Dim Declined As Boolean = (Entry.Response = "declined")
            Dim Face As Font = Font
            If Declined Then
                ' A derived face is made for each chip and disposed in the Finally. The control's
                ' own Font is never disposed here.
                Face = New Font(Font, FontStyle.Strikeout)
            ElseIf Entry.IsTentative Then
                Face = New Font(Font, FontStyle.Italic)
            End If
            Try
                If Entry.AllDay OrElse Entry.LastDay > Entry.Start.Date Then
                    ' A bar is inset 2 pixels only at an end where the meeting really starts or
                    ' stops. It stays flush where it runs on from an earlier row or into the next
                    ' one. A 100 pixel piece with both ends real is 96 wide.
                    Dim Band As Rectangle = New Rectangle(Drawn.Rect.Left + If(Drawn.Piece.FromBefore, 0, 2), Drawn.Rect.Top,
                        Drawn.Rect.Width - If(Drawn.Piece.FromBefore, 0, 2) - If(Drawn.Piece.IntoNext, 0, 2), 16)
                    Using Fill As Brush = New SolidBrush(Info.Background)
                        G.FillRectangle(Fill, Band)
                    End Using
                    TextRenderer.DrawText(G, Entry.Title, Face, New Rectangle(Band.Left + 3, Band.Top, Band.Width - 4, Band.Height), Info.Foreground, TextFlags)
                Else
                    ' A timed meeting within one day: the colored dot, then its
                    ' start time and title.
                    Using Dot As Brush = New SolidBrush(Info.Background)
                        G.FillEllipse(Dot, Drawn.Rect.Left + 5, Drawn.Rect.Top + 5, 6, 6)
                    End Using
                    Dim Text As String = Entry.Start.ToString("t", Globalization.CultureInfo.CurrentCulture) & " " & Entry.Title
                    TextRenderer.DrawText(G, Text, Face, New Rectangle(Drawn.Rect.Left + 13, Drawn.Rect.Top, Drawn.Rect.Width - 15, LineHeight), If(Declined, Color.Gray, SystemColors.ControlText), TextFlags)
                End If
            Finally
                If Not ReferenceEquals(Face, Font) Then Face.Dispose()
            End Try
        Next

        ' How many more events each day holds than its cell fits.
        For Each Spot As KeyValuePair(Of Rectangle, Integer) In MoreSpots
            TextRenderer.DrawText(G, Spot.Value & " more", Font, New Rectangle(Spot.Key.Left + 5, Spot.Key.Top, Spot.Key.Width - 6, LineHeight), Color.DimGray, TextFlags)
        Next

        ' The selected day, outlined, drawn over the rest so it reads from anywhere.
        For CellRow As Integer = 0 To 5
            For CellCol As Integer = 0 To 6

                ' The outline is drawn last, so chips and markers cannot cover it. It can also
                ' fall on a day from the month before or after.
                If CellDate(CellRow, CellCol) = _Selected Then

                    Dim Cell As Rectangle = CellRect(CellRow, CellCol)
                    Using Accent As Pen = New Pen(DesktopColors.Selection, 2.0!)
                        G.DrawRectangle(Accent, Cell.Left + 1, Cell.Top + 1, Cell.Width - 2, Cell.Height - 2)
                    End Using
                End If

            Next
        Next

    End Sub

End Class
