''' <summary>Asks how much higher or lower a clip is to sound, in
''' semitones and cents (a cent is a hundredth of a semitone), and
''' whether a voice in it should keep its character.</summary>
<System.ComponentModel.DesignerCategory("Code")>
Partial Public NotInheritable Class PitchDialog
    Inherits Form
    ''' <summary>
    ''' Shared by every dialog shown in the process, so each new dialog opens with the last choice
    ''' confirmed with OK. It is written only on OK, even when that choice moves nothing.
    ''' </summary>
    Private Shared Last As New PitchChoice

    ''' <summary>The way pitch is asked of the user. By default it is
    ''' this dialog; a host may set it to one of its own.</summary>
    Public Shared Property Asker As Func(Of IWin32Window, String, PitchChoice) = AddressOf Asked

    ''' <summary>
    ''' The default Asker. It returns Nothing both when the user cancels and when the confirmed
    ''' choice has an Amount of zero, so a caller needs only one check before shifting.
    ''' </summary>
    Private Shared Function Asked(Owner As IWin32Window, ClipName As String) As PitchChoice
        ' The values are read from the controls inside the Using block, before the form is
        ' disposed at End Using.
        Using One As New PitchDialog(ClipName)
            If One.ShowDialog(Owner) <> DialogResult.OK Then
                Return Nothing
            End If
            ' Convert.ToInt32 on a Decimal rounds to the nearest whole number, with ties going to
            ' the even one: 2.5 becomes 2 and 3.5 becomes 4.
            Dim Choice As New PitchChoice With {
                .Semitones = Convert.ToInt32(One.val_Semitones.Value),
                .Cents = Convert.ToInt32(One.val_Cents.Value),
                .KeepVoice = One.chk_KeepVoice.Checked
            }
            ' This is stored before the zero test, so a zero choice still becomes the starting
            ' point next time.
            Last = Choice
            Return If(Choice.Amount = 0R, Nothing, Choice)
        End Using
    End Function

    Private Sub New(ClipName As String)
        Text = "Pitch Shift"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        AutoScaleMode = AutoScaleMode.Font
        Font = New Drawing.Font("Segoe UI", 9)
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        AcceptButton = cmd_OK
        CancelButton = cmd_Cancel

        ' Setting Value outside Minimum..Maximum throws ArgumentOutOfRangeException, so the
        ' remembered number is clamped first. For example, a remembered 30 with a Maximum of 24
        ' opens at 24.
        val_Semitones.Value = Math.Max(val_Semitones.Minimum,
            Math.Min(val_Semitones.Maximum, Last.Semitones))
        val_Cents.Value = Math.Max(val_Cents.Minimum,
            Math.Min(val_Cents.Maximum, Last.Cents))
        chk_KeepVoice.Checked = Last.KeepVoice

        ' There are three auto-sized columns: caption, spinner and gray hint. Rows 0 to 5 hold the
        ' prompt, semitones, cents, checkbox, description and buttons.
        Dim Body As New TableLayoutPanel With {
            .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Padding = New Padding(12), .ColumnCount = 3, .Dock = DockStyle.Fill
        }
        For n = 1 To 3
            Body.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        Next
        Dim Ask As New Label With {
            .Text = "Make " & ClipName & " higher or lower, keeping its length:",
            .AutoSize = True, .MaximumSize = New Drawing.Size(360, 0),
            .Margin = New Padding(0, 0, 0, 10)
        }
        Body.Controls.Add(Ask, 0, 0)
        Body.SetColumnSpan(Ask, 3)
        Body.Controls.Add(New Label With {
            .Text = "Semitones", .AutoSize = True, .Margin = New Padding(0, 6, 12, 0)
        }, 0, 1)
        Body.Controls.Add(val_Semitones, 1, 1)
        Body.Controls.Add(New Label With {
            .Text = "12 is an octave; below 0 is lower", .AutoSize = True,
            .ForeColor = SystemColors.GrayText, .Margin = New Padding(8, 6, 0, 0)
        }, 2, 1)
        Body.Controls.Add(New Label With {
            .Text = "Cents", .AutoSize = True, .Margin = New Padding(0, 6, 12, 0)
        }, 0, 2)
        Body.Controls.Add(val_Cents, 1, 2)
        Body.Controls.Add(New Label With {
            .Text = "hundredths of a semitone, for tuning", .AutoSize = True,
            .ForeColor = SystemColors.GrayText, .Margin = New Padding(8, 6, 0, 0)
        }, 2, 2)
        chk_KeepVoice.Margin = New Padding(0, 10, 0, 0)
        Body.Controls.Add(chk_KeepVoice, 0, 3)
        Body.SetColumnSpan(chk_KeepVoice, 3)
        lbl_Said.Margin = New Padding(0, 8, 0, 0)
        Body.Controls.Add(lbl_Said, 0, 4)
        Body.SetColumnSpan(lbl_Said, 3)
        Dim Buttons As New FlowLayoutPanel With {
            .FlowDirection = FlowDirection.RightToLeft, .AutoSize = True,
            .Anchor = AnchorStyles.Right, .Margin = New Padding(0, 10, 0, 0)
        }
        ' With RightToLeft flow, Cancel is added first and sits at the right edge, with OK to its
        ' left. The TabIndex values below still put OK first in tab order.
        Buttons.Controls.Add(cmd_Cancel)
        Buttons.Controls.Add(cmd_OK)
        cmd_OK.TabIndex = 0
        cmd_Cancel.TabIndex = 1
        Body.Controls.Add(Buttons, 0, 5)
        Body.SetColumnSpan(Buttons, 3)
        Controls.Add(Body)

        Hints.SetToolTip(val_Semitones,
            "Semitones: How far up (above 0) or down (below 0) " &
            "to move the pitch; 12 is an octave")
        Hints.SetToolTip(val_Cents,
            "Cents: Hundredths of a semitone more, up or down, to tune a " &
            "recording that is a little sharp or flat")
        Hints.SetToolTip(chk_KeepVoice,
            "Keep the voice's character: A voice moved up still sounds like " &
            "the same person, not a chipmunk. Clear it for instruments, or " &
            "for the chipmunk")
        Hints.SetToolTip(cmd_OK,
            "Shift: Make a shifted copy of the clip's sound in the project, " &
            "and play that instead. It can be undone.")
        Hints.SetToolTip(cmd_Cancel,
            "Cancel: Leave the clip as it is")

        ' Only the spinners trigger a new description, because the checkbox changes neither the
        ' text nor whether OK is enabled.
        AddHandler val_Semitones.ValueChanged, Sub() Described()
        AddHandler val_Cents.ValueChanged, Sub() Described()
        ' Runs once now, so the label and OK match the preloaded values before the dialog appears.
        Described()
    End Sub

    ''' <summary>Describes the chosen shift in plain words and allows
    ''' Shift only when there is something to move.</summary>
    Private Sub Described()
        ' KeepVoice is left unset, so the description and the OK state follow the two spinners
        ' alone.
        Dim Choice As New PitchChoice With {
            .Semitones = Convert.ToInt32(val_Semitones.Value),
            .Cents = Convert.ToInt32(val_Cents.Value)
        }
        lbl_Said.Text = If(Choice.Amount = 0R, "Choose how far to move it.",
            "It will sound " & Choice.Said() & ", as long as it is now.")
        ' Keeps a zero shift from being confirmed here; Asked still checks Amount again.
        cmd_OK.Enabled = Choice.Amount <> 0R
    End Sub
End Class
