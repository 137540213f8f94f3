Imports System.ComponentModel
Imports System.Drawing

''' <summary>
''' The shape a crop frame must keep: any shape, a kept ratio, or an exact pixel size.
''' Calculates the frame when it is fitted to the picture, moved or dragged by a grip.
''' </summary>
Public NotInheritable Class CropShape

    ''' <summary>
    ''' Only the factories call this, and they keep a ratio's parts within Smallest..Largest and a
    ''' size at least 1, so Down is never 0 where it divides.
    ''' </summary>
    Private Sub New(Kind As CropKind, Across As Double, Down As Double)
        Me.Kind = Kind
        Me.Across = Across
        Me.Down = Down
    End Sub

    ''' <summary>
    ''' Every rejected input returns this one shared instance.
    ''' </summary>
    Public Shared ReadOnly Property Loose As New CropShape(CropKind.Free, 0, 0)

    ''' <summary>
    ''' The kind of shape of this instance.
    ''' </summary>
    Public ReadOnly Property Kind As CropKind

    ''' <summary>
    ''' The width part of the ratio when the kind is a ratio, or the exact width when the kind is a size.
    ''' </summary>
    Public ReadOnly Property Across As Double
    ''' <summary>
    ''' The height part of the ratio when the kind is a ratio, or the exact height when the kind is a size.
    ''' </summary>
    Public ReadOnly Property Down As Double

    ''' <summary>
    ''' The largest accepted part of a ratio.
    ''' </summary>
    Private Const Largest As Double = 100000.0
    ''' <summary>
    ''' The smallest accepted part of a ratio.
    ''' </summary>
    Private Const Smallest As Double = 0.0001

    ''' <summary>
    ''' Creates an instance of crop shape with a certain ratio.
    ''' </summary>
    ''' <param name="Across">The part of the ratio that goes horizontally, such as width.</param>
    ''' <param name="Down">The part of the ratio that goes vertically, such as height.</param>
    ''' <returns>A fixed ratio if they are within range, otherwise a free shape.</returns>
    Public Shared Function OfRatio(Across As Double, Down As Double) As CropShape
        ' Each test is written as Not (x >= limit) so that NaN, for which every comparison is
        ' false, also falls back to a free shape, as does infinity.
        If Not (Across >= Smallest) OrElse Not (Down >= Smallest) OrElse Not (Across <= Largest) OrElse Not (Down <= Largest) Then Return Loose
        Return New CropShape(CropKind.Ratio, Across, Down)
    End Function

    ''' <summary>
    ''' Creates an instance of crop shape that fixes the exact dimensions of a frame.
    ''' </summary>
    ''' <param name="Width">The exact horizontal width of the frame.</param>
    ''' <param name="Height">The exact vertical height of the frame.</param>
    ''' <returns>A fixed size if both are at least 1, otherwise a free shape.</returns>
    Public Shared Function OfSize(Width As Integer, Height As Integer) As CropShape
        If Width < 1 OrElse Height < 1 Then Return Loose
        Return New CropShape(CropKind.Size, Width, Height)
    End Function

    ''' <summary>
    ''' If the frame can be resized by its grips: anything but a fixed size.
    ''' </summary>
    Public ReadOnly Property Resizable As Boolean
        Get
            Return Not Kind = CropKind.Size
        End Get
    End Property

    ''' <summary>
    ''' If the frame can be pulled by its edges as well, as when the shape is free.
    ''' </summary>
    Public ReadOnly Property HasEdges As Boolean
        Get
            Return Kind = CropKind.Free
        End Get
    End Property

    ''' <summary>
    ''' Describes the shape of the frame for the user.
    ''' </summary>
    ''' <returns>The ratio, the size as width x height, or "any shape".</returns>
    Public Function Described() As String
        Select Case Kind
            Case CropKind.Ratio
                Return CropShape.RatioText(Across, Down)
            Case CropKind.Size
                Return CInt(Across) & " x " & CInt(Down)
            Case Else
                Return "any shape"
        End Select
    End Function

    ''' <summary>
    ''' Reads a ratio typed by the user, such as 16:9, 16/9, 16x9 or 1.78; a single number means a ratio to 1.
    ''' </summary>
    ''' <param name="Text">The answer given by the user.</param>
    ''' <param name="Across">Receives the width part of the ratio, or 0 if invalid.</param>
    ''' <param name="Down">Receives the height part of the ratio, or 0 if invalid.</param>
    ''' <returns>If both parts are numbers from 1e-4 to 1e5.</returns>
    Public Shared Function TryRatio(Text As String, ByRef Across As Double, ByRef Down As Double) As Boolean
        Across = 0
        Down = 0

        If String.IsNullOrWhiteSpace(Text) Then Return False

        ' A comma is taken as a decimal point, so "1,78" reads as 1.78 and "1,000" as 1. Empty
        ' pieces are dropped, so ":9" reads as 9 alone, meaning 9:1, and three or more pieces
        ' fail.
        Dim Numbers() = Text.Replace(","c, "."c).Split(New Char() {":"c, "/"c, "x"c, "X"c, "×"c}, StringSplitOptions.RemoveEmptyEntries)
        If Numbers.Length < 1 OrElse Numbers.Length > 2 Then Return False

        ' B starts at 1 so a single number n means n:1.
        Dim A As Double, B As Double = 1
        If Not Double.TryParse(Numbers(0).Trim, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, A) _
           OrElse (Numbers.Length = 2 AndAlso
                  Not Double.TryParse(Numbers(1).Trim, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, B)) Then _
           Return False

        ' Same form as in OfRatio: Double.TryParse with the Float style reads "NaN" and
        ' "Infinity", and these negated comparisons turn both away.
        If Not (A >= Smallest) OrElse Not (B >= Smallest) OrElse Not (A <= Largest) OrElse Not (B <= Largest) Then Return False

        Across = A
        Down = B
        Return True
    End Function

    ''' <summary>
    ''' Gives down the given ratio in a way we can show it on the screen.
    ''' </summary>
    ''' <param name="Across">The width part of the ratio, such as 16.</param>
    ''' <param name="Down">The height part of the ratio, such as 9.</param>
    ''' <returns>A ratio of width:height, such as 16:9.</returns>
    Public Shared Function RatioText(Across As Double, Down As Double) As String
        ' Up to 16 decimals with trailing zeros dropped and a dot in any culture, so 1.5 gives
        ' "1.5" and 16 gives "16", which TryRatio reads back.
        Return Across.ToString("0.################", Globalization.CultureInfo.InvariantCulture) & ":" & Down.ToString("0.################", Globalization.CultureInfo.InvariantCulture)
    End Function


    ''' <summary>
    ''' True only when both parts lie within 1e-6 of whole numbers; they are then reduced by their
    ''' greatest common divisor, so 32:18 gives 16:9 and 1.91:1 gives False. Parts are at most 1e5,
    ''' so CInt cannot overflow.
    ''' </summary>
    Private Function Whole(ByRef A As Integer, ByRef B As Integer) As Boolean
        If Math.Abs(Across - Math.Round(Across)) > 0.000001 OrElse Math.Abs(Down - Math.Round(Down)) > 0.000001 Then Return False
        A = CInt(Math.Round(Across))
        B = CInt(Math.Round(Down))
        If A < 1 OrElse B < 1 Then Return False
        Dim G As Integer = A, H As Integer = B
        While H <> 0
            Dim T As Integer = G Mod H : G = H : H = T
        End While
        A = A \ G : B = B \ G
        Return True
    End Function

    ''' <summary>
    ''' Gives down a frame fitted to the picture and the shape, starting from a given frame.
    ''' The starting frame is cut to the picture (or the whole picture is taken if they do not meet); a ratio becomes the biggest frame of that shape inside it, a size is clamped to the picture, and both are centered on it.
    ''' </summary>
    ''' <param name="Start">The frame to start with.</param>
    ''' <param name="Picture">The picture whose borders the frame cannot exceed.</param>
    ''' <returns>The fitted frame, or an empty rectangle if the picture is empty.</returns>
    Public Function Fitted(Start As Rectangle, Picture As Size) As Rectangle
        Dim Whole = New Rectangle(0, 0, Picture.Width, Picture.Height)
        If Whole.IsEmpty Then Return Nothing
        Dim Part As Rectangle = Rectangle.Intersect(Start, Whole)
        ' A start frame that does not overlap the picture is replaced by the whole picture.
        If Part.IsEmpty Then Part = Whole

        Select Case Kind
            Case CropKind.Ratio
                ' Asks for the full width of the part and lets Shaped trim it to what the height
                ' allows. A 1000 x 500 part at 16:9 gives 880 x 495, centered at offsets 60 and 2.
                Dim Size = Shaped(Part.Width, Part.Width, Part.Height)
                Return Centered(Size.Width, Size.Height, Part, Whole)
            Case CropKind.Size
                ' Each side is clamped on its own, so a fixed size bigger than the picture loses
                ' its proportions: 1920 x 1080 on an 800 x 600 picture becomes 800 x 600.
                Dim Wide = Math.Max(1, Math.Min(CInt(Across), Picture.Width)),
                    Tall = Math.Max(1, Math.Min(CInt(Down), Picture.Height))
                Return Centered(Wide, Tall, Part, Whole)
            Case Else
                Return Part
        End Select
    End Function

    Private Shared Function Centered(Wide As Integer, Tall As Integer, Around As Rectangle, Whole_ As Rectangle) As Rectangle
        ' Floor puts an odd leftover pixel on the right or bottom side; Slid with no movement then
        ' pulls the frame back inside the picture.
        Return Slid(New Rectangle(Around.Left + CInt(Math.Floor((Around.Width - Wide) / 2)),
                                  Around.Top + CInt(Math.Floor((Around.Height - Tall) / 2)),
                                  Wide, Tall),
                    0, 0, Whole_.Size)
    End Function

    ''' <summary>
    ''' Moves a rectangle by x, y, yet it cannot exceed the borders of the picture; its size is kept.
    ''' </summary>
    ''' <param name="Frame">The rectangle to be moved.</param>
    ''' <param name="DX">The movement in x.</param>
    ''' <param name="DY">The movement in y.</param>
    ''' <param name="Picture">The picture in which the rectangle is moved.</param>
    ''' <returns>The moved rectangle, kept inside the picture.</returns>
    Public Shared Function Slid(Frame As Rectangle, DX As Integer, DY As Integer, Picture As Size) As Rectangle
        ' Max is applied after Min, so a frame wider or taller than the picture is placed at 0 and
        ' sticks out past the far side rather than getting a negative position.
        Dim L = Math.Max(0, Math.Min(Picture.Width - Frame.Width, Frame.X + DX)),
            T = Math.Max(0, Math.Min(Picture.Height - Frame.Height, Frame.Y + DY))
        Return New Rectangle(L, T, Frame.Width, Frame.Height)
    End Function

    ''' <summary>
    ''' Gives down the frame as dragged by a grip, keeping its own shape.
    ''' A free frame moves each gripped side on its own, never flipped to a negative area.
    ''' A kept ratio is only dragged by a corner, with the opposite corner anchored, and grows as far as the picture allows; a fixed size is never resized.
    ''' </summary>
    ''' <param name="Was">The frame before it is dragged.</param>
    ''' <param name="Grip">The grip by which the frame is dragged.</param>
    ''' <param name="To_">The mouse location the grip is dragged to.</param>
    ''' <param name="Picture">The picture in which the frame is dragged.</param>
    ''' <returns>The dragged frame, or the frame as it was if the grip cannot resize it.</returns>
    Public Function Dragged(Was As Rectangle, Grip As CropGrip, To_ As Point, Picture As Size) As Rectangle
        If Not Resizable Then Return Was
        ' Only the four side flags count; a grip with none of them leaves the frame unchanged.
        Dim Sides = Grip And (CropGrip.Left Or CropGrip.Top Or CropGrip.Right Or CropGrip.Bottom)
        If Sides = CropGrip.None Then Return Was
        ' The mouse is clamped to 0..Width and 0..Height inclusive, because Right and Bottom are
        ' exclusive and may equal the picture size.
        Dim X = Math.Max(0, Math.Min(Picture.Width, To_.X)), Y = Math.Max(0, Math.Min(Picture.Height, To_.Y))

        If Kind = CropKind.Free Then
            Dim L = Was.Left, T = Was.Top, R = Was.Right, B = Was.Bottom
            ' Each side stays at least one pixel from the opposite one, and Right is computed from
            ' the new Left, so crossing over gives a 1-pixel frame instead of a flipped one.
            ' Example: Left 10, Right 50, Left dragged to 70 gives Left 49.
            If (Sides And CropGrip.Left) <> 0 Then L = Math.Min(X, R - 1)
            If (Sides And CropGrip.Right) <> 0 Then R = Math.Max(X, L + 1)
            If (Sides And CropGrip.Top) <> 0 Then T = Math.Min(Y, B - 1)
            If (Sides And CropGrip.Bottom) <> 0 Then B = Math.Max(Y, T + 1)
            Return Rectangle.FromLTRB(L, T, R, B)
        End If

        Dim Horizontal = (Sides And (CropGrip.Left Or CropGrip.Right)) <> 0,
            Vertical = (Sides And (CropGrip.Top Or CropGrip.Bottom)) <> 0
        ' A kept ratio is only dragged by its corners; an edge grip leaves it unchanged.
        If Not Horizontal OrElse Not Vertical Then Return Was

        Dim FromLeft = (Sides And CropGrip.Left) <> 0, FromTop = (Sides And CropGrip.Top) <> 0
        Dim AnchorX = If(FromLeft, Was.Right, Was.Left), AnchorY = If(FromTop, Was.Bottom, Was.Top)
        ' Room is the distance from the anchor to the picture border in the drag direction: an
        ' anchor at x 300 dragged right on an 800-wide picture has 500.
        Dim RoomX = If(FromLeft, AnchorX, Picture.Width - AnchorX), RoomY = If(FromTop, AnchorY, Picture.Height - AnchorY)
        If RoomX < 1 OrElse RoomY < 1 Then Return Was

        ' Dragging past the anchor clamps each extent to 1 rather than flipping the frame.
        Dim Pulled = New Size(Math.Max(1, If(FromLeft, AnchorX - X, X - AnchorX)), Math.Max(1, If(FromTop, AnchorY - Y, Y - AnchorY)))
        ' The wanted width is the larger of the pulled width and the width the pulled height
        ' implies, so the frame reaches the pointer on both axes: at 16:9 a pull of 100 x 90 wants
        ' 160.
        Dim Shape = Shaped(Math.Max(Pulled.Width, Pulled.Height * Across / Down), RoomX, RoomY)
        Return New Rectangle(If(FromLeft, AnchorX - Shape.Width, AnchorX), If(FromTop, AnchorY - Shape.Height, AnchorY), Shape.Width, Shape.Height)
    End Function

    ''' <summary>
    ''' Computes the size of a kept ratio as wide as wanted yet not wider nor taller than the room.
    ''' </summary>
    ''' <param name="Wanted">The width wanted.</param>
    ''' <param name="RoomW">The width of the room to fit in.</param>
    ''' <param name="RoomH">The height of the room to fit in.</param>
    ''' <returns>An exact multiple of a whole ratio where possible, otherwise the closest size in pixels, at least 1 x 1.</returns>
    Private Function Shaped(Wanted As Double, RoomW As Integer, RoomH As Integer) As Size
        RoomW = Math.Max(1, RoomW) : RoomH = Math.Max(1, RoomH)
        Dim Ratio = Across / Down
        ' The width is capped both by the room width and by the width the room height allows at
        ' this ratio.
        Dim W = Math.Min(Wanted, Math.Min(RoomW, RoomH * Across / Down))

        Dim A As Integer, B As Integer
        ' With a whole ratio the size is an exact multiple of it, so the shape holds to the pixel.
        ' Example: 16:9 with W = 888.9 gives K = 55 and 880 x 495. When W is below A, K is 0 and
        ' the pixel rounding below is used.
        If Whole(A, B) Then
            Dim K = CInt(Math.Floor(W / A))
            If K >= 1 Then Return New Size(K * A, K * B)
        End If

        ' For a ratio such as 1.91:1 with W = 100, the height is Round(52.36) = 52; if rounding
        ' pushes the height past the room, the height takes the room and the width is recomputed
        ' from it.
        Dim WW = Math.Max(1, CInt(Math.Floor(W))),
            HH = Math.Max(1, CInt(Math.Round(WW / Ratio, MidpointRounding.AwayFromZero)))
        If HH > RoomH Then HH = RoomH : WW = Math.Max(1, CInt(Math.Floor(HH * Ratio)))
        Return New Size(Math.Min(WW, RoomW), HH)
    End Function
End Class

''' <summary>
''' The answer given in the crop dialog: the kind of crop, the ratio as typed, and the fixed size.
''' It is saved as text and read back, falling back to a 16:9 ratio when the text is invalid.
''' </summary>
Public NotInheritable Class CropChoice

    ''' <summary>
    ''' The kind of crop chosen: free, ratio, or fixed size.
    ''' </summary>
    Public Property Kind As CropKind = CropKind.Ratio
    ''' <summary>
    ''' The ratio as typed by the user, such as 16:9.
    ''' </summary>
    Public Property Ratio As String = "16:9"
    ''' <summary>
    ''' The width of a fixed size frame, or 0 if not given.
    ''' </summary>
    Public Property Across As Integer = 0
    ''' <summary>
    ''' The height of a fixed size frame, or 0 if not given.
    ''' </summary>
    Public Property Down As Integer = 0

    ''' <summary>
    ''' Gives down the choice as a crop shape.
    ''' </summary>
    ''' <returns>The crop shape of the choice, or a free shape if the choice is invalid.</returns>
    Public Function Shape() As CropShape
        Select Case Kind
            Case CropKind.Ratio
                Dim A As Double, B As Double
                If CropShape.TryRatio(Ratio, A, B) Then Return CropShape.OfRatio(A, B)
                Return CropShape.Loose
            Case CropKind.Size
                Return CropShape.OfSize(Across, Down)
        End Select
        Return CropShape.Loose
    End Function

    Public Function ToText() As String
        ' Four fields separated by "|", such as "ratio|16:9|0|0"; Parse needs exactly four, so the
        ' ratio text must hold no "|".
        Return Kind.ToString.ToLowerInvariant & "|" & Ratio & "|" & CStr(Across) & "|" & CStr(Down)
    End Function

    Public Shared Function Parse(Text As String) As CropChoice
        Dim Fallback = New CropChoice
        If String.IsNullOrWhiteSpace(Text) Then Return Fallback
        Dim Parts() = Text.Split("|"c)
        If Parts.Length <> 4 Then Return Fallback

        Dim K As CropKind
        ' IsDefined is needed because Enum.TryParse also accepts numeric text such as "7" that
        ' names no member.
        If Not [Enum].TryParse(Parts(0), True, K) OrElse Not [Enum].IsDefined(GetType(CropKind), K) Then Return Fallback

        ' Done is the same object as Fallback, so each field that fails to read keeps its default
        ' while the others are taken, and the kind is set last. For "size|junk|0|5" this gives the
        ' size kind, ratio 16:9, width 0 and height 5, which Shape turns into a free shape.
        Dim Done = Fallback
        Dim R1 As Double, R2 As Double
        ' Once it reads as a valid ratio, the text is kept as trimmed, not rewritten.
        If CropShape.TryRatio(Parts(1), R1, R2) Then Done.Ratio = Parts(1).Trim
        Dim W As Integer
        If Integer.TryParse(Parts(2), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, W) AndAlso W > 0 Then Done.Across = W
        Dim H As Integer
        If Integer.TryParse(Parts(3), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, H) AndAlso H > 0 Then Done.Down = H
        Done.Kind = K
        Return Done
    End Function
End Class

''' <summary>
''' The dialog that asks how to crop: any shape, an aspect ratio, or a fixed size; the answer is kept in a CropChoice.
''' </summary>
<DesignerCategory("Code")>
Public NotInheritable Class CropDialog
    Inherits Form

    ''' <summary>
    ''' Field initializers run before this body, so Go and Leave already exist when they are made
    ''' the accept and cancel buttons.
    ''' </summary>
    Private Sub New(Choice As CropChoice, Picture As Size, Start As Size)
        Me.Choice = Choice
        Pic = Picture
        Text = "Crop to a Ratio or Size"
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.Manual
        MaximizeBox = False : MinimizeBox = False : ShowInTaskbar = False
        AutoScaleMode = AutoScaleMode.Font
        Font = New Font("Segoe UI", 9)
        AutoSize = True : AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
        AcceptButton = Go : CancelButton = Leave

        Ratios.Items.AddRange(Usual)
        Ratios.Text = Choice.Ratio
        ' Maximum is set before Value because NumericUpDown throws when Value falls outside
        ' Minimum..Maximum; the saved or start size is clamped to the picture for the same reason.
        Wide.Minimum = 1 : Wide.Maximum = Math.Max(1, Picture.Width)
        Tall.Minimum = 1 : Tall.Maximum = Math.Max(1, Picture.Height)
        Wide.Value = Math.Max(Wide.Minimum, Math.Min(Wide.Maximum, If(Choice.Across > 0, Choice.Across, Math.Max(1, Start.Width))))
        Tall.Value = Math.Max(Tall.Minimum, Math.Min(Tall.Maximum, If(Choice.Down > 0, Choice.Down, Math.Max(1, Start.Height))))
        ' The handlers are attached only later, so checking a radio button here raises no
        ' Arranged; it is called once explicitly at the end.
        Select Case Choice.Kind
            Case CropKind.Free : Anyway.Checked = True
            Case CropKind.Size : BySize.Checked = True
            Case Else : ByRatio.Checked = True
        End Select

        Dim Layout As New TableLayoutPanel With {.AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                                                 .Padding = New Padding(12), .ColumnCount = 3, .Dock = DockStyle.Fill}
        Layout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        Layout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        Layout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))

        Anyway.Margin = New Padding(0, 4, 0, 8)
        Layout.Controls.Add(Anyway, 0, 0) : Layout.SetColumnSpan(Anyway, 3)
        ByRatio.Margin = New Padding(0, 6, 12, 6)
        Ratios.Margin = New Padding(0, 3, 8, 3)
        Layout.Controls.Add(ByRatio, 0, 1) : Layout.Controls.Add(Ratios, 1, 1) : Layout.Controls.Add(Swap, 2, 1)
        BySize.Margin = New Padding(0, 6, 12, 6)
        Dim SizePanel As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Margin = New Padding(0, 3, 0, 3)}
        SizePanel.Controls.Add(Wide)
        SizePanel.Controls.Add(New Label With {.Text = "x", .AutoSize = True, .Margin = New Padding(6, 6, 6, 0)})
        SizePanel.Controls.Add(Tall)
        SizePanel.Controls.Add(New Label With {.Text = "pixels", .AutoSize = True, .Margin = New Padding(6, 6, 0, 0), .ForeColor = SystemColors.GrayText})
        Layout.Controls.Add(BySize, 0, 2) : Layout.Controls.Add(SizePanel, 1, 2) : Layout.SetColumnSpan(SizePanel, 2)

        Note.Margin = New Padding(0, 8, 0, 0)
        Layout.Controls.Add(Note, 0, 3) : Layout.SetColumnSpan(Note, 3)

        Dim Buttons As New FlowLayoutPanel With {.FlowDirection = FlowDirection.RightToLeft, .AutoSize = True, .Anchor = AnchorStyles.Right,
                                                 .Margin = New Padding(0, 10, 0, 0)}
        Buttons.Controls.Add(Leave) : Buttons.Controls.Add(Go)
        Go.TabIndex = 0 : Leave.TabIndex = 1
        Layout.Controls.Add(Buttons, 0, 4) : Layout.SetColumnSpan(Buttons, 3)

        Controls.Add(Layout)
        AddHandler Ratios.Enter, Sub() ByRatio.Checked = True
        AddHandler Wide.Enter, Sub() BySize.Checked = True
        AddHandler Tall.Enter, Sub() BySize.Checked = True
        AddHandler Anyway.CheckedChanged, Sub() Arranged()
        AddHandler ByRatio.CheckedChanged, Sub() Arranged()
        AddHandler BySize.CheckedChanged, Sub() Arranged()
        AddHandler Ratios.TextChanged, Sub() Arranged()
        AddHandler Swap.Click, Sub() Turned()
        Arranged()
    End Sub

    ''' <summary>
    ''' The ratios mostly used for cropping, as width:height.
    ''' </summary>
    Private Shared ReadOnly Usual() As String = {"1:1", "5:4", "4:3", "3:2", "16:9", "2:1", "21:9", "4:5", "3:4", "2:3", "9:16"}
    Private ReadOnly Choice As CropChoice
    Private ReadOnly Pic As Size
    Private ReadOnly Anyway As New RadioButton With {.Text = "Any shape", .AutoSize = True}
    Private ReadOnly ByRatio As New RadioButton With {.Text = "Aspect ratio", .AutoSize = True}
    Private ReadOnly BySize As New RadioButton With {.Text = "Fixed size", .AutoSize = True}
    Private ReadOnly Ratios As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDown, .Width = 120}
    Private ReadOnly Wide As New NumericUpDown With {.Width = 72}
    Private ReadOnly Tall As New NumericUpDown With {.Width = 72}
    Private ReadOnly Swap As New Button With {.Text = "Swap", .AutoSize = True, .MinimumSize = New Size(64, 0)}
    Private ReadOnly Note As New Label With {.AutoSize = True, .MaximumSize = New Size(380, 0), .ForeColor = SystemColors.GrayText}
    Private ReadOnly Go As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .AutoSize = True, .MinimumSize = New Size(80, 0)}
    Private ReadOnly Leave As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .AutoSize = True, .MinimumSize = New Size(80, 0)}

    ''' <summary>
    ''' Updates the note and which buttons can be used for the current choice.
    ''' </summary>
    Private Sub Arranged()
        Swap.Enabled = Not Anyway.Checked
        Dim A As Double, B As Double
        ' Only a ratio can be unreadable; a size is always within the spin boxes' range and any
        ' shape is always valid.
        Dim Understood As Boolean = Not ByRatio.Checked OrElse CropShape.TryRatio(Ratios.Text, A, B)
        Go.Enabled = Understood

        If Anyway.Checked Then
            Note.ForeColor = SystemColors.GrayText
            Note.Text = "The frame is the selection, and can be pulled from any edge or corner. The picture is " &
                        Pic.Width & " x " & Pic.Height & "."
            Return
        End If

        If Not Understood Then
            Note.ForeColor = Color.Firebrick
            Note.Text = "Type a ratio such as 16:9, or 1.91:1."
            Return
        End If

        If ByRatio.Checked Then
            Note.ForeColor = SystemColors.GrayText
            Note.Text = "The biggest frame of that shape that fits inside the selection, which can then be dragged anywhere and pulled by its corners. The picture is " &
                        Pic.Width & " x " & Pic.Height & "."
        Else
            Note.ForeColor = SystemColors.GrayText
            Note.Text = "A frame of exactly that size, which can then be dragged anywhere. The picture is " &
                        Pic.Width & " x " & Pic.Height & "."
        End If
    End Sub

    ''' <summary>
    ''' Swaps the two parts of the ratio, or the width and height of the size.
    ''' </summary>
    Private Sub Turned()
        Dim A As Double, B As Double
        If ByRatio.Checked Then
            ' Going through RatioText also rewrites the text, so "16x9" becomes "9:16".
            If CropShape.TryRatio(Ratios.Text, A, B) Then Ratios.Text = CropShape.RatioText(B, A)
        ElseIf BySize.Checked Then
            Dim X = Wide.Value, Y = Tall.Value
            ' Width and height have different maxima, so swapped values are clamped: on an 800 x
            ' 600 picture, 800 x 300 becomes 300 x 600.
            Wide.Value = Math.Max(Wide.Minimum, Math.Min(Wide.Maximum, Y))
            Tall.Value = Math.Max(Tall.Minimum, Math.Min(Tall.Maximum, X))
        End If
    End Sub

    ''' <summary>
    ''' Puts the answers of the dialog into the choice.
    ''' </summary>
    Private Sub Answered()
        Choice.Kind = If(Anyway.Checked, CropKind.Free, If(BySize.Checked, CropKind.Size, CropKind.Ratio))
        Dim A As Double, B As Double
        ' The ratio is saved whatever kind was chosen, in normalized form, so it is offered again
        ' next time.
        If CropShape.TryRatio(Ratios.Text, A, B) Then Choice.Ratio = CropShape.RatioText(A, B)
        ' In a single-line If both statements depend on the condition, so a saved size is kept
        ' unless fixed size was chosen.
        If BySize.Checked Then Choice.Across = CInt(Wide.Value) : Choice.Down = CInt(Tall.Value)
    End Sub

    ''' <summary>
    ''' An optional and testing shortcut to answer the dialog without showing it.
    ''' </summary>
    Public Shared Property AnswerFor As Func(Of CropChoice, Boolean)

    ''' <summary>
    ''' Asks for the crop shape, starting from the last choice, and saves the new choice.
    ''' </summary>
    ''' <param name="Owner">The window that owns the dialog.</param>
    ''' <param name="Beside">The screen range to show the dialog near.</param>
    ''' <param name="Picture">The real pixel dimension of the picture.</param>
    ''' <param name="Start">The size to default a fixed size to.</param>
    ''' <returns>A valid crop shape or nothing if cancelled.</returns>
    Friend Shared Function Ask(Owner As Windows.Forms.IWin32Window, Beside As Rectangle, Picture As Size, Start As Size) As CropShape
        Dim Choice = CropChoice.Parse(Preferences.CropAsked)
        ' The hook receives the saved choice to change in place; False cancels, True saves it like
        ' a dialog answer.
        If AnswerFor IsNot Nothing Then
            If Not AnswerFor(Choice) Then Return Nothing
        Else
            Using Asking As New CropDialog(Choice, Picture, Start)
                ' The form sizes itself, so PreferredSize gives its size before it is shown.
                Dim Size = Asking.PreferredSize
                Dim Screen = Windows.Forms.Screen.FromRectangle(Beside).WorkingArea
                ' The right edge goes 16 pixels inside the right of Beside and the top 16 below
                ' its top, kept within the working area; Max comes last, so the top-left corner
                ' stays on the screen when the dialog is larger than it.
                Asking.Location = New Point(Math.Max(Screen.Left, Math.Min(Beside.Right - Size.Width - 16, Screen.Right - Size.Width)),
                                            Math.Max(Screen.Top, Math.Min(Beside.Top + 16, Screen.Bottom - Size.Height)))
                If Asking.ShowDialog(Owner) <> DialogResult.OK Then Return Nothing
                ' Called after the dialog closes but before End Using disposes it, while the
                ' controls can still be read.
                Asking.Answered()
            End Using
        End If
        ' The choice is saved even when it turns into a free shape, such as a size with a zero
        ' width.
        Preferences.CropAsked = Choice.ToText()
        Return Choice.Shape()
    End Function
End Class
