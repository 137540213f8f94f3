Imports System.ComponentModel

''' <summary>
''' Chooses the picture or color behind a desktop.  Two toggles decide
''' which half applies.  <c>Image</c> offers the picture dropdown with
''' the built-in pictures, the Browse button, a live Preview of the
''' picture drawn in the chosen Style, and the Style choice itself.
''' <c>Color</c> offers the color dropdown with a live swatch, a More
''' button that opens the fuller Windows color dialog, and the quick
''' color strip.  Switching between a picture and a color keeps both
''' values.
''' </summary>
Public Class BackgroundGroup
    Inherits GroupBox


#Region "Events"

    Public Event Chosen(Value As String)
    Public Event StyleChosen(Style As PictureStyle)
    Public Event Problem(What As String)

#End Region


#Region "Data"

    Public Const NoBackground As String = "(none)"

    ' The colors offered by the quick color buttons, and the color
    ' used when color is turned on with none chosen yet.
    Private Shared ReadOnly QuickColors() As Color = {Color.Black, Color.DimGray, Color.Silver, Color.White, Color.Navy, Color.SteelBlue, Color.Teal, Color.SeaGreen, Color.Firebrick, Color.Goldenrod}
    Private Shared ReadOnly FirstColor As Color = Color.SeaGreen

    ' The controls that make up the selection, and the picks behind
    ' the picture dropdown.
    Private ReadOnly rdo_Image As RadioButton = New RadioButton
    Private ReadOnly cmb_Picture As ComboBox = New ComboBox
    Private ReadOnly cmd_Browse As Button = New Button
    Private ReadOnly pic_Preview As PictureBox = New PictureBox
    Private ReadOnly grp_Style As GroupBox = New GroupBox
    Private ReadOnly rdo_Styles As Dictionary(Of PictureStyle, RadioButton) = New Dictionary(Of PictureStyle, RadioButton)
    Private ReadOnly rdo_Color As RadioButton = New RadioButton
    Private ReadOnly cmb_Color As ComboBox = New ComboBox
    Private ReadOnly pnl_Swatch As Panel = New Panel
    Private ReadOnly cmd_More As Button = New Button
    Private ReadOnly pnl_Quick As FlowLayoutPanel = New FlowLayoutPanel
    Private ReadOnly Tips As ToolTip = New ToolTip
    Private ReadOnly BuiltIns As List(Of String) = New List(Of String)

    ' The picture and the color currently held.
    Private PictureValue As String = ""
    Private ColorValue As Color = Color.Empty

    ' The thumbnail the Preview shows, made and let go of in this class.
    Private Owned As Image = Nothing

    ' Keeps the control's own handlers from firing off one another
    ' while it settles itself, and while a Value is loaded in wholesale.
    Private Settling As Boolean = True

#End Region


#Region "Designer support"

    Public Sub New()

        MyBase.New

        Text = "Background"
        Font = New Font("Segoe UI", 9.0!)
        Size = New Size(530, 284)

        ' The picture half.
        With rdo_Image
            .Name = "rdo_Image"
            .Text = "Image"
            .AutoSize = True
            .Checked = True
            .Location = New Point(14, 26)
        End With
        With cmb_Picture
            .Name = "cmb_Picture"
            .DropDownStyle = ComboBoxStyle.DropDownList
            .FormattingEnabled = True
            .Location = New Point(90, 24)
            .Size = New Size(300, 23)
        End With
        With cmd_Browse
            .Name = "cmd_Browse"
            .Text = "Browse..."
            .UseVisualStyleBackColor = True
            .Location = New Point(400, 23)
            .Size = New Size(76, 25)
        End With
        Tips.SetToolTip(cmd_Browse, "Choose a picture of your own. It is kept with the desktop, so the file can go where it likes.")

        ' The live Preview, drawn the way the desktop will show it.
        With pic_Preview
            .Name = "pic_Preview"
            .Location = New Point(90, 56)
            .Size = New Size(240, 135)
            ' The thumbnail is already laid out to the client size, so the box draws it
            ' unscaled.
            .SizeMode = PictureBoxSizeMode.Normal
            .BackColor = Color.Gainsboro
            .BorderStyle = BorderStyle.FixedSingle
            .Cursor = Cursors.Hand
        End With
        Tips.SetToolTip(pic_Preview, "Double-click to choose a picture of your own, or drop one here.")

        ' A picture file dropped on the Preview is used as the background.
        DropSite.Attach(pic_Preview, New Thing_Taker("The background",
            Function(Load As Handover) As Landing
                ' The check and the drop use the same test, so a drop that is allowed always
                ' finds a file. A file that cannot be read still raises Problem through
                ' UsePicture.
                If Load.FirstFile(Function(P As String) IO.File.Exists(P) AndAlso FenreVel.FileKinds.KindOf(P, False) = FenreVel.FileKind.Picture) = "" Then Return Landing.No("The background takes a picture file")
                Return Landing.Yes(DragDropEffects.Copy, "")
            End Function,
            Sub(Load As Handover)
                UsePicture(Load.FirstFile(Function(P As String) IO.File.Exists(P) AndAlso FenreVel.FileKinds.KindOf(P, False) = FenreVel.FileKind.Picture), False)
            End Sub), Nothing, Nothing, Nothing, Nothing)

        ' The style radios in their own GroupBox.
        With grp_Style
            .Name = "grp_Style"
            .Text = "Style"
            .Location = New Point(344, 52)
            .Size = New Size(132, 139)
        End With
        Dim Top As Integer = 24
        For Each Offered As PictureStyle In {PictureStyle.Fit, PictureStyle.Fill, PictureStyle.Stretch, PictureStyle.Centered}
            ' Each handler keeps the Style of its own button.
            Dim Wanted As PictureStyle = Offered
            Dim New_ As New RadioButton With {.Name = "rdo_" & Wanted.ToString,
                .Text = Wanted.ToString, .AutoSize = True,
                .Location = New Point(16, Top), .Tag = Wanted}
            AddHandler New_.CheckedChanged, Sub(Sender As Object, E As EventArgs)
                                                StyleClicked(Wanted, CType(Sender, RadioButton).Checked)
                                            End Sub
            rdo_Styles(Offered) = New_
            grp_Style.Controls.Add(New_)
            Top += 27
        Next
        ' This runs while Settling is still on from the start, so no StyleChosen is raised.
        rdo_Styles(PictureStyle.Fill).Checked = True

        ' The color half.
        With rdo_Color
            .Name = "rdo_Color"
            .Text = "Color"
            .AutoSize = True
            .Location = New Point(14, 207)
        End With
        With cmb_Color
            .Name = "cmb_Color"
            .DropDownStyle = ComboBoxStyle.DropDown
            .AutoCompleteMode = AutoCompleteMode.SuggestAppend
            .AutoCompleteSource = AutoCompleteSource.ListItems
            .MaxDropDownItems = 14
            .MaxLength = 24
            .Location = New Point(90, 204)
            .Size = New Size(170, 23)
        End With
        ' The dropdown lists the names it knows, and the box also
        ' takes a typed name or a #RRGGBB color.
        For Each Known In HtmlColors.Names
            cmb_Color.Items.Add(Known)
        Next
        Tips.SetToolTip(cmb_Color, "A color's name from the list, or #RRGGBB. Press Enter to use what is typed.")
        ' A small swatch beside the list shows the color held, next to
        ' the More button that opens the fuller color dialog.
        With pnl_Swatch
            .Name = "pnl_Swatch"
            .Location = New Point(266, 204)
            .Size = New Size(23, 23)
            .BorderStyle = BorderStyle.FixedSingle
        End With
        With cmd_More
            .Name = "cmd_More"
            .Text = "More..."
            .UseVisualStyleBackColor = True
            .Location = New Point(296, 203)
            .Size = New Size(76, 25)
        End With

        ' A strip of small buttons offering a few handy colors.
        With pnl_Quick
            .Name = "pnl_Quick"
            .Location = New Point(90, 236)
            .Size = New Size(386, 32)
            .WrapContents = False
            .BackColor = Color.Transparent
        End With
        For Each Quick As Color In QuickColors
            ' The chips are left out of the tab order. The field and More reach any color by
            ' keyboard.
            Dim New_ As New Button With {.Name = "chip_" & Quick.Name, .Width = 24, .Height = 24, .FlatStyle = FlatStyle.Flat, .BackColor = Quick, .Margin = New Padding(0, 2, 6, 2), .TabStop = False, .Tag = Quick}
            New_.FlatAppearance.BorderColor = Color.Gray
            Tips.SetToolTip(New_, Quick.Name)
            AddHandler New_.Click, Sub(Sender As Object, E As EventArgs)
                                       UseColor(Quick)
                                   End Sub
            pnl_Quick.Controls.Add(New_)
        Next

        Controls.AddRange({rdo_Image, cmb_Picture, cmd_Browse, pic_Preview, grp_Style, rdo_Color, cmb_Color, pnl_Swatch, cmd_More, pnl_Quick})

        ' The built-in pictures, gathered from the desktop definitions
        ' without doubles.
        For Each Definition In New DesktopDefinitions
            ' Empty paths and repeats are skipped, and the first-seen order is kept.
            If Definition.BackgroundImagePath <> "" AndAlso Not BuiltIns.Contains(Definition.BackgroundImagePath) Then BuiltIns.Add(Definition.BackgroundImagePath)
        Next

        AddHandler rdo_Image.CheckedChanged, AddressOf KindChanged
        AddHandler rdo_Color.CheckedChanged, AddressOf KindChanged
        AddHandler cmb_Picture.SelectedIndexChanged, AddressOf Picture_Changed
        AddHandler cmb_Color.SelectionChangeCommitted, AddressOf Color_Picked
        AddHandler cmb_Color.KeyDown, AddressOf Color_KeyDown
        AddHandler cmb_Color.Leave, Sub(Sender As Object, E As EventArgs)
                                        CommitColorText()
                                    End Sub
        AddHandler cmd_Browse.Click, Sub(Sender As Object, E As EventArgs)
                                         PickPicture()
                                     End Sub
        AddHandler pic_Preview.DoubleClick, Sub(Sender As Object, E As EventArgs)
                                                PickPicture()
                                            End Sub
        AddHandler cmd_More.Click, Sub(Sender As Object, E As EventArgs)
                                       PickColor()
                                   End Sub

        ' Settling has been on since construction began. Filling the lists and setting the
        ' selections here raises no Chosen, and it is cleared only after both are done.
        Populate()
        Shown()
        Settling = False

    End Sub

#End Region


#Region "Behavior"

    ''' <summary>
    ''' What is held: the color's name when color is turned on, else
    ''' the chosen picture, empty for none.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Value As String
        Get
            ' Value reads the toggle, not which value was set last. Switching halves changes
            ' Value without losing the other value.
            Return If(rdo_Color.Checked, DesktopDefinition.ColorName(ColorValue), PictureValue)
        End Get
        Set(Wanted As String)
            Show(If(Wanted, "").Trim)
        End Set
    End Property

    ''' <summary>
    ''' The Style marked, or <see cref="PictureStyle.Fill"/> when none is.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Style As PictureStyle
        Get
            For Each Item In rdo_Styles
                If Item.Value.Checked Then Return Item.Key
            Next
            Return PictureStyle.Fill
        End Get
        Set(Wanted As PictureStyle)
            ' The earlier Settling is restored, not cleared, so this setter can run inside a
            ' wholesale load without ending its quiet.
            Dim Was As Boolean = Settling
            Settling = True
            Try
                ' Checking the button fires StyleClicked, which Settling silences, so setting
                ' Style raises no StyleChosen. Preview is then drawn here instead.
                If rdo_Styles.ContainsKey(Wanted) Then rdo_Styles(Wanted).Checked = True
                Preview()
            Finally
                Settling = Was
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Marks the Style button of the Style given, as if it were clicked.
    ''' A Style not offered on this control is ignored.
    ''' </summary>
    Public Sub ChooseStyle(New_ As PictureStyle)
        ' Settling is not set here, so StyleClicked redraws the Preview and raises
        ' StyleChosen, as a click would.
        If rdo_Styles.ContainsKey(New_) Then rdo_Styles(New_).Checked = True
    End Sub

    ''' <summary>
    ''' If a color is held and shown rather than a picture.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property IsColor As Boolean
        Get
            Return rdo_Color.Checked
        End Get
    End Property

    ''' <summary>
    ''' If the Style choice is enabled.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property StyleOffered As Boolean
        Get
            Return grp_Style.Enabled
        End Get
    End Property

    ''' <summary>
    ''' The text in the color field, which may not be used yet.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property ColorText As String
        Get
            Return cmb_Color.Text
        End Get
    End Property

    ''' <summary>
    ''' The image drawn on the preview.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property PreviewImage As Image
        Get
            Return pic_Preview.Image
        End Get
    End Property

    ''' <summary>
    ''' The fill of the preview: the color itself when one is chosen,
    ''' else the light backing behind a picture.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property PreviewColor As Color
        Get
            Return pic_Preview.BackColor
        End Get
    End Property

    ''' <summary>
    ''' The colors the dropdown lists, as a copy.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property ColorNames As List(Of String)
        Get
            Return cmb_Color.Items.OfType(Of String)().ToList
        End Get
    End Property

    ''' <summary>
    ''' The names of the quick color buttons, left to right.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property QuickNames As List(Of String)
        Get
            ' Each chip's Tag holds its Color, so the names follow QuickColors in order.
            Return pnl_Quick.Controls.OfType(Of Button)().Select(Function(B) CType(B.Tag, Color).Name).ToList
        End Get
    End Property

    ' Loads a Value wholesale without raising Chosen: marks the toggle
    ' it names and fills in that half.
    Private Sub Show(Wanted As String)
        ' A Value that reads as a color is taken as a color, never as a picture path. The
        ' other half's value is left as it was.
        Dim Color As Color = DesktopDefinition.ColorOf(Wanted)
        Settling = True
        Try
            If Not Color.IsEmpty Then
                ColorValue = Color
                rdo_Color.Checked = True
            Else
                ' "(none)" is stored as empty, so Value gives "" for no picture.
                PictureValue = If(Wanted = NoBackground, "", Wanted)
                rdo_Image.Checked = True
            End If
            Populate()
            Shown()
        Finally
            Settling = False
        End Try
    End Sub

    ''' <summary>
    ''' Uses a picture file as the background, turning the picture half on.
    ''' </summary>
    ''' <param name="PicturePath">The picture file.</param>
    ''' <param name="Quiet">True to raise no Problem when the file cannot be used.</param>
    ''' <returns>True, if used; else false.</returns>
    Public Function UsePicture(PicturePath As String, Optional Quiet As Boolean = False) As Boolean

        ' The file is tested by reading it before it is used.
        Dim Resolved As Image = Nothing
        ' The probe image is disposed in Finally even on the early Return, so testing a file
        ' holds nothing open. Only a path that reads as a picture reaches PictureValue.
        Try
            If Not String.IsNullOrWhiteSpace(PicturePath) AndAlso IO.File.Exists(PicturePath) Then Resolved = DesktopDefinition.ResolveBackgroundImage(PicturePath)
            If Resolved Is Nothing Then
                If Not Quiet Then RaiseEvent Problem("That file could not be read as a picture.")
                Return False
            End If
        Finally
            If Resolved IsNot Nothing Then Resolved.Dispose()
        End Try

        Settling = True
        Try
            PictureValue = PicturePath
            rdo_Image.Checked = True
            Populate()
            Shown()
        Finally
            Settling = False
        End Try
        ' Chosen is raised after Settling is cleared, and on every use, even when the same
        ' picture is used again.
        RaiseEvent Chosen(Value)
        Return True

    End Function

    ''' <summary>
    ''' Uses a color as the background, turning the color half on.
    ''' </summary>
    ''' <param name="Picked">The color.</param>
    Public Sub UseColor(Picked As Color)
        Settling = True
        Try
            ColorValue = Picked
            rdo_Color.Checked = True
            Shown()
        Finally
            Settling = False
        End Try
        RaiseEvent Chosen(Value)
    End Sub

    ''' <summary>
    ''' Uses a color typed into the color field, or reports why it cannot.
    ''' </summary>
    ''' <param name="Typed">The text typed.</param>
    ''' <returns>True, if used; else false.</returns>
    Public Function TypeColor(Typed As String) As Boolean
        Dim Said As String = If(Typed, "").Trim
        Dim Pick As Color = ParseColor(Said)
        If Pick.IsEmpty Then
            RaiseEvent Problem(If(Said = "", "Choose a color from the list, or type a name such as teal or its #RRGGBB.", """" & Said & """ is not a color I know. Use a name from the list, or #RRGGBB."))
            Settling = True
            Try
                ' Shown puts the held color's text back in the field, so the text that was
                ' rejected is dropped after Problem is raised.
                Shown()
            Finally
                Settling = False
            End Try
            Return False
        End If
        UseColor(Pick)
        Return True
    End Function

    ''' <summary>
    ''' Makes a Color from text: #RGB, #RRGGBB or RRGGBB, three numbers
    ''' from 0 to 255, or a color's name.
    ''' </summary>
    ''' <param name="Text">The text; Nothing for none.</param>
    ''' <returns>The Color, or empty if the text is not a color.</returns>
    Public Shared Function ParseColor(Text As String) As Color

        Dim Found As String = If(Text, "").Trim
        If Found = "" Then Return Color.Empty
        Dim Hex As String = Found.TrimStart("#"c)
        ' Three digits expand only with a leading '#'. For example, "#0A8" becomes "00AA88",
        ' which gives 0, 170, 136.
        If Hex.Length = 3 AndAlso Found.StartsWith("#") AndAlso Hex.All(AddressOf Uri.IsHexDigit) Then Hex = String.Concat(Hex.Select(Function(C) New String(C, 2)))
        ' Six hex digits win over three numbers, so "255255" reads as hex 25, 52, 55, which
        ' gives 37, 82, 85. Alpha is always 255.
        If Hex.Length = 6 AndAlso Hex.All(AddressOf Uri.IsHexDigit) Then Return Color.FromArgb(255, Convert.ToInt32(Hex.Substring(0, 2), 16), Convert.ToInt32(Hex.Substring(2, 2), 16), Convert.ToInt32(Hex.Substring(4, 2), 16))
        ' Three numbers separated by commas or spaces.
        Dim Parts() As String = Found.Split(New Char() {","c, " "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim Red, Green, Blue As Integer
        If Parts.Length = 3 AndAlso
           Integer.TryParse(Parts(0), Red) AndAlso Integer.TryParse(Parts(1), Green) AndAlso Integer.TryParse(Parts(2), Blue) AndAlso
           Red >= 0 AndAlso Red <= 255 AndAlso Green >= 0 AndAlso Green <= 255 AndAlso Blue >= 0 AndAlso Blue <= 255 Then Return Color.FromArgb(255, Red, Green, Blue)
        Return HtmlColors.Parse(Found)

    End Function

    ' A toggle turned on switches the live half; turning color on with
    ' no color held starts from the first color.
    Private Sub KindChanged(sender As Object, e As EventArgs)
        If Settling Then Exit Sub
        Dim Which As RadioButton = TryCast(sender, RadioButton)
        ' A toggle raises CheckedChanged for the button turned off as well as the one turned
        ' on. Only the one turned on is acted on, so Chosen is raised once per switch.
        If Which Is Nothing OrElse Not Which.Checked Then Exit Sub
        ' Turning color on with no color yet starts from FirstColor, so Value never names an
        ' empty color.
        If rdo_Color.Checked AndAlso ColorValue.IsEmpty Then ColorValue = FirstColor
        Shown()
        RaiseEvent Chosen(Value)
    End Sub

    ' A picture picked from the list.
    Private Sub Picture_Changed(sender As Object, e As EventArgs)
        If Settling Then Exit Sub
        Dim Picked As Entry = TryCast(cmb_Picture.SelectedItem, Entry)
        If Picked IsNot Nothing Then
            PictureValue = Picked.Value
            Shown()
            RaiseEvent Chosen(Value)
        End If
    End Sub

    ' A color picked from the list.
    Private Sub Color_Picked(sender As Object, e As EventArgs)
        If Settling Then Exit Sub
        ' SelectionChangeCommitted fires only for a choice made in the list, not when Shown
        ' sets the text. Setting the text therefore never loops back into UseColor.
        Dim Pick As Color = HtmlColors.Parse(If(TryCast(cmb_Color.SelectedItem, String), ""))
        If Not Pick.IsEmpty Then UseColor(Pick)
    End Sub

    ' A Style turned on redraws the Preview and is reported; the one
    ' turned off is ignored.
    Private Sub StyleClicked(Style As PictureStyle, On_ As Boolean)
        If Settling Then Exit Sub
        ' Turning one Style on turns the other off. Only the one turned on is reported, so
        ' StyleChosen is raised once.
        If Not On_ Then Exit Sub
        Preview()
        RaiseEvent StyleChosen(Style)
    End Sub

    ' A picture file of one's own.
    Private Sub PickPicture()
        Using Dialog As New OpenFileDialog
            Dialog.Title = "Background picture"
            Dialog.Filter = "Pictures|*.jpg;*.jpeg;*.png;*.bmp;*.gif;*.webp|All files|*.*"
            Dialog.RestoreDirectory = True
            ' Cancel leaves the picture and the toggles as they were.
            If Dialog.ShowDialog(FindForm) <> DialogResult.OK Then Exit Sub
            UsePicture(Dialog.FileName, False)
        End Using
    End Sub

    ' The fuller Windows color dialog, offering any color.
    Private Sub PickColor()
        ' The dialog opens on the held color, or on FirstColor when there is none, and only OK
        ' uses its choice.
        Using Dialog As New ColorDialog With {.Color = If(ColorValue.IsEmpty, FirstColor, ColorValue), .FullOpen = True, .AnyColor = True}
            If Dialog.ShowDialog(FindForm) = DialogResult.OK Then UseColor(Dialog.Color)
        End Using
    End Sub

    ' Enter uses what the color field holds.
    Private Sub Color_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode <> Keys.Enter Then Exit Sub
        ' The Enter is consumed here, so it is not also passed on to the field as a key press.
        e.Handled = True
        e.SuppressKeyPress = True
        TypeColor(cmb_Color.Text)
    End Sub

    ' Leaving the color field uses a changed text.
    Private Sub CommitColorText()
        ' Leaving the field with the text of the held color unchanged does nothing, so tabbing
        ' through raises no Chosen. A failed TypeColor resets the text to the held color, so
        ' the next Leave does not repeat the Problem.
        If Settling OrElse cmb_Color.Text.Trim = HtmlColors.Said(ColorValue) Then Exit Sub
        TypeColor(cmb_Color.Text)
    End Sub

    ' Refills the picture dropdown with the built-in pictures, adding
    ' the held picture when it is not among them, and selects it.
    Private Sub Populate()

        ' Populate runs from the constructor, Show and UsePicture while Settling is already
        ' on. Restoring the earlier value keeps those callers quiet after it returns.
        Dim Was As Boolean = Settling
        Settling = True
        Try

            cmb_Picture.Items.Clear()
            cmb_Picture.Items.Add(New Entry With {.Value = "", .Shown = NoBackground})
            For Each Built In BuiltIns
                cmb_Picture.Items.Add(New Entry With {.Value = Built, .Shown = Built})
            Next
            If PictureValue = "" Then
                cmb_Picture.SelectedIndex = 0
                ' Exit Try still runs Finally, so Settling is restored on this path too.
                Exit Try
            End If
            ' The match is exact and case-sensitive. A held path not in the list is added
            ' last, under its file name, with the full path as the tooltip.
            Dim Found As Entry = cmb_Picture.Items.OfType(Of Entry)().FirstOrDefault(Function(E) E.Value = PictureValue)
            If Found Is Nothing Then
                Found = New Entry With {.Value = PictureValue, .Shown = FileShown(PictureValue)}
                cmb_Picture.Items.Add(Found)
                Tips.SetToolTip(cmb_Picture, PictureValue)
            End If
            cmb_Picture.SelectedItem = Found

        Finally
            Settling = Was
        End Try

    End Sub

    ' Only the file name of a picture of one's own is shown, without
    ' a .dm extension.
    Private Shared Function FileShown(FilePath As String) As String
        Try
            Dim Name As String = IO.Path.GetFileName(FilePath)
            ' For example, "Sunset.jpg.dm" is shown as "Sunset.jpg". An empty name, or any
            ' failure, falls back to the full path.
            If Name.EndsWith(".dm", StringComparison.OrdinalIgnoreCase) Then Name = Name.Substring(0, Name.Length - 3)
            Return If(Name = "", FilePath, Name)
        Catch ex As Exception
            Return FilePath
        End Try
    End Function

    ' Enables the live half, updates the color field, the swatch and
    ' the quick buttons, and redraws the Preview.
    Private Sub Shown()
        cmb_Picture.Enabled = rdo_Image.Checked
        cmd_Browse.Enabled = rdo_Image.Checked
        Tips.SetToolTip(cmb_Picture, If(PictureValue = "" OrElse BuiltIns.Contains(PictureValue), "", PictureValue))
        ' The Style only applies when a picture is held.
        grp_Style.Enabled = rdo_Image.Checked AndAlso PictureValue <> ""
        cmb_Color.Enabled = rdo_Color.Checked
        cmd_More.Enabled = rdo_Color.Checked
        pnl_Quick.Enabled = rdo_Color.Checked
        ' The quick button of the held color gets a thicker border.
        cmb_Color.Text = HtmlColors.Said(ColorValue)
        ' An empty color shows the plain control color in the swatch, while the Preview shows
        ' FirstColor.
        pnl_Swatch.BackColor = If(ColorValue.IsEmpty, SystemColors.Control, ColorValue)
        ' The colors are compared by ToArgb because a named Color and one made from the same
        ' numbers are not Equal. The thick border shows only while color is on.
        For Each Chip As Button In pnl_Quick.Controls.OfType(Of Button)()
            Chip.FlatAppearance.BorderSize = If(rdo_Color.Checked AndAlso CType(Chip.Tag, Color).ToArgb = ColorValue.ToArgb, 3, 1)
        Next
        Preview()
    End Sub

    ' Draws the Preview: the color as the fill when color is on, else
    ' the picture laid out in the chosen Style; the previous thumbnail
    ' is disposed.
    Private Sub Preview()
        ' The old thumbnail is taken out of Owned first and disposed only in Finally, after
        ' the box has been given Nothing or the new one. The box never holds a disposed image,
        ' and a failed read still frees the old one.
        Dim Was As Image = Owned
        Owned = Nothing
        Try
            If rdo_Color.Checked Then
                pic_Preview.Image = Nothing
                pic_Preview.BackColor = If(ColorValue.IsEmpty, FirstColor, ColorValue)
                Exit Try
            End If
            pic_Preview.BackColor = Color.Gainsboro
            pic_Preview.Image = Nothing
            If PictureValue <> "" Then
                ' Original is disposed once the thumbnail is made, and only the thumbnail is
                ' kept in Owned, to be freed on the next draw or in Dispose.
                Using Original As Image = DesktopDefinition.ResolveBackgroundImage(PictureValue)
                    ' The thumbnail is made to the client size, which is the size less the
                    ' single border, so it matches what the box can show.
                    Dim Made As Bitmap = PictureStyles.Laid(Original, pic_Preview.ClientSize, Style, SystemColors.Control)
                    pic_Preview.Image = Made
                    Owned = Made
                End Using
            End If
        Finally
            If Was IsNot Nothing Then Was.Dispose()
        End Try
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            If Owned IsNot Nothing Then Owned.Dispose()
            Owned = Nothing
            ' The ToolTip is not a child control, so the base Dispose does not free it. Owned
            ' is the only image this class made.
            Tips.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region


#Region "Entry"

    ' An item of the picture dropdown: the value held and the text shown.
    Private NotInheritable Class Entry

        Public Value As String = ""
        Public Shown As String = ""

        Public Overrides Function ToString() As String
            Return Shown
        End Function

    End Class

#End Region


End Class
