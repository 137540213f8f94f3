Imports FenreVel

'''<summary>Chooses how a set of colors is built from one color on the wheel.</summary>
Friend NotInheritable Class SchemeChooser
    Inherits System.Windows.Forms.UserControl

    '''<summary>The tips on the choosing controls.</summary>
    Friend ReadOnly Tips As New System.Windows.Forms.ToolTip

    Friend ReadOnly KindBox As New System.Windows.Forms.ComboBox With {.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList, .Dock = System.Windows.Forms.DockStyle.Fill}
    Friend ReadOnly Wheel As New FenreVel.ColorWheel With {.Dock = System.Windows.Forms.DockStyle.Fill, .MaxFreeStyleMarkers = 4}
    ''' <summary>
    ''' The angle is in degrees, matching the 0 to 180 kept by SetAngle. Saturation and lightness
    ''' are percentages of the scheme's fractions, and lightness can only be set from 0.10 to 0.90
    ''' here.
    ''' </summary>
    Friend ReadOnly AngleBar As New System.Windows.Forms.TrackBar With {.Minimum = 0, .Maximum = 180, .TickStyle = System.Windows.Forms.TickStyle.None, .Dock = System.Windows.Forms.DockStyle.Fill, .Margin = New System.Windows.Forms.Padding(0)}
    Friend ReadOnly SaturationBar As New System.Windows.Forms.TrackBar With {.Minimum = 0, .Maximum = 100, .TickStyle = System.Windows.Forms.TickStyle.None, .Dock = System.Windows.Forms.DockStyle.Fill, .Margin = New System.Windows.Forms.Padding(0)}
    Friend ReadOnly LightnessBar As New System.Windows.Forms.TrackBar With {.Minimum = 10, .Maximum = 90, .TickStyle = System.Windows.Forms.TickStyle.None, .Dock = System.Windows.Forms.DockStyle.Fill, .Margin = New System.Windows.Forms.Padding(0)}
    ' The numbers beside the sliders, so a change shows as it happens.
    Private ReadOnly AngleValue As New System.Windows.Forms.Label With {.AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}
    Private ReadOnly SaturationValue As New System.Windows.Forms.Label With {.AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}
    Private ReadOnly LightnessValue As New System.Windows.Forms.Label With {.AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left}
    ' Starts a scheme made from a picture.
    Friend ReadOnly PictureButton As New System.Windows.Forms.Button With {.Text = "From Picture...", .AutoSize = True, .AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink}
    ' The colors a picture is mostly made of. Click one to read the picture into
    ' one scheme color.
    Friend ReadOnly Dominants As New ColorSwatchRow With {.Dock = System.Windows.Forms.DockStyle.Fill, .Visible = False}

    ' The controls arranged, top to bottom, so the set lays itself out however
    ' wide it is given to be.
    Private ReadOnly Stack As New System.Windows.Forms.TableLayoutPanel With {.Dock = System.Windows.Forms.DockStyle.Top, .AutoSize = True, .AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink, .ColumnCount = 1}

    ''' <summary>
    ''' The controls show nothing of this scheme until Show is called.
    ''' </summary>
    Private _scheme As New ColorScheme(SchemeKind.Complementary, 210)
    Private _dominant As New System.Collections.Generic.List(Of System.Drawing.Color)
    ' True while the controls are being filled from the scheme, so a control set
    ' from the code does not hand itself back to the dialog.
    Private Reflecting As Boolean = False
    '''<summary>The words put beside the picture button.</summary>
    Friend ReadOnly PictureHint As New Label With {.Text = "", .AutoSize = True, .ForeColor = SystemColors.GrayText, .Margin = New Padding(6, 7, 0, 0)}

    '''<summary>A new scheme is wanted, to be shown, applied and saved.</summary>
    Public Event Wanted(ByVal Scheme As FenreVel.ColorScheme, ByVal Immediate As Boolean, ByVal Skip As System.Windows.Forms.Control)
    '''<summary>The scheme is settled, the mouse let go of the wheel or a slider.
    '''Nothing more is expected until another change.</summary>
    Public Event Settled()
    '''<summary>A word for the one tip the owner shows.</summary>
    Public Event Said(ByVal Words As String)

    ''' <summary>Makes an empty set of scheme choosing controls.</summary>
    Public Sub New()
        MyBase.New
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Dock = System.Windows.Forms.DockStyle.Top

        For Each Kind As String In System.Enum.GetNames(GetType(FenreVel.SchemeKind))
            Me.KindBox.Items.Add(Kind)
        Next Kind
        Me.AngleBar.TickFrequency = 15

        Me.Build()
        Me.Controls.Add(Me.Stack)

        ' The control is only as high as the rows it has, so it does not fill
        ' its space with a little scheme.
        Me.AutoSize = True
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.Tips.SetToolTip(Me.KindBox, "How the four colors are chosen from the one on the wheel. Custom lets each have a color of its own, as when they come from a picture.")
        Me.Tips.SetToolTip(Me.Wheel, "Drag to choose the main color. In Custom, each marker moves its own color.")
        Me.Tips.SetToolTip(Me.AngleBar, "How far apart the hues of this kind of scheme are spread.")
        Me.Tips.SetToolTip(Me.SaturationBar, "How colorful the shades are.")
        Me.Tips.SetToolTip(Me.LightnessBar, "How light the main shade is.")
        Me.Tips.SetToolTip(Me.PictureButton, "Make the scheme from the colors a picture is mostly made of.")

        ' A turn of the mouse wheel over a choice or a slider scrolls the window
        ' they sit in instead of changing them.
        AddHandler Me.KindBox.SelectionChangeCommitted, Sub() Me.ChooseKind(CType(Me.KindBox.SelectedIndex, SchemeKind))
        For Each QuietControl As System.Windows.Forms.Control In New System.Windows.Forms.Control() {Me.KindBox, Me.AngleBar, Me.SaturationBar, Me.LightnessBar}
            AddHandler QuietControl.MouseWheel, AddressOf Me.QuietWheel
        Next QuietControl
        AddHandler Me.Wheel.ColorChanged, AddressOf Me.Wheel_ColorChanged
        ' This is raised on any release over the wheel, whether or not the color moved.
        AddHandler Me.Wheel.MouseUp, Sub() RaiseEvent Settled()

        AddHandler Me.AngleBar.Scroll, Sub() Me.Slid(Me.AngleBar)
        AddHandler Me.SaturationBar.Scroll, Sub() Me.Slid(Me.SaturationBar)
        AddHandler Me.LightnessBar.Scroll, Sub() Me.Slid(Me.LightnessBar)
        For Each Bar As System.Windows.Forms.TrackBar In New System.Windows.Forms.TrackBar() {Me.AngleBar, Me.SaturationBar, Me.LightnessBar}
            ' A release of the mouse, any key let up, and loss of focus each raise Settled. It can
            ' come more than once for one change, or with no change at all.
            AddHandler Bar.MouseUp, Sub() RaiseEvent Settled()
            AddHandler Bar.KeyUp, Sub() RaiseEvent Settled()
            AddHandler Bar.LostFocus, Sub() RaiseEvent Settled()
        Next Bar
        AddHandler Me.PictureButton.Click, AddressOf Me.ChoosePicture
        AddHandler Me.Dominants.SwatchClicked, AddressOf Me.UseDominant
    End Sub


    ''' <summary>Lays the controls above into the stack, top to bottom.</summary>
    Private Sub Build()
        ' The row the kind of scheme sits in, beside its caption.
        Dim KindRow As New System.Windows.Forms.TableLayoutPanel With {.AutoSize = True, .ColumnCount = 2, .Dock = System.Windows.Forms.DockStyle.Fill, .Margin = New System.Windows.Forms.Padding(0, 4, 0, 4)}
        KindRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.AutoSize))
        KindRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Dim KindLabel As New System.Windows.Forms.Label With {.Text = "Scheme", .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left, .Margin = New System.Windows.Forms.Padding(0, 0, 8, 0)}
        KindRow.Controls.Add(KindLabel, 0, 0)
        KindRow.Controls.Add(Me.KindBox, 1, 0)
        Me.Place(KindRow)
        Me.Wheel.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
        Me.Place(Me.Wheel)
        ' A label, slider and number for each of the three.
        Dim SlidersTable As New System.Windows.Forms.TableLayoutPanel With {.AutoSize = True, .ColumnCount = 3, .Dock = System.Windows.Forms.DockStyle.Fill, .Margin = New System.Windows.Forms.Padding(0)}
        SlidersTable.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.AutoSize))
        SlidersTable.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        SlidersTable.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.AutoSize))
        Me.SliderRow(SlidersTable, 0, "Angle", Me.AngleBar, Me.AngleValue)
        Me.SliderRow(SlidersTable, 1, "Saturation", Me.SaturationBar, Me.SaturationValue)
        Me.SliderRow(SlidersTable, 2, "Lightness", Me.LightnessBar, Me.LightnessValue)
        Me.Place(SlidersTable)

        ' The picture button beside its hint.
        Dim PictureRow As New FlowLayoutPanel With {.AutoSize = True, .Dock = DockStyle.Fill,
                                                    .WrapContents = True,
                                                    .Margin = New Padding(0, 4, 0, 2)}
        PictureRow.Controls.Add(PictureButton)
        PictureRow.Controls.Add(PictureHint)
        Place(PictureRow)
        Me.Place(Me.Dominants)

    End Sub

    ''' <summary>Adds one control to the bottom of the stack, anchored to its
    '''sides when it is not docked.</summary>
    Private Sub Place(ByVal Item As System.Windows.Forms.Control)
        Me.Stack.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.AutoSize))
        ' The row count goes up before the add, so the new control lands in the last row. The
        ' first call puts it in row 0, with one AutoSize style per row.
        Me.Stack.RowCount += 1
        Me.Stack.Controls.Add(Item, 0, Me.Stack.RowCount - 1)
        ' Docked controls keep their docking; only the others are anchored.
        If Item.Dock = System.Windows.Forms.DockStyle.None Then
            Item.Anchor = System.Windows.Forms.AnchorStyles.Left _
                Or System.Windows.Forms.AnchorStyles.Right _
                Or System.Windows.Forms.AnchorStyles.Top
        End If
    End Sub

    Private Sub SliderRow(ByVal Into As System.Windows.Forms.TableLayoutPanel, ByVal At As Integer, ByVal Caption As String, ByVal Bar As System.Windows.Forms.TrackBar, ByVal Value As System.Windows.Forms.Label)
        Into.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.AutoSize))
        Into.Controls.Add(New System.Windows.Forms.Label With {.Text = Caption, .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left, .Margin = New System.Windows.Forms.Padding(0, 0, 6, 0)}, 0, At)
        Into.Controls.Add(Bar, 1, At)
        ' Sized to the widest value it shows, so the bar does not move as the
        ' value changes.
        Value.Margin = New System.Windows.Forms.Padding(6, 0, 0, 0)
        ' The label is measured with "100%" while it still sizes itself. AutoSize is then turned
        ' off, and the minimum size keeps it from shrinking. The text stays empty until Show fills
        ' it.
        Value.Text = "100%"
        Dim UpSize As System.Drawing.Size = Value.GetPreferredSize(System.Drawing.Size.Empty)
        Value.AutoSize = False
        Value.Size = UpSize
        Value.MinimumSize = UpSize
        Value.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Value.Text = ""
        Into.Controls.Add(Value, 2, At)
    End Sub

    ''' <summary>Gives the wheel what room it gets, given the width of the control.</summary>
    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        MyBase.OnResize(e)
        Me.FitWheel(Me.ClientSize.Width)
    End Sub


    ''' <summary>Gives the wheel a height fitting the width it has.</summary>
    Public Sub FitWheel(ByVal Room As Integer)
        ' Widths under 60 leave the wheel as it was. Otherwise the height is at least 80 and at
        ' most the smaller of the width and 11 font heights. With a font height of 15, a width of
        ' 300 gives 165, and a width of 70 gives 80.
        If 60 <= Room Then
            Dim Want As Integer = System.Math.Max(80, System.Math.Min(Room, Me.Font.Height * 11))
            ' A width of 0 in these sizes leaves the width unlimited.
            Me.Wheel.MinimumSize = New Drawing.Size(0, Want)
            Me.Wheel.MaximumSize = New Drawing.Size(0, Want)
        End If
    End Sub


    ''' <summary>The scheme the choosing controls hold now, a copy that is not
    '''their own.</summary>
    Public ReadOnly Property Scheme As ColorScheme
        Get
            ' A fresh copy is made on each read. Changing it does nothing here until it is passed
            ' to Show.
            Return Me._scheme.Clone()
        End Get
    End Property

    ''' <summary>The colors a picture is mostly made of.</summary>
    Public ReadOnly Property DominantColors As System.Collections.Generic.IReadOnlyList(Of System.Drawing.Color)
        Get
            ' This is the live list. ClearDominants empties it in place, but a new picture
            ' replaces it, so a list held from before no longer follows.
            Return Me._dominant
        End Get
    End Property


    ''' <summary>Tells whether the kind of scheme chosen uses the angle between
    '''the colors of it.</summary>
    Public ReadOnly Property AngleEnabled As Boolean
        Get
            ' This follows the last scheme given to Show. Before that, it is the bar's default.
            Return Me.AngleBar.Enabled
        End Get
    End Property


    ''' <summary>The number of markers the wheel carries.</summary>
    Public ReadOnly Property WheelMarkers As Integer
        Get
            Return Me.Wheel.HarmonyColors.Count
        End Get
    End Property


    '''<summary>Tells whether a kind of scheme uses the angle between its
    '''colors.</summary>
    Private Shared Function UsesAngle(ByVal Kind As SchemeKind) As Boolean
        ' Any other kind leaves the angle bar disabled and its number blank.
        Return Kind = SchemeKind.Triadic _
            OrElse Kind = SchemeKind.Adjacent _
            OrElse Kind = SchemeKind.Tetradic
    End Function


    ''' <summary>Shows the scheme on the controls, leaving out the one the
    '''change came from, so that control is not handed a value it already
    '''holds.</summary>
    Public Sub Show(ByVal Shown As ColorScheme, ByVal Skip As System.Windows.Forms.Control)
        Me._scheme = Shown.Clone()
        Me.Reflecting = True
        Try
            ' The box index is taken as the enum value. This holds only while SchemeKind runs 0,
            ' 1, 2, … with no gaps, as the items are added in GetNames order. Setting
            ' SelectedIndex from code does not raise SelectionChangeCommitted, so this does not
            ' loop back into ChooseKind.
            Me.KindBox.SelectedIndex = CInt(Me._scheme.Kind)
            ' The wheel moved under the hand is not given the scheme again.
            If Not Object.ReferenceEquals(Skip, Me.Wheel) Then Me.Wheel.ShowScheme(Me._scheme)
            Me.AngleBar.Enabled = UsesAngle(Me._scheme.Kind)
            ' TrackBar.Value throws outside Minimum to Maximum, so each value is clamped first. A
            ' lightness of 0.05 puts the bar at 10.
            If Not Object.ReferenceEquals(Skip, Me.AngleBar) Then Me.AngleBar.Value = System.Math.Max(Me.AngleBar.Minimum, System.Math.Min(Me.AngleBar.Maximum, CInt(Me._scheme.Angle)))
            If Not Object.ReferenceEquals(Skip, Me.SaturationBar) Then Me.SaturationBar.Value = System.Math.Max(Me.SaturationBar.Minimum, System.Math.Min(Me.SaturationBar.Maximum, CInt(Me._scheme.Saturation * 100)))
            If Not Object.ReferenceEquals(Skip, Me.LightnessBar) Then Me.LightnessBar.Value = System.Math.Max(Me.LightnessBar.Minimum, System.Math.Min(Me.LightnessBar.Maximum, CInt(Me._scheme.Lightness * 100)))
            Me.AngleValue.Text = If(Me.AngleBar.Enabled, Me._scheme.Angle.ToString("0", System.Globalization.CultureInfo.CurrentCulture) & "°", "")
            ' The labels show the scheme's own value, even where the bar is clamped or skipped. A
            ' lightness of 0.95 reads 95% while its bar sits at 90.
            Me.SaturationValue.Text = CInt(Me._scheme.Saturation * 100) & "%"
            Me.LightnessValue.Text = CInt(Me._scheme.Lightness * 100) & "%"
        Finally
            ' This is cleared even if a setter throws, or later user changes would be ignored.
            Me.Reflecting = False
        End Try
    End Sub


    '''<summary>Clears the colors taken from a picture, when the picture is
    '''gone.</summary>
    Public Sub ClearDominants()
        ' The list is cleared in place and handed back, so the row and any holder of the list both
        ' see it empty.
        Me._dominant.Clear()
        Me.Dominants.Colors = Me._dominant
        Me.Dominants.Visible = False
    End Sub


    ''' <summary>Chooses a kind of scheme, giving it its own default angle
    '''unless it is custom, and handing the scheme to the dialog to be applied
    '''and saved.</summary>
    Public Sub ChooseKind(ByVal Kind As FenreVel.SchemeKind)
        Dim NewScheme As FenreVel.ColorScheme = Me._scheme.Clone()
        ' Choosing the kind already held keeps its angle, yet still raises Wanted. Custom keeps
        ' the angle it had.
        If Kind <> NewScheme.Kind Then
            NewScheme.Kind = Kind
            If Kind <> SchemeKind.Custom Then NewScheme.Angle = FenreVel.ColorScheme.DefaultAngle(Kind)
        End If
        RaiseEvent Wanted(NewScheme, True, Nothing)
    End Sub


    ''' <summary>Sets the hue of the color it is based on, with a saturation
    '''too if one is given.</summary>
    Public Sub SetHue(ByVal Hue As Double, Optional ByVal Saturation As Double = -1)
        Dim NewScheme As FenreVel.ColorScheme = Me._scheme.Clone()
        NewScheme.Hue = Hue
        ' Any negative saturation, the default -1 among them, leaves the saturation as it is.
        If 0 <= Saturation Then NewScheme.Saturation = Saturation
        RaiseEvent Wanted(NewScheme, True, Nothing)
    End Sub


    ''' <summary>Sets the angle between its colors, kept between 0 and 180 degrees.</summary>
    Public Sub SetAngle(ByVal Degrees As Double)
        Dim NewScheme As FenreVel.ColorScheme = Me._scheme.Clone()
        ' An angle of 200 becomes 180, and -5 becomes 0.
        NewScheme.Angle = System.Math.Max(0, System.Math.Min(180, Degrees))
        RaiseEvent Wanted(NewScheme, True, Nothing)
    End Sub


    ''' <summary>Sets the saturation of the scheme, given as a fraction.</summary>
    Public Sub SetSaturation(ByVal Fraction As Double)
        Dim NewScheme As FenreVel.ColorScheme = Me._scheme.Clone()
        ' This is not clamped. Show clamps only where the bar is placed.
        NewScheme.Saturation = Fraction
        RaiseEvent Wanted(NewScheme, True, Nothing)
    End Sub


    ''' <summary>Sets how light the scheme is, given as a fraction.</summary>
    Public Sub SetLightness(ByVal Fraction As Double)
        Dim NewScheme As FenreVel.ColorScheme = Me._scheme.Clone()
        NewScheme.Lightness = Fraction
        RaiseEvent Wanted(NewScheme, True, Nothing)
    End Sub

    ''' <summary>Makes a scheme from the colors a picture is mostly made of,
    '''handed to the dialog to be applied and saved like one of the others,
    '''and keeps those colors to pick from one by one.</summary>
    Public Sub FromPicture(ByVal Picture As Bitmap)
        ' No picture changes nothing and says nothing.
        If Picture Is Nothing Then Exit Sub

        Dim TakenScheme As ColorScheme = Nothing
        Dim TakenDominant As System.Collections.Generic.List(Of Color)
        Using New Busy(False)
            TakenDominant = ImageColors.Dominant(Picture, 6)
            If 0 < TakenDominant.Count Then
                TakenScheme = ColorScheme.FromImage(Picture)
            End If
        End Using
        ' With no colors found, the row is emptied and hidden, and the scheme is left as it was.
        ' Wanted is not raised.
        If TakenScheme Is Nothing Then
            Me._dominant = TakenDominant
            Me.Dominants.Colors = Me._dominant
            Me.Dominants.Visible = False
            RaiseEvent Said("That picture had no colors to take.")
        Else
            ' The dialog is given the scheme to be shown, applied, and saved.
            Me._dominant = TakenDominant
            Me.Dominants.Colors = Me._dominant
            Me.Dominants.Visible = 0 < Me._dominant.Count
            RaiseEvent Wanted(TakenScheme, True, Nothing)
        End If
    End Sub


    ''' <summary>Makes a scheme from a picture file, telling whether the
    '''picture could be read.</summary>
    Public Function FromPictureFile(ByVal PicturePath As String) As Boolean
        Try
            ' The file is read into memory so the file is not held open. The stream stays open for
            ' as long as the bitmap is used, since the bitmap reads from it.
            Using PictureMemory As New System.IO.MemoryStream(System.IO.File.ReadAllBytes(PicturePath))
                Using Picture As New Drawing.Bitmap(PictureMemory)
                    Me.FromPicture(Picture)
                End Using
            End Using
            Return True
        Catch Thrown As System.Exception
            RaiseEvent Said("That picture could not be read.")
            Return False
        End Try
    End Function

    ''' <summary>Makes one of the picture's colors the base of the scheme,
    '''making it custom, handed to the dialog to be applied and saved.</summary>
    Public Sub UseDominant(ByVal Index As Integer)
        ' An index outside the current colors is ignored, as when the row is older than the list.
        If Index < 0 OrElse Me._dominant.Count <= Index Then Exit Sub
        Dim NewScheme As FenreVel.ColorScheme = Me._scheme.Clone()
        ' Any other kind becomes Custom. The angle and the rest are carried over unchanged.
        If NewScheme.Kind <> SchemeKind.Custom Then NewScheme.Kind = SchemeKind.Custom
        ' The color is fitted for a scheme before it is used.
        NewScheme.SetBase(SchemeSlot.Primary, ImageColors.ForScheme(Me._dominant(Index)))
        RaiseEvent Wanted(NewScheme, True, Nothing)
    End Sub


    ''' <summary>Chooses a picture and passes it.</summary>
    Private Sub ChoosePicture()
        Using PictureChooser As New System.Windows.Forms.OpenFileDialog With {.Title = "Choose a picture", .CheckFileExists = True, .Filter = "Pictures|*.jpg;*.jpeg;*.png;*.bmp;*.gif;*.tif;*.tiff|All files|*.*"}
            If PictureChooser.ShowDialog(Me.FindForm) = System.Windows.Forms.DialogResult.OK Then
                ' A failure is reported through Said, so the result is not needed here.
                FromPictureFile(PictureChooser.FileName)
            End If
        End Using
    End Sub


    Private Sub Wheel_ColorChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' ShowScheme inside Show can raise ColorChanged. Without this check, showing a scheme
        ' would hand it straight back as a new wish.
        If Me.Reflecting Then Exit Sub
        ' The new scheme is given to the dialog to be shown, applied, and saved;
        ' the wheel already shows it, so it is skipped.
        RaiseEvent Wanted(Me.Wheel.ToScheme(Me._scheme), False, Me.Wheel)
    End Sub


    Private Sub Slid(ByVal Bar As System.Windows.Forms.TrackBar)
        If Me.Reflecting Then Exit Sub
        Dim NewScheme As FenreVel.ColorScheme = Me._scheme.Clone()
        ' Bar values become fractions where needed: a saturation of 65 gives 0.65.
        If Object.ReferenceEquals(Bar, Me.AngleBar) Then NewScheme.Angle = CDbl(Bar.Value)
        If Object.ReferenceEquals(Bar, Me.SaturationBar) Then NewScheme.Saturation = CDbl(Bar.Value) / 100
        If Object.ReferenceEquals(Bar, Me.LightnessBar) Then NewScheme.Lightness = CDbl(Bar.Value) / 100
        ' The new scheme is given to the dialog to be shown, applied, and saved,
        ' the control that held it not given it again.
        RaiseEvent Wanted(NewScheme, False, Bar)
    End Sub


    '''<summary>Keeps a turn of the mouse wheel from changing a choice or a
    '''slider that is not dropped down, scrolling the window they sit in
    '''instead.</summary>
    Private Sub QuietWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim Box As System.Windows.Forms.ComboBox = TryCast(sender, System.Windows.Forms.ComboBox)
        ' An open drop-down list keeps the wheel, so the list itself can be scrolled.
        If Box Is Nothing OrElse Not Box.DroppedDown Then
            ' Handled, so the control itself does not change with it.
            Dim C As System.Windows.Forms.HandledMouseEventArgs = TryCast(e, System.Windows.Forms.HandledMouseEventArgs)
            ' Only HandledMouseEventArgs can stop the control's own response. With other arguments
            ' the control changes as well.
            If C IsNot Nothing Then C.Handled = True
            ' The nearest window holding the picker that scrolls answers instead.
            Dim Scrolled As System.Windows.Forms.ScrollableControl = Nothing
            ' The search starts at the picker's parent, so the picker's own scrolling is never
            ' used. It stops at the first holder with AutoScroll on. With none found, the turn is
            ' swallowed and nothing scrolls.
            Dim Holder As System.Windows.Forms.Control = Me.Parent
            Do While Holder IsNot Nothing
                Dim CanScroll As System.Windows.Forms.ScrollableControl = TryCast(Holder, System.Windows.Forms.ScrollableControl)
                If CanScroll IsNot Nothing AndAlso CanScroll.AutoScroll Then
                    Scrolled = CanScroll
                    Exit Do
                End If
                Holder = Holder.Parent
            Loop
            If Scrolled IsNot Nothing Then
                Dim Lines As Integer = System.Windows.Forms.SystemInformation.MouseWheelScrollLines
                ' The system setting can be zero, or negative for a page at a time. Either way,
                ' three lines are used.
                If Lines <= 0 Then Lines = 3
                ' Delta comes in steps of 120 per notch, and a forward turn is positive, so it
                ' scrolls up. One notch back with 3 lines and a 16 pixel font gives -48, moving
                ' the view 48 pixels down.
                Dim By As Integer = CInt(CDbl(e.Delta) / 120 * Lines * Me.Font.Height)
                ' AutoScrollPosition reads back as negative offsets but is set with positive ones,
                ' so the current values are negated before use. The result is kept at zero or more
                ' so the view never goes above the top. For example, a reading of (0, -100) with
                ' By = 40 sets (0, 60).
                Scrolled.AutoScrollPosition = New Drawing.Point(-Scrolled.AutoScrollPosition.X, Math.Max(0, -Scrolled.AutoScrollPosition.Y - By))
            End If
        End If
    End Sub

    ''' <summary>Lets go of the tips the controls have.</summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The tooltip is not one of the child controls, so it is not disposed along with them.
        If disposing Then Me.Tips.Dispose()
        MyBase.Dispose(disposing)
    End Sub


End Class
