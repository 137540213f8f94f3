' Two owner-drawn WinForms controls for showing colour roles and a palette. ColorRoleList paints a
' flat list of Row objects, headings and roles, all at one row height. A docked scroll bar holds
' the view's pixel offset. The current mark is kept by role name in _selected rather than by
' index, so SetRows can replace the rows and still keep the mark when the name remains. Clicks and
' navigation keys move the mark, repaint the control and raise RoleChosen. ColorPaletteBox paints
' a four-by-five grid and asks its owner for every colour and ownership through ColorOf and IsOwn
' on each paint, then reports clicked cells through SwatchClicked.
Imports System.ComponentModel
Imports System.Globalization
Imports FenreVel

''' <summary>A selectable, keyboard-movable list of ColorRoles.</summary>
''' <remarks>Each role row shows its swatch, then its name, then its meaning. The highlighted
''' row is the current mark, and a role that reads poorly carries a badge at the right.</remarks>
Friend NotInheritable Class ColorRoleList
    Inherits Control

    ''' <summary>A row is a heading, with Role nothing, or a role.</summary>
    Friend NotInheritable Class Row
        ''' <summary>
        ''' Only drawn when Role is Nothing; role rows ignore it.
        ''' </summary>
        Public Heading As String = ""
        Public Role As ColorRole
        ''' <summary>
        ''' When set, the row gets a round "!" badge and an extra tooltip line, and its role's name
        ''' is listed by Troubled.
        ''' </summary>
        Public Trouble As ColorTrouble

        Public ReadOnly Property IsHeading As Boolean
            Get
                Return Role Is Nothing
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Raised on every click or key move that lands on a role, even when that role was already the
    ''' mark.
    ''' </summary>
    Public Event RoleChosen(Chosen As ColorRole)
    ''' <summary>
    ''' Raised only for right clicks, after RoleChosen, with the point in this control's client
    ''' coordinates.
    ''' </summary>
    Public Event RoleMenuWanted(Target As ColorRole, At As Point)

    ''' <summary>
    ''' SetRows stores the caller's list itself, so later changes to it show on the next paint.
    ''' </summary>
    Private Rows As New List(Of Row)
    ''' <summary>
    ''' Shown only when the rows are taller than the client area; its Value is the pixel offset that
    ''' RowAt, OnPaint and EnsureVisible all add in.
    ''' </summary>
    Private ReadOnly Bar As New VScrollBar() With {.Dock = DockStyle.Right, .Visible = False}
    Private ReadOnly Tip As New ToolTip
    Private ReadOnly HeadingFont As Font
    ''' <summary>
    ''' The mark, by role name; a name no role row carries leaves nothing highlighted.
    ''' </summary>
    Private _selected As String = ""

    Public Sub New()
        ' UserPaint with double buffering means OnPaint draws everything; Selectable lets the
        ' control take focus so keys and the focus rectangle work.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or
                 ControlStyles.Selectable Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw, True)
        TabStop = True
        BackColor = SystemColors.Window
        ForeColor = SystemColors.WindowText
        ' Built once from the font at construction, so it does not follow later Font changes;
        ' Dispose releases it.
        HeadingFont = New Font(Font, FontStyle.Bold)
        Controls.Add(Bar)
        ' Any change of offset, from the bar, the wheel or EnsureVisible, repaints through this
        ' handler.
        AddHandler Bar.ValueChanged, AddressOf OnBarChanged
    End Sub

    Private ReadOnly Property RowHeight As Integer
        Get
            ' Font height plus 8 pixels, never below 22; a 15-pixel font gives 23 and a 12-pixel
            ' font gives 22. Headings and roles share it.
            Return Math.Max(Font.Height + 8, 22)
        End Get
    End Property

    ''' <summary>Shows these rows, marking the role chosen by name as the current mark.</summary>
    Public Sub SetRows(NewRows As List(Of Row), Chosen As String)
        Rows = NewRows
        _selected = If(Chosen, "")
        ' The bar is recomputed for the new row count, but the mark is not scrolled into view,
        ' unlike SelectByName.
        UpdateBar()
        Invalidate()
    End Sub

    ''' <summary>Moves the highlight onto the named role and into view.</summary>
    Public Sub SelectByName(Name As String)
        _selected = If(Name, "")
        ' Finds the first role row with that name; headings are skipped so their Nothing Role is
        ' never read.
        Dim At As Integer = Rows.FindIndex(Function(R) Not R.IsHeading AndAlso R.Role.Name = _selected)
        ' An unknown name still replaces the mark, leaving nothing highlighted.
        If At >= 0 Then EnsureVisible(At)
        Invalidate()
    End Sub

    ''' <summary>Their names in the visible order, run into one string apiece: a heading, then the
    ''' roles it owns.</summary>
    Public Function Groups() As List(Of String)
        Dim Output As New List(Of String)
        Dim Current As String = Nothing
        ' Roles before the first heading are dropped because Current is still Nothing, and a
        ' heading without roles yields just "Name:". Rows A, heading Base, B, C give one entry,
        ' "Base: B C".
        For Each R As Row In Rows
            If R.IsHeading Then
                If Current IsNot Nothing Then Output.Add(Current)
                Current = R.Heading & ":"
            ElseIf Current IsNot Nothing Then
                Current &= " " & R.Role.Name
            End If
        Next
        ' The loop only adds a group when the next heading starts, so the last one is added here.
        If Current IsNot Nothing Then Output.Add(Current)
        Return Output
    End Function

    ''' <summary>The names of the roles that carry a contrast trouble.</summary>
    Public Function Troubled() As List(Of String)
        ' Relies on heading rows carrying no Trouble, since Role.Name is read for every match.
        Return (From R In Rows Where R.Trouble IsNot Nothing Select R.Role.Name).ToList
    End Function

    Private Sub UpdateBar()
        ' Total content height in pixels.
        Dim Height As Integer = Rows.Count * RowHeight
        Dim Page As Integer = Math.Max(1, ClientSize.Height)
        Bar.Visible = Height > Page
        ' When everything fits, the offset is reset so painting and hit tests start at the top.
        If Not Bar.Visible Then Bar.Value = 0 : Return
        Bar.Minimum = 0
        Bar.SmallChange = RowHeight
        Bar.LargeChange = Page
        ' With LargeChange as the page, the largest reachable Value is Height minus Page; 30 rows
        ' of 22 in a 200-pixel view give 660 pixels and offsets 0 to 460.
        Bar.Maximum = Height - 1
        ' Keeps the old offset where possible, clamped into the new range after a resize or new
        ' rows.
        Bar.Value = Math.Max(0, Math.Min(Bar.Value, Bar.Maximum - Bar.LargeChange + 1))
    End Sub

    Private Sub EnsureVisible(At As Integer)
        If Not Bar.Visible Then Return
        Dim Top As Integer = At * RowHeight
        ' Scrolls up to put the row at the top, or down just enough to bring its bottom edge to
        ' the view's bottom. Row 20 of height 22 in a 200-pixel view at offset 0 spans 440 to 462,
        ' so Value becomes 262.
        If Top < Bar.Value Then
            Bar.Value = Math.Max(0, Top)
        ElseIf Top + RowHeight > Bar.Value + ClientSize.Height Then
            Bar.Value = Math.Max(0, Math.Min(Bar.Maximum - Bar.LargeChange + 1, Top + RowHeight - ClientSize.Height))
        End If
    End Sub

    Private Function RowAt(Y As Integer) As Integer
        ' Row 3 for Y 30 at offset 50 with 22-pixel rows, since 80 \ 22 is 3; past the last row
        ' gives -1.
        Dim Index As Integer = (Y + If(Bar.Visible, Bar.Value, 0)) \ RowHeight
        Return If(Index >= 0 AndAlso Index < Rows.Count, Index, -1)
    End Function

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' The page size follows the height, so the bar's range and visibility are recomputed.
        UpdateBar()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim G As Graphics = e.Graphics
        G.Clear(BackColor)
        Dim Scroll As Integer = If(Bar.Visible, Bar.Value, 0)
        Dim Width As Integer = ClientSize.Width - If(Bar.Visible, Bar.Width, 0)
        Dim Height As Integer = RowHeight
        ' Four pixels of margin above and below, giving a square swatch.
        Dim Swatch As Integer = Height - 8
        ' The name column takes 45 percent of the width beside the swatch; the meaning takes the rest.
        Dim NameWidth As Integer = Math.Max(40, (Width - Swatch - 40) * 45 \ 100)
        Dim Flags As TextFormatFlags = TextFormatFlags.Left Or TextFormatFlags.VerticalCenter Or
                                       TextFormatFlags.SingleLine Or TextFormatFlags.NoPrefix Or
                                       TextFormatFlags.EndEllipsis
        ' Paints only rows meeting the view, from the row under the offset to the row under the
        ' bottom edge; offset 50, height 200 and 22-pixel rows give rows 2 to 11.
        For I As Integer = Math.Max(0, Scroll \ Height) To Math.Min(Rows.Count - 1, (Scroll + ClientSize.Height) \ Height)
            Dim Item As Row = Rows(I)
            Dim Band As Rectangle = New Rectangle(0, I * Height - Scroll, Width, Height)
            If Item.IsHeading Then
                Using Fill As New SolidBrush(SystemColors.ControlLight)
                    G.FillRectangle(Fill, Band)
                End Using
                TextRenderer.DrawText(G, Item.Heading, HeadingFont,
                    New Rectangle(Band.X + 6, Band.Y, Band.Width - 12, Band.Height),
                    SystemColors.ControlText, Flags)
            Else
                ' Matched by name, so every role row sharing the mark's name is highlighted.
                Dim IsSelected As Boolean = Item.Role.Name = _selected
                Dim Ink As Color = If(IsSelected, SystemColors.HighlightText, ForeColor)
                If IsSelected Then
                    Using Fill As New SolidBrush(SystemColors.Highlight)
                        G.FillRectangle(Fill, Band)
                    End Using
                End If

                Dim SwatchRect As New Rectangle(Band.X + 14, Band.Y + 4, Swatch, Swatch)
                Dim Value As Color? = Item.Role.Resolved
                If Value IsNot Nothing Then
                    ' The checkerboard under the fill shows through a partly transparent colour.
                    Using Hatch As New Drawing2D.HatchBrush(Drawing2D.HatchStyle.LargeCheckerBoard, Color.White, Color.Gainsboro)
                        G.FillRectangle(Hatch, SwatchRect)
                    End Using
                    Using Fill As New SolidBrush(Value.Value)
                        G.FillRectangle(Fill, SwatchRect)
                    End Using
                Else
                    ' A role with no resolved colour gets a diagonal stroke instead of a fill.
                    G.DrawLine(Pens.Gray, SwatchRect.Left, SwatchRect.Bottom, SwatchRect.Right, SwatchRect.Top)
                End If
                G.DrawRectangle(Pens.Gray, SwatchRect)

                ' Roles of kind Other draw their name in the grey colour instead of the normal
                ' ink.
                Dim FixedField As Boolean = Item.Role.Kind = ColorRoleKind.Other
                Dim Grey As Color = If(IsSelected, SystemColors.HighlightText, SystemColors.GrayText)
                Dim Beside As Integer = SwatchRect.Right + 8

                ' The name leads, then the meaning.
                TextRenderer.DrawText(G, Item.Role.Part.Replace("_"c, " "c), Font,
                    New Rectangle(Beside, Band.Y, NameWidth, Band.Height),
                    If(FixedField, Grey, Ink), Flags)
                ' The meaning column starts after the name column and leaves one row height free
                ' at the right for the badge, never narrower than 10 pixels.
                TextRenderer.DrawText(G, ColorPanel.Describe(Item.Role), Font,
                    New Rectangle(Beside + NameWidth, Band.Y, Math.Max(10, Band.Right - Beside - NameWidth - Height), Band.Height),
                    If(IsSelected, Ink, Grey), Flags)

                If Item.Trouble IsNot Nothing Then
                    ' Anti-aliasing is on only for the round badge and is reset afterwards so
                    ' later lines stay crisp.
                    G.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                    ' Sits in the last row-height of the band, the same size as the swatch.
                    Dim Badge As New Rectangle(Band.Right - Height + 2, Band.Y + 4, Swatch, Swatch)
                    Using Fill As New SolidBrush(Color.FromArgb(200, 60, 30))
                        G.FillEllipse(Fill, Badge)
                    End Using
                    TextRenderer.DrawText(G, "!", HeadingFont, Badge, Color.White,
                        TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
                    G.SmoothingMode = Drawing2D.SmoothingMode.Default
                End If
            End If
        Next
        ' Drawn after all rows so the focus rectangle lies on top, and only around the marked
        ' role.
        If Focused AndAlso Rows.Count > 0 Then
            Dim At As Integer = Rows.FindIndex(Function(R) Not R.IsHeading AndAlso R.Role.Name = _selected)
            If At >= 0 Then ControlPaint.DrawFocusRectangle(G, New Rectangle(0, At * Height - Scroll, Width, Height))
        End If
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Taking focus on click lets the navigation keys work next.
        Focus()
        Dim At As Integer = RowAt(e.Y)
        ' Clicks on headings or below the last row change nothing.
        If At < 0 OrElse Rows(At).IsHeading Then Return
        _selected = Rows(At).Role.Name
        Invalidate()
        RaiseEvent RoleChosen(Rows(At).Role)
        If e.Button = MouseButtons.Right Then RaiseEvent RoleMenuWanted(Rows(At).Role, e.Location)
    End Sub

    ''' <summary>
    ''' The row the tooltip was last set for, so moves within one row do not reset it; -1 means
    ''' none.
    ''' </summary>
    Private TipRow As Integer = -1

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        Dim At As Integer = RowAt(e.Y)
        If At = TipRow Then Return
        TipRow = At
        ' Over a heading or empty space the tooltip is cleared.
        If At < 0 OrElse Rows(At).IsHeading Then Tip.SetToolTip(Me, "") : Return
        Dim Item As Row = Rows(At)
        Dim Text As String = Item.Role.VariableName & ": " & Item.Role.Raw
        If Item.Trouble IsNot Nothing Then
            ' A contrast of 3.2 gives "contrast 3.2 to 1, where 4.5 is needed", both numbers with
            ' the current culture's decimal mark.
            Text &= vbLf & "Reads poorly against " & Item.Trouble.Background.Name.Replace("_"c, " "c) &
                    ": contrast " & Item.Trouble.Contrast.ToString("0.0", CultureInfo.CurrentCulture) &
                    " to 1, where " & 4.5.ToString("0.0", CultureInfo.CurrentCulture) & " is needed."
        End If
        Tip.SetToolTip(Me, Text)
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        ' Forgetting the row makes re-entry over that same row set the tooltip again.
        TipRow = -1
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        ' Only the sign of Delta counts, so each wheel event moves three rows, 66 pixels with
        ' 22-pixel rows, clamped to the bar's range.
        If Bar.Visible Then Bar.Value = Math.Max(0, Math.Min(Bar.Maximum - Bar.LargeChange + 1, Bar.Value - Math.Sign(e.Delta) * RowHeight * 3))
    End Sub

    Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
        ' Modifiers are stripped, so shifted or controlled arrows are also taken as input instead
        ' of moving focus.
        Select Case keyData And Not Keys.Modifiers
            Case Keys.Up, Keys.Down, Keys.Home, Keys.End, Keys.PageUp, Keys.PageDown
                Return True
            Case Else
                Return MyBase.IsInputKey(keyData)
        End Select
    End Function

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        ' Keys move only over role rows; Pickable holds their indexes into Rows.
        Dim Pickable As List(Of Integer) = Enumerable.Range(0, Rows.Count).Where(Function(I) Not Rows(I).IsHeading).ToList
        If Pickable.Count = 0 Then Return
        ' The mark's position among role rows, or -1 when nothing is marked.
        Dim At As Integer = Pickable.FindIndex(Function(I) Rows(I).Role.Name = _selected)
        ' One row less than fits, at least 1; 200 pixels of 22-pixel rows give 8.
        Dim Page As Integer = Math.Max(1, ClientSize.Height \ RowHeight - 1)
        Select Case e.KeyCode
            ' From no mark, Up, Down, Home and PageUp reach the first role, and PageDown reaches
            ' role number Page.
            Case Keys.Up : At = Math.Max(0, At - 1)
            Case Keys.Down : At = Math.Min(Pickable.Count - 1, At + 1)
            Case Keys.PageUp : At = Math.Max(0, At - Page)
            Case Keys.PageDown : At = Math.Min(Pickable.Count - 1, Math.Max(0, At) + Page)
            Case Keys.Home : At = 0
            Case Keys.End : At = Pickable.Count - 1
            ' Other keys leave Handled false and the mark unchanged.
            Case Else : Return
        End Select
        e.Handled = True
        If At < 0 Then At = 0
        _selected = Rows(Pickable(At)).Role.Name
        ' Scrolls by the row's index in Rows, not its place among role rows.
        EnsureVisible(Pickable(At))
        Invalidate()
        ' Raised even when the mark did not move, as with Up on the first role.
        RaiseEvent RoleChosen(Rows(Pickable(At)).Role)
    End Sub

    Protected Overrides Sub OnGotFocus(e As EventArgs)
        MyBase.OnGotFocus(e)
        ' Repaints to add or remove the focus rectangle.
        Invalidate()
    End Sub

    Protected Overrides Sub OnLostFocus(e As EventArgs)
        MyBase.OnLostFocus(e)
        Invalidate()
    End Sub

    Private Sub OnBarChanged(sender As Object, e As EventArgs)
        Invalidate()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            Tip.Dispose()
            ' HeadingFont was created here, so it is released here.
            HeadingFont.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class

''' <summary>A clickable palette, four slots of five shades each, with the slots' captions.</summary>
''' <remarks>Every colour it shows comes from the owner through ColorOf, and a click reports the
''' cell clicked; the owner decides what it means.</remarks>
Friend NotInheritable Class ColorPaletteBox
    Inherits Control

    ''' <summary>
    ''' Left clicks only; the box does not change Marked itself.
    ''' </summary>
    Public Event SwatchClicked(Slot As SchemeSlot, Shade As Integer)

    ''' <summary>The colour of a tone, through whatever scheme the owner builds.</summary>
    Public ColorOf As Func(Of SchemeSlot, Integer, Color)

    ''' <summary>Which slots the scheme gives tones of their own. The rest are another slot's, and
    ''' the box grays them.</summary>
    Public IsOwn As Func(Of SchemeSlot, Boolean)

    ''' <summary>What a click on this box means, answered in the tooltip.</summary>
    Public Hint As String = "Choose a role first, then click here to make it follow this shade."

    ''' <summary>The cell outlined as the marked shade.</summary>
    Public Marked As (Slot As SchemeSlot, Shade As Integer)?

    Private ReadOnly Tip As New ToolTip
    ''' <summary>
    ''' Last cell the tooltip was set for; (-1, -1) means outside the grid.
    ''' </summary>
    Private TipAt As (Slot As Integer, Shade As Integer) = (-1, -1)

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        BackColor = SystemColors.Control
        Margin = Padding.Empty
        ' Auto-sizing uses GetPreferredSize, so the box is four rows tall.
        AutoSize = True
    End Sub

    Private ReadOnly Property RowHeight As Integer
        Get
            Return Math.Max(Font.Height + 10, 24)
        End Get
    End Property

    Private Function CaptionWidth() As Integer
        Dim Widest As Integer = 0
        ' Measures every SchemeSlot name, not just the four painted, and adds 8 pixels.
        For Each Slot As String In [Enum].GetNames(GetType(SchemeSlot))
            Widest = Math.Max(Widest, TextRenderer.MeasureText(Slot, Font).Width)
        Next
        Return Widest + 8
    End Function

    Public Overrides Function GetPreferredSize(proposedSize As Size) As Size
        ' Four rows plus 2 pixels; the width is the proposed one when positive, else 220.
        Return New Size(If(proposedSize.Width > 0, proposedSize.Width, 220), RowHeight * 4 + 2)
    End Function

    '''<summary>The cell under a point, or False outside the grid of swatches.</summary>
    Private Function CellAt(P As Point, ByRef Slot As Integer, ByRef Shade As Integer) As Boolean
        Dim Caption As Integer = CaptionWidth()
        ' Five equal columns right of the captions, less 1 pixel; 220 wide with 60 of captions
        ' gives 31.8 each.
        Dim CellWidth As Double = (ClientSize.Width - Caption - 1) / 5.0
        ' Left of the captions, or with no room for cells, no cell is hit and Slot and Shade keep
        ' their values.
        If P.X < Caption OrElse CellWidth <= 0 Then Return False
        Slot = P.Y \ RowHeight
        ' X 130 with those numbers gives floor(70 / 31.8), shade 2.
        Shade = CInt(Math.Floor((P.X - Caption) / CellWidth))
        Return Slot >= 0 AndAlso Slot <= 3 AndAlso Shade >= 0 AndAlso Shade <= 4
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim G As Graphics = e.Graphics
        G.Clear(BackColor)
        ' Only the background is drawn until the owner supplies ColorOf.
        If ColorOf Is Nothing Then Return
        Dim Caption As Integer = CaptionWidth()
        Dim CellWidth As Double = (ClientSize.Width - Caption - 1) / 5.0
        Dim Height As Integer = RowHeight
        For Slot As Integer = 0 To 3
            Dim Tag As SchemeSlot = CType(Slot, SchemeSlot)
            ' Without IsOwn every slot counts as its own.
            Dim Owned As Boolean = IsOwn Is Nothing OrElse IsOwn(Tag)
            TextRenderer.DrawText(G, Tag.ToString, Font, New Rectangle(0, Slot * Height, Caption, Height),
                If(Owned, SystemColors.ControlText, SystemColors.GrayText),
                TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
            For Shade As Integer = 0 To 4
                ' Each cell is 2 pixels narrower and shorter than its column and row, leaving
                ' gaps.
                Dim Cell As New Rectangle(Caption + CInt(Shade * CellWidth), Slot * Height + 1,
                                          CInt(CellWidth) - 2, Height - 2)
                Dim Tone As Color = ColorOf(Tag, Shade)
                ' Slots that are not their own are faded 60 percent toward the background.
                If Not Owned Then Tone = Mixed(Tone, BackColor, 0.6)
                Using Fill As New SolidBrush(Tone)
                    G.FillRectangle(Fill, Cell)
                End Using
                G.DrawRectangle(Pens.Gray, Cell)
                ' A black frame with a white one inside it, so the mark shows on both dark and
                ' light tones.
                If Marked.HasValue AndAlso Marked.Value.Slot = Tag AndAlso Marked.Value.Shade = Shade Then
                    Dim Highlight As Rectangle = Rectangle.Inflate(Cell, -2, -2)
                    Using Border As New Pen(Color.Black, 2)
                        G.DrawRectangle(Border, Highlight)
                    End Using
                    G.DrawRectangle(Pens.White, Rectangle.Inflate(Highlight, -2, -2))
                End If
            Next
        Next
    End Sub

    ''' <summary>Leans a colour toward another by plain arithmetic on its channels, as an opaque
    ''' colour.</summary>
    Private Shared Function Mixed(One As Color, Other As Color, Toward As Double) As Color
        ' Alpha is forced to 255; a channel of 200 moving toward 240 at 0.6 becomes 224.
        Return Color.FromArgb(255, Between(One.R, Other.R, Toward), Between(One.G, Other.G, Toward),
                              Between(One.B, Other.B, Toward))
    End Function

    Private Shared Function Between(From As Byte, To_ As Byte, Toward As Double) As Integer
        ' Rounds to the nearest integer and clamps to 0 to 255.
        Return Math.Max(0, Math.Min(255, CInt(CInt(From) + (CInt(To_) - CInt(From)) * Toward)))
    End Function

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        Dim Slot As Integer, Shade As Integer
        If e.Button = MouseButtons.Left AndAlso CellAt(e.Location, Slot, Shade) Then
            RaiseEvent SwatchClicked(CType(Slot, SchemeSlot), Shade)
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        Dim Slot As Integer = -1, Shade As Integer = -1
        ' Outside the grid both become -1, so every outside position matches a cleared TipAt.
        If Not CellAt(e.Location, Slot, Shade) Then Slot = -1 : Shade = -1
        If Slot = TipAt.Slot AndAlso Shade = TipAt.Shade Then Return
        TipAt = (Slot, Shade)
        If Slot < 0 Then Tip.SetToolTip(Me, "") : Return
        Dim Tag As SchemeSlot = CType(Slot, SchemeSlot)
        ' Reports the colour from ColorOf before any fading, even for faded slots.
        Dim Text As String = Tag.ToString & " " & CStr(Shade) & ": " & SuperColors.ToHex(ColorOf(Tag, Shade), False)
        If IsOwn IsNot Nothing AndAlso Not IsOwn(Tag) Then
            Text &= vbLf & "This scheme gives " & Tag.ToString & " no color of its own, so it is another slot's."
        End If
        ' The hint always ends the tooltip, on its own line.
        Tip.SetToolTip(Me, Text & vbLf & Hint)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then Tip.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
