Partial Friend NotInheritable Class SelectSidebar
  Inherits UserControl

  Private ReadOnly Heading As New Label With {.AutoSize = True, .Font = New Font("Segoe UI Semibold", 10.0F), .Margin = New Padding(0, 8, 0, 2)}
  Private ReadOnly Hint As New Label With {.AutoSize = True, .MaximumSize = New Size(270, 0), .ForeColor = SystemColors.GrayText, .Margin = New Padding(0, 0, 0, 6)}
  Private ReadOnly ModeRow As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Margin = New Padding(0, 0, 0, 4)}
  Private ReadOnly SizeRow As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Margin = New Padding(0, 0, 0, 4)}
  Private ReadOnly SizeBar As New TrackBar With {.Minimum = 4, .Maximum = 400, .Value = 28, .TickStyle = TickStyle.None, .SmallChange = 1, .LargeChange = 10, .Width = 170, .AutoSize = False, .Height = 24}
  Private ReadOnly SizeText As New Label With {.AutoSize = True, .Margin = New Padding(6, 6, 0, 0)}
  Private ReadOnly Everything As Button = Made("Select All")
  Private ReadOnly Invert As Button = Made("Invert Selection")
  Private ReadOnly Deselect As Button = Made("Deselect")
  Private ReadOnly RefineHead As New Label With {.AutoSize = True, .Cursor = Cursors.Hand, .Font = New Font("Segoe UI Semibold", 9.5F), .Margin = New Padding(0, 10, 0, 4)}
  Private ReadOnly RefineBody As New FlowLayoutPanel With {.AutoSize = True, .FlowDirection = FlowDirection.TopDown, .WrapContents = False}
  Private ReadOnly Grow As Button = Made("Grow...")
  Private ReadOnly Shrink As Button = Made("Shrink...")
  Private ReadOnly Soften As Button = Made("Soften the Edge...")
  Private ReadOnly Tips As New ToolTip

  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing Then Tips.Dispose()
    MyBase.Dispose(disposing)
  End Sub

End Class
