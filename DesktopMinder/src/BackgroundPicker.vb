Imports System.IO
Imports FenreVel

''' <summary>
'''   Chooses a desktop background: a picture, or a solid colour.
'''
'''   The picture box is the preview: a picture shows in it, a colour
'''   fills it.
'''
'''   Picture or colour, only one is chosen at a time.
'''
'''   The combo offers "(none)", the pictures the built-in desktops use,
'''   and any other picture chosen. Double-clicking the preview, the
'''   Browse button or dropping a picture file takes a picture of the
'''   user's own.
'''
'''   The colour bar offers a few colours as buttons; the More button
'''   opens the full colour window for any other.
''' </summary>
Public Class BackgroundPicker
    Inherits UserControl

    ''' <summary>
    '''   The entry the combo shows for no background picture; it is
    '''   stored as an empty picture.
    ''' </summary>
    Public Const NoBackground As String = "(none)"

    Public Event Chosen(Value As String)
    Public Event Problem(What As String)

    ''' <summary>
    '''   The colours offered as buttons on the colour bar. The More button
    '''   opens the full colour window for any other colour.
    ''' </summary>
    Private Shared ReadOnly QuickColors As Color() = {
            Color.Black, Color.DimGray, Color.Silver, Color.White,
            Color.Navy, Color.SteelBlue, Color.Teal, Color.SeaGreen,
            Color.Firebrick, Color.Goldenrod}

    ''' <summary>
    '''   The picture as written: the file, or the name of an offered
    '''   picture - "" while there is no background picture.
    ''' </summary>
    Private PictureValue As String = ""

    ''' <summary>
    '''   The colour, once one has been chosen; Empty until then.
    ''' </summary>
    Private ColorValue As Color = Color.Empty

    ''' <summary>
    '''   While on, changes of the controls neither preview nor raise
    '''   Chosen - while building the control and while setting values in.
    ''' </summary>
    Private Settling As Boolean = True

    ''' <summary>
    '''   Sets up the preview, the picture choices and the colour bar.
    ''' </summary>
    Sub New()

        pic_Preview.Name = "pic_Preview"
        pic_Preview.SizeMode = PictureBoxSizeMode.StretchImage
        pic_Preview.BackColor = Color.Gainsboro
        pic_Preview.BorderStyle = BorderStyle.FixedSingle
        pic_Preview.Cursor = Cursors.Hand
        Tips.SetToolTip(pic_Preview, "Double-click to choose a picture of your own, or drop one here.")
        DropSite.Attach(pic_Preview, New Thing_Taker("The background",
                                                     Function(Load)
                                                         ' A drop is offered only when some dropped file
                                                         ' exists and is a picture file. The same test picks
                                                         ' that file when it lands.
                                                         If Load.FirstFile(
                                                                 Function(P) IO.File.Exists(P) AndAlso
                                                                     FileKinds.KindOf(P, False) = FileKind.Picture) = "" Then
                                                             Return Landing.No("The background takes a picture file")
                                                         End If
                                                         Return Landing.Yes(DragDropEffects.Copy, "")
                                                     End Function,
                                                     Sub(Load) UsePicture(Load.FirstFile(
                                                                 Function(P) IO.File.Exists(P) AndAlso
                                                                     FileKinds.KindOf(P, False) = FileKind.Picture))),
                        Nothing, Nothing, Nothing, Nothing)

        cmb_Picture.Name = "cmb_Picture"
        cmb_Picture.DropDownStyle = ComboBoxStyle.DropDownList
        cmb_Picture.FormattingEnabled = True

        cmd_Browse.Name = "cmd_Browse"
        cmd_Browse.Text = "Browse..."
        cmd_Browse.UseVisualStyleBackColor = True

        PanelKind.WrapContents = False
        PanelKind.BackColor = Color.Transparent

        rb_Image.Name = "rb_Image"
        rb_Image.Text = "Image"
        rb_Image.AutoSize = True
        rb_Image.Checked = True

        rb_Color.Name = "rb_Color"
        rb_Color.Text = "Color"
        rb_Color.AutoSize = True

        PanelKind.Controls.AddRange({rb_Image, rb_Color})

        PanelColors.WrapContents = False
        PanelColors.BackColor = Color.Transparent
        PanelColors.Enabled = False

        For Each Shade In QuickColors
            Dim Offered = Shade
            Dim Bit As New Button With {
                    .Width = 24, .Height = 24, .FlatStyle = FlatStyle.Flat,
                    .BackColor = Offered, .Margin = New Padding(0, 0, 4, 0),
                    .TabStop = False, .Tag = Offered}
            Bit.FlatAppearance.BorderColor = Color.Gray
            Tips.SetToolTip(Bit, Offered.Name)

            AddHandler Bit.Click, Sub() UseColor(Offered)
            PanelColors.Controls.Add(Bit)
        Next

        btn_More.Name = "btn_More"
        btn_More.Text = "More..."
        btn_More.AutoSize = False
        btn_More.Size = New Size(64, 24)
        btn_More.Margin = New Padding(4, 0, 0, 0)
        btn_More.UseVisualStyleBackColor = True

        PanelColors.Controls.Add(btn_More)

        Controls.AddRange({cmb_Picture, cmd_Browse, pic_Preview,
            PanelKind, PanelColors})

        ' Blank paths are skipped and each picture is listed once, in the order the desktops
        ' give them.
        For Each Built In New DesktopDefinitions
            If Built.BackgroundImagePath <> "" AndAlso
                    Not BuiltIns.Contains(Built.BackgroundImagePath) Then
                BuiltIns.Add(Built.BackgroundImagePath)
            End If
        Next

        Width = 416
        Relayout()
        Populate()
        Preview()
        ' Settling starts on, so building the control never previews twice or raises Chosen.
        ' It is switched off only once everything is in place.
        Settling = False

    End Sub

    ''' <summary>
    '''   While on, Relayout does not run again from the size changes it
    '''   makes itself.
    ''' </summary>
    Private Laying As Boolean = False

    ''' <summary>
    '''   The picture control's own working picture, resolved from the name.
    '''   Disposed when the preview moves on, after the picture has been let
    '''   go, and when the control is.
    ''' </summary>
    Private Owned As Image = Nothing

    ''' <summary>
    '''   The pictures the built-in desktops use, each once.
    ''' </summary>
    Private ReadOnly BuiltIns As New List(Of String)

    ''' <summary>
    '''   The chosen background as stored: the colour's name when a colour
    '''   is chosen, otherwise the picture.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Value As String
        Get
            ' While a colour is chosen, Value is the colour's name; the picture stays in
            ' PictureValue for a later switch back.
            If rb_Color.Checked Then Return DesktopDefinition.ColorName(ColorValue)

            Return PictureValue
        End Get
        Set(Wanted As String)
            ' Nothing is taken as "", which Show treats as no picture.
            Show(If(Wanted, "").Trim)
        End Set
    End Property

    ''' <summary>
    '''   Whether the background chosen is a solid colour - so a caller can
    '''   drop the abilities that go with a picture.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property IsColor As Boolean
        Get
            Return rb_Color.Checked
        End Get
    End Property

    ''' <summary>
    '''   The picture as last chosen, also while the choice is a colour.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Picture As String
        Get
            Return PictureValue
        End Get
    End Property

    ''' <summary>
    '''   Sets the control to a stored value.
    '''   Picture or colour never both.
    ''' </summary>
    Private Sub Show(Wanted As String)
        ' Anything that does not give a colour is taken as a picture name.
        Dim Hue = DesktopDefinition.ColorOf(Wanted)

        Settling = True

        Try
            If Not Hue.IsEmpty Then
                ColorValue = Hue
                rb_Color.Checked = True
            Else
                ' "(none)" is stored as "".
                PictureValue = If(Wanted = NoBackground, "", Wanted)
                rb_Image.Checked = True
            End If

            Populate()
            Preview()
        Finally
            Settling = False
        End Try
    End Sub

    ''' <summary>
    '''   Takes a picture file: the preview at once and the Chosen event
    '''   raised. Returns False where the file is missing or cannot be read
    '''   as a picture; that is reported by the Problem event unless Quiet.
    ''' </summary>
    Public Function UsePicture(PicturePath As String, Optional Quiet As Boolean = False) As Boolean

        ' The file is loaded once only to test that it reads as a picture. The Finally
        ' disposes that probe on every path, including the early Return, and Preview loads its
        ' own copy.
        Dim ProbePicture As Image = Nothing

        Try
            If Not String.IsNullOrWhiteSpace(PicturePath) AndAlso IO.File.Exists(PicturePath) Then
                ProbePicture = DesktopDefinition.ResolveBackgroundImage(PicturePath)
            End If
            If ProbePicture Is Nothing Then
                If Not Quiet Then RaiseEvent Problem("That file could not be read as a picture.")
                Return False
            End If
        Finally
            ProbePicture?.Dispose()
        End Try

        ' Without Settling, checking rb_Image would run KindChanged and raise Chosen a second
        ' time. Chosen is raised once, below, after all state is set.
        Settling = True

        Try
            PictureValue = PicturePath
            rb_Image.Checked = True
            Populate()
            Preview()
        Finally
            Settling = False
        End Try

        ' Chosen is raised only after a successful read, with the state already committed.
        RaiseEvent Chosen(Value)

        Return True

    End Function

    ''' <summary>
    '''   Takes a colour: the preview at once and the Chosen event raised.
    ''' </summary>
    Public Sub UseColor(Picked As Color)

        ' Settling stops the radio change from raising Chosen on its own; the single Chosen
        ' follows the Try.
        Settling = True

        Try
            ColorValue = Picked
            rb_Color.Checked = True
            Preview()
        Finally
            Settling = False
        End Try

        RaiseEvent Chosen(Value)

    End Sub

    ''' <summary>
    '''   Switches the choice back to the picture.
    ''' </summary>
    Public Sub UseImage()
        ' This raises Chosen through KindChanged only when the choice was a colour; if the
        ' picture is already chosen, nothing changes and no event fires.
        rb_Image.Checked = True
    End Sub

    Private Sub KindChanged(sender As Object, e As EventArgs) Handles rb_Image.CheckedChanged, rb_Color.CheckedChanged

        ' Switching kind raises CheckedChanged on both buttons: one unchecking, one checking.
        If Settling Then Exit Sub

        Dim Wants As RadioButton = TryCast(sender, RadioButton)
        ' Only the button being checked acts, so one switch raises Chosen once.
        If Wants Is Nothing OrElse Not Wants.Checked Then Exit Sub

        ' SeaGreen is the same fallback that Preview and the More dialog use, so Value and the
        ' preview agree.
        If rb_Color.Checked AndAlso ColorValue.IsEmpty Then ColorValue = Color.SeaGreen

        Preview()

        RaiseEvent Chosen(Value)

    End Sub

    Private Sub cmb_Picture_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmb_Picture.SelectedIndexChanged

        If Settling OrElse cmb_Picture.SelectedItem Is Nothing Then Exit Sub

        Dim Selected = cmb_Picture.SelectedItem.ToString
        ' Choosing "(none)" stores "".
        PictureValue = If(Selected = NoBackground, "", Selected)

        Preview()
        RaiseEvent Chosen(Value)

    End Sub

    Private Sub cmd_Browse_Click(sender As Object, e As EventArgs) Handles cmd_Browse.Click
        PickPicture()
    End Sub

    Private Sub pic_Preview_DoubleClick(sender As Object, e As EventArgs) Handles pic_Preview.DoubleClick
        PickPicture()
    End Sub

    Private Sub PickPicture()

        Using chooser As New OpenFileDialog
            chooser.Title = "Background picture"
            chooser.Filter = "Pictures|*.jpg;*.jpeg;*.png;*.bmp;*.gif;*.webp|All files|*.*"
            chooser.RestoreDirectory = True
            ' Cancelling leaves the current choice unchanged.
            If chooser.ShowDialog(FindForm()) <> DialogResult.OK Then Exit Sub

            UsePicture(chooser.FileName)
        End Using

    End Sub

    Private Sub btn_More_Click(sender As Object, e As EventArgs) Handles btn_More.Click

        ' The window opens on the current colour, or on SeaGreen before any colour is chosen.
        Using chooser As New ColorDialog With {
                .Color = If(ColorValue.IsEmpty, Color.SeaGreen, ColorValue),
                .FullOpen = True,
                .AnyColor = True}
            If chooser.ShowDialog(FindForm()) <> DialogResult.OK Then Exit Sub

            UseColor(chooser.Color)
        End Using

    End Sub

    ''' <summary>
    '''   Fills the combo: "(none)", the built-in pictures, and the chosen
    '''   picture where it is none of them - and selects the chosen one.
    ''' </summary>
    Private Sub Populate()

        ' Populate runs inside New, Show and UsePicture while Settling is already on.
        ' Restoring the prior value rather than False keeps the caller's guard in force.
        Dim Prior = Settling
        Settling = True

        Try
            ' Clearing and refilling the items changes the selection and raises
            ' SelectedIndexChanged; Settling makes that handler ignore it.
            cmb_Picture.Items.Clear()
            cmb_Picture.Items.Add(NoBackground)

            For Each PictureName In BuiltIns
                cmb_Picture.Items.Add(PictureName)
            Next

            If PictureValue = "" Then
                cmb_Picture.SelectedItem = NoBackground
                Exit Sub
            End If

            ' A picture that is neither "(none)" nor built in is added once, so the combo can
            ' show it as selected.
            If Not cmb_Picture.Items.Contains(PictureValue) Then cmb_Picture.Items.Add(PictureValue)

            cmb_Picture.SelectedItem = PictureValue
        Finally
            Settling = Prior
        End Try

    End Sub

    ''' <summary>
    '''   Shows the picture, or a solid colour as the picture box's own
    '''   colour, enables the parts that go with the choice and marks the
    '''   chosen colour button. The old picture is disposed after the box
    '''   lets it go.
    ''' </summary>
    Private Sub Preview()

        ' The old picture is held here and disposed only after the box shows the new one (or
        ' none), so the box never draws a disposed image.
        Dim Replaced = Owned : Owned = Nothing

        If rb_Color.Checked Then
            pic_Preview.Image = Nothing
            pic_Preview.BackColor = If(ColorValue.IsEmpty, Color.SeaGreen, ColorValue)
        Else
            pic_Preview.BackColor = Color.Gainsboro
            Dim Picture = DesktopDefinition.ResolveBackgroundImage(PictureValue)
            pic_Preview.Image = Picture
            Owned = Picture
        End If

        Replaced?.Dispose()
        ' Only the controls for the chosen kind can be used.
        cmb_Picture.Enabled = rb_Image.Checked
        cmd_Browse.Enabled = rb_Image.Checked
        PanelColors.Enabled = rb_Color.Checked

        ' Only the quick colour buttons carry a Tag; the More button has none and is skipped.
        For Each Bit As Button In PanelColors.Controls.OfType(Of Button).Where(
                Function(B) B.Tag IsNot Nothing)
            With Bit.FlatAppearance
                ' ToArgb compares only the colour value. A named colour and the same value
                ' from the colour window would not compare equal as Color values.
                .BorderSize = If(rb_Color.Checked AndAlso CType(Bit.Tag, Color).ToArgb = ColorValue.ToArgb, 3, 1)
            End With
        Next

    End Sub

    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)
        Relayout()
    End Sub

    ''' <summary>
    '''   Stacks the parts from the control's own width; its height is what
    '''   the stack needs.
    ''' </summary>
    Private Sub Relayout()
        ' Setting Height at the end raises OnSizeChanged, which would call Relayout again.
        If Laying Then Exit Sub

        Laying = True

        Try
            ' Layout never goes below 240 wide, even when the control is narrower.
            Dim Full = Math.Max(Width, 240)
            Dim Y = 0

            ' Browse takes the right 76 pixels; the combo stops 6 pixels short of it.
            cmd_Browse.SetBounds(Full - 76, Y - 1, 76, 25)
            cmb_Picture.SetBounds(0, Y, Full - 82, 23)
            Y += 30

            ' The preview is 16:9. At a width of 416 it is 234 high.
            Dim PreviewHeight = CInt(Full * 9 / 16)

            pic_Preview.SetBounds(0, Y, Full, PreviewHeight)
            Y += PreviewHeight + 6

            PanelKind.SetBounds(0, Y, Full, 26)
            Y += 28

            PanelColors.SetBounds(0, Y, Full, 30)
            Y += 30

            ' At a width of 416 the height is 30 + 240 + 28 + 30 = 328.
            If Height <> Y Then Height = Y
        Finally
            Laying = False
        End Try
    End Sub

End Class
