Imports System.Drawing.Drawing2D


''' <summary>
''' The modal dialog for editing a picture's information in a page. It gathers what <see cref="HtmlPictureInfo"/> holds: alt text, whether the picture is decorative, the tooltip, caption, link and alignment.
''' </summary>
Friend NotInheritable Class PictureInfoPrompt

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Asks for the information of a picture and returns the answers, or <c>Nothing</c> if the dialog was dismissed.
    ''' </summary>
    Public Shared Function Ask(ByVal Owner As System.Windows.Forms.IWin32Window, ByVal Info As HtmlPictureInfo) As HtmlPictureInfo
        Dim Answers As Func(Of HtmlPictureInfo) = Nothing
        Using Prompt As System.Windows.Forms.Form = Made(Info, Answers)
            If Prompt.ShowDialog(Owner) <> System.Windows.Forms.DialogResult.OK Then
                Return Nothing
            End If
            ' Runs before End Using disposes the form, while its fields can still be read.
            Return Answers.Invoke()
        End Using
    End Function

    ''' <summary>
    ''' Builds the prompt's form without showing it.  Answers is given the function that reads the dialog's answers from its fields.
    ''' </summary>
    Friend Shared Function Made(ByVal Info As HtmlPictureInfo, ByRef Answers As Func(Of HtmlPictureInfo)) As System.Windows.Forms.Form
        Dim Prompt As New System.Windows.Forms.Form() With {
            .Text = "Image Info",
            .FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog,
            .StartPosition = System.Windows.Forms.FormStartPosition.CenterParent,
            .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False,
            .AutoSize = True, .AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink,
            .Padding = New System.Windows.Forms.Padding(12)}
        Dim Grid As New System.Windows.Forms.TableLayoutPanel() With {
            .AutoSize = True, .AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink,
            .ColumnCount = 2, .Dock = System.Windows.Forms.DockStyle.Fill}
        Grid.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.AutoSize))
        Grid.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 360))
        ' The address shown for the image if there is one, else its source.
        Dim Address As String = If(Info.Shown <> "", Info.Shown, Info.Source)
        Dim Name As String = HtmlPictureInfo.FileNameOf(Address)
        ' With no file name, an address that is not a data: or blob: address is shown itself.
        Dim Pasted As Boolean = (Name = "") AndAlso Address <> "" AndAlso
                    Not Address.StartsWith("data:", System.StringComparison.OrdinalIgnoreCase) AndAlso
                    Not Address.StartsWith("blob:", System.StringComparison.OrdinalIgnoreCase)
        ' Long addresses are cut to 57 characters plus "...", 60 in all.
        If Pasted Then Name = If(Address.Length > 60, Address.Substring(0, 57) & "...", Address)
        ' The size shows only when both sides are known, as "640 x 480".
        Dim Size As String = If(Info.Width > 0 AndAlso Info.Height > 0, Info.Width & " x " & Info.Height, "")
        ' A data: or blob: image, or one with no address, has no name to show.
        Dim Subject As String = If(Name = "", "Kept in the page", Name)
        If Size <> "" Then Subject &= "   (" & Size & ")"
        Dim AltBox As New System.Windows.Forms.TextBox() With {.Text = Info.Alt, .Enabled = Not Info.Decorative}
        Dim DecorativeBox As New System.Windows.Forms.CheckBox() With {.Text = "Decorative: the image needs no words", .AutoSize = True, .Checked = Info.Decorative}
        Dim TitleBox As New System.Windows.Forms.TextBox() With {.Text = Info.Title}
        Dim LinkBox As New System.Windows.Forms.TextBox() With {.Text = Info.Link, .Enabled = Info.LinkOk}
        Dim CaptionBox As New System.Windows.Forms.TextBox() With {.Text = Info.Caption, .Enabled = Info.CaptionOk}
        Dim AlignBox As New System.Windows.Forms.ComboBox() With {.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList, .Width = 140}
        AlignBox.Items.AddRange(New Object() {"(none)", "Left", "Center", "Right"})
        ' IndexOf is -1 for an empty alignment or any text not exactly in the list, and Max
        ' turns that into "(none)".
        AlignBox.SelectedIndex = System.Math.Max(0, AlignBox.Items.IndexOf(Info.Align))
        ' A decorative image needs no words, so turning decorative on sets the alt text aside.
        AddHandler DecorativeBox.CheckedChanged, Sub() AltBox.Enabled = Not DecorativeBox.Checked
        Row(Grid, "Image:", New System.Windows.Forms.Label() With {
            .Text = Subject, .AutoSize = True, .UseMnemonic = False, .MaximumSize = New System.Drawing.Size(360, 0)})
        Row(Grid, "Text if the image is missing (Alt):", AltBox)
        Row(Grid, "", DecorativeBox)
        Row(Grid, "Tooltip (Title):", TitleBox)
        Row(Grid, "Link to:", LinkBox)
        If Not Info.LinkOk Then Row(Grid, "", Note("This image is inside a link that holds words too. Change the link in the page."))
        Row(Grid, "Caption:", CaptionBox)
        ' Says why a caption cannot be kept, when the reason is known.
        If Not Info.CaptionOk AndAlso Info.CaptionWhy <> "" Then Row(Grid, "", Note(Info.CaptionWhy))
        Row(Grid, "Align:", AlignBox)
        Dim Ok As New System.Windows.Forms.Button() With {.Text = "OK", .DialogResult = System.Windows.Forms.DialogResult.OK, .Width = 80}
        Dim Cancel As New System.Windows.Forms.Button() With {.Text = "Cancel", .DialogResult = System.Windows.Forms.DialogResult.Cancel, .Width = 80}
        Dim Buttons As New System.Windows.Forms.FlowLayoutPanel() With {
            .FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft, .AutoSize = True,
            .Dock = System.Windows.Forms.DockStyle.Fill, .Margin = New System.Windows.Forms.Padding(0, 10, 0, 0)}
        ' The flow runs right to left, so Cancel, added first, sits at the right with OK to
        ' its left.
        Buttons.Controls.Add(Cancel) : Buttons.Controls.Add(Ok)
        ' OK comes first in the tab order even though it was added second.
        Ok.TabIndex = 0 : Cancel.TabIndex = 1
        ' One more row, spanning both columns, holds the buttons under the fields.
        Grid.RowCount += 1 : Grid.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.AutoSize))
        Grid.Controls.Add(Buttons, 0, Grid.RowCount - 1) : Grid.SetColumnSpan(Buttons, 2)
        Prompt.Controls.Add(Grid)
        ' Enter clicks OK and Escape clicks Cancel; each button's DialogResult closes the
        ' dialog.
        Prompt.AcceptButton = Ok : Prompt.CancelButton = Cancel
        ' The answer holds only the edited fields; source, address, size and the Ok flags are
        ' left at their defaults. Alt and Link are returned even when their boxes are
        ' disabled.
        Answers = Function() New HtmlPictureInfo() With {
            .Alt = AltBox.Text, .Decorative = DecorativeBox.Checked, .Title = TitleBox.Text,
            .Link = LinkBox.Text, .Caption = CaptionBox.Text,
            .Align = If(AlignBox.SelectedIndex <= 0, "", CStr(AlignBox.SelectedItem))}
        Return Prompt
    End Function

    ''' <summary>
    ''' Adds a row with a caption on the left and its field on the right.
    ''' </summary>
    Private Shared Sub Row(ByVal Table As System.Windows.Forms.TableLayoutPanel, ByVal Caption As String, ByVal Field As System.Windows.Forms.Control)
        Table.RowCount += 1 : Table.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.AutoSize))
        Dim Row_ As Integer = Table.RowCount - 1
        Table.Controls.Add(New System.Windows.Forms.Label() With {
            .Text = Caption, .AutoSize = True, .Anchor = System.Windows.Forms.AnchorStyles.Left,
            .Margin = New System.Windows.Forms.Padding(0, 6, 10, 6)}, 0, Row_)
        Field.Margin = New System.Windows.Forms.Padding(0, 3, 0, 3)
        ' Text boxes stretch across the fixed 360-pixel column; other fields keep their own
        ' width.
        If TypeOf Field Is System.Windows.Forms.TextBox Then Field.Anchor = System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Table.Controls.Add(Field, 1, Row_)
    End Sub

    ''' <summary>
    ''' A note in grey text, shown under a field.
    ''' </summary>
    Private Shared Function Note(ByVal Words As String) As System.Windows.Forms.Label
        Return New System.Windows.Forms.Label() With {
            .Text = Words, .AutoSize = True, .UseMnemonic = False,
            .MaximumSize = New System.Drawing.Size(360, 0), .ForeColor = System.Drawing.SystemColors.GrayText}
    End Function

End Class


''' <summary>
''' The mouse wheel's rule for windows that show time. The plain wheel does the window's plain use, the wheel with control zooms about the mouse's time, and the wheel with shift pans the time. <see cref="Apply"/> carries out a wheel turn on a view.
''' </summary>
Public NotInheritable Class Wheel
    ''' <summary>
    ''' How much a single step of the wheel zooms the view.
    ''' </summary>
    Public Const ZoomStep As Double = 1.25

    ''' <summary>
    ''' No instances.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Decides what the mouse wheel does now, according to the keys held down: control zooms, shift pans the time, and with neither the wheel does <paramref name="Plain"/>.
    ''' </summary>
    Public Shared Function Use(ByVal Modifiers As System.Windows.Forms.Keys, Optional ByVal Plain As WheelUse = WheelUse.Scroll) As WheelUse
        ' Control is checked first, so holding both control and shift zooms.
        If (Modifiers And System.Windows.Forms.Keys.Control) = System.Windows.Forms.Keys.Control Then Return WheelUse.Zoom
        If (Modifiers And System.Windows.Forms.Keys.Shift) = System.Windows.Forms.Keys.Shift Then Return WheelUse.PanTime
        Return Plain
    End Function

    ''' <summary>
    ''' The zoom factor for a wheel turn of the given delta.
    ''' </summary>
    Public Shared Function ZoomFactor(ByVal Delta As Integer) As Double
        ' One notch is 120. +120 gives 1.25, -120 gives 0.8 and +240 gives 1.5625. Finer
        ' wheels give fractional steps.
        Return System.Math.Pow(ZoomStep, Delta / 120)
    End Function

    ''' <summary>
    ''' How many seconds a wheel turn pans the view: a tenth of its span, against the wheel's direction.
    ''' </summary>
    Public Shared Function PanSeconds(ByVal View As TimeView, ByVal Delta As Integer) As Double
        ' Only the sign counts, so each event pans a tenth of the span. A positive delta with
        ' a 30 s span pans -3 s.
        Return -System.Math.Sign(Delta) * View.Span * 0.1
    End Function

    ''' <summary>
    ''' Carries out a wheel turn on a view: zooms about <paramref name="AnchorSeconds"/>, pans the time, or calls <paramref name="Scroll"/> with the wheel's direction. <paramref name="Plain"/> is what the wheel does when no key is held.
    ''' </summary>
    ''' <returns><c>True</c> if the view was moved or a scrolling asked, else <c>False</c>.</returns>
    Public Shared Function Apply(ByVal View As TimeView,
                                 ByVal AnchorSeconds As Double, ByVal Delta As Integer,
                                 ByVal Modifiers As System.Windows.Forms.Keys,
                                 Optional ByVal Scroll As System.Action(Of Integer) = Nothing,
                                 Optional ByVal Plain As WheelUse = WheelUse.Scroll) As Boolean
        ' A zero delta or a missing view does nothing.
        If View Is Nothing OrElse Delta = 0 Then Return False
        Select Case Use(Modifiers, Plain)
            Case WheelUse.Zoom
                View.ZoomAbout(AnchorSeconds, ZoomFactor(Delta)) : Return True
            Case WheelUse.PanTime
                View.Pan(PanSeconds(View, Delta)) : Return True
        End Select
        ' With no scroll action the plain wheel does nothing and returns False, leaving the
        ' event to the caller.
        If Scroll Is Nothing Then Return False
        ' The scroll action receives only +1 or -1.
        Scroll(System.Math.Sign(Delta)) : Return True
    End Function

End Class


''' <summary>
''' A timeline layer for audio clips, with a volume and a pan of its own, a drawn wave for each clip, and clips that can be stretched or scaled in speed.
''' </summary>
<LayerFor(GetType(ClipAudio))>
Public Class LayerAudio
    Inherits LayerBasic

    Private Const TitleStrip As Integer = 17
    Private Const ChannelRow As Integer = 28
    ''' <summary>
    ''' Speed limits for stretch and scale drags: at most 4 times slower or faster than the
    ''' source.
    ''' </summary>
    Private Const SlowestSpeed As Double = 0.25
    Private Const FastestSpeed As Double = 4.0

    ''' <summary>The header's sliders, or Nothing until the header is built.</summary>
    Private VolumeSlider, PanSlider As HeaderSlider

    ''' <summary>
    ''' Repaints the layer while clips' peaks are still being read.
    ''' </summary>
    Private ReadOnly Refresher As New System.Windows.Forms.Timer With {.Interval = 120}

    ''' <summary>
    ''' Stops listening to the timer and frees it.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Both statements belong to the single-line If, so the timer is unhooked and freed
        ' only when disposing.
        If disposing Then RemoveHandler Refresher.Tick, AddressOf Refresh_ : Me.Refresher.Dispose()
        MyBase.Dispose(disposing)
    End Sub


    ''' <summary>
    ''' Room for a title strip and a row for each channel.
    ''' </summary>
    Protected Overrides ReadOnly Property BodyHeight As Integer
        Get
            ' A title strip, then a row for each channel.
            Return TitleStrip + System.Math.Max(1, Channels) * ChannelRow + 6
        End Get
    End Property

    ''' <summary>
    ''' The level of this layer.
    ''' </summary>
    Private _Volume As Double = 1

    <System.ComponentModel.Category("Behavior"), System.ComponentModel.DefaultValue(1.0)>
    <System.ComponentModel.Description("The layer's level: 1 is as recorded.")>
    Public Property Volume As Double
        Get
            Return _Volume
        End Get
        Set
            ' Clamped to 0–2, that is 0% to 200%, about +6 dB.
            Dim Clamped As Double = System.Math.Max(0, System.Math.Min(2, Value))
            ' Returning on an unchanged value means no repaint or event. It also ends the
            ' round trip between this setter and the slider's ValueChanged handler.
            If Clamped = _Volume Then Exit Property
            _Volume = Clamped
            ' The slider is Nothing until BuildHeader has run.
            If VolumeSlider IsNot Nothing Then VolumeSlider.Value = Clamped
            Invalidate()
            RaiseEvent VolumeChanged()
        End Set
    End Property

    Public Event VolumeChanged()

    ''' <summary>Where the layer sits between left and right.</summary>
    Private _Pan As Double = 0

    <System.ComponentModel.Category("Behavior"), System.ComponentModel.DefaultValue(0.0)>
    <System.ComponentModel.Description("Where the layer sits between the speakers.")>
    Public Property Pan As Double
        Get
            Return _Pan
        End Get
        Set
            ' Clamped to -1 (full left) through 1 (full right).
            Dim Clamped As Double = System.Math.Max(-1, System.Math.Min(1, Value))
            If Clamped = _Pan Then Exit Property
            _Pan = Clamped
            If PanSlider IsNot Nothing Then PanSlider.Value = Clamped
            Invalidate()
            RaiseEvent PanChanged()
        End Set
    End Property

    Public Event PanChanged()

    ''' <summary>
    ''' A layer shows two channels.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Channels = 2
        AddHandler Refresher.Tick, AddressOf Refresh_
    End Sub

    ''' <summary>
    ''' Turns a gain like .5 into a note like -6.0 dB, as it would appear to a person.
    ''' </summary>
    Public Shared Function LevelWords(ByVal Gain As Double) As String
        ' Values at or below 0.00001 (-100 dB) show as -inf, which also avoids Log10(0). A
        ' gain of 0.5 gives "-6.0 dB"; 2 gives "6.0 dB".
        If Gain <= 0.00001 Then Return "-inf dB"
        Return (20 * System.Math.Log10(Gain)).ToString("0.0", System.Globalization.CultureInfo.InvariantCulture) & " dB"
    End Function

    ''' <summary>
    ''' Turns a pan position into a note like C or L30 or R50.
    ''' </summary>
    Public Shared Function PanWords(ByVal Where As Double) As String
        ' CInt rounds half to even, so 0.005 becomes 0 and shows as "C"; -0.3 shows as "L30".
        Dim Hundreds As Integer = CInt(System.Math.Abs(Where) * 100)
        If Hundreds = 0 Then Return "C"
        Return If(Where < 0, "L", "R") & Hundreds.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Adds sliders for the volume and pan to the header.
    ''' </summary>
    Protected Overrides Sub BuildHeader(ByVal Rows As System.Collections.Generic.List(Of HeaderPart))
        MyBase.BuildHeader(Rows)
        VolumeSlider = New HeaderSlider("Vol", 0, 2, 1, AddressOf LevelWords)
        VolumeSlider.Value = _Volume
        VolumeSlider.Tip = "Volume: Drag to make this layer louder or softer; double-click to put it back to 0 dB"
        ' The slider writes through the property, so clamping, repaint and the event all
        ' apply.
        AddHandler VolumeSlider.ValueChanged, Sub() Volume = VolumeSlider.Value
        Rows.Add(VolumeSlider)
        PanSlider = New HeaderSlider("Pan", -1, 1, 0, AddressOf PanWords)
        PanSlider.Value = _Pan
        PanSlider.Tip = "Pan: Drag to move this layer's sound toward the left or right; double-click to put it back in the center"
        AddHandler PanSlider.ValueChanged, Sub() Pan = PanSlider.Value
        Rows.Add(PanSlider)
    End Sub

    ''' <summary>
    ''' The volume and pan of the layer, as a percentage and a position.
    ''' </summary>
    Public Overrides Function Properties() As System.Collections.Generic.IReadOnlyList(Of PropertyEntry)
        Dim Rows As New System.Collections.Generic.List(Of PropertyEntry)(MyBase.Properties())
        ' The volume is shown in percent; the field also takes decibels.
        Rows.Add(New PropertyEntry("Layer", "Volume", (System.Math.Round(_Volume * 100)).ToString(System.Globalization.CultureInfo.InvariantCulture) & "%",
                                   PropertyKind.Text, AddressOf SetVolumeText))
        ' The pan is shown as C, or L or R with a number.
        Rows.Add(New PropertyEntry("Layer", "Pan", PanWords(_Pan), PropertyKind.Text, AddressOf SetPanText))
        Return Rows
    End Function

    Private Function SetVolumeText(ByVal Text As String) As String
        ' Nothing counts as empty, which fails to parse and returns the hint. An empty return
        ' means the value was accepted.
        Dim Words As String = (If(Text, "")).Trim().ToLowerInvariant()
        Dim Amount As Double
        Dim Fraction As Double
        If Words.EndsWith("db") Then
            If Not Double.TryParse(Words.Substring(0, Words.Length - 2).Trim(), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, Amount) Then Return "Say it as 100% or -3 dB."
            ' Decibels turn into a gain: "-3 dB" gives about 0.708.
            Fraction = 10 ^ (Amount / 20)
        Else
            If Words.EndsWith("%") Then Words = Words.Substring(0, Words.Length - 1).Trim()
            If Not Double.TryParse(Words, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, Amount) Then Return "Say it as 100% or -3 dB."
            ' A bare number is read as a percent: "50" gives 0.5, and "1" gives 1%, not unity.
            Fraction = Amount / 100
        End If
        ' Values out of range are refused with a message instead of being clamped. "+6 dB"
        ' (1.995) passes; "+7 dB" (2.24) does not.
        If Fraction < 0 OrElse Fraction > 2 Then Return "Volume goes from 0% to 200%."
        Volume = Fraction
        Return ""
    End Function

    Private Function SetPanText(ByVal Text As String) As String
        Dim Words As String = (If(Text, "")).Trim().ToUpperInvariant()
        ' These four words all mean centre.
        If Words = "C" OrElse Words = "CENTER" OrElse Words = "CENTRE" OrElse Words = "0" Then Pan = 0 : Return ""
        Dim Amount As Double
        Dim Side As Double = 1.0
        ' A leading L makes the amount negative. R or no letter means right, so "30" is R30.
        If Words.StartsWith("L") Then
            Side = -1.0 : Words = Words.Substring(1)
        ElseIf Words.StartsWith("R") Then
            Words = Words.Substring(1)
        End If
        If Not Double.TryParse(Words.Trim(), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, Amount) Then Return "Say it as C, L30 or R50."
        Dim Where As Double = Side * Amount / 100
        ' Anything beyond 100 on either side is refused, not clamped.
        If Where < -1 OrElse Where > 1 Then Return "Pan goes from L100 to R100."
        Pan = Where
        Return ""
    End Function

    ''' <summary>
    ''' While the layer is still filling in, pick up the available peak data again as it grows.
    ''' </summary>
    Private Sub Refresh_(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Invalidates before checking, so the tick that finds everything complete still paints
        ' the final peaks.
        Invalidate()
        If Filling() Then Return
        Refresher.Stop()
    End Sub

    ''' <summary>
    ''' Whether any audio clip's peaks are still being read.
    ''' </summary>
    Private Function Filling() As Boolean
        For Each Item As StretchItem In Items
            Dim Clip As ClipAudio = TryCast(Item, ClipAudio)
            ' A clip without a peak set does not count as filling.
            If Clip IsNot Nothing AndAlso Clip.Peaks IsNot Nothing AndAlso Not Clip.Peaks.IsComplete Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' The pointer's tip for the stretch and scale grips.
    ''' </summary>
    Protected Overrides Function ItemTip(ByVal Item As StretchItem, ByVal Grip As StretchGrip, ByVal At As System.Drawing.Point) As String
        Select Case Grip
            Case StretchGrip.StartStretch, StretchGrip.FinishStretch
                Return "Stretch: Drag to make the clip play slower or faster, keeping its pitch"
            Case StretchGrip.StartScale, StretchGrip.FinishScale
                Return "Scale: Drag to make the clip play slower or faster, its pitch going down or up with it"
        End Select
        Return MyBase.ItemTip(Item, Grip, At)
    End Function

    ''' <summary>
    ''' Remembers the clip's start and how it is being stretched when a drag begins.
    ''' </summary>
    Protected Overrides Sub OnDragBegan(ByVal Item As StretchItem, ByVal Grip As StretchGrip)
        MyBase.OnDragBegan(Item, Grip)
        Dim Clip As ClipAudio = TryCast(Item, ClipAudio)
        If Clip IsNot Nothing Then
            ' Baseline for the incremental start-edge shifts in OnItemChanging.
            Clip.LastStart = Clip.Start
            Dim Stretching As Boolean = (Grip = StretchGrip.StartStretch OrElse Grip = StretchGrip.FinishStretch)
            ' Both stretch and scale grips set Stretching; only the stretch grips keep the
            ' pitch.
            Clip.Stretching = (Stretching OrElse Grip = StretchGrip.StartScale OrElse Grip = StretchGrip.FinishScale)
            Clip.DragKeepPitch = Stretching
            ' The seconds of source the clip covers, held fixed for the whole drag: a 10 s
            ' clip at speed 1.5 covers 15 s of source.
            Clip.DragSpan = Clip.Length * Clip.Speed
        End If
    End Sub

    ''' <summary>
    ''' As a clip changes, its speed or its start in the source follows the change.
    ''' </summary>
    Protected Overrides Sub OnItemChanging(ByVal Item As StretchItem, ByVal Grip As StretchGrip)
        Dim Clip As ClipAudio = TryCast(Item, ClipAudio)
        If Clip IsNot Nothing Then
            If Clip.Stretching Then
                ' While stretching, the speed follows the new length so that the same source span fills it.
                If Item.Length > 0 Then Clip.Speed = Clip.DragSpan / Item.Length
                Clip.KeepPitch = Clip.DragKeepPitch
            ElseIf Grip = StretchGrip.StartEdge Then
                ' Trimming the start edge moves the source start by the timeline shift times
                ' the speed. Moving the edge 2 s later at speed 1.5 skips 3 s of source. It
                ' never goes below 0.
                Clip.SourceStart = System.Math.Max(0, Clip.SourceStart + (Item.Start - Clip.LastStart) * Clip.Speed)
            End If
            ' Updated on every change, so each shift at the start edge is measured from the
            ' previous step and not from where the drag began.
            Clip.LastStart = Item.Start
        End If
        MyBase.OnItemChanging(Item, Grip)
    End Sub

    ''' <summary>
    ''' Keeps a drag within the speeds a clip can play at and within its source.
    ''' </summary>
    Protected Overrides Sub Constrain(ByVal Item As StretchItem, ByVal Grip As StretchGrip, ByRef NewStart As Double, ByRef NewFinish As Double, ByVal Lower As Double, ByVal Upper As Double)
        MyBase.Constrain(Item, Grip, NewStart, NewFinish, Lower, Upper)
        Dim Clip As ClipAudio = TryCast(Item, ClipAudio)
        If Clip Is Nothing Then Exit Sub
        If Clip.Stretching Then
            ' The speed stays between the slowest and the fastest, and the moved edge within the bounds.
            Select Case Grip
                Case StretchGrip.StartEdge, StretchGrip.StartStretch, StretchGrip.StartScale
                    ' The clip's length stays between DragSpan / FastestSpeed and DragSpan /
                    ' SlowestSpeed. With DragSpan 8 s that is 2 s to 32 s.
                    NewStart = System.Math.Max(NewStart, NewFinish - Clip.DragSpan / SlowestSpeed)
                    NewStart = System.Math.Min(NewStart, NewFinish - Clip.DragSpan / FastestSpeed)
                    ' Lower is applied after the speed limits, so where they disagree the
                    ' bound wins.
                    NewStart = System.Math.Max(NewStart, Lower)
                Case StretchGrip.FinishEdge, StretchGrip.FinishStretch, StretchGrip.FinishScale
                    NewFinish = System.Math.Min(NewFinish, NewStart + Clip.DragSpan / SlowestSpeed)
                    NewFinish = System.Math.Max(NewFinish, NewStart + Clip.DragSpan / FastestSpeed)
                    ' Upper is applied after the speed limits, so where they disagree the
                    ' bound wins.
                    NewFinish = System.Math.Min(NewFinish, Upper)
            End Select
            Exit Sub
        End If
        Select Case Grip
            Case StretchGrip.StartEdge
                ' The start cannot go before the beginning of the source.
                NewStart = System.Math.Max(NewStart, Item.Start - Clip.SourceStart / Clip.Speed)
            Case StretchGrip.FinishEdge
                ' A clip with a known source length goes at most to the end of the source.
                If Clip.SourceLength > 0 Then NewFinish = System.Math.Min(NewFinish, Item.Start + (Clip.SourceLength - Clip.SourceStart) / Clip.Speed)
        End Select
    End Sub

    ''' <summary>Draws an audio clip as a rounded box with its title and wave.</summary>
    Protected Overrides Sub DrawItem(ByVal G As System.Drawing.Graphics, ByVal Item As StretchItem, ByVal Rect As System.Drawing.Rectangle, ByVal IsSelected As Boolean)
        Dim Clip As ClipAudio = TryCast(Item, ClipAudio)
        ' A clip without a peak set is drawn as a plain item.
        If Clip Is Nothing OrElse Clip.Peaks Is Nothing Then MyBase.DrawItem(G, Item, Rect, IsSelected) : Exit Sub
        Using G_Path As GraphicsPath = StretchableContainer.RoundedRectangle(Rect, 4)
            Using Fill As New SolidBrush(StretchableContainer.Shade(Clip.Fill, -60))
                G.FillPath(Fill, G_Path)
            End Using
            Using Outline As New Pen(If(IsSelected, Color.White, StretchableContainer.Shade(Clip.Fill, -20)), If(IsSelected, 2.0F, 1.0F))
                G.DrawPath(Outline, G_Path)
            End Using
        End Using
        Dim Top As Integer = Rect.Top + BorderOver(Item, Rect)
        Dim WaveTop As Integer = Top + 2
        ' The title is drawn only when at least 48 pixels lie below the top. Otherwise the
        ' wave starts 2 pixels under the top.
        If Rect.Bottom - Top >= 48 Then
            ' There is room for the title, which also shows a speed other than 1 and whether the pitch follows it.
            Dim Title As String = If(System.Math.Abs(Clip.Speed - 1) < 0.0005, Clip.Text, Clip.Text & "   x" & Clip.Speed.ToString("0.##", System.Globalization.CultureInfo.InvariantCulture) & If(Clip.KeepPitch, "", "  (pitch follows)"))
            ' The text rectangle is clipped to the visible client area and starts 6 pixels in,
            ' so the title stays readable when the clip begins left of the view. The width
            ' never goes below 0.
            System.Windows.Forms.TextRenderer.DrawText(G, Title, Font, New Rectangle(System.Math.Max(Rect.Left, 0) + 6, Top + 1, System.Math.Max(0, System.Math.Min(Rect.Right, Me.ClientSize.Width) - System.Math.Max(Rect.Left, 0) - 8), 16), ForeColor, TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
            WaveTop = Top + TitleStrip
        End If
        DrawWave(G, Clip, Rect, WaveTop)
    End Sub

    ''' <summary>
    ''' Draws the clip's wave from <paramref name="WaveTop"/> down, one band for each channel, over the part of the clip that lies in the lane.
    ''' </summary>
    Protected Sub DrawWave(ByVal G As System.Drawing.Graphics, ByVal Clip As ClipAudio, ByVal Rect As System.Drawing.Rectangle, ByVal WaveTop As Integer)
        Dim Peaks As PeakSet = If(Clip Is Nothing, Nothing, Clip.Peaks)
        If Peaks Is Nothing Then Exit Sub
        ' Drawing a clip whose peaks are still being read starts the repaint timer. Refresh_
        ' stops it once no clip is still filling.
        If Not Peaks.IsComplete AndAlso Not Refresher.Enabled Then Refresher.Start()
        Dim Area As Rectangle = Me.LaneBounds
        Dim Left As Integer = System.Math.Max(Rect.Left + 1, Area.Left)
        Dim Width As Integer = System.Math.Min(Rect.Right - 1, Area.Right) - Left
        Dim Height As Integer = Rect.Bottom - 2 - WaveTop
        ' Skips lanes too narrow or short to draw, and a zero span that would make the seconds
        ' per pixel meaningless.
        If Width <= 0 OrElse Height < 4 OrElse View.Span <= 0 Then Exit Sub
        ' The seconds of one pixel, where the first column begins in the source, and how much of the source one column covers.
        Dim PartSeconds As Double = View.Span / Area.Width
        ' Source seconds, measured from where the peak data begins, at the first drawn column.
        ' Timeline seconds past the clip's start are multiplied by the speed.
        Dim StartPart As Double = Clip.SourceStart - Clip.PeaksBegin + (FromPixel(Left) - Clip.Start) * Clip.Speed
        ' Source samples covered by one column. At 0.01 s a pixel, 48000 Hz and speed 1.5,
        ' that is 720.
        Dim PartLength As Double = PartSeconds * Clip.SourceRate * Clip.Speed
        Dim Channels As Integer = Peaks.Channels
        Dim Depth As Double = Height / Channels
        Dim Prior As SmoothingMode = G.SmoothingMode
        ' Without smoothing, the one-pixel vertical lines stay crisp. The caller's mode is
        ' restored after drawing.
        G.SmoothingMode = SmoothingMode.None
        Using Stroke As New Pen(StretchableContainer.Shade(Clip.Fill, 85))
            For Channel As Integer = 0 To Channels - 1
                ' StartPart is in seconds; multiplying by SourceRate turns it into the sample
                ' offset that Columns takes.
                Dim Cols As PeakSet.Column() = Peaks.Columns(Channel, StartPart * Clip.SourceRate, PartLength, Width)
                Dim Level As Double = WaveTop + Depth * (Channel + 0.5)
                ' Half a band less a pixel, at least 1, scaled by the clip's gain.
                Dim Range As Double = System.Math.Max(1.0, Depth / 2 - 1) * Clip.Gain
                For Part As Integer = 0 To Width - 1
                    ' Columns whose peaks are not yet read are left blank; the timer repaints
                    ' them later.
                    If Cols(Part).Known Then
                        ' Screen y grows downward, so the high peak is subtracted from the
                        ' band's centre. Peaks are capped at ±1 before scaling.
                        Dim High As Integer = CInt(Level - System.Math.Min(1.0, Cols(Part).High) * Range)
                        Dim Low As Integer = CInt(Level - System.Math.Max(-1.0, Cols(Part).Low) * Range)
                        ' Keeps at least a one-pixel line where high and low round to the same
                        ' row, as in silence.
                        If Low <= High Then Low = High + 1
                        G.DrawLine(Stroke, Left + Part, High, Left + Part, Low)
                    End If
                Next
            Next
        End Using
        G.SmoothingMode = Prior
    End Sub
End Class
