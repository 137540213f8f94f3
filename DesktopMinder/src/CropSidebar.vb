Imports System.ComponentModel
Imports FenreVel

''' <summary>The pane on the picture sidebar that crops: a list of crop shapes, the check of scaling to a size, and the Crop button. Its crop does not carry out here but tells its host what to cut and the size to make it, and the host does so.</summary>
Partial Public NotInheritable Class CropSidebar
   ''' <summary>Raised when a shape is picked, with the shape that is taken and the size the picture is scaled to, which is empty when it is not scaled.</summary>
   Public Event Chosen(Shape As CropShape, ScaleTo As Size)
   ''' <summary>The asking happens when the Crop button is pressed.</summary>
   Public Event CropAsked()

   ' And quiet the members while they are set in place for the picture in the beholding.
   Private Quiet As Boolean

   Public Sub New()
      Font = New Font("Segoe UI", 9)
      Dock = DockStyle.Fill
      ' And fill the list with the shapes save the derived Current Aspect for the beholding.
      For Each Entry As String In ConvertPlan.Shapes
         If Entry <> "Current Aspect" Then Shapes.Items.Add(Entry)
      Next
      ' And arrange the pane as the toolbox of a program.
      Dim Panel = New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .Padding = New Padding(8)}
      Panel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
      Panel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
      Panel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
      Panel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
      Panel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
      Panel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
      Panel.Controls.Add(New Label With {.Text = "Crop to a shape", .AutoSize = True, .Font = New Font("Segoe UI Semibold", 10), .Margin = New Padding(0, 0, 0, 6)}, 0, 0)
      Panel.Controls.Add(Shapes, 0, 1)
      Panel.Controls.Add(Scaling, 0, 2)
      Dim Size As FlowLayoutPanel = New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False}
      Size.Controls.Add(New Label With {.Text = "Fixed size:", .AutoSize = True, .Margin = New Padding(0, 6, 6, 0)})
      Size.Controls.AddRange({FixedW, New Label With {.Text = "x", .AutoSize = True, .Margin = New Padding(2, 6, 2, 0)}, FixedH})
      Panel.Controls.Add(Size, 0, 3)
      Panel.Controls.Add(Hint, 0, 4)
      Panel.Controls.Add(Crop, 0, 5)
      Controls.Add(Panel)
      Tips.SetToolTip(Shapes, "Choose a shape and a frame of it is laid on the picture. Drag the frame into place, then press Enter.")
      Tips.SetToolTip(Scaling, "After cropping to a pixel size or a preset, make the picture exactly that size.")
      Tips.SetToolTip(Crop, "Cut the picture down to the frame. Enter does the same.")
      Hint.Text = "Choose a shape, drag the frame into place, then press Enter."
      AddHandler Shapes.SelectedIndexChanged, AddressOf Shapes_SelectedIndexChanged
      AddHandler Shapes.MouseUp, AddressOf Shapes_MouseUp
      AddHandler Scaling.CheckedChanged, AddressOf Scaling_CheckedChanged
      AddHandler FixedW.ValueChanged, AddressOf FixedW_ValueChanged
      AddHandler FixedH.ValueChanged, AddressOf FixedH_ValueChanged
      AddHandler Crop.Click, AddressOf Crop_Click
   End Sub

   ' For which the selected entry is named.
   Private Function SelectedText() As String
      Return TryCast(Shapes.SelectedItem, String)
   End Function

   ''' <summary>Sets whether the Crop button is ready for a pressing.</summary>
   <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
   Public WriteOnly Property Framing As Boolean
      Set(Value As Boolean)
         ' Crop starts disabled, and only this setter enables it.
         Crop.Enabled = Value
      End Set
   End Property

   ''' <summary>Picks a shape from its entry, as the form points a derived shape here, and shows the frame of it.</summary>
   Public Sub Choose(Entry As String)
      ' When the entry differs, this raises SelectedIndexChanged and so Picked; the call after
      ' makes sure the frame shows even when the entry was already selected.
      Shapes.SelectedItem = Entry
      Picked()
   End Sub

   ' Interpret the selected entry to a shape and, where fixed, a size, and raise the choosing of it.
   Private Sub Picked()
      If Quiet Then Return
      Dim Text As String = SelectedText()
      ' With nothing selected, no Chosen is raised and the hint stays as it was.
      If Text Is Nothing Then Return
      ' The size boxes run from 1 to 16000, so CInt never overflows and never gives zero.
      Dim Plan = New ConvertPlan With {.Shape = Text, .FixedWidth = CInt(FixedW.Value), .FixedHeight = CInt(FixedH.Value)}
      ' An entry that matches no rule crops freely and unscaled.
      Dim Shape = CropShape.Loose
      Dim Scale = Size.Empty
      If Text = "Free ratio" Then
         Shape = CropShape.Loose
      ElseIf Text = "Fixed Size" Then
         ' Fixed Size crops to the exact size itself, so Scale stays empty whether Scaling is
         ' checked or not.
         Shape = CropShape.OfSize(CInt(FixedW.Value), CInt(FixedH.Value))
      Else
         ' A fixed size or the picture derives, sized as the target is worked out, while ratios fall unscaled.
         Dim Width, Height As Integer
         Dim RatioWidth, RatioHeight As Double
         ' Entries ending in " px" or holding "(" are worked out by the plan; should that fail,
         ' they still get their chance as a ratio below. For a target of 1920 x 1080 the frame
         ' keeps 1920:1080, and with Scaling checked the picture is made 1920 x 1080.
         If (Text.EndsWith(" px") OrElse Text.Contains("(")) AndAlso Plan.Target(100000, 100000, Width, Height) Then
            Shape = CropShape.OfRatio(Width, Height)
            If Scaling.Checked Then Scale = New Size(Width, Height)
         ElseIf CropShape.TryRatio(Text, RatioWidth, RatioHeight) Then
            Shape = CropShape.OfRatio(RatioWidth, RatioHeight)
         End If
      End If
      Hint.Text = If(Scale.IsEmpty, "Drag the frame into place, then press Enter.", "Drag the frame into place, then press Enter. The picture is then made " & Scale.Width & " x " & Scale.Height & ".")
      RaiseEvent Chosen(Shape, Scale)
   End Sub

   ''' <summary>Builds the sliding sidebar of the picture tools: a panel for each of the given tools, the Selecting, the Exposing, the Coloring and the Seaming, and last the pane for cropping; the sidebar starts hidden and collapsed.</summary>
   Public Shared Function Pullout(Panel As CropSidebar, Optional ByVal Selecting As Control = Nothing, Optional ByVal Exposing As Control = Nothing, Optional ByVal Coloring As Control = Nothing, Optional ByVal Seaming As Control = Nothing) As SlideBox
      Dim Pull = New SlideBox With {.Edge = SlideBox.Edges.Right, .Dock = DockStyle.Right, .PanelExtent = 300, .Visible = False, .AccessibleName = "Picture tools"}
      If Selecting IsNot Nothing Then Pull.AddPanel("Select", False).Controls.Add(Selecting)
      If Exposing IsNot Nothing Then Pull.AddPanel("Exposure", False).Controls.Add(Exposing)
      If Coloring IsNot Nothing Then Pull.AddPanel("Colors", False).Controls.Add(Coloring)
      If Seaming IsNot Nothing Then Pull.AddPanel("Seamless", False).Controls.Add(Seaming)
      ' Tools given as Nothing get no panel, and Crop always comes last.
      Pull.AddPanel("Crop", False).Controls.Add(Panel)
      Pull.Collapse()
      Return Pull
   End Function

   Private Sub Shapes_SelectedIndexChanged()
      Picked()
   End Sub

   Private Sub Shapes_MouseUp(Sender As Object, e As MouseEventArgs)
      ' Releasing the mouse over an entry picks it again, so clicking the entry already selected
      ' lays its frame anew; a click below the last entry gives -1 and does nothing. A click on a
      ' new entry raises Chosen twice, once here and once from the change of selection.
      If Shapes.IndexFromPoint(e.Location) >= 0 Then Picked()
   End Sub

   Private Sub Scaling_CheckedChanged()
      Picked()
   End Sub

   Private Sub FixedW_ValueChanged()
      ' Only Fixed Size reads the size boxes directly, so other entries are not picked again on a
      ' change.
      If SelectedText() = "Fixed Size" Then Picked()
   End Sub

   Private Sub FixedH_ValueChanged()
      If SelectedText() = "Fixed Size" Then Picked()
   End Sub

   Private Sub Crop_Click()
      RaiseEvent CropAsked()
   End Sub

End Class
