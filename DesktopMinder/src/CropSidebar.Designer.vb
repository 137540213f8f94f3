<Global.System.ComponentModel.DesignerCategory("Code")> _
Partial Class CropSidebar
    Inherits System.Windows.Forms.UserControl

   Private ReadOnly Shapes As ListBox = New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}
   Private ReadOnly Scaling As CheckBox = New CheckBox With {.Text = "Scale to the size", .AutoSize = True, .Checked = True}
   Private ReadOnly FixedW As NumericUpDown = New NumericUpDown With {.Minimum = 1, .Maximum = ConvertPlan.LargestSide, .Value = 1080, .Width = 64}
   Private ReadOnly FixedH As NumericUpDown = New NumericUpDown With {.Minimum = 1, .Maximum = ConvertPlan.LargestSide, .Value = 1080, .Width = 64}
   Private ReadOnly Hint As Label = New Label With {.AutoSize = True, .MaximumSize = New Size(270, 0), .ForeColor = SystemColors.GrayText}
   Private ReadOnly Crop As Button = New Button With {.Text = "Crop", .AutoSize = True, .MinimumSize = New Size(90, 0), .Enabled = False}
   Private ReadOnly Tips As ToolTip = New ToolTip

   Protected Overrides Sub Dispose(disposing As Boolean)
      If disposing Then Tips.Dispose()
      MyBase.Dispose(disposing)
   End Sub

End Class
