' Keeps one MemeLook in step with a column of controls, in both directions. Bind pushes a look
' into the controls while the Binding flag is up, so the change events that this fires are
' ignored. After that, every control, and the colour dialog behind each swatch, funnels into
' Edited. Edited rereads every control into the same look, fills in missing colours, repaints the
' swatches, reruns Enable and raises LookChanged. Enable works out from the look and the current
' control states which choices apply, so it runs last in both Bind and Edited.
Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.Windows.Forms
Imports FenreVel

' ============================================================
' Choosing a MemeLook on one screen. It covers the canvas
' shapes, the three-by-three grid where the words sit, and
' whether the words flow round a cut-out or just go over it.
' It also covers "show the whole picture", "no background",
' the two colors and the gradient, and the space round the
' picture. Everything reports back through LookChanged at
' once, so a preview sitting next to it follows without asking.
' ============================================================
Public NotInheritable Class MemePanel
    Inherits UserControl

    ''' <summary>
    ''' Raised from Edited only, after a user change, never while Bind is filling the controls.
    ''' </summary>
    Public Event LookChanged(ByVal Look As MemeLook)

    ''' <summary>
    ''' Column 0 is the name kept in MemeLook.Canvas; column 1 is the text shown in the drop-down.
    ''' </summary>
    Private Shared ReadOnly Shapes(,) As String =
        {{"tall", "Tall (1080 x 1350)"}, {"square", "Square (1080 x 1080)"},
         {"wide", "Wide (1200 x 630)"}, {"picture", "The picture's shape (up to 1350 wide)"}}

    Private ReadOnly Canvas As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 250}
    Private ReadOnly Grid As New OrientationGrid() With {.Width = 90, .Height = 90}
    Private ReadOnly Wrapping As New CheckBox With {.Text = "Flow the words round the picture", .AutoSize = True}
    Private ReadOnly Whole As New CheckBox With {.Text = "Show the whole picture", .AutoSize = True}
    Private ReadOnly Plain As New CheckBox With {.Text = "No background", .AutoSize = True}
    ' A colour field: a button wearing the colour.
    Private ReadOnly Swatch1 As New Button() With {.Width = 56, .Height = 26, .FlatStyle = FlatStyle.Flat}
    Private ReadOnly Swatch2 As New Button() With {.Width = 56, .Height = 26, .FlatStyle = FlatStyle.Flat}
    Private ReadOnly Gradient As New CheckBox With {.Text = "Gradient", .AutoSize = True}
    Private ReadOnly Space As New TrackBar() With {.Minimum = 0, .Maximum = 100, .TickFrequency = 10,
                                                    .Width = 250, .AutoSize = False, .Height = 30}
    Private ReadOnly Note As New Label() With {.AutoSize = False, .Width = 250, .Height = 44}

    ''' <summary>
    ''' The look being edited; Edited writes every control's state back into it.
    ''' </summary>
    Private Look_ As New MemeLook
    ''' <summary>
    ''' True only inside Bind, so that Edited returns early instead of writing a half-loaded set of
    ''' controls back into the look.
    ''' </summary>
    Private Binding As Boolean = False

    Public Sub New()
        AutoScroll = True
        Padding = New Padding(10)

        ' Items are added in row order, so the drop-down's SelectedIndex is also the row in
        ' Shapes.
        For I As Integer = 0 To Shapes.GetLength(0) - 1
            Canvas.Items.Add(Shapes(I, 1))
        Next

        Dim Left As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink, .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False}
        Left.Controls.Add(Heading("Canvas"))
        Left.Controls.Add(Canvas)
        Left.Controls.Add(Whole)
        Left.Controls.Add(Heading("Where the words go"))
        Left.Controls.Add(Grid)
        Left.Controls.Add(Wrapping)
        Left.Controls.Add(Note)
        Left.Controls.Add(Heading("Space round the picture"))
        Left.Controls.Add(Space)
        Left.Controls.Add(Heading("Background"))
        Dim Swatches As New FlowLayoutPanel() With {.AutoSize = True, .FlowDirection = FlowDirection.LeftToRight,
                                                    .WrapContents = False}
        Swatches.Controls.Add(Swatch1)
        Swatches.Controls.Add(Swatch2)
        Swatches.Controls.Add(Gradient)
        Left.Controls.Add(Swatches)
        Left.Controls.Add(Plain)
        Controls.Add(Left)

        ' One handler serves every control because Edited rereads them all and never needs to know
        ' which one changed.
        AddHandler Canvas.SelectedIndexChanged, AddressOf Edited
        AddHandler Grid.OrientationChanged, AddressOf Edited
        AddHandler Wrapping.CheckedChanged, AddressOf Edited
        AddHandler Whole.CheckedChanged, AddressOf Edited
        AddHandler Plain.CheckedChanged, AddressOf Edited
        AddHandler Gradient.CheckedChanged, AddressOf Edited
        AddHandler Space.ValueChanged, AddressOf Edited
        ' The swatches don't feed Edited directly; they open a colour dialog first.
        AddHandler Swatch1.Click, Sub() Choose(1)
        AddHandler Swatch2.Click, Sub() Choose(2)
    End Sub

    Private Shared Function Heading(ByVal Words As String) As Label
        Return New Label() With {.Text = Words, .AutoSize = True,
            .Font = New Font(SystemFonts.DefaultFont, FontStyle.Bold),
            .Margin = New Padding(0, 12, 0, 3)}
    End Function

    Public Sub Bind(ByVal Look As MemeLook)
        Binding = True
        Try
            Look_ = Look
            ' Match by the shape's name, not by its position in the list.
            Dim Index_ As Integer = 0
            For I As Integer = 0 To Shapes.GetLength(0) - 1
                ' An unknown or empty name leaves Index_ at 0, so the canvas falls back to "tall".
                If Shapes(I, 0) = Look.Canvas Then Index_ = I
            Next
            Canvas.SelectedIndex = Index_
            Grid.Orientation = CType(Look.Pos, Orientations)
            Wrapping.Checked = Look.Wrap
            Whole.Checked = Look.Whole
            ' No background has no field of its own; it is stored as an empty Color1.
            Plain.Checked = (Look.Color1 = "")
            Gradient.Checked = Look.Gradient
            ' A TrackBar throws when given a value outside its range, so the margin is clamped
            ' first: 150 becomes 100 and -5 becomes 0.
            Space.Value = Math.Max(0, Math.Min(100, Look.Margin))
            Paint_(Swatch1, Look.Color1)
            Paint_(Swatch2, Look.Color2)
            ' Enable reads the checkboxes just set, so it must come after them.
            Enable()
        Finally
            ' In Finally, so a throwing control cannot leave Edited switched off for good.
            Binding = False
        End Try
    End Sub

    ' Greys out what does not apply for the choices made. In the middle column there is
    ' no side to wrap from. The whole picture is a kind of background, and wrapping out
    ' of it makes no sense.
    Private Sub Enable()
        Dim Art As Boolean = Look_.ArtTransparent
        Dim Words As Boolean = Look_.WordsOnly()
        ' Column is the orientation value mod 3: 4 gives 1, the middle column, where wrapping is
        ' greyed out, while 5 gives 2.
        Dim Column As Integer = CInt(Grid.Orientation) Mod 3
        Wrapping.Enabled = Art AndAlso Column <> 1
        ' The margin only counts when the words actually flow round the cut-out.
        Space.Enabled = Art AndAlso Wrapping.Checked AndAlso Wrapping.Enabled
        Whole.Enabled = Not Art AndAlso Not Words
        Plain.Enabled = Art OrElse Whole.Checked OrElse Words
        ' Each swatch depends on the control above it: the second swatch only applies with a
        ' gradient, and both are off when there is no background.
        Swatch1.Enabled = Plain.Enabled AndAlso Not Plain.Checked
        Swatch2.Enabled = Swatch1.Enabled AndAlso Gradient.Checked
        Gradient.Enabled = Swatch1.Enabled
        ' Words-only is tested first, so it wins over the picture cases.
        If Words Then
            Note.Text = "Words alone: a color or a gradient behind them."
        ElseIf Not Art Then
            Note.Text = "A picture with nothing showing through: the words go over it."
        ElseIf Wrapping.Enabled Then
            Note.Text = "A cut-out: the words can flow round its outline from the side."
        Else
            Note.Text = "A cut-out, with the words in the middle column: they go over it, not round it."
        End If
    End Sub

    Private Shared Sub Paint_(ByVal Swatch As Button, ByVal Hex As String)
        Try
            ' ColorTranslator.FromHtml throws on text it can't read, so a bad value shows as the
            ' plain control colour, the same as an empty one.
            Swatch.BackColor = If(Hex = "", SystemColors.Control, ColorTranslator.FromHtml(Hex))
        Catch Ex As Exception
            Swatch.BackColor = SystemColors.Control
        End Try
    End Sub

    Private Sub Choose(ByVal Which As Integer)
        Using Dialog As New ColorDialog() With {.FullOpen = True}
            ' Starts the dialog at the current colour; a stored value that can't be read is
            ' ignored and the dialog keeps its default.
            Dim Old As String = If(Which = 1, Look_.Color1, Look_.Color2)
            Try
                If Old <> "" Then Dialog.Color = ColorTranslator.FromHtml(Old)
            Catch Ex As Exception
            End Try
            ' Cancelling leaves the look untouched and raises nothing.
            If Dialog.ShowDialog(FindForm()) <> DialogResult.OK Then Return
            ' Lowercase six-digit hex with alpha dropped, e.g. R 31, G 78, B 121 gives "#1f4e79".
            Dim Picked As String = "#" & Dialog.Color.R.ToString("x2") & Dialog.Color.G.ToString("x2") & Dialog.Color.B.ToString("x2")
            If Which = 1 Then Look_.Color1 = Picked Else Look_.Color2 = Picked
            ' Picking a colour means wanting a background, so No background is cleared.
            Plain.Checked = False
            Paint_(Swatch1, Look_.Color1)
            Paint_(Swatch2, Look_.Color2)
            ' Called directly so the new colour is reported even when No background was already
            ' clear and no CheckedChanged fired.
            Edited(Me, EventArgs.Empty)
        End Using
    End Sub

    Private Sub Edited(ByVal sender As Object, ByVal e As EventArgs)
        If Binding Then Return
        ' SelectedIndex is -1 when nothing is selected, which maps to row 0.
        Look_.Canvas = Shapes(Math.Max(0, Canvas.SelectedIndex), 0)
        Look_.Pos = CInt(Grid.Orientation)
        Look_.Wrap = Wrapping.Checked
        Look_.Whole = Whole.Checked
        Look_.Gradient = Gradient.Checked
        Look_.Margin = Space.Value
        If Plain.Checked Then
            ' Only Color1 is cleared; Color2 is kept for when a background is turned back on.
            Look_.Color1 = ""
        ElseIf Look_.Color1 = "" Then
            ' A background needs a colour: the earlier choice if there was one, if not blue.
            Dim Choices As MemeChoices = MemeMemory.Choices()
            ' The remembered colours are used only when the stored choices have Colors set and the
            ' value is not empty.
            Look_.Color1 = If(Choices.Colors AndAlso Choices.Color1 <> "", Choices.Color1, "#1f4e79")
            If Look_.Color2 = "" Then Look_.Color2 = If(Choices.Colors AndAlso Choices.Color2 <> "", Choices.Color2, "#8cc0ee")
        End If
        Paint_(Swatch1, Look_.Color1)
        Paint_(Swatch2, Look_.Color2)
        Enable()
        ' The look is passed after Enable and the repaint, so a listener sees the same state as
        ' the panel.
        RaiseEvent LookChanged(Look_)
    End Sub

End Class
