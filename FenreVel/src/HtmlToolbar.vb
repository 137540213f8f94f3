Imports System.ComponentModel
Imports System.Drawing
Imports System.Globalization
Imports System.Windows.Forms

''' <summary>The formatting toolbar above an <see cref="HtmlBox"/>. It has
''' bold, italic, emphasis, underline, strike, and sub/superscript. It has
''' color and highlight buttons with their dropdowns, and alignment and
''' flow. It has bullets and numbers, indent and outdent, link, clear, and
''' undo and redo. It also has the named-style and font dropdowns and a
''' type-anything point-size box. Dock it to the top of the form next to
''' the box, then call <see cref="Attach(HtmlBox)"/> to wire it. It is
''' built entirely in code.</summary>
Public Class HtmlToolbar
    Inherits ToolStrip

    ''' <summary>The box this toolbar formats.</summary>
    Private Box As HtmlBox

    ''' <summary>True while the toolbar is mirroring the caret's formatting
    ''' back into the controls. This keeps the boxes' own change events from
    ''' applying that formatting again.</summary>
    Private Reflecting As Boolean = False

    ''' <summary>The three dropdown boxes of the toolbar.</summary>
    Private ReadOnly StyleBox As New ToolStripComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .AutoSize = False, .Width = 120, .ToolTipText = "Paragraph style"}
    ''' <summary>
    ''' DropDown lets a face be typed in. The style box uses DropDownList, so it only takes
    ''' listed styles.
    ''' </summary>
    Private ReadOnly FontBox As New ToolStripComboBox With {.DropDownStyle = ComboBoxStyle.DropDown, .AutoSize = False, .Width = 130, .ToolTipText = "Font"}
    Private ReadOnly SizeBox As New ToolStripComboBox With {.DropDownStyle = ComboBoxStyle.DropDown, .AutoSize = False, .Width = 52, .ToolTipText = "Size, in points"}

    ' The color buttons: a face that repeats the last pick, and a dropdown.
    Private ReadOnly ColorButton As New ToolStripSplitButton With {.ToolTipText = "Text color", .DisplayStyle = ToolStripItemDisplayStyle.Image}
    Private ReadOnly HighlightButton As New ToolStripSplitButton With {.ToolTipText = "Highlight color", .DisplayStyle = ToolStripItemDisplayStyle.Image}

    ' The toggle buttons, kept by name so Reflect can set them.
    Private ReadOnly BoldButton, ItalicButton, EmButton, UnderlineButton, StrikeButton, SubButton, SupButton As ToolStripButton
    Private ReadOnly LeftButton, CenterButton, RightButton, JustifyButton, FlowLeftButton, FlowRightButton As ToolStripButton
    Private ReadOnly BulletButton, NumberButton, OutdentButton, IndentButton, LinkButton, ClearButton, UndoButton, RedoButton As ToolStripButton

    ' The buttons with real formatting behind them. Undo and Redo aren't in
    ' the list. They answer to the editor's own history, not to a format,
    ' so Reflect shows them whether or not the box takes formatting.
    Private ReadOnly Formatting As New List(Of ToolStripItem)

    ''' <summary>The lists behind <see cref="Styles"/> and
    ''' <see cref="Fonts"/>.</summary>
    Private _Styles As List(Of HtmlStyle) = HtmlStyle.Standard(True)
    Private _Fonts As List(Of KeyValuePair(Of String, String)) = StandardFonts()

    ' The last colors chosen. They are kept so that a split button's main
    ' face repeats the most recent pick.
    Private LastColor As Color = Color.FromArgb(192, 0, 0)
    Private LastHighlight As Color = Color.FromArgb(255, 235, 59)

    Sub New()
        MyBase.New
        GripStyle = ToolStripGripStyle.Hidden
        ' Items that don't fit move to the overflow dropdown instead of being cut off.
        CanOverflow = True
        ImageScalingSize = New Drawing.Size(16, 16)
        Padding = New Padding(4, 2, 4, 2)

        ' The text buttons.
        BoldButton = TextButton("B", "Bold (Ctrl+B)", FontStyle.Bold)
        ItalicButton = TextButton("I", "Italic (Ctrl+I): a look, for a title or a word from another language -- <i>", FontStyle.Italic)
        EmButton = TextButton("em", "Emphasis (Ctrl+Shift+I): a stress on a word -- <em>", FontStyle.Italic)
        UnderlineButton = TextButton("U", "Underline (Ctrl+U)", FontStyle.Underline)
        StrikeButton = TextButton("S", "Strikethrough", FontStyle.Strikeout)
        SubButton = TextButton("x₂", "Subscript", FontStyle.Regular)
        SupButton = TextButton("x²", "Superscript", FontStyle.Regular)

        ' The picture buttons.
        LeftButton = PictureButton(Glyph.AlignLeft, "Align left")
        CenterButton = PictureButton(Glyph.AlignCenter, "Center")
        RightButton = PictureButton(Glyph.AlignRight, "Align right")
        JustifyButton = PictureButton(Glyph.Justify, "Justify")
        FlowLeftButton = PictureButton(Glyph.FlowLeft, "Left with flow around")
        FlowRightButton = PictureButton(Glyph.FlowRight, "Right with flow around")
        BulletButton = PictureButton(Glyph.Bullets, "Bulleted list")
        NumberButton = PictureButton(Glyph.Numbers, "Numbered list")
        OutdentButton = PictureButton(Glyph.Outdent, "Decrease indent")
        IndentButton = PictureButton(Glyph.Indent, "Increase indent")
        LinkButton = PictureButton(Glyph.Link, "Link to a web address (Ctrl+K)")
        ClearButton = PictureButton(Glyph.Clear, "Clear formatting")
        UndoButton = PictureButton(Glyph.Undo, "Undo (Ctrl+Z)")
        RedoButton = PictureButton(Glyph.Redo, "Redo (Ctrl+Y)")

        ' The color buttons' faces.
        ColorButton.Image = Pictures.TextColor(LastColor)
        HighlightButton.Image = Pictures.Highlight(LastHighlight)

        ' What each button does.
        Wire(BoldButton, HtmlVerb.Bold)
        Wire(ItalicButton, HtmlVerb.Italic)
        Wire(EmButton, HtmlVerb.Emphasis)
        Wire(UnderlineButton, HtmlVerb.Underline)
        Wire(StrikeButton, HtmlVerb.Strike)
        Wire(SubButton, HtmlVerb.Subscript)
        Wire(SupButton, HtmlVerb.Superscript)
        Wire(LeftButton, HtmlVerb.AlignLeft)
        Wire(CenterButton, HtmlVerb.AlignCenter)
        Wire(RightButton, HtmlVerb.AlignRight)
        Wire(JustifyButton, HtmlVerb.Justify)
        Wire(FlowLeftButton, HtmlVerb.FlowLeft)
        Wire(FlowRightButton, HtmlVerb.FlowRight)
        Wire(BulletButton, HtmlVerb.BulletList)
        Wire(NumberButton, HtmlVerb.NumberList)
        Wire(OutdentButton, HtmlVerb.Outdent)
        Wire(IndentButton, HtmlVerb.Indent)
        Wire(LinkButton, HtmlVerb.Link)
        Wire(ClearButton, HtmlVerb.ClearFormatting)
        Wire(UndoButton, HtmlVerb.Undo)
        Wire(RedoButton, HtmlVerb.Redo)

        ' The dropdowns. The color dropdown holds a palette of swatches. When
        ' the box has a scheme, its theme's colors are slipped in each time
        ' the dropdown opens, after the Automatic item. The highlight
        ' dropdown holds the box's highlighter colors.
        BuildPalette(ColorButton, False)
        AddHandler ColorButton.DropDownOpening, AddressOf ShowSchemeColors
        BuildPalette(HighlightButton, True)

        ' A click on a split button's face repeats the last pick.
        AddHandler ColorButton.ButtonClick, Sub() Chosen(LastColor, False)
        AddHandler HighlightButton.ButtonClick, Sub() Chosen(LastHighlight, True)

        ' The style box is a list of named styles. The font box lists the
        ' standard faces, but any other face may be typed into it.
        AddHandler StyleBox.SelectedIndexChanged, AddressOf StyleChosen
        AddHandler FontBox.SelectedIndexChanged, AddressOf FontChosen
        AddHandler FontBox.KeyDown, AddressOf FontTyped

        ' The size box takes any number. Standard points sit in its list,
        ' but any size may be typed.
        AddHandler SizeBox.SelectedIndexChanged, AddressOf SizeChosen
        AddHandler SizeBox.KeyDown, AddressOf SizeTyped
        ' The sizes are strings, parsed later with the invariant culture, so "10.5" reads the
        ' same in every locale.
        For Each points In {"8", "9", "10", "10.5", "11", "12", "14", "16",
            "18", "20", "22", "24", "28", "32", "36", "48", "72"}
            SizeBox.Items.Add(points)
        Next

        ' These run after the handlers are attached. Reflecting keeps the handlers from
        ' applying anything while the boxes fill.
        FillStyles()
        FillFonts()

        ' Undo and Redo lead the bar, as in word processors everywhere. They
        ' stay on it always, because they answer to the editor's own history.
        Items.Add(UndoButton)
        Items.Add(RedoButton)

        ' Everything else goes through Add. That lists it among the
        ' formatting items that Reflect hides when the box takes no
        ' formatting.
        Add(New ToolStripSeparator)
        Add(StyleBox)
        Add(FontBox)
        Add(SizeBox)
        Add(New ToolStripSeparator)
        Add(BoldButton)
        Add(ItalicButton)
        Add(EmButton)
        Add(UnderlineButton)
        Add(StrikeButton)
        Add(SubButton)
        Add(SupButton)
        Add(ColorButton)
        Add(HighlightButton)
        Add(New ToolStripSeparator)
        Add(LeftButton)
        Add(CenterButton)
        Add(RightButton)
        Add(JustifyButton)
        Add(FlowLeftButton)
        Add(FlowRightButton)
        Add(New ToolStripSeparator)
        Add(BulletButton)
        Add(NumberButton)
        Add(OutdentButton)
        Add(IndentButton)
        Add(New ToolStripSeparator)
        Add(LinkButton)
        Add(ClearButton)
    End Sub

    ''' <summary>The named styles listed in the style box. Nothing restores
    ''' the standard set. Set it before attaching. It can be set in code
    ''' only and is never shown as a designer property.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Styles As List(Of HtmlStyle)
        Get
            Return _Styles
        End Get
        Set(Value As List(Of HtmlStyle))
            ' Nothing restores the standard set.
            _Styles = If(Value, HtmlStyle.Standard(True))
            FillStyles()
        End Set
    End Property

    ''' <summary>The named fonts in the font box. Each one pairs its name
    ''' with the CSS font-family list applied to the selection. Nothing
    ''' restores the standard faces. Set it before attaching. It can be set
    ''' in code only and is never shown as a designer property.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Fonts As List(Of KeyValuePair(Of String, String))
        Get
            Return _Fonts
        End Get
        Set(Value As List(Of KeyValuePair(Of String, String)))
            ' Nothing restores the standard faces.
            _Fonts = If(Value, StandardFonts())
            FillFonts()
        End Set
    End Property

    ''' <summary>The standard faces the font box lists: a readable mix of
    ''' sans serif, serif and mono, with "Segoe UI" first. Each carries its
    ''' CSS font-family list. A face that isn't on the reader's computer
    ''' falls through to a family they have.</summary>
    Public Shared Function StandardFonts() As List(Of KeyValuePair(Of String, String))
        ' CSS needs quotes around a family name with spaces. Each list ends in a generic
        ' family.
        Return New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)("Segoe UI", """Segoe UI"", sans-serif"),
            New KeyValuePair(Of String, String)("Arial", "Arial, Helvetica, sans-serif"),
            New KeyValuePair(Of String, String)("Verdana", "Verdana, sans-serif"),
            New KeyValuePair(Of String, String)("Tahoma", "Tahoma, sans-serif"),
            New KeyValuePair(Of String, String)("Trebuchet MS", """Trebuchet MS"", sans-serif"),
            New KeyValuePair(Of String, String)("Calibri", "Calibri, sans-serif"),
            New KeyValuePair(Of String, String)("Georgia", "Georgia, serif"),
            New KeyValuePair(Of String, String)("Times New Roman", """Times New Roman"", Times, serif"),
            New KeyValuePair(Of String, String)("Cambria", "Cambria, serif"),
            New KeyValuePair(Of String, String)("Garamond", "Garamond, serif"),
            New KeyValuePair(Of String, String)("Courier New", """Courier New"", monospace"),
            New KeyValuePair(Of String, String)("Consolas", "Consolas, monospace")}
    End Function

    ''' <summary>Fill the style box from <see cref="Styles"/>. Reflecting is
    ''' set, so the box's change event applies no style.</summary>
    Private Sub FillStyles()
        ' Clearing the items can change the selection and raise the change event, which
        ' Reflecting turns away.
        Reflecting = True
        Try
            StyleBox.Items.Clear()
            For Each style In _Styles
                StyleBox.Items.Add(style)
            Next
        Finally
            Reflecting = False
        End Try
    End Sub

    ''' <summary>Fill the font box from <see cref="Fonts"/>, each face
    ''' offered by name. Reflecting is set, so the box's change event
    ''' applies no font.</summary>
    Private Sub FillFonts()
        Reflecting = True
        Try
            FontBox.Items.Clear()
            For Each face In _Fonts
                FontBox.Items.Add(face.Key)
            Next
        Finally
            Reflecting = False
        End Try
    End Sub

    ''' <summary>Wire the toolbar to the box it formats.</summary>
    Sub Attach(Target As HtmlBox)
        ' Attaching only stores the box. The highlight dropdown keeps what it was built with
        ' until PaletteChanged is called.
        Box = Target
    End Sub

    ''' <summary>Show a formatting report. Each formatting button is set or
    ''' cleared, and the dropdowns read the state under the caret. Undo and
    ''' redo are enabled as the box's history says, wherever the caret
    ''' is.</summary>
    Sub Reflect(Format As HtmlFormat)
        ' Setting SelectedIndex and Text below raises the boxes' change events. Reflecting
        ' makes those handlers return without applying anything. Finally clears it even on the
        ' early Return.
        Reflecting = True
        Try
            ' A plain block takes no formatting. The formatting items are
            ' hidden until something that takes formatting has the caret.
            Dim taking As Boolean = Box Is Nothing OrElse Box.Support = TextSupport.Formatted
            For Each button In Formatting
                button.Visible = taking
            Next
            ' Undo and Redo are set before the early return, so they stay current inside a
            ' plain block too.
            UndoButton.Enabled = Format.CanUndo
            RedoButton.Enabled = Format.CanRedo
            If Not taking Then Return
            BoldButton.Checked = Format.Bold
            ' Inside emphasis only the em button lights, even when Italic is also reported.
            ' This keeps the two from showing together.
            ItalicButton.Checked = Format.Italic AndAlso Not Format.Emphasis
            EmButton.Checked = Format.Emphasis
            UnderlineButton.Checked = Format.Underline
            StrikeButton.Checked = Format.Strike
            SubButton.Checked = Format.Subscript
            SupButton.Checked = Format.Superscript
            ' Alignment is matched exactly and with case. Any other value leaves all four
            ' buttons up.
            LeftButton.Checked = (Format.Align = "left")
            CenterButton.Checked = (Format.Align = "center")
            RightButton.Checked = (Format.Align = "right")
            JustifyButton.Checked = (Format.Align = "justify")
            FlowLeftButton.Checked = (Format.Flow = "left")
            FlowRightButton.Checked = (Format.Flow = "right")
            BulletButton.Checked = Format.BulletList
            NumberButton.Checked = Format.NumberList
            ' VB compares Nothing equal to "", so a null link also leaves the button up.
            LinkButton.Checked = (Format.Link <> "")
            ' The style box matches on the element and the class together.
            ' A table matches on its element alone and its class is ignored,
            ' so a table always reads as a table.
            Dim rulesClass As String = If(String.Equals(Format.Block, "table", StringComparison.OrdinalIgnoreCase), "", Format.ClassName)
            ' The index is cleared first, so a block that matches no style leaves the box
            ' blank rather than showing the previous style.
            StyleBox.SelectedIndex = -1
            For i = 0 To _Styles.Count - 1
                ' The first match wins, so the order of Styles decides between overlapping
                ' styles.
                If _Styles(i).Matches(Format.Block, rulesClass) Then
                    StyleBox.SelectedIndex = i
                    Exit For
                End If
            Next
            ' Don't overwrite what the user is typing in the font box.
            If Not FontBox.Focused Then FontBox.Text = If(Format.Font, "")
            ' A size of zero is unknown, so the box keeps what it shows.
            If Not SizeBox.Focused AndAlso Format.Size > 0 Then _
                SizeBox.Text = Format.Size.ToString("0.#", CultureInfo.InvariantCulture)
        Finally
            Reflecting = False
        End Try
    End Sub

    ''' <summary>Add an item to the bar and enroll it among the formatting
    ''' items that <see cref="Reflect"/> shows or hides.</summary>
    Private Sub Add(Item As ToolStripItem)
        Items.Add(Item)
        Formatting.Add(Item)
    End Sub

    ''' <summary>A two-state text button: B, I.</summary>
    Private Function TextButton(Caption As String, Tip As String, Style As FontStyle) As ToolStripButton
        Return New ToolStripButton(Caption) With {
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .ToolTipText = Tip,
            .Font = New Drawing.Font("Segoe UI", 10, Style),
            .AutoSize = False,
            .Size = New Drawing.Size(26, 24)
        }
    End Function

    ''' <summary>A two-state glyph button.</summary>
    Private Function PictureButton(Kind As Glyph, Tip As String) As ToolStripButton
        Return New ToolStripButton With {
            .DisplayStyle = ToolStripItemDisplayStyle.Image,
            .Image = Pictures.Draw(Kind),
            .ToolTipText = Tip
        }
    End Function

    ''' <summary>Wire one button to its verb.</summary>
    Private Sub Wire(Button As ToolStripButton, Verb As HtmlVerb)
        AddHandler Button.Click,
            Sub()
                ' Before Attach, clicks do nothing.
                If Box Is Nothing Then Return
                Box.Perform(Verb)
                ' A link opens a dialog, which keeps the focus so the user
                ' can type the address.
                If Verb <> HtmlVerb.Link Then Box.FocusEditor()
            End Sub
    End Sub

    ''' <summary>Fill a color button's dropdown. It starts with an item that
    ''' clears the color, and then a separator. A highlight button then
    ''' lists the box's highlighter colors, or the standard ones. A text
    ''' color button lists the palette of swatches and a "More colors..."
    ''' dialog.</summary>
    Private Sub BuildPalette(Button As ToolStripSplitButton, Highlight As Boolean)
        Dim oldItems = Button.DropDownItems.Cast(Of ToolStripItem).ToArray()
        Button.DropDownItems.Clear()
        For Each old In oldItems
            If old.Image IsNot Nothing Then old.Image.Dispose()
            old.Dispose()
        Next
        ' First, an item that removes the highlight or the text color.
        Dim none As New ToolStripMenuItem(If(Highlight, "No highlight", "Automatic"))
        AddHandler none.Click,
            Sub()
                If Box Is Nothing Then Return
                If Highlight Then Box.ClearHighlight() Else Box.ClearColor()
                Box.FocusEditor()
            End Sub
        Button.DropDownItems.Add(none)
        Button.DropDownItems.Add(New ToolStripSeparator)
        ' The highlight dropdown gets no More colors item. The Return skips it.
        If Highlight Then
            ' The box's own highlighter colors, or the standard ones.
            For Each item In If(Box IsNot Nothing AndAlso Box.HighlightPalette IsNot Nothing,
                                Box.HighlightPalette, HtmlHighlight.Standard())
                ' Each handler keeps its own copy of the color.
                Dim swatchColor = item.Swatch
                Dim swatch As New ToolStripMenuItem(item.Caption) With {
                    .Image = Pictures.Swatch(swatchColor)
                }
                AddHandler swatch.Click, Sub() Chosen(swatchColor, True)
                Button.DropDownItems.Add(swatch)
            Next
            Return
        End If
        For Each item In Palette()
            ' Each handler keeps its own copy of the color.
            Dim swatchColor = item.Value
            Dim swatch As New ToolStripMenuItem(item.Key) With {
                .Image = Pictures.Swatch(swatchColor)
            }
            AddHandler swatch.Click, Sub() Chosen(swatchColor, False)
            Button.DropDownItems.Add(swatch)
        Next
        Button.DropDownItems.Add(New ToolStripSeparator)
        Dim more As New ToolStripMenuItem("More colors...")
        AddHandler more.Click,
            Sub()
                ' The dialog opens on the last text color.
                Using dialog As New ColorDialog With {.FullOpen = True, .Color = LastColor}
                    If dialog.ShowDialog(FindForm()) = DialogResult.OK Then _
                        Chosen(dialog.Color, False)
                End Using
            End Sub
        Button.DropDownItems.Add(more)
    End Sub

    ''' <summary>Drop and rebuild the scheme slots in the color dropdown
    ''' each time it comes down. They come from the box's <see
    ''' cref="HtmlBox.ColorPalette"/>, because a theme may arrive between
    ''' openings.</summary>
    Private Sub ShowSchemeColors(sender As Object, e As EventArgs)
        ' Drop the slots of the last opening, with their pictures.
        For index = ColorButton.DropDownItems.Count - 1 To 0 Step -1
            ' Only the items this method inserted carry the "scheme" tag. Automatic, the
            ' swatches and More colors have no tag, so they survive every rebuild.
            If Object.Equals(ColorButton.DropDownItems(index).Tag, "scheme") Then
                Dim old = ColorButton.DropDownItems(index)
                ' A removed item no longer belongs to the dropdown, so its pictures, the
                ' pictures of its shades, and the item itself are disposed here.
                ColorButton.DropDownItems.RemoveAt(index)
                Dim menu = TryCast(old, ToolStripMenuItem)
                If menu IsNot Nothing Then
                    For Each child As ToolStripItem In menu.DropDownItems
                        If child.Image IsNot Nothing Then child.Image.Dispose()
                    Next
                End If
                If old.Image IsNot Nothing Then old.Image.Dispose()
                old.Dispose()
            End If
        Next
        Dim colors = If(Box Is Nothing OrElse Box.ColorPalette Is Nothing,
                        Nothing, Box.ColorPalette.Invoke())
        ' The loops below read slots 0 to 3 and shades 0 to 4, so a palette smaller than 4 by
        ' 5 would index out of range. No palette, or too small a one, leaves only the standard
        ' dropdown. Extra rows and columns are ignored.
        If colors Is Nothing OrElse colors.GetLength(0) < 4 OrElse colors.GetLength(1) < 5 Then Return
        ' The scheme slots go after Automatic and its separator. For example, with [Automatic,
        ' separator, Black, ...] the slots land at 2 to 5 and their separator at 6. Math.Min
        ' guards a dropdown shorter than two items.
        Dim head = Math.Min(2, ColorButton.DropDownItems.Count)
        For slot = 0 To 3
            Dim shades As New ToolStripMenuItem(CType(slot, SchemeSlot).ToString) _
                With {.Tag = "scheme", .Image = Pictures.Swatch(colors(slot, 0))}
            For shade = 0 To 4
                ' Each shade gets fresh copies of the color, slot and shade for its click
                ' handler. VB shares one For loop variable across all passes, so a handler
                ' that used slot or shade directly would read the values left after the loop
                ' ended.
                Dim picked = colors(slot, shade), naming = slot, sliding = shade
                Dim swatch As New ToolStripMenuItem(
                        CType(slot, SchemeSlot).ToString & " " & shade) _
                    With {.Image = Pictures.Swatch(picked)}
                AddHandler swatch.Click,
                    Sub() ChosenFromScheme(naming, sliding, picked)
                shades.DropDownItems.Add(swatch)
            Next
            ' Slot n goes to head + n, keeping the four in slot order.
            ColorButton.DropDownItems.Insert(head + slot, shades)
        Next
        ' The closing separator is tagged too, so the next opening removes it along with the
        ' slots.
        ColorButton.DropDownItems.Insert(head + 4,
            New ToolStripSeparator With {.Tag = "scheme"})
    End Sub

    ''' <summary>A theme color was chosen. A shade that the box gives as a
    ''' CSS variable is applied as that variable, so it follows the theme.
    ''' Any other shade is applied as a plain color.</summary>
    Private Sub ChosenFromScheme(Slot As Integer, Shade As Integer, Picked As Color)
        Dim style = If(Box Is Nothing OrElse Box.ColorPaletteCss Is Nothing,
                       Nothing, Box.ColorPaletteCss.Invoke(Slot, Shade))
        ' Only a value that starts with "var(", in any case, is applied as a variable.
        ' Nothing, an empty string, or any other CSS falls back to a plain color through
        ' Chosen.
        If String.IsNullOrEmpty(style) OrElse Not style.StartsWith("var(", StringComparison.OrdinalIgnoreCase) Then
            Chosen(Picked, False)
            Return
        End If
        ' This mirrors Chosen, so the face still repeats a theme pick as a plain color.
        LastColor = Picked
        Reface(ColorButton, Pictures.TextColor(Picked))
        ' Box can't be Nothing here, because a non-empty style is only read from a box.
        Box.ApplyColorVariable(style, Picked)
        Box.FocusEditor()
    End Sub

    ''' <summary>Refill the highlight dropdown after the box's highlighter
    ''' palette has changed. If the last highlight is no longer in the
    ''' palette, the button falls back to the palette's first color.</summary>
    Friend Sub PaletteChanged()
        ' The constructor built this dropdown with no box attached, so it holds the standard
        ' highlighter colors until this runs.
        BuildPalette(HighlightButton, True)
        Dim highlights = If(Box Is Nothing, Nothing, Box.HighlightPalette)
        ' Colors are compared by ToArgb because Color equality also weighs whether a color is
        ' named. With ToArgb, a palette entry and a pick with the same ARGB still match.
        If highlights IsNot Nothing AndAlso Not highlights.Any(
                Function(x) x.Swatch.ToArgb = LastHighlight.ToArgb) _
            Then LastHighlight = highlights(0).Swatch
        Reface(HighlightButton, Pictures.Highlight(LastHighlight))
    End Sub

    ''' <summary>Puts Picture on Button and disposes the one it showed before, which was drawn for
    ''' that button alone.</summary>
    Private Shared Sub Reface(Button As ToolStripItem, Picture As Image)
        Dim oldFace = Button.Image
        Button.Image = Picture
        If oldFace IsNot Nothing Then oldFace.Dispose()
    End Sub

    ''' <summary>The dropdown's swatches: black, two grays, red, orange,
    ''' green, teal, blue and purple.</summary>
    Private Shared Function Palette() As List(Of KeyValuePair(Of String, Color))
        Return New List(Of KeyValuePair(Of String, Color)) From {
            New KeyValuePair(Of String, Color)("Black", Color.Black),
            New KeyValuePair(Of String, Color)("Dark gray", Color.FromArgb(85, 85, 85)),
            New KeyValuePair(Of String, Color)("Gray", Color.FromArgb(136, 136, 136)),
            New KeyValuePair(Of String, Color)("Red", Color.FromArgb(192, 0, 0)),
            New KeyValuePair(Of String, Color)("Orange", Color.FromArgb(230, 120, 0)),
            New KeyValuePair(Of String, Color)("Green", Color.FromArgb(0, 128, 0)),
            New KeyValuePair(Of String, Color)("Teal", Color.FromArgb(0, 128, 128)),
            New KeyValuePair(Of String, Color)("Blue", Color.FromArgb(11, 98, 196)),
            New KeyValuePair(Of String, Color)("Purple", Color.FromArgb(112, 48, 160))}
    End Function

    ''' <summary>A color was chosen. It is applied as the text color or as
    ''' the highlight, and the button's face remembers it.</summary>
    Private Sub Chosen(Picked As Color, Highlight As Boolean)
        ' With no box, nothing is applied and the last pick isn't remembered either.
        If Box Is Nothing Then Return
        If Highlight Then
            LastHighlight = Picked
            Reface(HighlightButton, Pictures.Highlight(Picked))
            Box.ApplyHighlight(Picked)
        Else
            LastColor = Picked
            Reface(ColorButton, Pictures.TextColor(Picked))
            Box.ApplyColor(Picked)
        End If
        Box.FocusEditor()
    End Sub

    ''' <summary>A style was picked in the style box: apply it.</summary>
    Private Sub StyleChosen(sender As Object, e As EventArgs)
        If Reflecting OrElse Box Is Nothing Then Return
        Dim style = TryCast(StyleBox.SelectedItem, HtmlStyle)
        If style Is Nothing Then Return
        Box.ApplyStyle(style)
        Box.FocusEditor()
    End Sub

    ''' <summary>A face was picked in the font box: apply its family list.</summary>
    Private Sub FontChosen(sender As Object, e As EventArgs)
        ' FillFonts adds the names in the order of _Fonts, so the selected index maps straight
        ' to its family list. Replacing the list through Fonts keeps the two in step.
        If Reflecting OrElse Box Is Nothing OrElse FontBox.SelectedIndex < 0 Then Return
        Box.ApplyFont(_Fonts(FontBox.SelectedIndex).Value)
        Box.FocusEditor()
    End Sub

    ''' <summary>Enter in the font box applies the typed name as a family,
    ''' with sans-serif as its fallback.</summary>
    Private Sub FontTyped(sender As Object, e As KeyEventArgs)
        If e.KeyCode <> Keys.Enter OrElse Box Is Nothing Then Return
        ' The Enter key is swallowed even when the name turns out empty and nothing is
        ' applied.
        e.SuppressKeyPress = True
        ' Whitespace is trimmed first and quotes second, so a name typed with its own quotes
        ' isn't quoted twice. For example, ` "Book Face" ` becomes `"Book Face", sans-serif`.
        Dim typed = FontBox.Text.Trim.Trim(""""c)
        If typed = "" Then Return
        Box.ApplyFont("""" & typed & """, sans-serif")
        Box.FocusEditor()
    End Sub

    ''' <summary>A size was picked in the size box: apply it.</summary>
    Private Sub SizeChosen(sender As Object, e As EventArgs)
        ' SelectedItem is Nothing when the text was typed rather than picked. Typed text goes
        ' through SizeTyped instead.
        If Reflecting OrElse Box Is Nothing OrElse SizeBox.SelectedItem Is Nothing Then Return
        ApplyTypedSize(SizeBox.SelectedItem.ToString)
    End Sub

    ''' <summary>If <see cref="Keys.Enter"/> is pressed in the size box,
    ''' apply what was typed in it, whether or not it was in the
    ''' list.</summary>
    Private Sub SizeTyped(sender As Object, e As KeyEventArgs)
        ' The box is checked in ApplyTypedSize, so this needs no check of its own.
        If e.KeyCode <> Keys.Enter Then Return
        e.SuppressKeyPress = True
        ApplyTypedSize(SizeBox.Text)
    End Sub

    ''' <summary>Apply a size in points, typed by the user or read off the
    ''' list. Nothing happens if it isn't a size from 1 to 400
    ''' points.</summary>
    Private Sub ApplyTypedSize(Text As String)
        Dim points As Single
        ' Float with the invariant culture takes "10.5" and surrounding spaces, but not
        ' "10,5". The bounds are inclusive: 1 and 400 are applied, while 0.5 and 401 are not.
        If Single.TryParse(Text, NumberStyles.Float, CultureInfo.InvariantCulture, points) AndAlso
           Not (points < 1) AndAlso Not (points > 400) AndAlso Box IsNot Nothing Then
            Box.ApplySize(points)
            Box.FocusEditor()
        End If
    End Sub

End Class
