' A selection tool panel, built in code, that turns clicks into events and mirrors state that the
' host pushes back through properties. The constructor lays out tool buttons, mode buttons, a
' brush-size row, command buttons and a collapsible refine group, then wires each click to an
' event or a local choice. Every property setter and choice method funnels into Shown, which
' rebuilds checks, visibility, enabling and the offered-mode list from the private fields. Setting
' Tool or Mode raises nothing, while Choose and ChooseMode also raise events. Press, IsEnabled,
' ModesShown, ToolLit, Named and SizeShown let callers drive or inspect the panel by caption
' instead of by control.
Imports System.ComponentModel

<DesignerCategory("Code")>
Partial Friend NotInheritable Class SelectSidebar
  Inherits UserControl

  Public Event ToolChosen(ByVal Way As PictureCanvas.Pointing)
  Public Event ModeChosen(ByVal How As Mask.Joining)
  Public Event BrushSizeChosen(ByVal Size As Integer)
  Public Event AllAsked()
  Public Event InvertAsked()
  Public Event NoneAsked()
  Public Event GrowAsked()
  Public Event ShrinkAsked()
  Public Event SoftenAsked()

  ''' <summary>
  ''' Pairs each tool or mode value with its button, so Shown and ToolLit can find a button's value
  ''' without reading its text.
  ''' </summary>
  Private ReadOnly Ways As New List(Of (Way As PictureCanvas.Pointing, Box As CheckBox))
  Private ReadOnly Modes As New List(Of (How As Mask.Joining, Box As CheckBox))
  ''' <summary>
  ''' Starts as Pointer, which has no button and no entry in Said, so the panel opens with no tool
  ''' lit and the generic "Select" heading.
  ''' </summary>
  Private _Tool As PictureCanvas.Pointing = PictureCanvas.Pointing.Pointer
  Private _Mode As Mask.Joining = Mask.Joining.Replacing
  Private _HasSelection As Boolean
  Private _Working As Boolean
  ''' <summary>
  ''' Refilled by each Shown call with the modes whose buttons are visible. ModesShown hands out
  ''' copies of it.
  ''' </summary>
  Private ReadOnly Offered As New List(Of Mask.Joining)
  Private _SizeOffered As Boolean
  Private Refining As Boolean = True
  ''' <summary>
  ''' While True, moving the size bar updates its label but does not raise BrushSizeChosen, so
  ''' values set by the host are not echoed back.
  ''' </summary>
  Private Quiet As Boolean

  ''' <summary>
  ''' Holds only the three drawable tools. A tool without an entry here gets no button, and Shown
  ''' falls back to the generic heading and hint for it.
  ''' </summary>
  Private Shared ReadOnly Said As New Dictionary(Of PictureCanvas.Pointing, (Word As String, Hint As String)) From {
    {PictureCanvas.Pointing.Box, ("Box", "Drag a box to select it. Shift adds to the selection, Alt takes away.")},
    {PictureCanvas.Pointing.Freehand, ("Freehand", "Draw round what you want selected. Shift adds, Alt takes away.")},
    {PictureCanvas.Pointing.Brush, ("Brush", "Paint the selection on. Alt paints it off. [ and ] change the size.")}
  }

  Private Shared ReadOnly Ink_ As Color = Color.FromArgb(50, 50, 50)
  Private Shared ReadOnly Wash As Color = Color.FromArgb(70, 110, 170)

  Public Sub New()
    Font = New Font("Segoe UI", 9.0F)
    Dock = DockStyle.Fill
    AutoScroll = True
    Dim Stand As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .Padding = New Padding(8)}
    Dim Tools As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Margin = New Padding(0)}
    For Each Way In {PictureCanvas.Pointing.Box, PictureCanvas.Pointing.Freehand, PictureCanvas.Pointing.Brush}
      ' Each click handler gets its own copy of the tool value to capture, so each button reports
      ' its own tool.
      Dim ThisWay As PictureCanvas.Pointing = Way
      Dim Button As CheckBox = Toggle(ToolGlyph(ThisWay), Said(ThisWay).Word, Said(ThisWay).Hint)
      AddHandler Button.Click, Sub() Choose(ThisWay)
      Ways.Add((ThisWay, Button))
      Tools.Controls.Add(Button)
    Next
    Stand.Controls.Add(Tools)
    Stand.Controls.Add(Heading)
    Stand.Controls.Add(Hint)
    ' The order of these tuples is the left-to-right order of the mode buttons. Item1 is the mode,
    ' Item2 the accessible name and Item3 the tooltip text.
    For Each Choice In {
        (Mask.Joining.Replacing, "Replace Selection", "Replace the selection with the new one."),
        (Mask.Joining.Adding, "Add to Selection", "Add the new one to the selection. Shift does this for one drag."),
        (Mask.Joining.Taking, "Take from Selection", "Take the new one away from the selection. Alt does this for one drag."),
        (Mask.Joining.Intersecting, "Intersect with Selection", "Keep only where the new one and the selection overlap.")}
      Dim How As Mask.Joining = Choice.Item1
      Dim Button As CheckBox = Toggle(ModeGlyph(How), Choice.Item2, Choice.Item3)
      Button.Size = New Size(34, 28)
      AddHandler Button.Click, Sub() ChooseMode(How)
      Modes.Add((How, Button))
      ModeRow.Controls.Add(Button)
    Next
    Dim Words As New Label With {.Text = "Mode:", .AutoSize = True, .Margin = New Padding(0, 6, 6, 0)}
    Dim ModeLine As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Margin = New Padding(0)}
    ModeLine.Controls.AddRange({Words, ModeRow})
    Stand.Controls.Add(ModeLine)
    SizeRow.Controls.AddRange({New Label With {.Text = "Size:", .AutoSize = True, .Margin = New Padding(0, 6, 8, 0)}, SizeBar, SizeText})
    Stand.Controls.Add(SizeRow)
    For Each Button In {Everything, Invert, Deselect}
      Stand.Controls.Add(Button)
    Next
    Stand.Controls.Add(RefineHead)
    RefineBody.Controls.AddRange({Grow, Shrink, Soften})
    RefineBody.Margin = New Padding(0)
    Stand.Controls.Add(RefineBody)
    Controls.Add(Stand)
    Tips.SetToolTip(Everything, "Select the whole picture.")
    Tips.SetToolTip(Invert, "Select everything that is not selected, and nothing of what is.")
    Tips.SetToolTip(Deselect, "Select nothing.")
    Tips.SetToolTip(Grow, "Make the selection larger all round, by as much as you say.")
    Tips.SetToolTip(Shrink, "Make the selection smaller all round, by as much as you say.")
    Tips.SetToolTip(Soften, "Make the edge of the selection fade out, by as much as you say.")
    Tips.SetToolTip(SizeBar, "How wide the brush is. [ and ] change it too.")
    AddHandler Everything.Click, Sub() RaiseEvent AllAsked()
    AddHandler Invert.Click, Sub() RaiseEvent InvertAsked()
    AddHandler Deselect.Click, Sub() RaiseEvent NoneAsked()
    AddHandler Grow.Click, Sub() RaiseEvent GrowAsked()
    AddHandler Shrink.Click, Sub() RaiseEvent ShrinkAsked()
    AddHandler Soften.Click, Sub() RaiseEvent SoftenAsked()
    AddHandler RefineHead.Click, Sub() Refined(Not Refining)
    ' The label follows the bar on every change, but the event is only raised for changes that the
    ' BrushSize setter did not make.
    AddHandler SizeBar.ValueChanged, Sub()
                                       SizeText.Text = SizeBar.Value.ToString
                                       If Quiet Then Exit Sub
                                       RaiseEvent BrushSizeChosen(SizeBar.Value)
                                     End Sub
    SizeText.Text = SizeBar.Value.ToString
    ' Runs the refine header and the button state once, so the panel is consistent before any
    ' property is set.
    Refined(True)
    Shown()
  End Sub

  <Browsable(False)>
  <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
  Public Property Tool() As PictureCanvas.Pointing
    Get
      Return _Tool
    End Get
    Set(ByVal Way As PictureCanvas.Pointing)
      _Tool = Way
      Shown()
    End Set
  End Property

  <Browsable(False)>
  <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
  Public Property Mode() As Mask.Joining
    Get
      Return _Mode
    End Get
    Set(ByVal How As Mask.Joining)
      _Mode = How
      Shown()
    End Set
  End Property

  <Browsable(False)>
  <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
  Public Property BrushSize() As Integer
    Get
      Return SizeBar.Value
    End Get
    Set(ByVal Size As Integer)
      Quiet = True
      Try
        ' Clamps into the bar's range rather than letting an out-of-range value reach it. With a
        ' range of 1 to 100, for example, 150 becomes 100 and 0 becomes 1.
        SizeBar.Value = Math.Max(SizeBar.Minimum, Math.Min(SizeBar.Maximum, Size))
        SizeText.Text = SizeBar.Value.ToString
      Finally
        Quiet = False
      End Try
    End Set
  End Property

  <Browsable(False)>
  <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
  Public Property HasSelection() As Boolean
    Get
      Return _HasSelection
    End Get
    Set(ByVal Made As Boolean)
      _HasSelection = Made
      Shown()
    End Set
  End Property

  <Browsable(False)>
  <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
  Public Property Working() As Boolean
    Get
      Return _Working
    End Get
    Set(ByVal Open As Boolean)
      _Working = Open
      Shown()
    End Set
  End Property

  ''' <summary>
  ''' Rebuilds all visible state from _Tool, _Mode, _HasSelection and _Working. It never raises
  ''' events, so setters can call it freely.
  ''' </summary>
  Private Sub Shown()
    Dim Check = Said.ContainsKey(_Tool)
    ' The brush offers only Adding and Taking, and it is the only tool that shows the size row.
    Dim Round = _Tool = PictureCanvas.Pointing.Brush
    For Each Way In Ways
      Way.Box.Checked = (Way.Way = _Tool)
    Next
    Heading.Text = If(Check, Said(_Tool).Word, "Select")
    Hint.Text = If(Check, Said(_Tool).Hint, "Choose a tool, then drag on the picture. Point, on the bar, moves the picture and asks what can be done to what is there.")
    Offered.Clear()
    For Each Way In Modes
      ' With the brush, a stored Replacing or Intersecting mode is shown as Adding without
      ' changing _Mode. So Brush plus Replacing lights the Adding button, and switching back to
      ' Box lights Replacing again.
      Way.Box.Checked = (Way.How = If(Round AndAlso (_Mode = Mask.Joining.Replacing OrElse _Mode = Mask.Joining.Intersecting),
          Mask.Joining.Adding, _Mode))
      Dim Okay = Not Round OrElse (Way.How = Mask.Joining.Adding OrElse Way.How = Mask.Joining.Taking)
      Way.Box.Visible = Okay
      If Okay Then Offered.Add(Way.How)
    Next
    _SizeOffered = Round
    SizeRow.Visible = Round
    ' Select All needs only an open picture. The other five commands also need an existing
    ' selection.
    Everything.Enabled = _Working
    For Each Button In {Invert, Deselect, Grow, Shrink, Soften}
      Button.Enabled = _Working AndAlso _HasSelection
    Next
  End Sub

  ''' <summary>
  ''' Shows or hides the refine buttons and changes the header's arrow to match. Refining keeps the
  ''' current state so the header click can flip it.
  ''' </summary>
  Private Sub Refined(ByVal Open As Boolean)
    Refining = Open
    RefineHead.Text = If(Open, "▾"c, "▸"c) & "  Refine Selection"
    RefineBody.Visible = Open
  End Sub

  ''' <summary>
  ''' Unlike the Tool setter, this also raises ToolChosen. Shown runs first, so handlers see the
  ''' panel already updated.
  ''' </summary>
  Public Sub Choose(ByVal Way As PictureCanvas.Pointing)
    _Tool = Way
    Shown()
    RaiseEvent ToolChosen(Way)
  End Sub

  Public Sub ChooseMode(ByVal How As Mask.Joining)
    _Mode = How
    Shown()
    RaiseEvent ModeChosen(How)
  End Sub

  ''' <summary>
  ''' Lets callers such as menus or keys run a command by its caption. A disabled or unknown caption
  ''' does nothing and returns False, because IsEnabled returns False for both.
  ''' </summary>
  Public Function Press(ByVal Caption As String) As Boolean
    If Not IsEnabled(Caption) Then Return False
    ' These captions must match the buttons' Text exactly, because IsEnabled finds buttons by
    ' ordinal text comparison before this runs.
    Select Case Caption
      Case "Select All" : RaiseEvent AllAsked()
      Case "Invert Selection" : RaiseEvent InvertAsked()
      Case "Deselect" : RaiseEvent NoneAsked()
      Case "Grow..." : RaiseEvent GrowAsked()
      Case "Shrink..." : RaiseEvent ShrinkAsked()
      Case "Soften the Edge..." : RaiseEvent SoftenAsked()
      Case Else : Return False
    End Select
    Return True
  End Function

  ''' <summary>
  ''' Finds the button whose Text equals Caption, case-sensitive. A caption that matches no button
  ''' reads as disabled.
  ''' </summary>
  Public Function IsEnabled(ByVal Caption As String) As Boolean
    For Each Button In {Everything, Invert, Deselect, Grow, Shrink, Soften}
      If String.Equals(Button.Text, Caption, StringComparison.Ordinal) Then Return Button.Enabled
    Next
    Return False
  End Function

  Public Function ModesShown() As List(Of Mask.Joining)
    Return New List(Of Mask.Joining)(Offered)
  End Function

  ''' <summary>
  ''' Reads the lit button rather than _Tool. When _Tool has no button, such as Pointer, nothing is
  ''' lit and Pointer is returned.
  ''' </summary>
  Public Function ToolLit() As PictureCanvas.Pointing
    For Each Way In Ways
      If Way.Box.Checked Then Return Way.Way
    Next
    Return PictureCanvas.Pointing.Pointer
  End Function

  Public ReadOnly Property Named() As String
    Get
      Return Heading.Text
    End Get
  End Property

  ''' <summary>
  ''' Mirrors SizeRow's visibility as last set by Shown, which is True only for the brush.
  ''' </summary>
  Public ReadOnly Property SizeShown() As Boolean
    Get
      Return _SizeOffered
    End Get
  End Property

  Private Shared Function Made(ByVal Words As String) As Button
    Return New Button With {.Text = Words, .AutoSize = False, .Size = New Size(250, 28), .UseVisualStyleBackColor = True, .Margin = New Padding(0, 0, 0, 4)}
  End Function

  Private Function Toggle(ByVal Face As Image, ByVal Name As String, ByVal Tip As String) As CheckBox
    ' AutoCheck is off, so clicking never flips Checked by itself. Only Shown sets it, which keeps
    ' exactly one tool lit, or none.
    Dim Button As New CheckBox With {.Appearance = Appearance.Button, .AutoCheck = False, .FlatStyle = FlatStyle.Flat, .Image = Face, .ImageAlign = ContentAlignment.MiddleCenter, .Size = New Size(40, 32), .Margin = New Padding(0, 0, 4, 0), .AccessibleName = Name, .TabStop = False, .BackColor = Color.White}
    Button.FlatAppearance.BorderColor = Color.FromArgb(200, 200, 200)
    Button.FlatAppearance.CheckedBackColor = Color.FromArgb(204, 228, 247)
    Button.FlatAppearance.MouseOverBackColor = Color.FromArgb(229, 241, 251)
    ' With an empty name the tip stands alone. Otherwise it reads "Name: Tip".
    Tips.SetToolTip(Button, If(Name = "", Tip, Name & ": " & Tip))
    Return Button
  End Function

  Private Shared Function ToolGlyph(ByVal Way As PictureCanvas.Pointing) As Bitmap
    Dim Pic As New Bitmap(24, 24)
    Using Draw = Graphics.FromImage(Pic) : Draw.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
      Using Piercing As New Pen(Ink_, 1.4F) With {.DashStyle = Drawing2D.DashStyle.Dash}
        Select Case Way
          Case PictureCanvas.Pointing.Box
            Draw.DrawRectangle(Piercing, 4, 5, 16, 13)
          Case PictureCanvas.Pointing.Freehand
            Draw.DrawClosedCurve(Piercing, {New PointF(4, 11), New PointF(8, 4), New PointF(16, 4), New PointF(21, 9), New PointF(17, 15), New PointF(9, 16)})
            Using Handle As New Pen(Ink_, 1.4F)
              Draw.DrawCurve(Handle, {New PointF(9, 16), New PointF(10, 19), New PointF(8, 21)})
            End Using
          Case PictureCanvas.Pointing.Brush
            Using Strongest As New Pen(Wash, 7) With {.StartCap = Drawing2D.LineCap.Round, .EndCap = Drawing2D.LineCap.Round}
              Draw.DrawLine(Strongest, 7, 17, 17, 7)
            End Using
            Using Softest As New Pen(Ink_, 1.2F)
              Draw.DrawEllipse(Softest, 14, 4, 8, 8)
            End Using
        End Select
      End Using
    End Using
    Return Pic
  End Function

  Private Shared Function ModeGlyph(ByVal How As Mask.Joining) As Bitmap
    Dim Pic As New Bitmap(24, 24)
    ' These two 12-pixel squares are offset by 6, so Rectangle.Intersect gives their 6-by-6
    ' overlap at (9, 9), which the Taking and intersecting glyphs paint.
    Dim Leading As New Rectangle(3, 3, 12, 12)
    Dim Taking As New Rectangle(9, 9, 12, 12)
    Using Draw = Graphics.FromImage(Pic) : Draw.SmoothingMode = Drawing2D.SmoothingMode.None
      Using Fill As New SolidBrush(Wash), Hairline As New Pen(Ink_, 1), Detail As New Pen(Color.FromArgb(150, 150, 150), 1)
        Select Case How
          Case Mask.Joining.Replacing
            Draw.FillRectangle(Fill, 5, 5, 14, 14)
            Draw.DrawRectangle(Hairline, 5, 5, 14, 14)
          Case Mask.Joining.Adding
            Draw.FillRectangle(Fill, Leading)
            Draw.FillRectangle(Fill, Taking)
            Draw.DrawRectangle(Hairline, Leading)
            Draw.DrawRectangle(Hairline, Taking)
          Case Mask.Joining.Taking
            Draw.FillRectangle(Fill, Leading)
            ' Whitens the overlap so the second square reads as cut out of the filled first one.
            Draw.FillRectangle(Brushes.White, Rectangle.Intersect(Leading, Taking))
            Draw.DrawRectangle(Hairline, Leading)
            Draw.DrawRectangle(Detail, Taking)
          ' Covers Intersecting, and any other mode not listed, by filling only the overlap.
          Case Else
            Draw.FillRectangle(Fill, Rectangle.Intersect(Leading, Taking))
            Draw.DrawRectangle(Detail, Leading)
            Draw.DrawRectangle(Detail, Taking)
            Draw.DrawRectangle(Hairline, Rectangle.Intersect(Leading, Taking))
        End Select
      End Using
    End Using
    Return Pic
  End Function

End Class
