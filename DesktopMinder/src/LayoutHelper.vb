''' <summary>
''' Lays out rows from the top down. Each Position call places its controls on the current row, adds
''' them to the collection, then moves CurrentY down by the tallest control plus Padding.
''' </summary>
Public Class LayoutHelper

    Private Controls As System.Windows.Forms.Control.ControlCollection
    Private TotalWidth As Integer
    Private Col1x As Integer
    Private Col2x As Integer
    Private Col3x As Integer
    Private Padding As Integer
    Private Col1w As Integer
    Private Col2w As Integer
    Private Col3w As Integer
    Private CurrentY As Integer

    ''' <summary>
    ''' Enters the initial values.
    ''' </summary>
    ''' <param name="Controls">The form's controls. As that Forms.Control.ControlCollection </param>
    ''' <param name="StartingY">The starting height. As Integer</param>
    ''' <param name="TotalWidth">The total width. As Integer </param>
    ''' <param name="Column1x">The first column x location. As Integer </param>
    ''' <param name="Column2x">The second column x location. As Integer </param>
    ''' <param name="Column3x">The third column x location. As Integer </param>
    ''' <param name="Padding">The padding. As Integer </param>
    Public Sub New(ByRef Controls As System.Windows.Forms.Control.ControlCollection,
                   ByVal StartingY As Integer,
                   ByVal TotalWidth As Integer,
                   ByVal Column1x As Integer,
                   ByVal Column2x As Integer,
                   ByVal Column3x As Integer,
                   ByVal Padding As Integer)
        Me.Controls = Controls
        Me.TotalWidth = TotalWidth
        Me.Col1x = Column1x
        Me.Col2x = Column2x
        Me.Col3x = Column3x
        Me.Padding = Padding
        ' For example, with TotalWidth 400, Column1x 10, Column2x 120, Column3x 320 and Padding 5,
        ' the widths are 105, 275 and 80. The third column has no padding taken off, so it runs to
        ' TotalWidth.
        Me.Col1w = Col2x - Col1x - Padding
        Me.Col2w = TotalWidth - Col2x - Padding
        Me.Col3w = TotalWidth - Col3x
        Me.CurrentY = StartingY
    End Sub

    ''' <summary>
    ''' Positions a label and a control.
    ''' </summary>
    ''' <param name="Label">The label being placed. As Forms.Label </param>
    ''' <param name="Control">The control being placed. As Forms.Control </param>
    ''' <param name="AspectRatio">An optional aspect ratio to make the height equal to the width, times this amount. As Double </param>
    Public Sub Position(ByVal Label As System.Windows.Forms.Label,
                        ByVal Control As System.Windows.Forms.Control,
                        Optional ByVal AspectRatio As Double = 0)
        ' The label sits 2 pixels below the row top, while the input sits on the row top.
        Label.Location = New Point(Col1x, CurrentY + 2)
        Label.Width = Col1w
        Control.Location = New Point(Col2x, CurrentY)
        Control.Width = Col2w
        ' Zero keeps the control's own height. Otherwise height is width times ratio: 275 * 0.5 =
        ' 137.5, which CInt rounds to 138.
        If AspectRatio <> 0 Then
            Control.Height = CInt(Control.Width * AspectRatio)
        End If
        ' The row advances by the taller of the two controls, so the next row never overlaps this
        ' one.
        CurrentY += Math.Max(Label.Height, Control.Height) + Padding
        Controls.Add(Label)
        Controls.Add(Control)
    End Sub

    ''' <summary>
    ''' Positions a label, textbox, and button.
    ''' </summary>
    ''' <param name="Label">The label. As Forms.Label </param>
    ''' <param name="Control">The control. As Forms.Control </param>
    ''' <param name="Button">The button. As Forms.Button </param>
    Public Sub Position(ByVal Label As System.Windows.Forms.Label,
                        ByVal Control As System.Windows.Forms.Control,
                        ByVal Button As System.Windows.Forms.Button)
        Label.Location = New Point(Col1x, CurrentY + 2)
        Label.Width = Col1w
        Control.Location = New Point(Col2x, CurrentY)
        ' The input gives up room for the button and one gap. With the widths above it gets 275 -
        ' 5 - 80 = 190.
        Control.Width = Col2w - Padding - Col3w
        Button.Location = New Point(Col3x, CurrentY)
        Button.Width = Col3w
        CurrentY += Math.Max(Math.Max(Label.Height, Control.Height), Button.Height) + Padding
        Controls.Add(Label)
        Controls.Add(Control)
        Controls.Add(Button)
    End Sub

    ''' <summary>
    ''' Positions a button.
    ''' </summary>
    ''' <param name="Button">The button. As Forms.Button </param>
    Public Sub Position(ByVal Button As System.Windows.Forms.Button)
        ' A lone button goes in the third column and advances by its own height only.
        Button.Location = New Point(Col3x, CurrentY)
        Button.Width = Col3w
        CurrentY += Button.Height + Padding
        Controls.Add(Button)
    End Sub

    ''' <summary>
    ''' Calculates an aspect ratio for resizing.
    ''' </summary>
    ''' <param name="Width">The currently known width. As Integer </param>
    ''' <param name="Height">The currently known height. As Integer </param>
    ''' <returns>The aspect ratio. As Double </returns>
    Public Shared Function CalculateAspectRatio(ByVal Width As Integer,
                                                ByVal Height As Integer) As Double
        ' The result is height over width, the factor Position multiplies width by. For example,
        ' 300 wide by 150 high gives 0.5.
        If Width <> 0 Then
            Return Height / Width
        Else
            Throw New ArgumentException("Width cannot be zero.")
        End If
    End Function

End Class
