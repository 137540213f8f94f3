Imports System.Globalization
Imports System.Text.RegularExpressions
Imports FenreVel

''' <summary>
''' Lets the writer set the style the paragraph at the cursor follows, in one place: the shapes of
''' list, its marker and the space between its items, the look of ordinary paragraphs, the note, the
''' heading, and every named style the page keeps. A choice list names each style, grouped by the
''' kind of paragraph it lays out, with only the styles this page uses at the top. Everything that
''' changes here writes to the style sheet, so the page follows and the change travels with it. The
''' panel itself knows nothing of the ribbon or the settings: the page region places it, and calls
''' Refresh so it watches the cursor.
''' </summary>
Friend NotInheritable Class StylePanel
    Inherits UserControl

    Private Shared ReadOnly Markers As String()() = {
        New String() {"Bullet", "disc"}, New String() {"Circle", "circle"}, New String() {"Square", "square"},
        New String() {"Arrow", """→  """}, New String() {"Pointer", """➤  """}, New String() {"Check", """✓  """},
        New String() {"Numbers", "decimal"}, New String() {"Letters (a)", "lower-alpha"}, New String() {"Letters (A)", "upper-alpha"},
        New String() {"Roman (i)", "lower-roman"}, New String() {"Roman (I)", "upper-roman"}, New String() {"None", "none"}}
    Private Shared ReadOnly BorderSets As String()() = {
        New String() {"None", ""}, New String() {"All sides", "TRBL"}, New String() {"Left", "L"}, New String() {"Right", "R"},
        New String() {"Top", "T"}, New String() {"Bottom", "B"}, New String() {"Top and bottom", "TB"}}
    Private Shared ReadOnly Cases As String()() = {
        New String() {"Normal", "none"}, New String() {"UPPER CASE", "uppercase"}, New String() {"lower case", "lowercase"},
        New String() {"Title Case", "capitalize"}}

    Private Box As HtmlBox
    Private Used As New List(Of String)
    Private UsedChoices As New HashSet(Of StyleChoice)
    ' Set when the page changed, so the next pass reads again which styles the page uses.
    Private UsedStale As Boolean = True
    Private ReadOnly MarkerBox As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
    Private ReadOnly GapBox As NumericUpDown = Distance(0, 200)
    Private ReadOnly Rows As New Dictionary(Of String, List(Of Control))
    Private WidthCaption As Label
    Private ReadOnly HeadingFont As New Font(SystemFonts.DefaultFont, FontStyle.Bold)
    Private TypedName As String = Nothing
    Private ReadOnly Choice As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .DrawMode = DrawMode.OwnerDrawFixed,
                                                 .MaxDropDownItems = 20, .Dock = DockStyle.Top}
    Private ReadOnly OnlyUsed As New CheckBox With {.Text = "Only styles on this page", .AutoSize = True, .Dock = DockStyle.Top,
                                                   .Padding = New Padding(0, 4, 0, 0)}
    Private LastIndex As Integer = -1
    Private ReadOnly FontBox As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDown, .Dock = DockStyle.Fill}
    Private ReadOnly SizeBox As NumericUpDown = Distance(1, 400)
    Private ReadOnly SizePctBox As NumericUpDown = Distance(1, 1000)
    Private ReadOnly BoldBox As New CheckBox With {.Text = "Bold", .AutoSize = True}
    Private ReadOnly ItalicBox As New CheckBox With {.Text = "Italic", .AutoSize = True}
    Private ReadOnly UnderlineBox As New CheckBox With {.Text = "Underline", .AutoSize = True}
    Private ReadOnly TextShadowBox As New CheckBox With {.Text = "Shadow", .AutoSize = True}
    Private ReadOnly CaseBox As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
    Private ReadOnly ColorButton As Button = Swatch()
    Private ReadOnly ColorClear As Button = ClearButton()
    Private ReadOnly BackButton As Button = Swatch()
    Private ReadOnly BackClear As Button = ClearButton()
    Private ReadOnly AlignBox As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
    Private ReadOnly LineBox As NumericUpDown = Distance(0.5D, 5, 0.1D)
    Private ReadOnly BeforeBox As NumericUpDown = Distance(0, 400)
    Private ReadOnly AfterBox As NumericUpDown = Distance(0, 400)
    Private ReadOnly IndentBox As NumericUpDown = Distance(0, 1000)
    Private ReadOnly RightBox As NumericUpDown = Distance(0, 1000)
    Private ReadOnly FirstBox As NumericUpDown = Distance(-200, 400)
    Private ReadOnly BorderSides As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
    Private ReadOnly BorderThick As NumericUpDown = Distance(0, 20, 0.5D)
    Private ReadOnly BorderColorButton As Button = Swatch()
    Private ReadOnly PadVBox As NumericUpDown = Distance(0, 200, 0.5D)
    Private ReadOnly PadHBox As NumericUpDown = Distance(0, 200, 0.5D)
    Private ReadOnly RadiusBox As NumericUpDown = Distance(0, 100, 0.5D)
    Private ReadOnly ShadowBox As New CheckBox With {.Text = "Shadow", .AutoSize = True}
    Private ReadOnly PlacementBox As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
    Private ReadOnly WidthBox As NumericUpDown = Distance(0, 100)
    Private ReadOnly GapToWords As NumericUpDown = Distance(0, 200)
    Private ReadOnly VAlignBox As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
    Private ReadOnly CaptionSideBox As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
    Private ReadOnly CollapseBox As New CheckBox With {.Text = "Join the borders", .AutoSize = True}
    Private ReadOnly SpacingBox As NumericUpDown = Distance(0, 50, 0.5D)
    Private ReadOnly StripeButton As Button = Swatch()
    Private ReadOnly StripeClear As Button = ClearButton()
    Private Const StripeSelector As String = "tr:nth-child(even) td"
    Private LastLook As New HtmlLook()
    Private ReadOnly Tips As New System.Windows.Forms.ToolTip()
    Private ReadOnly ThemeBox As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDown, .Dock = DockStyle.Fill}
    Private ReadOnly ThemeButton As New Button With {.Text = "Update", .AutoSize = True, .Enabled = False, .MinimumSize = New Size(90, 26)}
    Private ReadOnly ThemeNote As New Label With {.AutoSize = True, .MaximumSize = New Size(250, 0), .ForeColor = SystemColors.GrayText, .Visible = False}
    Private ButtonDoes As ThemeAction = ThemeAction.None
    Private Library As New List(Of Theme)
    Private PickedText As String = Nothing
    Private ReadOnly ThemeNames As New List(Of String)
    Private PageTheme As New ThemeUse()
    Private ReadOnly Themed As New TableLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 2}
    Friend ReadOnly Chooser As New SchemeChooser With {.Dock = DockStyle.Top}
    Private ReadOnly SchemeButton As New Button With {.Text = "From Colors", .AutoSize = True, .MinimumSize = New Size(90, 26)}
    Private ReadOnly SchemeHolder As New Panel With {.Dock = DockStyle.Fill, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Visible = False, .Margin = New Padding(0, 4, 0, 0)}
    Private ReadOnly SchemeNote As New Label With {.AutoSize = True, .MaximumSize = New Size(250, 0), .ForeColor = SystemColors.GrayText, .Visible = False, .Margin = New Padding(0, 4, 0, 0), .Dock = DockStyle.Top}
    ' The last scheme chosen on the chooser, not yet put on the page.
    Private PendingScheme As ColorScheme = Nothing
    ' Waits for a burst of changes to the site's colors file to settle.
    Private ReadOnly SiteSettle As New Timer With {.Interval = 900}
    ' The page's sheet, which the pickers read the palette from.
    Private PageSheet As String = ""
    Private ReadOnly Differing As New Label With {.AutoSize = True, .Dock = DockStyle.Fill, .ForeColor = SystemColors.GrayText}
    Private ReadOnly ResetButton As New Button With {.Text = "Reset to Style", .AutoSize = True, .Enabled = False}
    Private ReadOnly Settle As New Timer With {.Interval = 250}
    Private Reflecting As Boolean = False
    Private Sequence As Integer = 0
    Private CaretSelector As String = ""
    Private ReadOnly Fonts As List(Of KeyValuePair(Of String, String)) = HtmlToolbar.StandardFonts()

    Public Sub New()
        MyBase.New()
        AutoScaleMode = AutoScaleMode.None
        BackColor = SystemColors.Control
        Padding = New Padding(8)
        AutoScroll = True

        Dim Edits As New TableLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 2, .Padding = New Padding(0, 8, 0, 0)}
        Edits.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        Edits.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        Dim ForStyle As New FlowLayoutPanel With {.AutoSize = True, .Margin = New Padding(0)}
        ForStyle.Controls.AddRange({BoldBox, ItalicBox, UnderlineBox, TextShadowBox})
        For Each Item In Cases : CaseBox.Items.Add(Item(0)) : Next

        Section(Edits, "h:text", "Text")
        Row(Edits, "font", "Font", FontBox)
        Row(Edits, "size", "Size (pt)", SizeBox)
        Row(Edits, "sizepct", "Size (% of text)", SizePctBox)
        Row(Edits, "marks", "", ForStyle)
        Row(Edits, "case", "Case", CaseBox)
        Row(Edits, "color", "Color", Pair(ColorButton, ColorClear))
        Row(Edits, "background", "Background", Pair(BackButton, BackClear))
        Row(Edits, "align", "Align", AlignBox)
        Row(Edits, "valign", "Vertical align", VAlignBox)
        Row(Edits, "line", "Line spacing", LineBox)
        Row(Edits, "first", "First line (pt)", FirstBox)

        Section(Edits, "h:layout", "Layout")
        Row(Edits, "placement", "Placement", PlacementBox)
        ' Row returns the caption first, so index 0 is the label that Arrange renames for a flow.
        WidthCaption = CType(Row(Edits, "width", "Width (%)", WidthBox)(0), Label)
        Row(Edits, "gap", "Gap to the words (pt)", GapToWords)
        Row(Edits, "captionside", "Caption", CaptionSideBox)

        Section(Edits, "h:box", "Box")
        Row(Edits, "bordersides", "Border", BorderSides)
        Row(Edits, "borderthick", "Thickness (pt)", BorderThick)
        Row(Edits, "bordercolor", "Border color", BorderColorButton)
        Row(Edits, "padv", "Padding up/down (pt)", PadVBox)
        Row(Edits, "padh", "Padding left/right (pt)", PadHBox)
        Row(Edits, "radius", "Rounded corners (pt)", RadiusBox)
        Row(Edits, "shadow", "", ShadowBox)

        Section(Edits, "h:cells", "Cells")
        Row(Edits, "collapse", "", CollapseBox)
        Row(Edits, "spacing", "Space between (pt)", SpacingBox)
        Row(Edits, "stripe", "Alternate rows", Pair(StripeButton, StripeClear))

        Section(Edits, "h:spacing", "Spacing")
        Row(Edits, "before", "Space before (pt)", BeforeBox)
        Row(Edits, "after", "Space after (pt)", AfterBox)
        Row(Edits, "indent", "Margin left (pt)", IndentBox)
        Row(Edits, "right", "Margin right (pt)", RightBox)

        ' These two rows have no section heading of their own and follow the Spacing section in
        ' the grid.
        Row(Edits, "marker", "Marker", MarkerBox)
        Row(Edits, "between", "Between items (pt)", GapBox)
        For Each Item In Markers : MarkerBox.Items.Add(Item(0)) : Next
        For Each Item In BorderSets : BorderSides.Items.Add(Item(0)) : Next

        Dim ResetGroup As New TableLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 1, .Padding = New Padding(0, 12, 0, 0)}
        ResetGroup.Controls.Add(Differing)
        ResetGroup.Controls.Add(ResetButton)

        ' Of the controls docked to the top, the one added last sits highest. The panel therefore
        ' reads from the top as Themed, Choice, OnlyUsed, Edits, ResetGroup.
        Controls.Add(ResetGroup)
        Controls.Add(Edits)
        Controls.Add(OnlyUsed)
        Controls.Add(Choice)

        Themed.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        Themed.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        Row(Themed, "", "Theme", ThemeBox)
        Dim ThemeButtons As New FlowLayoutPanel With {.AutoSize = True, .Margin = New Padding(0)}
        ThemeButtons.Controls.Add(ThemeButton)
        ThemeButtons.Controls.Add(SchemeButton)
        ' The empty labels fill the first column, so the buttons and the note sit under the theme
        ' box.
        Themed.Controls.Add(New Label With {.AutoSize = True}) : Themed.Controls.Add(ThemeButtons)
        Themed.Controls.Add(New Label With {.AutoSize = True}) : Themed.Controls.Add(ThemeNote)
        SchemeHolder.Controls.Add(SchemeNote) : SchemeHolder.Controls.Add(Chooser)
        Themed.Controls.Add(SchemeHolder) : Themed.SetColumnSpan(SchemeHolder, 2)
        Controls.Add(Themed)
        AlignBox.Items.AddRange({"Left", "Center", "Right", "Justify"})
        PlacementBox.Items.AddRange({"Left", "Center", "Right"})
        VAlignBox.Items.AddRange({"Top", "Middle", "Bottom"})
        CaptionSideBox.Items.AddRange({"Above the table", "Below the table"})
        For Each Entry In Fonts : FontBox.Items.Add(Entry.Key) : Next
        Named()

        AddHandler Choice.SelectedIndexChanged, AddressOf ChoiceChanged
        AddHandler Choice.DrawItem, AddressOf DrawChoice
        AddHandler OnlyUsed.CheckedChanged, Sub()
                                                ' The list is rebuilt keeping the current choice;
                                                ' the pass then reads its look.
                                                Rebuild(Nothing)
                                                ShowSoon(0)
                                            End Sub
        AddHandler VisibleChanged, Sub()
                                       ' Met again, it reads the style the cursor follows now rather than what it followed when it was put away.
                                       If Visible Then Refresh_()
                                   End Sub
        AddHandler Settle.Tick, Sub()
                                    ' The timer is stopped first, so each start gives exactly one
                                    ' pass.
                                    Settle.Stop()
                                    Show()
                                End Sub
        AddHandler FontBox.SelectedIndexChanged, AddressOf FontChosen
        AddHandler FontBox.KeyDown, AddressOf FontTyped
        AddHandler SizeBox.ValueChanged, Sub() Edit("font-size", SizeWritten())
        AddHandler SizePctBox.ValueChanged, Sub() Edit("font-size", SizePctBox.Value.ToString("0.##", CultureInfo.InvariantCulture) & "%")
        AddHandler BoldBox.CheckedChanged, Sub() Edit("font-weight", If(BoldBox.Checked, "bold", "normal"))
        AddHandler ItalicBox.CheckedChanged, Sub() Edit("font-style", If(ItalicBox.Checked, "italic", "normal"))
        AddHandler UnderlineBox.CheckedChanged, Sub() Edit("text-decoration", If(UnderlineBox.Checked, "underline", "none"))
        AddHandler TextShadowBox.CheckedChanged, Sub() Edit("text-shadow", If(TextShadowBox.Checked, "0.05em 0.05em 0.1em rgba(0, 0, 0, 0.6)", "none"))
        ' SelectionChangeCommitted is raised only when the user picks an item, not when Put sets
        ' SelectedIndex, so these boxes write nothing while a look is shown. The value and check
        ' events rely on Reflecting instead. Math.Max turns no selection into Normal.
        AddHandler CaseBox.SelectionChangeCommitted, Sub() Edit("text-transform", Cases(Math.Max(0, CaseBox.SelectedIndex))(1))
        AddHandler ColorButton.Click, Sub() ChooseColor("color", ColorButton)
        AddHandler ColorClear.Click, Sub() Edit("color", "")
        AddHandler BackButton.Click, Sub() ChooseColor("background-color", BackButton)
        AddHandler BackClear.Click, Sub() Edit("background-color", "")
        AddHandler AlignBox.SelectedIndexChanged, Sub() Edit("text-align", CStr(AlignBox.SelectedItem).ToLowerInvariant())
        AddHandler LineBox.ValueChanged, Sub() Edit("line-height", LineBox.Value.ToString("0.##", CultureInfo.InvariantCulture))
        AddHandler BeforeBox.ValueChanged, Sub() Edit("margin-top", Points(BeforeBox))
        AddHandler AfterBox.ValueChanged, Sub() Edit("margin-bottom", Points(AfterBox))
        AddHandler IndentBox.ValueChanged, Sub() Edit("margin-left", Points(IndentBox))
        AddHandler RightBox.ValueChanged, Sub() Edit("margin-right", Points(RightBox))
        AddHandler FirstBox.ValueChanged, Sub() Edit("text-indent", Points(FirstBox))
        AddHandler MarkerBox.SelectionChangeCommitted, Sub() Edit("list-style-type", Markers(MarkerBox.SelectedIndex)(1))
        ' The gap goes on the list's items as their bottom margin, not on the list's own rule.
        AddHandler GapBox.ValueChanged, Sub() Edit("margin-bottom", Points(GapBox), ItemsOf())
        AddHandler BorderSides.SelectionChangeCommitted, Sub() WriteBorder()
        AddHandler BorderThick.ValueChanged, Sub() WriteBorder()
        AddHandler BorderColorButton.Click, Sub() ChooseBorderColor()
        AddHandler PadVBox.ValueChanged, Sub() WritePadding()
        AddHandler PadHBox.ValueChanged, Sub() WritePadding()
        AddHandler RadiusBox.ValueChanged, Sub() Edit("border-radius", Points(RadiusBox))
        AddHandler ShadowBox.CheckedChanged, Sub() Edit("box-shadow", If(ShadowBox.Checked, "2pt 2pt 6pt rgba(0, 0, 0, 0.35)", "none"))
        AddHandler PlacementBox.SelectionChangeCommitted, Sub() WritePlacement()
        AddHandler WidthBox.ValueChanged, Sub() WriteWidth()
        AddHandler GapToWords.ValueChanged, Sub() WriteGapToWords()
        AddHandler VAlignBox.SelectionChangeCommitted, Sub() Edit("vertical-align", CStr(VAlignBox.SelectedItem).ToLowerInvariant())
        AddHandler CaptionSideBox.SelectionChangeCommitted, Sub() Edit("caption-side", If(CaptionSideBox.SelectedIndex = 1, "bottom", "top"))
        AddHandler CollapseBox.CheckedChanged, Sub()
                                                   Edit("border-collapse", If(CollapseBox.Checked, "collapse", "separate"))
                                                   Arrange()
                                               End Sub
        AddHandler SpacingBox.ValueChanged, Sub() Edit("border-spacing", Points(SpacingBox))
        AddHandler StripeButton.Click, Sub() ChooseStripe()
        ' This clears the background of every second row, not of the table.
        AddHandler StripeClear.Click, Sub() Edit("background-color", "", StripeSelector)
        AddHandler ResetButton.Click, AddressOf ResetAll
        AddHandler SchemeButton.Click, Sub() ToggleChooser()
        AddHandler Chooser.Wanted, AddressOf SchemeWanted
        AddHandler Chooser.Settled, Sub() KeepScheme()
        AddHandler Chooser.Said, Sub(Words As String)
                                     SchemeNote.Text = Words
                                     SchemeNote.Visible = True
                                 End Sub
        AddHandler SiteSettle.Tick, Sub() SiteColorsSettled()
        AddHandler ThemeBox.SelectionChangeCommitted, AddressOf ThemeChosen
        AddHandler ThemeButton.Click, AddressOf ThemeButtonClicked
        AddHandler ThemeBox.TextChanged, AddressOf ThemeTyped
        AddHandler ThemeBox.KeyDown, AddressOf ThemeKey
    End Sub

    ''' <summary>Give the controls the names a screen reader announces, beside what the tip says.</summary>
    Private Sub Named()
        For Each Entry In New List(Of KeyValuePair(Of Control, String)) From {
            New KeyValuePair(Of Control, String)(Choice, "Style"),
            New KeyValuePair(Of Control, String)(OnlyUsed, "Only styles on this page"),
            New KeyValuePair(Of Control, String)(FontBox, "Font"),
            New KeyValuePair(Of Control, String)(SizeBox, "Size in points"),
            New KeyValuePair(Of Control, String)(SizePctBox, "Size as a percentage of the text around it"),
            New KeyValuePair(Of Control, String)(BoldBox, "Bold"),
            New KeyValuePair(Of Control, String)(ItalicBox, "Italic"),
            New KeyValuePair(Of Control, String)(UnderlineBox, "Underline"),
            New KeyValuePair(Of Control, String)(TextShadowBox, "The letters cast a shadow"),
            New KeyValuePair(Of Control, String)(CaseBox, "The case the words are shown in, whatever was typed"),
            New KeyValuePair(Of Control, String)(ColorButton, "Text color"),
            New KeyValuePair(Of Control, String)(BackButton, "Background color"),
            New KeyValuePair(Of Control, String)(AlignBox, "Alignment"),
            New KeyValuePair(Of Control, String)(LineBox, "Line spacing"),
            New KeyValuePair(Of Control, String)(FirstBox, "First line indent in points"),
            New KeyValuePair(Of Control, String)(PlacementBox, "Placement"),
            New KeyValuePair(Of Control, String)(WidthBox, "Width as a percentage of the page"),
            New KeyValuePair(Of Control, String)(GapToWords, "Gap between this and the words that flow round it, in points"),
            New KeyValuePair(Of Control, String)(VAlignBox, "Where the words sit in the height of the cell"),
            New KeyValuePair(Of Control, String)(CaptionSideBox, "Whether the caption is above or below the table"),
            New KeyValuePair(Of Control, String)(CollapseBox, "Join the borders of neighboring cells into one line"),
            New KeyValuePair(Of Control, String)(SpacingBox, "Space between the borders of neighboring cells, in points"),
            New KeyValuePair(Of Control, String)(StripeButton, "Background color of every second row"),
            New KeyValuePair(Of Control, String)(BorderSides, "Which sides have a border"),
            New KeyValuePair(Of Control, String)(BorderThick, "Border thickness in points"),
            New KeyValuePair(Of Control, String)(BorderColorButton, "Border color"),
            New KeyValuePair(Of Control, String)(PadVBox, "Padding above and below, in points"),
            New KeyValuePair(Of Control, String)(PadHBox, "Padding left and right, in points"),
            New KeyValuePair(Of Control, String)(RadiusBox, "Rounded corners, in points"),
            New KeyValuePair(Of Control, String)(ShadowBox, "Shadow"),
            New KeyValuePair(Of Control, String)(BeforeBox, "Space before, in points"),
            New KeyValuePair(Of Control, String)(AfterBox, "Space after, in points"),
            New KeyValuePair(Of Control, String)(IndentBox, "Margin on the left (the indent), in points"),
            New KeyValuePair(Of Control, String)(RightBox, "Margin on the right, in points"),
            New KeyValuePair(Of Control, String)(MarkerBox, "How the list marks its items"),
            New KeyValuePair(Of Control, String)(GapBox, "Space between items, in points"),
            New KeyValuePair(Of Control, String)(ThemeBox, "Theme"),
            New KeyValuePair(Of Control, String)(ThemeButton, "Save or update the theme"),
            New KeyValuePair(Of Control, String)(SchemeButton, "Make a theme from a scheme of colors: choose a kind and a color on the wheel, or take them from a picture")
        }
            Entry.Key.AccessibleName = Entry.Value
            Tips.SetToolTip(Entry.Key, Entry.Value)
        Next
        ' These calls replace the tooltips set in the loop above; the accessible names keep the
        ' loop's text.
        Tips.SetToolTip(OnlyUsed, "Leave out the styles this page does not use.")
        Tips.SetToolTip(WidthBox, "A percentage of the page. 0 is as wide as it is.")
        Tips.SetToolTip(BorderThick, "How thick the line is. 0 takes the border away.")
        Tips.SetToolTip(ShadowBox, "A soft shadow behind it.")
        Tips.SetToolTip(SpacingBox, "Only when the borders are not joined.")
        Tips.SetToolTip(StripeClear, "No color for every second row.")
        AccessibleName = "Styles"
    End Sub

    ' The layout grid of labelled controls: a name at the left, its control beside it.
    Private Shared Function Distance(ByVal Low As Decimal, ByVal High As Decimal, Optional ByVal Step_ As Decimal = 1D) As NumericUpDown
        ' A step below one gets one decimal place, so a 0.5 step shows 2.5; whole steps show none.
        Return New NumericUpDown With {.Minimum = Low, .Maximum = High, .DecimalPlaces = If(Step_ < 1D, 1, 0),
                                       .Increment = Step_, .Dock = DockStyle.Fill, .Margin = New Padding(3, 2, 3, 2)}
    End Function

    Private Shared Function Swatch() As Button
        Return New Button With {.Width = 56, .Height = 22, .FlatStyle = FlatStyle.Flat, .Margin = New Padding(3, 2, 3, 2)}
    End Function

    Private Shared Function ClearButton() As Button
        Return New Button With {.Text = "×", .Width = 24, .Height = 22, .Margin = New Padding(0, 2, 3, 2)}
    End Function

    Private Shared Function Pair(ByVal First As Control, ByVal Second As Control) As Control
        Dim Line As New FlowLayoutPanel With {.AutoSize = True, .Margin = New Padding(0), .WrapContents = False}
        Line.Controls.AddRange({First, Second})
        Return Line
    End Function

    Private Function Row(ByVal Grid As TableLayoutPanel, ByVal Key As String, ByVal Caption As String, ByVal Editor As Control) As Control()
        Dim Tag As New Label With {.Text = Caption, .AutoSize = True, .Anchor = AnchorStyles.Left,
                                   .Margin = New Padding(0, 4, 8, 4)}
        Dim Line = Grid.RowCount
        Grid.RowCount = Line + 1
        Grid.Controls.Add(Tag, 0, Line) : Grid.Controls.Add(Editor, 1, Line)
        ' The caption and the editor are registered under the same key, so Arrange shows or hides
        ' them together. An empty key is never registered, so that row is never hidden.
        Register(Key, Tag) : Register(Key, Editor)
        Return New Control() {Tag, Editor}
    End Function

    Private Sub Section(ByVal Grid As TableLayoutPanel, ByVal Key As String, ByVal Caption As String)
        Dim Title As New Label With {.Text = Caption, .AutoSize = True, .ForeColor = SystemColors.GrayText,
                                     .Font = HeadingFont, .Margin = New Padding(0, 10, 0, 2)}
        Dim Line = Grid.RowCount
        Grid.RowCount = Line + 1
        Grid.Controls.Add(Title, 0, Line)
        Grid.SetColumnSpan(Title, 2)
        Register(Key, Title)
    End Sub

    Private Sub Register(ByVal Key As String, ByVal Item As Control)
        If Key = "" Then Exit Sub
        Dim Items As List(Of Control) = Nothing
        If Not Rows.TryGetValue(Key, Items) Then
            Items = New List(Of Control)
            Rows(Key) = Items
        End If
        Items.Add(Item)
    End Sub

    ' The rows a kind of paragraph lays out; the rest do not matter to it and are left out.
    Private Shared Function RowsFor(ByVal Kind As StyleKind) As HashSet(Of String)
        ' Keys beginning with "h:" are section headings. Arrange hides every registered row whose
        ' key is not in the set returned here.
        Select Case Kind
            Case StyleKind.Page
                Return New HashSet(Of String)({"font", "size", "marks", "case", "color", "background", "align", "line"})
            Case StyleKind.Words
                Return New HashSet(Of String)({"font", "sizepct", "marks", "case", "color", "background"})
            Case StyleKind.Picture
                Return New HashSet(Of String)({"h:layout", "placement", "width", "h:box", "bordersides", "borderthick",
                    "bordercolor", "radius", "shadow", "h:spacing", "before", "after"})
            Case StyleKind.Divider
                Return New HashSet(Of String)({"h:layout", "width", "h:box", "bordersides", "borderthick", "bordercolor",
                    "h:spacing", "before", "after"})
            Case StyleKind.Flow
                Return New HashSet(Of String)({"h:layout", "width", "gap", "h:spacing", "before", "after"})
            Case StyleKind.List
                Return New HashSet(Of String)({"font", "size", "marks", "case", "color", "background", "align", "line",
                    "first", "before", "after", "indent", "right", "marker", "between"})
            Case StyleKind.Item
                Return New HashSet(Of String)({"font", "size", "marks", "case", "color", "background", "align", "line",
                    "first", "indent", "right"})
            Case StyleKind.Table
                Return New HashSet(Of String)({"h:text", "color", "background", "h:layout", "placement", "width", "h:box",
                    "bordersides", "borderthick", "bordercolor", "h:cells", "collapse", "spacing", "stripe", "h:spacing", "before", "after"})
            Case StyleKind.TableCell
                Return New HashSet(Of String)({"h:text", "font", "size", "marks", "case", "color", "background", "align", "valign",
                    "h:box", "bordersides", "borderthick", "bordercolor", "padv", "padh"})
            Case StyleKind.TableCaption
                Return New HashSet(Of String)({"h:text", "font", "size", "marks", "case", "color", "background", "align", "line",
                    "h:layout", "captionside"})
            ' Every kind not named above gets the full paragraph set.
            Case Else
                Return New HashSet(Of String)({"h:text", "font", "size", "marks", "case", "color", "background", "align",
                    "line", "first", "h:box", "bordersides", "borderthick", "bordercolor", "padv", "padh", "radius", "shadow",
                    "h:spacing", "before", "after", "indent", "right"})
        End Select
    End Function

    ' Show only the rows the chosen style lays out, on every kind of paragraph.
    Private Sub Arrange()
        Dim Chosen = Current()
        If Chosen Is Nothing Then Exit Sub
        Dim These = RowsFor(Chosen.Kind)
        For Each Key In Rows.Keys
            For Each Item In Rows(Key)
                Item.Visible = These.Contains(Key)
            Next
        Next
        ' CSS applies border-spacing only to separated borders, so joined borders hide the row.
        ' The collapse handler calls Arrange for this.
        If Chosen.Kind = StyleKind.Table AndAlso CollapseBox.Checked Then
            For Each Item In Rows("spacing") : Item.Visible = False : Next
        End If
        If Chosen.Kind = StyleKind.Table AndAlso Chosen.ClassName <> "" Then
            ' A named table style keeps no row banding of its own.
            For Each Item In Rows("stripe") : Item.Visible = False : Next
        End If
        WidthCaption.Text = If(Chosen.Kind = StyleKind.Flow, "Widest (%)", "Width (%)")
        ' The page style has no underline box.
        UnderlineBox.Visible = (Chosen.Kind <> StyleKind.Page)
        Tips.SetToolTip(Choice, Chosen.Tip)
    End Sub

    Public Sub Attach(ByVal Target As HtmlBox)
        Box = Target
        AddHandler Box.FormatChanged, AddressOf CaretMoved
        AddHandler Box.Changed, Sub()
                                    ' A style added, changed or let go shows as soon as the page settles.
                                    UsedStale = True
                                    ' The delay gathers a burst of page changes into one pass.
                                    ShowSoon(250)
                                End Sub
        UsedStale = True
        Rebuild(Nothing)
        ShowSoon(0)
    End Sub

    Public Sub Refresh_()
        ' When called from another thread, it posts itself to the UI thread and returns at once.
        If InvokeRequired Then
            BeginInvoke(Sub() Refresh_()) : Exit Sub
        End If
        CaretSelector = ""
        ' Forgetting the typed name lets the theme box show the page's theme again.
        TypedName = Nothing
        UsedStale = True
        CaretMoved()
    End Sub

    ' The class-scope prefix the look is taken from and written back to: a row of a table wizard
    ' styled in its home is "table.design2021 thead tr th", kept apart from every other use of th
    ' on the page. "" leaves the selectors as written, which keeps the plain designer unchanged.
    Private _RuleScope As String = ""
    <System.ComponentModel.Browsable(False),
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Friend Property RuleScope() As String
        Get
            Return _RuleScope
        End Get
        Set(ByVal Value As String)
            ' Nothing counts as no scope. Surrounding spaces are dropped, so the join in Scoped
            ' has exactly one space.
            _RuleScope = If(Value, "").Trim()
        End Set
    End Property

    ' Whether the theme box and the scheme chooser are shown. The table dialog seats one beside
    ' its preview and leans on the page's theme instead.
    Private _ShowsThemes As Boolean = True
    <System.ComponentModel.Browsable(False),
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Friend Property ShowsThemes() As Boolean
        Get
            Return _ShowsThemes
        End Get
        Set(ByVal Value As Boolean)
            _ShowsThemes = Value
            Themed.Visible = Value
            Listen()
        End Set
    End Property

    ' The site the page lives in. With a site, a change of its colors file refreshes the page's
    ' theme when the page wears the site's theme. Without a site there is nothing to hear.
    Private _Site As String = ""
    <System.ComponentModel.Browsable(False),
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Friend Property Site() As String
        Get
            Return _Site
        End Get
        Set(ByVal Value As String)
            _Site = If(Value, "")
            Listen()
        End Set
    End Property

    Private Listening As Boolean = False

    Private Sub Listen()
        Dim Wanted As Boolean = _ShowsThemes AndAlso _Site <> ""
        ' The flag keeps SiteColorsHeard added at most once; a second AddHandler would make each
        ' change run it twice.
        If Wanted = Listening Then Exit Sub
        Listening = Wanted
        If Wanted Then
            AddHandler ColorsNews.Changed, AddressOf SiteColorsHeard
        Else
            RemoveHandler ColorsNews.Changed, AddressOf SiteColorsHeard
        End If
    End Sub

    ' Whether the pickers offer the page's palette names instead of colors.
    Private _PaletteVariables As Boolean = False
    <System.ComponentModel.Browsable(False),
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Friend Property PaletteVariables() As Boolean
        Get
            Return _PaletteVariables
        End Get
        Set(ByVal Value As Boolean)
            _PaletteVariables = Value
        End Set
    End Property

    Private ReadOnly Property SiteColorsFile() As String
        Get
            Return If(_Site <> "", SiteColors.FileOf(_Site), "")
        End Get
    End Property

    ' The selector a style is written under: within a scope, the page's own style is the scope itself.
    Private Function SelectorOf(ByVal Style As StyleChoice) As String
        If Style.Kind = StyleKind.Page AndAlso _RuleScope <> "" Then Return _RuleScope
        Return Style.Selector
    End Function

    ' A selector stated within the scope, when there is one.
    Private Function Scoped(ByVal Selector As String) As String
        Return If(_RuleScope = "", Selector, _RuleScope & " " & Selector)
    End Function

    ''' <summary>The style the cursor follows, the one the controls are written to.</summary>
    Private Function Current() As StyleChoice
        Dim Chosen = TryCast(Choice.SelectedItem, ChoiceItem)
        Return If(Chosen Is Nothing, Nothing, Chosen.Style)
    End Function

    Private Function IsPage() As Boolean
        Return Current() IsNot Nothing AndAlso Current().Kind = StyleKind.Page
    End Function

    ' The markers and the space between items belong to a list, which the cursor reads from and
    ' writes to whichever list it is in.
    Private Function IsList() As Boolean
        Return Current() IsNot Nothing AndAlso Current().Kind = StyleKind.List
    End Function

    ' A paragraph of a list, which the indent and the gap after it shape.
    Private Function IsItem() As Boolean
        Return Current() IsNot Nothing AndAlso Current().Kind = StyleKind.Item
    End Function

    ' The width of a flow says how far it may reach, so the control names it a widest rather than a fixed width.
    Private Function IsFlow() As Boolean
        Return Current() IsNot Nothing AndAlso Current().Kind = StyleKind.Flow
    End Function

    ' The selector of the items of the chosen list, so the space between the items alone follows it.
    Private Function ItemsOf() As String
        ' A list whose Tag is "ol" gives "ol li". Outside a list, every li is meant.
        Return If(IsList(), Current().Tag & " li", "li")
    End Function

    ' The styles grouped the way a writer reads them, so one dropdown carries them all.
    Private Sub Rebuild(ByVal Extra As StyleChoice)
        Dim Remembered = Current()
        Dim Wanted As StyleChoice = If(Extra, Remembered)
        ' Rebuild may run inside Show, which already holds Reflecting. The old value is put back
        ' rather than cleared, so the outer pass stays guarded.
        Dim HadReflecting = Reflecting
        Reflecting = True
        Try
            Dim Available As New List(Of StyleChoice)
            For Each Item In StyleSet.All
                If Item.Starter OrElse UsedChoices.Contains(Item) Then Available.Add(Item)
            Next
            For Each Selector In Used
                Dim Style = StyleSet.ForSelector(Selector)
                If Not Available.Contains(Style) Then Available.Add(Style)
            Next
            ' The style the cursor asks for and the one selected before are kept even when they
            ' are neither starters nor used, so the selection survives the rebuild.
            If Extra IsNot Nothing AndAlso Not Available.Contains(Extra) Then Available.Add(Extra)
            If Remembered IsNot Nothing AndAlso Not Available.Contains(Remembered) Then Available.Add(Remembered)
            ' Page styles always stay, and so does the style about to be selected, so ticking the
            ' box never drops the current choice.
            If OnlyUsed.Checked Then Available.RemoveAll(Function(One) One.Kind <> StyleKind.Page AndAlso Not UsedChoices.Contains(One) AndAlso Not (One Is Wanted))
            Choice.BeginUpdate()
            Try
                Choice.Items.Clear()
                ' Groups come in the order StyleSet.Groups gives, each under its heading item. A
                ' group with nothing available gets no heading.
                For Each Group In StyleSet.Groups
                    Dim ThisGroup = (From One In Available Where One.Group = Group).ToList()
                    If ThisGroup.Count = 0 Then Continue For
                    Choice.Items.Add(New ChoiceItem(Group))
                    For Each One In ThisGroup
                        ' The flag greys out styles the page does not use. A page style always
                        ' counts as used.
                        Choice.Items.Add(New ChoiceItem(One, One.Kind = StyleKind.Page OrElse UsedChoices.Contains(One)))
                    Next
                Next
            Finally
                Choice.EndUpdate()
            End Try
            ' Choose runs while Reflecting is set, so ChoiceChanged does not treat the rebuilt
            ' selection as the writer's choice.
            Choose(Wanted)
        Finally
            Reflecting = HadReflecting
        End Try
    End Sub

    ' Select the item that names the wanted style, else the first style in the list.
    Private Sub Choose(ByVal Style As StyleChoice)
        ' The fallback is the first real style, skipping headings. When there is none,
        ' SelectedIndex becomes -1 and nothing is chosen.
        Dim Wanted As Integer = -1, Fallback As Integer = -1
        For Index = 0 To Choice.Items.Count - 1
            Dim Item = TryCast(Choice.Items(Index), ChoiceItem)
            If Item Is Nothing OrElse Item.Style Is Nothing Then Continue For
            ' Styles are matched by reference, so the style passed in must be the very StyleChoice
            ' instance the list holds.
            If Item.Style Is Style Then Wanted = Index : Exit For
            If Fallback < 0 Then Fallback = Index
        Next
        Dim Back = Reflecting
        Reflecting = True
        Try
            Choice.SelectedIndex = If(Wanted >= 0, Wanted, Fallback)
            ' LastIndex is where ChoiceChanged measures the arrow direction from, and where a
            ' click on a heading returns to.
            LastIndex = Choice.SelectedIndex
        Finally
            Reflecting = Back
        End Try
        Arrange()
    End Sub

    Private Sub ChoiceChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Reflecting Then Exit Sub
        Dim Chosen = TryCast(Choice.SelectedItem, ChoiceItem)
        If Chosen IsNot Nothing AndAlso Chosen.Style Is Nothing Then
            ' Only the heading was picked: a mouse click goes back to the style before, and the
            ' arrow keys step over the heading without stopping.
            Dim Step_ = If(Choice.SelectedIndex >= LastIndex, 1, -1)
            Dim Fallback = LastIndex
            If (Control.MouseButtons And MouseButtons.Left) = 0 Then
                Dim Next_ = Choice.SelectedIndex + Step_
                ' The search stops at either end of the list. When it finds no style there, the
                ' selection goes back to LastIndex. Every item is a ChoiceItem, since Rebuild adds
                ' nothing else.
                While Next_ >= 0 AndAlso Next_ < Choice.Items.Count AndAlso DirectCast(Choice.Items(Next_), ChoiceItem).Style Is Nothing
                    Next_ += Step_
                End While
                If Next_ >= 0 AndAlso Next_ < Choice.Items.Count Then Fallback = Next_
            End If
            Reflecting = True
            Try
                ' Setting the index raises SelectedIndexChanged again. Reflecting makes that inner
                ' call return at once.
                Choice.SelectedIndex = Fallback
            Finally
                Reflecting = False
            End Try
        End If
        LastIndex = Choice.SelectedIndex
        Arrange()
        ShowSoon(0)
    End Sub

    ' A heading is painted grayed and bold; a style nothing on the page uses is shown grayed,
    ' except in the edit part of the box, which keeps the ordinary text color.
    Private Sub DrawChoice(ByVal sender As Object, ByVal e As DrawItemEventArgs)
        If e.Index < 0 Then Exit Sub
        Dim Item = TryCast(Choice.Items(e.Index), ChoiceItem)
        If Item Is Nothing Then Exit Sub
        ' ComboBoxEdit marks the text part of the closed box. There nothing is indented, and
        ' unused styles keep the ordinary colour.
        Dim Highlighted = (e.State And DrawItemState.ComboBoxEdit) <> 0
        ' A heading never draws the highlight, so it never looks selectable.
        Dim Selected = (e.State And DrawItemState.Selected) <> 0 AndAlso Item.Style IsNot Nothing
        If Selected Then
            e.DrawBackground()
        Else
            Using Shade As New SolidBrush(Choice.BackColor)
                e.Graphics.FillRectangle(Shade, e.Bounds)
            End Using
        End If
        Dim Place = e.Bounds
        ' The cue of grouping: each style pulls in a little past its heading.
        If Not Highlighted AndAlso Item.Style IsNot Nothing Then Place = New Rectangle(Place.X + 14, Place.Y, Place.Width - 14, Place.Height)
        Dim Use = If(Selected, SystemColors.HighlightText, If(Item.Style Is Nothing OrElse Not Item.InUse,
            If(Highlighted, SystemColors.WindowText, SystemColors.GrayText), SystemColors.WindowText))
        Dim Heading = If(Item.Style Is Nothing, New Font(e.Font, FontStyle.Bold), e.Font)
        Try
            TextRenderer.DrawText(e.Graphics, Item.ToString(), Heading, Place, Use,
                TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
        Finally
            ' Only the bold font made here is disposed; e.Font belongs to the event.
            If Item.Style Is Nothing Then Heading.Dispose()
        End Try
    End Sub

    ' The style at the cursor becomes the chosen one.
    Private Sub CaretMoved()
        If Box Is Nothing Then Exit Sub
        Dim Format As HtmlFormat = Box.Format
        If Format.IsPlain Then Exit Sub
        Dim Chosen As StyleChoice = Nothing, Chose As String
        If Not String.IsNullOrEmpty(Format.Inline) Then
            Chose = Format.Inline : Chosen = StyleSet.ForSelector(Format.Inline)
        Else
            ' The element of the paragraph, plus its class joined with dots the way a selector names it.
            Dim Element = If(String.IsNullOrEmpty(Format.Cell), Format.Block, Format.Cell)
            ' Block "p" with class "note wide" gives "p.note.wide".
            Chose = Element & If(String.IsNullOrEmpty(Format.ClassName), "", "." & Format.ClassName.Trim().Replace(" ", "."))
            If Not String.IsNullOrEmpty(Element) Then Chosen = StyleSet.Of_(Element, Format.ClassName)
        End If
        ' The list is touched only when the selector at the cursor changes. Refresh_ empties
        ' CaretSelector, so the next call always counts as a change.
        If Chose <> CaretSelector Then
            CaretSelector = Chose
            If Chosen IsNot Nothing Then
                Dim Listed = False
                For Each Entry In Choice.Items
                    Dim Item = TryCast(Entry, ChoiceItem)
                    If Item IsNot Nothing AndAlso Item.Style Is Chosen Then Listed = True : Exit For
                Next
                ' A style not yet in the list is added by rebuilding with it as the extra one.
                If Listed Then Choose(Chosen) Else Rebuild(Chosen)
            End If
        End If
        ' The look is read again even when the style at the cursor stays the same.
        ShowSoon(0)
    End Sub

    ''' <summary>Holds a pass until the cursor rests, so a held-down key or a Tab run reads nothing but the place it stops.</summary>
    Private Sub ShowSoon(ByVal Milliseconds As Integer)
        ' No pass is scheduled while controls are being filled, so showing a look cannot set off
        ' another.
        If Reflecting Then Exit Sub
        Settle.Stop()
        ' A delay restarts the timer, so only the last request in the window runs. At 250 ms,
        ' three changes 100 ms apart give one pass 250 ms after the last.
        If Milliseconds <= 0 Then Show() : Exit Sub
        Settle.Interval = Milliseconds
        Settle.Start()
    End Sub

    Private Sub Put(ByVal Look As HtmlLook, ByVal Back As String, ByVal Gap As Single, ByVal Count As Integer, ByVal Stripe As String)
        LastLook = Look
        ' Only the first family counts, stripped of spaces and quotes. "'Georgia', serif" gives
        ' Georgia, which is matched against the first family of each standard font.
        Dim Named = Look.Font.Split(","c)(0).Trim().Trim(""""c, "'"c)
        Dim Listed = Fonts.FindIndex(Function(P) P.Value.Split(","c)(0).Trim().Trim(""""c) = Named)
        If Listed >= 0 Then
            FontBox.SelectedIndex = Listed
        Else
            ' A font outside the list leaves nothing selected and shows its name as text.
            ' FontChosen ignores index -1, so this writes nothing.
            FontBox.SelectedIndex = -1
            FontBox.Text = Named
        End If
        Set_(SizeBox, CanvasSizes.PointsShown(Look.Size, Look.BodyWidth, Canvas_()))
        Set_(SizePctBox, Look.SizePercent)
        BoldBox.Checked = Look.Bold
        ItalicBox.Checked = Look.Italic
        UnderlineBox.Checked = Look.Underline
        TextShadowBox.Checked = Look.TextShadow
        ' A transform not in Cases shows as Normal.
        CaseBox.SelectedIndex = Math.Max(0, Array.FindIndex(Cases, Function(C) C(1) = Look.Transform))
        Paint(ColorButton, Look.Color)
        Paint(BackButton, Back)
        Dim Values = {"left", "center", "right", "justify"}
        ' An alignment that is not listed shows as Left.
        AlignBox.SelectedIndex = Math.Max(0, Array.IndexOf(Values, Look.Align))
        Set_(LineBox, Look.Line)
        Set_(BeforeBox, Look.SpaceBefore)
        Set_(AfterBox, Look.SpaceAfter)
        Set_(IndentBox, Look.Indent)
        Set_(RightBox, Look.MarginRight)
        Set_(FirstBox, Look.FirstLine)
        Dim MarkerIndex = Array.FindIndex(Markers, Function(M) M(1) = Look.Marker)
        ' A marker not in Markers leaves the box empty.
        MarkerBox.SelectedIndex = MarkerIndex
        Set_(GapBox, Gap)
        ' Letters go in the order T, R, B, L to match the codes in BorderSets, so top and bottom
        ' give "TB". A mix not listed there, such as top and right, leaves the box empty.
        Dim Sides = If(Look.BorderTop > 0, "T", "") & If(Look.BorderRight > 0, "R", "") &
            If(Look.BorderBottom > 0, "B", "") & If(Look.BorderLeft > 0, "L", "")
        BorderSides.SelectedIndex = Array.FindIndex(BorderSets, Function(B) B(1) = Sides)
        ' The box shows the thickest side.
        Set_(BorderThick, Math.Max(Math.Max(Look.BorderTop, Look.BorderRight), Math.Max(Look.BorderBottom, Look.BorderLeft)))
        Paint(BorderColorButton, Look.BorderColor)
        ' The palette variable is reloaded from the rule. BorderCssShown records the colour the
        ' button showed at that moment.
        BorderCss = RuleBorderCss
        BorderCssShown = HexOf(BorderColorButton)
        Set_(PadVBox, Look.PaddingVertical)
        Set_(PadHBox, Look.PaddingHorizontal)
        Set_(RadiusBox, Look.Radius)
        ShadowBox.Checked = Look.Shadow
        PlacementBox.SelectedIndex = Math.Max(0, Array.IndexOf({"left", "center", "right"}, Look.Placement))
        ' This matches WriteWidth: a flow shows its widest width, every other kind its width.
        Set_(WidthBox, If(IsFlow(), Look.MaxWidthPercent, Look.WidthPercent))
        ' For a style of class "Right" the gap is its left margin, otherwise its right margin.
        ' WriteGapToWords writes the same side.
        Set_(GapToWords, If(Current() IsNot Nothing AndAlso Current().ClassName = "Right", Look.Indent, Look.MarginRight))
        VAlignBox.SelectedIndex = Array.IndexOf({"top", "middle", "bottom"}, Look.VerticalAlign)
        CaptionSideBox.SelectedIndex = If(Look.CaptionSide = "bottom", 1, 0)
        CollapseBox.Checked = Look.Collapsed
        Set_(SpacingBox, Look.Spacing)
        Paint(StripeButton, Stripe)
        ' Arrange runs after CollapseBox is set, so the spacing row follows the value just shown.
        Arrange()
        If Count = 0 Then
            Differing.Text = "Every paragraph follows its style."
        ElseIf Count = 1 Then
            Differing.Text = "1 paragraph differs from its style."
        Else
            Differing.Text = Count & " paragraphs differ from their style."
        End If
        ResetButton.Enabled = Count > 0
    End Sub

    Private Sub PutTheme(ByVal Sheet As String)
        PageSheet = Sheet
        PageTheme = Themes.ReadSheet(Sheet)
        Library = Themes.All()
        ' Bring in the site's own theme if the library lacks it, so the box names what the page wears.
        Dim InUse As Theme = If(_ShowsThemes AndAlso _Site <> "", Themes.SiteTheme(_Site), Nothing)
        If InUse IsNot Nothing AndAlso Not Library.Any(Function(T) String.Equals(T.Name, InUse.Name, StringComparison.OrdinalIgnoreCase)) Then Library.Add(InUse)
        ' A first entry shown as none. The dropdown is refilled only when its contents change, so
        ' an unchanged list never resets the highlight while the cursor crosses the page.
        Dim Built As New List(Of String) From {Nothing}
        Built.AddRange(Library.Select(Function(T) T.Name))
        If Not Built.SequenceEqual(ThemeNames) Then
            ThemeNames.Clear()
            ThemeNames.AddRange(Built)
            ThemeBox.Items.Clear()
            For Each N In Built
                ThemeBox.Items.Add(If(N, "(none)"))
            Next
        End If
        ' A typed name wins, then the theme the page wears, then the one last used. Unthemed sets
        ' TypedName to "", which If takes as a value, so the box shows empty.
        Dim Shown = If(TypedName, If(PageTheme.Found, PageTheme.Name, Themes.LastUsed(Me)))
        If ThemeBox.Text <> Shown Then
            ' The match is case-sensitive here. A name without an exact item is put in as text.
            Dim At = ThemeNames.FindIndex(Function(N) N IsNot Nothing AndAlso String.Equals(N, Shown, StringComparison.Ordinal))
            If At >= 0 AndAlso ThemeBox.SelectedIndex <> At Then ThemeBox.SelectedIndex = At Else ThemeBox.Text = Shown
        End If
        PickedText = Nothing
        ShowThemeButton()
        Dim Seed = Themes.SchemeIn(PageTheme.Css)
        ' The chooser is reseeded only when it is open, no scheme is waiting and none is being
        ' applied, so a choice in progress is not overwritten.
        If Seed IsNot Nothing AndAlso PendingScheme Is Nothing AndAlso Applying = 0 AndAlso ChooserOpen Then
            Chooser.Show(Seed, Nothing)
        End If
    End Sub

    ' What the theme button does follows from the name in the box and the theme the page wears.
    Private Sub ShowThemeButton()
        Dim Found As Theme = Nothing, Done = ThemeAction.None
        Dim Named = Themes.CleanName(ThemeBox.Text)
        Found = Library.FirstOrDefault(Function(T) String.Equals(T.Name, Named, StringComparison.OrdinalIgnoreCase))
        Dim Wears = Named <> "" AndAlso PageTheme.Found AndAlso String.Equals(PageTheme.Name, Named, StringComparison.OrdinalIgnoreCase)
        Dim Verb = "Update", Note = ""
        If Named = "" Then
            Verb = "Save"
        ElseIf IsReserved(Named) Then
            ' A name kept for the colors or for the site cannot take a saved copy.
            If Wears AndAlso Found IsNot Nothing AndAlso Found.Fingerprint <> PageTheme.Fingerprint Then
                Done = ThemeAction.Refresh
                Note = "The " & Named & " theme has changed since this page took it. Update brings the page up to date; its own changes stay."
            ElseIf Wears Then
                If PageTheme.Tweaks <> "" Then Note = Named & " follows its colors. Type a new name and press Save to keep this page's changes."
            Else
                Verb = "Save"
                Note = Named & " is made from colors. Choose another name."
            End If
        ElseIf Found Is Nothing Then
            ' A name the library does not know: saving adds it.
            Verb = "Save"
            Done = ThemeAction.Keep
            If Wears Then Note = "This computer has no theme called " & Named & ". Save adds this page's copy of it."
        ElseIf Wears Then
            If Found.Fingerprint <> PageTheme.Fingerprint Then
                ' The library's version moved on since this page took it.
                Done = ThemeAction.Refresh
                Note = "The " & Named & " theme has changed since this page took it. Update brings the page up to date; its own changes stay."
            ElseIf PageTheme.Tweaks <> "" Then
                If Found.BuiltIn Then
                    Note = Named & " is built in. Type a new name and press Save to keep this page's changes."
                Else
                    Done = ThemeAction.Keep
                    Note = "This page has changes of its own. Update puts them in " & Named & "."
                End If
            End If
        ElseIf TypedName IsNot Nothing Then
            ' Replacing a theme is confirmed when it is saved.
            Verb = "Save"
            If Found.BuiltIn Then
                Note = Named & " is built in. Choose another name."
            Else
                Done = ThemeAction.Keep
                Note = "Saving replaces the " & Named & " theme."
            End If
        End If
        ' None disables the button. A reserved name can only be refreshed, never kept.
        ButtonDoes = Done
        ThemeButton.Text = Verb
        ThemeButton.Enabled = Done <> ThemeAction.None
        ThemeNote.Text = Note
        ThemeNote.Visible = Note <> ""
    End Sub

    ''' <summary>Whether a name is kept: "From colors" belongs to the theme made from a scheme, and the site's theme belongs to the site. Nothing saved may take the name.</summary>
    Private Function IsReserved(ByVal Name As String) As Boolean
        If String.Equals(Name, "From colors", StringComparison.OrdinalIgnoreCase) Then Return True
        Return _Site <> "" AndAlso String.Equals(Name, Themes.SiteThemeName(_Site), StringComparison.OrdinalIgnoreCase)
    End Function

    ' A name typed in the box is kept apart from one chosen from the list.
    Private Sub ThemeTyped(ByVal sender As Object, ByVal e As EventArgs)
        If Reflecting Then Exit Sub
        If PickedText IsNot Nothing AndAlso ThemeBox.Text = PickedText Then
            ' The text of the item just chosen, not a name typed.
            PickedText = Nothing : Exit Sub
        End If
        TypedName = ThemeBox.Text
        ShowThemeButton()
    End Sub

    Private Sub ThemeKey(ByVal sender As Object, ByVal e As KeyEventArgs)
        ' While the list is open, Enter is left to the list to pick an item.
        If e.KeyCode <> Keys.Enter OrElse ThemeBox.DroppedDown Then Exit Sub
        e.SuppressKeyPress = True
        If ThemeButton.Enabled Then ThemeButton.PerformClick()
    End Sub

    Private Sub ThemeButtonClicked(ByVal sender As Object, ByVal e As EventArgs)
        Select Case ButtonDoes
            Case ThemeAction.Refresh : Retheme(FindTheme(PageTheme.Name))
            Case ThemeAction.Keep : KeepAsTheme()
        End Select
    End Sub

    Private Sub ThemeChosen(ByVal sender As Object, ByVal e As EventArgs)
        ' The index is checked against ThemeNames because the box can hold -1.
        If ThemeBox.SelectedIndex < 0 OrElse ThemeBox.SelectedIndex >= ThemeNames.Count Then Exit Sub
        Dim Name = ThemeNames(ThemeBox.SelectedIndex)
        TypedName = Nothing
        PickedText = CStr(ThemeBox.Items(ThemeBox.SelectedIndex))
        ' Index 0 holds Nothing, the "(none)" entry, which takes the theme off.
        If Name Is Nothing Then Unthemed() : Exit Sub
        Retheme(FindTheme(Name))
    End Sub

    Private Function FindTheme(ByVal Name As String) As Theme
        ' The library is searched first, since PutTheme may have added the site's theme to it,
        ' then Themes.Find.
        Return If(Library.FirstOrDefault(Function(T) String.Equals(T.Name, Name, StringComparison.OrdinalIgnoreCase)), Themes.Find(Name))
    End Function

    ' The last piece of theme work started; the next one waits for it.
    Private Running As Task = Task.CompletedTask

    ''' <summary>Runs theme work one after another, so a second press never overtakes the first.</summary>
    Private Function Serially(Of T)(ByVal Work As Func(Of Task(Of T))) As Task(Of T)
        ' Running becomes this task, so the next call waits for it. The work starts only inside
        ' Chained, after the one before. If A is pressed and then B, B's RethemeNow starts only
        ' once A's has ended.
        Dim Ran = Chained(Running, Work)
        Running = Ran
        Return Ran
    End Function

    Friend Function RethemeAsync(ByVal Taken As Theme) As Task(Of Boolean)
        Return Serially(Function() RethemeNow(Taken))
    End Function

    ' The answer to "Replace them with X?": the frontend may decide it centrally instead.
    Friend Shared StylesQuestion As Func(Of String, DialogResult) = Nothing

    Private Function AskReplace(ByVal Name As String) As DialogResult
        If StylesQuestion IsNot Nothing Then Return StylesQuestion(Name)
        Return MessageBox.Show(FindForm(),
            "This page has styles of its own." & Chr(13) & Chr(10) & Chr(13) & Chr(10) & "Replace them with " & Name & "?" & Chr(13) & Chr(10) &
            "Yes replaces them; No keeps them after the theme, as the page's own changes.",
            "Theme", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
    End Function

    Private Shared Function SameSheet(ByVal A As String, ByVal B As String) As Boolean
        ' Line endings become LF and outer white space is dropped before comparing, so a sheet
        ' that differs from the default only in those counts as the default.
        Return A.Replace(Chr(13) & Chr(10), Chr(10)).Trim() = B.Replace(Chr(13) & Chr(10), Chr(10)).Trim()
    End Function

    Private ChooserOpen As Boolean = False

    ''' <summary>Whether the colors are being chosen from a scheme here.</summary>
    Friend ReadOnly Property ChooserShown() As Boolean
        Get
            Return ChooserOpen
        End Get
    End Property

    Friend Sub ToggleChooser()
        ChooserOpen = Not ChooserOpen
        SchemeHolder.Visible = ChooserOpen
        ' Each opening reseeds the chooser from StartScheme, so it starts from the page rather
        ' than from where it was last closed.
        If ChooserOpen Then Chooser.Show(StartScheme(), Nothing)
    End Sub

    ''' <summary>The scheme the chooser opens with: the page theme's, else the site's colors file's, else a fresh complementary scheme.</summary>
    Private Function StartScheme() As ColorScheme
        Dim Kept = Themes.SchemeIn(PageTheme.Css)
        ' The site's file is read only when the page's theme carries no scheme.
        If Kept Is Nothing AndAlso SiteColorsFile <> "" Then
            Dim Colors = SiteColors.Open(SiteColorsFile)
            If Colors IsNot Nothing Then Kept = Colors.Scheme
        End If
        Return If(Kept, New ColorScheme(SchemeKind.Complementary, 210))
    End Function

    ' How many schemes are being put on the page right now.
    Private Applying As Integer = 0
    ''' <summary>
    ''' Callers can await the last scheme put on the page.
    ''' </summary>
    Friend SchemeApplied As Task = Task.CompletedTask

    ''' <summary>A scheme chosen on the chooser waits to be put on the page, or goes on at once when asked.</summary>
    Private Sub SchemeWanted(ByVal Wanted As ColorScheme, ByVal Immediate As Boolean, ByVal Skip As Control)
        ' A new color choice discards the note that could remain behind.
        SchemeNote.Visible = False
        Chooser.Show(Wanted, Skip)
        PendingScheme = Wanted
        ' Otherwise the scheme waits for the chooser's Settled event. KeepScheme takes it and
        ' clears PendingScheme, so one scheme goes on once.
        If Immediate Then KeepScheme()
    End Sub

    Private Sub KeepScheme()
        Dim Made = PendingScheme
        PendingScheme = Nothing
        If Made IsNot Nothing AndAlso Box IsNot Nothing Then SchemeApplied = PutScheme(Made)
    End Sub

    ''' <summary>Hears the site's colors file change; a burst of changes settles before the page follows.</summary>
    Private Sub SiteColorsHeard(ByVal ColorsFile As String, ByVal Source As Object)
        ' This is checked before BeginInvoke, which a disposed control cannot do.
        If IsDisposed Then Exit Sub
        If InvokeRequired Then
            BeginInvoke(Sub() SiteColorsHeard(ColorsFile, Source)) : Exit Sub
        End If
        If Box IsNot Nothing AndAlso _ShowsThemes AndAlso _Site <> "" AndAlso ColorsNews.Same(ColorsFile, SiteColorsFile) Then
            ' Restarting the timer means only the last change in a burst counts: three saves 300
            ' ms apart give one refresh 900 ms after the last.
            SiteSettle.Stop()
            SiteSettle.Start()
        End If
    End Sub

    Private Sub SiteColorsSettled()
        ' Stopped so that one burst gives one refresh.
        SiteSettle.Stop()
        ' Bring a page that wears the site's theme up to date with the colors file.
        Serially(Of Boolean)(AddressOf FollowSite)
    End Sub

    ' The palette a picker offers, or Nothing when there is none.
    Friend Function PaletteNow() As PagePalette
        Return PagePalette.Of_(SiteColorsFile, PageSheet, PaletteVariables)
    End Function

    Friend Function PaletteGrid() As Color(,)
        Dim Now = PaletteNow()
        If Now Is Nothing Then Return Nothing
        ' 3 and 4 are upper bounds, so the grid is 4 slots by 5 shades.
        Dim All(3, 4) As Color
        For Slot = 0 To 3
            For Shade = 0 To 4
                All(Slot, Shade) = Now.ColorOf(CType(Slot, SchemeSlot), Shade)
            Next
        Next
        Return All
    End Function

    Friend Function PaletteCss(ByVal Slot As Integer, ByVal Shade As Integer) As String
        Dim Now = PaletteNow()
        ' This returns "" when there is no palette or when it does not use variables.
        Return If(Now Is Nothing OrElse Not Now.UsesVariables, "", Now.CssOf(CType(Slot, SchemeSlot), Shade))
    End Function

    ' Where a color picked from the palette is written.
    Friend Const PlaceColor = "color"
    Friend Const PlaceBackground = "background"
    Friend Const PlaceBorder = "bordercolor"
    Friend Const PlaceStripe = "stripe"

    ''' <summary>The palette box with a "More colors..." button under it. A swatch writes its color
    ''' to the place and calls Done; the button calls Done and then More, which opens the full dialog.</summary>
    Friend Function PickerFor(ByVal Place As String, ByVal Done As System.Action,
                              ByVal More As System.Action) As Control
        Dim Now = PaletteNow()
        If Now Is Nothing Then Return Nothing
        Dim Keys As New ColorPaletteBox With {.ColorOf = AddressOf Now.ColorOf, .IsOwn = AddressOf Now.IsOwn,
            .Hint = If(Now.FromSite, "A color of the site's palette.",
                       "A color of this page's theme.")}
        Keys.AutoSize = False
        ' The swatch box takes the size it prefers at 260 pixels wide.
        Keys.Size = Keys.GetPreferredSize(New Size(260, 0))
        AddHandler Keys.SwatchClicked,
            Sub(Slot As SchemeSlot, Shade As Integer)
                PaletteChosen(Place, Slot, Shade)
                If Done IsNot Nothing Then Done()
            End Sub
        Dim Full As New Button With {.Text = "More colors...", .AutoSize = True, .Margin = New Padding(0, 4, 0, 0)}
        AddHandler Full.Click,
            Sub()
                ' Done closes the dropdown before More opens the dialog.
                If Done IsNot Nothing Then Done()
                If More IsNot Nothing Then More()
            End Sub
        Dim Holder As New FlowLayoutPanel With {.AutoSize = True, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .Padding = New Padding(6)}
        Holder.Controls.Add(Keys)
        Holder.Controls.Add(Full)
        Return Holder
    End Function

    ''' <summary>The palette dropdown that is open now, if any.</summary>
    Private PaletteDrop As ToolStripDropDown = Nothing

    ''' <summary>Opens the palette in a dropdown under Anchor. False when there is no palette, and the caller shows the dialog instead.</summary>
    Private Function ShowPalette(ByVal Place As String, ByVal Anchor As Control, ByVal More As System.Action) As Boolean
        Dim Frame As ToolStripDropDown = Nothing
        ' Frame is assigned below. These lambdas run only on a click, after it is set.
        Dim Chosen As Control = PickerFor(Place,
            Sub() Frame.Close(),
            Sub() BeginInvoke(More))
        If Chosen Is Nothing Then Return False
        Frame = New ToolStripDropDown With {.AutoClose = True, .Padding = Padding.Empty}
        Frame.Items.Add(New ToolStripControlHost(Chosen) With {.Margin = Padding.Empty, .Padding = Padding.Empty, .AutoSize = True})
        AddHandler Frame.Closed,
            Sub()
                ' The field is cleared only when it still names this dropdown, so a newer one's
                ' record survives.
                If ReferenceEquals(PaletteDrop, Frame) Then PaletteDrop = Nothing
                ' Disposal is posted, so the dropdown is disposed after its Closed handlers return
                ' rather than within them.
                BeginInvoke(Sub() Frame.Dispose())
            End Sub
        PaletteDrop = Frame
        Frame.Show(Anchor, New Point(0, Anchor.Height))
        Return True
    End Function

    Friend Sub PaletteChosen(ByVal Place As String, ByVal Slot As SchemeSlot, ByVal Shade As Integer)
        Dim Now = PaletteNow()
        If Now Is Nothing Then Exit Sub
        Dim Css = Now.CssOf(Slot, Shade)
        Select Case Place
            Case PlaceColor : Edit("color", Css)
            Case PlaceBackground : Edit("background-color", Css)
            ' A border goes through SetBorderCss, which keeps a var() value in the border line.
            Case PlaceBorder : SetBorderCss(Css, Now.ColorOf(Slot, Shade))
            Case PlaceStripe : Edit("background-color", Css, StripeSelector)
        End Select
    End Sub

    Private Shared Sub Set_(ByVal Field As NumericUpDown, ByVal Value As Single)
        ' NumericUpDown throws when Value is set outside Minimum to Maximum, so the value is
        ' rounded to two places and clamped. 1234 in SizeBox (1 to 400) shows 400, and -5 in
        ' BeforeBox shows 0.
        Field.Value = Math.Min(Field.Maximum, Math.Max(Field.Minimum, CDec(Math.Round(Value, 2))))
    End Sub

    Private Shared Sub Paint(ByVal Button As Button, ByVal Hex As String)
        ' The text "none" marks no colour; HexOf(Button) reads it back as "".
        If Hex = "" Then
            Button.BackColor = SystemColors.Control : Button.Text = "none"
        Else
            Button.BackColor = ColorTranslator.FromHtml(Hex) : Button.Text = ""
        End If
    End Sub

    Private Shared Function HexOf(ByVal Value As Color) As String
        ' Alpha is dropped and the digits are lower case: red 255, green 128, blue 0 give
        ' "#ff8000".
        Return "#" & Value.R.ToString("x2") & Value.G.ToString("x2") & Value.B.ToString("x2")
    End Function

    Private Shared Function HexOf(ByVal Button As Button) As String
        Return If(Button.Text = "none", "", HexOf(Button.BackColor))
    End Function

    Private Shared Function Points(ByVal Field As NumericUpDown) As String
        ' Invariant culture keeps the decimal point a dot whatever the locale. "0.##" drops
        ' trailing zeros, so 1.50 gives "1.5pt" and 12 gives "12pt".
        Return Field.Value.ToString("0.##", CultureInfo.InvariantCulture) & "pt"
    End Function

    ''' <summary>The width of the page's canvas, which sizes are written against; Nothing when a host has no canvas.</summary>
    <System.ComponentModel.Browsable(False),
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Friend Property CanvasWidth() As Func(Of Integer)

    Private Function Canvas_() As Integer
        Try
            Return If(CanvasWidth Is Nothing, 0, CanvasWidth.Invoke())
        Catch Ex As Exception
            ' A host that throws counts as having no canvas.
            Return 0
        End Try
    End Function

    Private Function SizeWritten() As String
        Dim Width = Canvas_()
        ' Without a canvas the size goes in points; with one, CanvasSizes writes it against the
        ' width.
        If Width <= 0 Then Return Points(SizeBox)
        Return CanvasSizes.Written(SizeBox.Value, Width)
    End Function

    ''' <summary>Writes one property to the page's stylesheet; without a selector to the chosen style's own rule.</summary>
    Private Sub Edit(ByVal Prop As String, ByVal Value As String, Optional ByVal SelectorOverride As String = "")
        EditAll(New Dictionary(Of String, String) From {{Prop, Value}}, SelectorOverride)
    End Sub

    ' The border color as a palette variable, written into the border line in place of the plain
    ' color. "" writes the color the button shows.
    Private BorderCss As String = ""

    ' The color the button showed when BorderCss was taken.
    Private BorderCssShown As String = ""

    ''' <summary>The border by sides: the four sides are written at once, the chosen ones carrying the line.</summary>
    Private Sub WriteBorder()
        If Reflecting OrElse Box Is Nothing OrElse Current() Is Nothing OrElse BorderSides.SelectedIndex < 0 Then Exit Sub
        Dim Sides = BorderSets(BorderSides.SelectedIndex)(1)
        If Sides <> "" AndAlso BorderThick.Value = 0D Then
            ' Naming sides only pays off when they have a line, which is why None is its own choice.
            Reflecting = True
            Try : BorderThick.Value = 1D : Finally : Reflecting = False : End Try
        End If
        ' Zero thickness writes every side as none.
        If BorderThick.Value = 0D Then Sides = ""
        ' Without a color of its own the border takes the text color, else black.
        Dim Color_ = If(BorderCss <> "", BorderCss, HexOf(BorderColorButton))
        If Color_ = "" Then Color_ = If(LastLook.Color <> "", LastLook.Color, "#000000")
        Dim Model = LastLook.BorderStyle
        ' In CSS a none or hidden line draws nothing at any width, so solid takes its place.
        If Model = "" OrElse Model = "none" OrElse Model = "hidden" Then Model = "solid"
        ' The shorthand is emptied so the four sides alone decide. "TB" at 1.5 in #336699 writes
        ' border-top and border-bottom as "1.5pt solid #336699" and the other two as "none".
        Dim Writing As New Dictionary(Of String, String) From {{"border", ""}}
        Dim Edges = {"top", "right", "bottom", "left"}, Letters = "TRBL"
        For Line = 0 To 3
            Writing("border-" & Edges(Line)) = If(Sides.Contains(Letters(Line)), Points(BorderThick) & " " & Model & " " & Color_, "none")
        Next
        EditAll(Writing)
    End Sub

    Private Sub WritePadding()
        ' Two padding values are vertical then horizontal, so 4 and 8 give "4pt 8pt". The side
        ' properties are emptied so they cannot override it.
        EditAll(New Dictionary(Of String, String) From {
            {"padding", Points(PadVBox) & " " & Points(PadHBox)},
            {"padding-top", ""}, {"padding-right", ""}, {"padding-bottom", ""}, {"padding-left", ""}})
    End Sub

    ' Placement by the side margins; a table keeps its own display.
    Private Sub WritePlacement()
        Select Case PlacementBox.SelectedIndex
            Case 1
                ' Both margins auto centres it. A non-table is made a block; a table's display is
                ' emptied so it stays a table.
                EditAll(New Dictionary(Of String, String) From {{"display", Shown()}, {"margin-left", "auto"}, {"margin-right", "auto"}})
            Case 2
                ' Right: the left margin takes the slack.
                EditAll(New Dictionary(Of String, String) From {{"display", Shown()}, {"margin-left", "auto"}, {"margin-right", "0"}})
            Case Else
                ' Left clears all three properties.
                EditAll(New Dictionary(Of String, String) From {{"display", ""}, {"margin-left", ""}, {"margin-right", ""}})
        End Select
    End Sub

    Private Function Shown() As String
        Return If(Current() Is Nothing OrElse Current().Kind <> StyleKind.Table, "block", "")
    End Function

    Private Sub ChooseStripe()
        If Not ShowPalette(PlaceStripe, StripeButton, AddressOf ChooseStripeWithDialog) Then ChooseStripeWithDialog()
    End Sub

    Private Sub ChooseStripeWithDialog()
        Using Chooser As New ColorDialog With {.FullOpen = True,
            .Color = If(StripeButton.Text = "none", Color.Black, StripeButton.BackColor)}
            If Chooser.ShowDialog(FindForm()) <> DialogResult.OK Then Exit Sub
            Edit("background-color", HexOf(Chooser.Color), StripeSelector)
        End Using
    End Sub

    ''' <summary>The width as a percentage: a picture keeps its proportions, a flow takes it as its widest; 0 clears it.</summary>
    Private Sub WriteWidth()
        If Current() Is Nothing Then Exit Sub
        ' 0 writes "" and clears the width; 50 gives "50%".
        Dim Value = If(WidthBox.Value <> 0D, WidthBox.Value.ToString("0.##", CultureInfo.InvariantCulture) & "%", "")
        Dim Writing As New Dictionary(Of String, String)
        Select Case Current().Kind
            Case StyleKind.Picture
                Writing("width") = Value
                ' In CSS, height auto keeps a picture's proportions as its width changes.
                Writing("height") = If(Value = "", "", "auto")
            Case StyleKind.Flow : Writing("max-width") = Value
            Case Else : Writing("width") = Value
        End Select
        EditAll(Writing)
    End Sub

    ' The gap to the words is the margin on the side the words lie.
    Private Sub WriteGapToWords()
        If Current() Is Nothing Then Exit Sub
        Edit(If(Current().ClassName = "Right", "margin-left", "margin-right"), Points(GapToWords))
    End Sub

    Private Sub ChooseColor(ByVal Prop As String, ByVal Button As Button)
        If Not ShowPalette(If(Prop = "color", PlaceColor, PlaceBackground), Button,
                           Sub() ChooseColorWithDialog(Prop, Button)) Then
            ChooseColorWithDialog(Prop, Button)
        End If
    End Sub

    Private Sub ChooseColorWithDialog(ByVal Prop As String, ByVal Button As Button)
        Using Chooser As New ColorDialog With {.FullOpen = True,
            .Color = If(Button.Text = "none", Color.Black, Button.BackColor)}
            If Chooser.ShowDialog(FindForm()) <> DialogResult.OK Then Exit Sub
            Edit(Prop, HexOf(Chooser.Color))
        End Using
    End Sub

    Private Sub ChooseBorderColor()
        If Not ShowPalette(PlaceBorder, BorderColorButton, AddressOf ChooseBorderColorWithDialog) Then ChooseBorderColorWithDialog()
    End Sub

    Private Sub ChooseBorderColorWithDialog()
        Using Chooser As New ColorDialog With {.FullOpen = True,
            .Color = If(BorderColorButton.Text = "none", Color.Black, BorderColorButton.BackColor)}
            If Chooser.ShowDialog(FindForm()) <> DialogResult.OK Then Exit Sub
            SetBorderColor(HexOf(Chooser.Color))
        End Using
    End Sub

    ''' <summary>Takes a plain border color and writes the border with it.</summary>
    Friend Sub SetBorderColor(ByVal Hex As String)
        ' A plain colour drops any palette variable, so the border takes the button's colour.
        BorderCss = ""
        Paint(BorderColorButton, Hex)
        WriteBorder()
    End Sub

    ''' <summary>A border color taken from the palette: the button shows the color, and the border
    ''' is written with the palette's variable when it has one.</summary>
    Private Sub SetBorderCss(ByVal Css As String, ByVal Shown As Color)
        Paint(BorderColorButton, HexOf(Shown))
        ' A value that is not a var() leaves BorderCss empty, so the border is written with the
        ' hex the button shows.
        BorderCss = If(Css.StartsWith("var(", StringComparison.Ordinal), Css, "")
        BorderCssShown = HexOf(Shown)
        WriteBorder()
    End Sub

    ' The palette variable the chosen style's own border is written with, read from the page.
    Private RuleBorderCss As String = ""

    Private Sub FontChosen(ByVal sender As Object, ByVal e As EventArgs)
        If Reflecting OrElse FontBox.SelectedIndex < 0 Then Exit Sub
        ' This writes the whole family list of the standard entry, not the name shown.
        Edit("font-family", Fonts(FontBox.SelectedIndex).Value)
    End Sub

    Private Sub FontTyped(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode <> Keys.Enter Then Exit Sub
        e.SuppressKeyPress = True
        Dim Named = FontBox.Text.Trim().Trim(""""c)
        ' A typed name is quoted and given a fallback: Georgia is written as "Georgia",
        ' sans-serif.
        If Named <> "" Then Edit("font-family", """" & Named & """, sans-serif")
    End Sub

    ' The pullout at the right edge that carries the panel.
    Friend Shared Function Pullout(ByVal Designer As StylePanel) As SlideBox
        ' The pullout starts collapsed, and Visible is False until the host shows it.
        Dim Bar As New SlideBox With {.Edge = SlideBox.Edges.Right, .Dock = DockStyle.Right, .PanelExtent = 320, .Visible = False, .AccessibleName = "Styles"}
        Bar.AddPanel("Styles", False).Controls.Add(Designer)
        Bar.Collapse()
        Return Bar
    End Function

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            RemoveHandler ColorsNews.Changed, AddressOf SiteColorsHeard
            ' The font made for section headings is disposed here.
            Settle.Dispose() : SiteSettle.Dispose() : Tips.Dispose() : HeadingFont.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private NotInheritable Class ChoiceItem
        ' A heading names a group and has no style.
        Public ReadOnly Style As StyleChoice
        ''' <summary>
        ''' A heading item has no style. ToString gives a heading's group name and a style item's
        ''' caption.
        ''' </summary>
        Public ReadOnly Heading As String
        Public ReadOnly InUse As Boolean
        Public Sub New(ByVal Group As String)
            Heading = Group
        End Sub
        Public Sub New(ByVal Chosen As StyleChoice, ByVal Using_ As Boolean)
            Style = Chosen
            InUse = Using_
        End Sub
        Public Overrides Function ToString() As String
            Return If(Style Is Nothing, Heading, Style.Caption)
        End Function
    End Class

    ' While hidden, the panel keeps only the page's sheet, which the pickers read the palette from.
    Private Async Sub KeepSheet()
        Try
            ' On failure, the sheet read before is kept.
            PageSheet = Await Box.GetStylesheetAsync()
        Catch Ex As Exception
        End Try
    End Sub

    ' Reads the look of the chosen style from the page and shows it in the controls.
    Private Async Sub Show()
        If Box Is Nothing Then Exit Sub
        ' A hidden panel fills no controls. Showing it again raises VisibleChanged, which reads
        ' everything anew.
        If Not Visible Then KeepSheet() : Exit Sub
        If Current() Is Nothing Then Exit Sub
        ' Each pass takes a number. After its awaits, only the pass whose number is still the
        ' latest writes to the controls, so a slow read never overwrites a newer one.
        Sequence += 1
        Dim Marked = Sequence
        ' The used styles are read again only when the page changed since; a pass that is
        ' overtaken leaves the flag set for the next one.
        Dim Stale = UsedStale : UsedStale = False
        Try
            Dim Selector = If(IsPage(), SelectorOf(Current()), Scoped(SelectorOf(Current())))
            Dim Look = Await Box.GetStyleLookAsync(Selector)
            Dim Back = Look.Background
            ' The page's own background is read from the html element.
            If IsPage() AndAlso _RuleScope = "" Then
                Dim Html = Await Box.GetStyleLookAsync("html")
                Back = Html.Background
            End If
            Dim Gap As Single = 0
            ' This is read from the same items selector that GapBox writes margin-bottom to.
            If IsList() Then Gap = (Await Box.GetStyleLookAsync(Scoped(ItemsOf()))).SpaceAfter
            ' The stripe is shown only when every second row differs from the cells.
            Dim Cell As String = ""
            If Current().Kind = StyleKind.Table Then
                Dim CellLook = Await Box.GetStyleLookAsync(Scoped(StripeSelector))
                Dim TableLook = Await Box.GetStyleLookAsync(Scoped("td"))
                ' When the even rows have the same background as the plain cells, the stripe stays
                ' "", which Paint shows as none.
                If CellLook.Background <> TableLook.Background Then Cell = CellLook.Background
            End If
            ' A table's placement and width are read from its own rule.
            If Current().Kind = StyleKind.Table Then
                ' The raw rule is read rather than the computed look, so the word "auto" in the
                ' margins survives to be recognised.
                Dim Margins = Await Box.GetStyleRuleAsync(Scoped(SelectorOf(Current())))
                Dim MarginLeft = If(Margins.ContainsKey("margin-left"), Margins("margin-left").Trim(), "")
                Dim MarginRight = If(Margins.ContainsKey("margin-right"), Margins("margin-right").Trim(), "")
                ' This mirrors WritePlacement. Both side margins auto reads as Center, only the
                ' left one auto as Right, anything else as Left.
                Look.Placement = If(MarginLeft = "auto" AndAlso MarginRight = "auto", "center", If(MarginLeft = "auto", "right", "left"))
                Dim Width = If(Margins.ContainsKey("width"), Margins("width").Trim(), "")
                Dim Percent As Single = 0
                ' Only a percentage is shown: "45%" gives 45. "300px", an empty width or an
                ' unparsable number gives 0, which the width box takes as no width set.
                If Not Width.EndsWith("%") OrElse Not Single.TryParse(Width.TrimEnd("%"c), NumberStyles.Float, CultureInfo.InvariantCulture, Percent) Then Percent = 0
                Look.WidthPercent = Percent
            End If
            ' A border written with a palette variable keeps the variable.
            Dim Frame As String = ""
            If Look.BorderTop + Look.BorderRight + Look.BorderBottom + Look.BorderLeft > 0 Then
                Dim Sides = Await Box.GetStyleRuleAsync(Scoped(SelectorOf(Current())))
                For Each Side In {"border-top", "border-right", "border-bottom", "border-left", "border"}
                    Dim Whole As String = Nothing
                    If Sides.TryGetValue(Side, Whole) Then
                        ' The first entry holding a var() keeps it, checked in the order top,
                        ' right, bottom, left, then the shorthand. "1pt solid var(--accent)" gives
                        ' "var(--accent)".
                        Dim Named = Regex.Match(Whole, "var\(\s*--[A-Za-z0-9_-]+\s*\)")
                        If Named.Success Then Frame = Named.Value : Exit For
                    End If
                Next
            End If
            Dim Exceptions = Await Box.CountExceptionsAsync("")
            Dim Sheet = Await Box.GetStylesheetAsync()
            Dim NowUsed As List(Of String) = Nothing
            ' Which styles the page uses is asked only when the page changed since the last pass.
            If Stale Then NowUsed = Await Box.GetUsedStylesAsync()
            If Marked <> Sequence Then
                ' A later pass has begun; it shows the page instead.
                If Stale Then UsedStale = True
                Exit Sub
            End If
            ' With Reflecting set, EditAll and WriteBorder return at once. The ValueChanged,
            ' CheckedChanged and SelectedIndexChanged events that Put raises while it fills the
            ' controls therefore never write the look they just read back to the sheet.
            Reflecting = True
            Try
                ' SequenceEqual is order-sensitive, so the same styles in a new order also rebuild
                ' the list.
                If NowUsed IsNot Nothing AndAlso Not NowUsed.SequenceEqual(Used) Then
                    Used = NowUsed
                    UsedChoices = New HashSet(Of StyleChoice)(Used.Select(Function(S) StyleSet.ForSelector(S)))
                    Rebuild(Nothing)
                End If
                ' Put copies RuleBorderCss into BorderCss, so it has to be set before Put runs.
                RuleBorderCss = Frame
                Put(Look, Back, Gap, Exceptions, Cell)
                ' PutTheme runs while Reflecting is still set, so ThemeTyped does not take the
                ' text set in the theme box here as a typed name.
                PutTheme(Sheet)
            Finally
                Reflecting = False
            End Try
        Catch Ex As Exception
            If Stale Then UsedStale = True
        End Try
    End Sub

    ' The page takes off its theme; its own changes stay.
    Private Async Sub Unthemed()
        ' Only a page that wears a theme has one to take off.
        If Box Is Nothing OrElse Not PageTheme.Found Then Exit Sub
        Try
            Await Box.ReplaceStylesheetAsync(Themes.Detach(Await Box.GetStylesheetAsync()))
            ' This is "" rather than Nothing, so PutTheme shows an empty theme box instead of the
            ' last theme used.
            TypedName = ""
            ShowSoon(0)
        Catch Ex As Exception
        End Try
    End Sub

    Private Async Sub Retheme(ByVal Taken As Theme)
        Await RethemeAsync(Taken)
    End Sub

    ''' <summary>Runs the work after the one before has ended, whether or not that one failed.</summary>
    Private Shared Async Function Chained(Of T)(ByVal Before As Task, ByVal Work As Func(Of Task(Of T))) As Task(Of T)
        Try
            ' A failure of the work before is swallowed here. It has already reached its own
            ' caller, and the chain goes on.
            Await Before
        Catch Ex As Exception
        End Try
        Return Await Work()
    End Function

    ''' <summary>Puts a theme on the page, keeping the page's own changes. False when nothing was changed.</summary>
    Private Async Function RethemeNow(ByVal Taken As Theme) As Task(Of Boolean)
        If Box Is Nothing OrElse Taken Is Nothing Then Return False
        Try
            Dim Sheet = Await Box.GetStylesheetAsync()
            Dim Page_ = Themes.ReadSheet(Sheet)
            Dim Tweaks As String = ""
            If Page_.Found Then
                Tweaks = Page_.Tweaks
            ElseIf Sheet.Trim() <> "" AndAlso Not SameSheet(Sheet, HtmlBox.DefaultStylesheet) Then
                ' The page has styles of its own and no theme: ask whether the theme replaces them.
                Select Case AskReplace(Taken.Name)
                    ' Yes drops the page's styles. No keeps the whole sheet after the theme as the
                    ' page's own changes. Cancel, or closing the box, changes nothing and returns
                    ' False.
                    Case DialogResult.Yes : Tweaks = ""
                    Case DialogResult.No : Tweaks = Sheet
                    Case Else
                        ShowSoon(0)
                        Return False
                End Select
            End If
            Await Box.ReplaceStylesheetAsync(Themes.Compose(Taken, Tweaks))
            TypedName = Nothing
            ' Only a theme of the library is remembered as the last one used.
            If Themes.Find(Taken.Name) IsNot Nothing Then Themes.Remember(Me, Taken.Name)
            ShowSoon(0)
            Return True
        Catch Ex As Exception
            Return False
        End Try
    End Function

    ' A scheme made into a theme and put on the page; when it did not take, the chooser shows the page's scheme again.
    Private Async Function PutScheme(ByVal Made As ColorScheme) As Task
        ' The count lets PutTheme and the check below leave the chooser alone while a scheme is
        ' still going on.
        Applying += 1
        Dim Done As Boolean = False
        Try
            Done = Await RethemeAsync(Themes.FromScheme("From colors", Made))
        Finally
            Applying -= 1
        End Try
        ' When the theme did not go on, only the last scheme to finish, with nothing else waiting,
        ' shows the page's scheme again.
        If Not Done AndAlso Applying = 0 AndAlso PendingScheme Is Nothing AndAlso Not IsDisposed Then
            Chooser.Show(StartScheme(), Nothing)
        End If
    End Function

    ' A page that wears the site's theme follows the site's colors when they change.
    Private Async Function FollowSite() As Task(Of Boolean)
        Try
            ' The conditions are checked again because the queue may have held this call while the
            ' site or the panel changed.
            If IsDisposed OrElse Box Is Nothing OrElse Not _ShowsThemes OrElse _Site = "" Then Return False
            Dim Worn = Themes.ReadSheet(Await Box.GetStylesheetAsync())
            If Not Worn.Found OrElse Not String.Equals(Worn.Name, Themes.SiteThemeName(_Site), StringComparison.OrdinalIgnoreCase) Then Return False
            Dim Latest = Themes.SiteTheme(_Site)
            ' A matching fingerprint means the page already wears the latest colours, and nothing
            ' is written.
            If Latest Is Nothing OrElse Latest.Fingerprint = Worn.Fingerprint Then Return False
            ' This calls RethemeNow, not RethemeAsync. FollowSite already runs inside the queue,
            ' so queuing again would wait on the very task that is running this call, and it would
            ' never start.
            Return Await RethemeNow(Latest)
        Catch Ex As Exception
            Return False
        End Try
    End Function

    ' Saves the page's styles as a theme under the name in the box, and the page wears it.
    Private Async Sub KeepAsTheme()
        If Box Is Nothing Then Exit Sub
        Try
            Dim Named = Themes.CleanName(ThemeBox.Text)
            If Named = "" Then
                MessageBox.Show(FindForm(), "Type a name for the theme first.", "Theme", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            ' Reserved names are refused without a message.
            If IsReserved(Named) Then Exit Sub
            If Themes.All().Any(Function(T) T.BuiltIn AndAlso String.Equals(T.Name, Named, StringComparison.OrdinalIgnoreCase)) Then
                MessageBox.Show(FindForm(), "The seasons can't be replaced. Give your theme another name.", "Theme", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            ' The question is asked only when another theme of that name exists and the page is
            ' not already wearing it.
            If Not (PageTheme.Found AndAlso String.Equals(PageTheme.Name, Named, StringComparison.OrdinalIgnoreCase)) AndAlso
                Themes.Find(Named) IsNot Nothing AndAlso
                MessageBox.Show(FindForm(), "A theme called " & Named & " already exists. Replace it?", "Theme", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                Exit Sub
            End If
            Themes.Save(Named, Themes.Detach(Await Box.GetStylesheetAsync()))
            ' The page then wears the saved theme with no changes of its own, since those are now
            ' in the theme.
            Await Box.ReplaceStylesheetAsync(Themes.Compose(Themes.Find(Named), ""))
            TypedName = Nothing
            Themes.Remember(Me, Named)
            ShowSoon(0)
        Catch Ex As Exception
            MessageBox.Show(FindForm(), "The theme could not be saved: " & Ex.Message, "Theme", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>Writes properties to the chosen style's rule, or to the rule of the selector given.</summary>
    Private Async Sub EditAll(ByVal Props As Dictionary(Of String, String), Optional ByVal SelectorOverride As String = "")
        ' This also returns under Reflecting, which is what keeps Put from writing back.
        If Reflecting OrElse Box Is Nothing OrElse Current() Is Nothing Then Exit Sub
        ' Under a scope, a page's selector is the scope itself, so it is not prefixed a second
        ' time. With scope "table.x", a cell selector "td" becomes "table.x td".
        Dim Selector = If(SelectorOverride <> "", Scoped(SelectorOverride), If(IsPage(), SelectorOf(Current()), Scoped(SelectorOf(Current()))))
        ' The page's background alone goes on the html element.
        If IsPage() AndAlso _RuleScope = "" AndAlso Props.Count = 1 AndAlso Props.ContainsKey("background-color") Then Selector = "html"
        Try
            Await Box.SetStyleRuleAsync(Selector, Props)
            ShowSoon(0)
        Catch Ex As Exception
        End Try
    End Sub

    ' Every paragraph goes back to its style.
    Private Async Sub ResetAll(ByVal sender As Object, ByVal e As EventArgs)
        If Box Is Nothing Then Exit Sub
        Try
            Await Box.ResetExceptionsAsync("")
            ShowSoon(0)
        Catch Ex As Exception
        End Try
    End Sub

    Private Enum ThemeAction As Integer
        None = 0
        Refresh = 1
        Keep = 2
    End Enum
End Class
