Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports FenreVel.SuperColors

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42106 ' Operator '...' doesn't return a value on all code paths

''' <summary>A slim row of small color squares. Clicking a square raises SwatchClicked with
''' its index, so that color can become the Primary color.</summary>
Friend NotInheritable Class ColorSwatchRow : Inherits Control
    ''' <summary>The swatch's index has been clicked.</summary>
    Public Event SwatchClicked(Index As Integer)

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        BackColor = SystemColors.Control
        Margin = New Padding(0, 2, 0, 2)
        AutoSize = True
    End Sub

    Private _colors As IReadOnlyList(Of Color) = New List(Of Color)()

    ''' <summary>The shown swatch colors.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Colors As IReadOnlyList(Of Color)
        Get
            Return _colors
        End Get
        Set(Value As IReadOnlyList(Of Color))
            ' Nothing becomes an empty list, so Count and painting never meet a null list.
            _colors = If(Value, New List(Of Color)())
            Invalidate()
        End Set
    End Property

    ' The square's size scales with the text it sits next to.
    Private ReadOnly Property Side As Integer
        Get
            ' The square is never smaller than 22 pixels.
            Return Math.Max(Font.Height + 8, 22)
        End Get
    End Property

    Public Overrides Function GetPreferredSize(ProposedSize As Size) As Size
        ' The extra 4 pixels give a 2-pixel margin above and below the squares.
        Return New Size(If(ProposedSize.Width > 0, ProposedSize.Width, 220), Side + 4)
    End Function

    ' The swatch index at a given X, or -1 when that X is in no swatch.
    Private Function CellAt(X As Integer) As Integer
        ' Squares start at x 2 and repeat every Side + 6 pixels, so the 6-pixel gap after a square
        ' counts as that square. With Side 22, X 30 gives (28) \ 28 = 1.
        Dim At As Integer = (X - 2) \ (Side + 6)
        ' The X >= 2 test is needed because integer division truncates toward zero: X 0 or 1 would
        ' give (−2) \ 28 = 0 and hit the first square. Y is never checked.
        Return If(X >= 2 AndAlso At >= 0 AndAlso At < _colors.Count, At, -1)
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        e.Graphics.Clear(BackColor)
        For i As Integer = 0 To _colors.Count - 1
            Dim Cell As New Rectangle(2 + i * (Side + 6), 2, Side, Side)
            Using Brush As New SolidBrush(_colors(i))
                e.Graphics.FillRectangle(Brush, Cell)
            End Using
            e.Graphics.DrawRectangle(Pens.Gray, Cell)
        Next
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        Dim At As Integer = CellAt(e.X)
        If e.Button = System.Windows.Forms.MouseButtons.Left AndAlso At >= 0 Then RaiseEvent SwatchClicked(At)
    End Sub

    Private ReadOnly Tip As New ToolTip
    Private TipAt As Integer = -1

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        Dim At As Integer = CellAt(e.X)
        ' The tip is set only when the square under the pointer changes, not on every move. An
        ' empty text shows no tip outside the squares.
        If At <> TipAt Then
            TipAt = At
            Tip.SetToolTip(Me, If(At < 0, "", "A color of the picture, " & ToHex(_colors(At), False) & ". Click to make it the Primary."))
        End If
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then Tip.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class

''' <summary>Draws a little sample of the site, skinned with the colors shown in the color
''' boxes below: a header, a sidebar and a line of text in each, on a content area with
''' a normal text, a link, a panel and a table. Unset colors fall back to typical colors,
''' and colors of transparent dropdowns show blended as the theme applies them.</summary>
Friend NotInheritable Class ColorPreview : Inherits Control
    ''' <summary>Looks up the color the given color box holds, or Nothing when it holds none.</summary>
    Public Lookup As Func(Of String, Color?)

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        Margin = New Padding(0, 2, 0, 0)
        AutoSize = True

        Dim Family As FontFamily = Font.FontFamily
        ' These fonts are built once from the Font at construction, never below 6.5 points. They
        ' belong to this control and are disposed with it.
        Small = New Font(Family, Math.Max(6.5F, Font.Size - 1.5F))
        SmallBold = New Font(Family, Small.Size, FontStyle.Bold)
        Underlined = New Font(Family, Small.Size, FontStyle.Underline)
        Big = New Font(Family, Small.Size + 2, FontStyle.Bold)
    End Sub

    Public Overrides Function GetPreferredSize(ProposedSize As Size) As Size
        Dim Width As Integer = If(ProposedSize.Width > 0, ProposedSize.Width, 240)
        ' The height is at least eight text lines, otherwise 11/20 of the width. A width of 240
        ' gives 132.
        Return New Size(Width, Math.Max(Font.Height * 8, Width * 11 \ 20))
    End Function

    Private ReadOnly Small, SmallBold, Underlined, Big As Font

    ' The color of the first of these color boxes that holds a color, the Fallback when none does.
    Private Function Pick(Name As String, Fallback As Color, ParamArray Instead As String()) As Color
        ' Without a Lookup, every name reads as empty and the Fallback is drawn.
        Dim Held As Color? = If(Lookup?.Invoke(Name), Nothing)
        If Held Is Nothing Then
            For Each Backup As String In Instead
                Held = If(Lookup?.Invoke(Backup), Nothing)
                If Held IsNot Nothing Then Exit For
            Next
        End If
        If Held Is Nothing Then Return Fallback
        Dim Stored As Color = CType(Held, Color)
        If Stored.A < 255 Then ' a transparent dropdown, blended onto white as the theme applies it
            ' Each channel moves from white toward the stored value by alpha / 255. With A 128 and
            ' R 0, R becomes 255 − 255 × 0.502 = 127, and the result is opaque.
            Dim Weight As Double = Stored.A / 255
            Stored = Color.FromArgb(255, CInt(255 + (Stored.R - 255) * Weight), CInt(255 + (Stored.G - 255) * Weight), CInt(255 + (Stored.B - 255) * Weight))
        End If
        Return Stored
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim G As Graphics = e.Graphics
        ' One pixel less each way keeps the right and bottom edges of the border inside the client
        ' area.
        Dim Box As New Rectangle(0, 0, ClientSize.Width - 1, ClientSize.Height - 1)
        ' NoPrefix shows an ampersand as it is, and EndEllipsis cuts text that doesn't fit in
        ' narrow layouts.
        Dim [Single] As TextFormatFlags = TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter

        Dim ContentBackground As Color = Pick("Content_Background", Color.White)
        Using Brush As New SolidBrush(ContentBackground)
            G.FillRectangle(Brush, Box)
        End Using
        ' a header across the top and a sidebar down the left, a content area on the right
        Dim HeaderHeight As Integer = Math.Max(Small.Height + 8, Box.Height \ 5)
        Dim Header As New Rectangle(0, 0, Box.Width, HeaderHeight)
        Using Brush As New SolidBrush(Pick("Header_Background", Color.Gainsboro))
            G.FillRectangle(Brush, Header)
        End Using
        TextRenderer.DrawText(G, "Site title", Big, New Rectangle(8, 0, Box.Width \ 2, HeaderHeight), Pick("Header_Text", Color.Black, "Header_PageTitle", "Header_SiteTitle"), [Single])
        TextRenderer.DrawText(G, "Home", Underlined, New Rectangle(Box.Width \ 2 + 8, 0, Box.Width \ 2 - 16, HeaderHeight), Pick("Header_Link", Color.Blue), [Single] Or TextFormatFlags.Right)

        ' The sidebar takes 30% of the width, so a width of 240 gives 72.
        Dim SidebarWidth As Integer = Box.Width * 3 \ 10
        Dim Sidebar As New Rectangle(0, HeaderHeight, SidebarWidth, Box.Height - HeaderHeight)
        Using Brush As New SolidBrush(Pick("Sidebar_Background", Color.WhiteSmoke))
            G.FillRectangle(Brush, Sidebar)
        End Using
        Dim LineHeight As Integer = Small.Height + 4
        TextRenderer.DrawText(G, "Heading", SmallBold, New Rectangle(8, Sidebar.Top + 4, SidebarWidth - 12, LineHeight), Pick("Sidebar_Heading", Color.Black, "Sidebar_Text"), [Single])
        TextRenderer.DrawText(G, "Some words", Small, New Rectangle(8, Sidebar.Top + 4 + LineHeight, SidebarWidth - 12, LineHeight), Pick("Sidebar_Text", Color.Black), [Single])
        TextRenderer.DrawText(G, "A link", Underlined, New Rectangle(8, Sidebar.Top + 4 + LineHeight * 2, SidebarWidth - 12, LineHeight), Pick("Sidebar_Link", Color.Blue), [Single])

        Dim ContentLeft As Integer = SidebarWidth + 10
        Dim ContentWidth As Integer = Box.Width - ContentLeft - 8
        Dim Top As Integer = HeaderHeight + 4
        TextRenderer.DrawText(G, "Heading", Big, New Rectangle(ContentLeft, Top, ContentWidth, Big.Height + 2), Pick("Content_Heading", Color.Black, "Content_Text"), [Single])
        Top += Big.Height + 2
        ' normal text with an inline link
        TextRenderer.DrawText(G, "Some words, and a", Small, New Rectangle(ContentLeft, Top, ContentWidth \ 2 + 20, LineHeight), Pick("Content_Text", Color.Black), [Single])
        ' The trailing space and the same SingleLine and NoPadding flags keep the measured width
        ' in step with the drawn text, so the link starts right after it.
        Dim LeadWidth As Integer = TextRenderer.MeasureText(G, "Some words, and a ", Small, New Size(ContentWidth, LineHeight), TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding).Width
        TextRenderer.DrawText(G, "link", Underlined, New Rectangle(ContentLeft + LeadWidth, Top, Math.Max(10, ContentWidth - LeadWidth), LineHeight), Pick("Content_Link", Color.Blue), [Single])
        Top += LineHeight + 2

        Dim Panel As New Rectangle(ContentLeft, Top, ContentWidth, Math.Max(LineHeight + 4, Box.Height \ 7))
        Using Path As GraphicsPath = Rounded(Panel, 4)
            Using Brush As New SolidBrush(Pick("Panel_Background", Color.Gainsboro))
                ' Smoothing is on only for the rounded panel and is reset after it, so the other
                ' rectangles keep sharp edges.
                G.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                G.FillPath(Brush, Path)
                G.SmoothingMode = Drawing2D.SmoothingMode.Default
            End Using
        End Using
        TextRenderer.DrawText(G, "A panel", Small, New Rectangle(Panel.Left + 6, Panel.Top, Panel.Width - 12, Panel.Height), Pick("Panel_Text", Color.Black, "Panel_Heading"), [Single])
        Top += Panel.Height + 3

        ' The table fills down to 3 pixels above the border, but it is never shorter than one
        ' line, even if that runs past the bottom.
        Dim Table As New Rectangle(ContentLeft, Top, ContentWidth, Math.Max(LineHeight, Box.Bottom - Top - 3))
        Using Brush As New SolidBrush(Pick("Table_Background", Color.WhiteSmoke))
            G.FillRectangle(Brush, Table)
        End Using
        ' The text height is capped at one row, so the text sits at the top of a tall table.
        TextRenderer.DrawText(G, "Table row", Small, New Rectangle(Table.Left + 6, Table.Top, Table.Width - 12, Math.Min(Table.Height, LineHeight + 2)), Pick("Table_MainText", Color.Black, "Table_Text", "Content_Text"), [Single])

        ' The border is drawn last, so no fill covers it.
        G.DrawRectangle(Pens.Gray, Box)
    End Sub

    Private Shared Function Rounded(Box As Rectangle, Radius As Integer) As GraphicsPath
        Dim Path As New GraphicsPath()
        ' Each corner arc fits a square of twice the radius, so a radius of 4 gives 8-pixel
        ' corners.
        Dim Size As Integer = Radius * 2
        Path.AddArc(Box.Left, Box.Top, Size, Size, 180, 90)
        Path.AddArc(Box.Right - Size, Box.Top, Size, Size, 270, 90)
        Path.AddArc(Box.Right - Size, Box.Bottom - Size, Size, Size, 0, 90)
        Path.AddArc(Box.Left, Box.Bottom - Size, Size, Size, 90, 90)
        Path.CloseFigure()
        Return Path
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            Small.Dispose()
            SmallBold.Dispose()
            Underlined.Dispose()
            Big.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
