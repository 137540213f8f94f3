Partial Public NotInheritable Class PitchDialog
    Private ReadOnly val_Semitones As New NumericUpDown With {
        .Width = 64, .Minimum = -24, .Maximum = 24,
        .TextAlign = HorizontalAlignment.Right
    }
    Private ReadOnly val_Cents As New NumericUpDown With {
        .Width = 64, .Minimum = -99, .Maximum = 99,
        .TextAlign = HorizontalAlignment.Right
    }
    Private ReadOnly chk_KeepVoice As New CheckBox With {
        .Text = "Keep the voice's character", .AutoSize = True
    }
    Private ReadOnly lbl_Said As New Label With {
        .AutoSize = True, .ForeColor = SystemColors.GrayText
    }
    Private ReadOnly cmd_OK As New Button With {
        .Text = "Shift", .DialogResult = DialogResult.OK,
        .AutoSize = True, .MinimumSize = New Drawing.Size(80, 0)
    }
    Private ReadOnly cmd_Cancel As New Button With {
        .Text = "Cancel", .DialogResult = DialogResult.Cancel,
        .AutoSize = True, .MinimumSize = New Drawing.Size(80, 0)
    }
    Private ReadOnly Hints As New ToolTip With {.ShowAlways = True}
End Class
