<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class TransportBar
    Inherits System.Windows.Forms.UserControl

    'Dispose
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then Tips.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.Seek = New FenreVel.Rail()
        Me.Clock = New System.Windows.Forms.Label()
        Me.Rewind = New System.Windows.Forms.Button()
        Me.Knob = New System.Windows.Forms.Button()
        Me.Forward = New System.Windows.Forms.Button()
        Me.Words = New System.Windows.Forms.Button()
        Me.Horn = New System.Windows.Forms.Button()
        Me.Loudness = New FenreVel.Rail()
        Me.Wide = New System.Windows.Forms.Button()
        Me.StepBack = New System.Windows.Forms.Button()
        Me.StepForward = New System.Windows.Forms.Button()
        Me.Loop_ = New System.Windows.Forms.Button()
        Me.Previous = New System.Windows.Forms.Button()
        Me.Next_ = New System.Windows.Forms.Button()
        Me.Mix = New System.Windows.Forms.Button()
        Me.Bin = New System.Windows.Forms.Button()
        Me.Restart = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Seek
        '
        Me.Seek.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Seek.Location = New System.Drawing.Point(8, 6)
        Me.Seek.Name = "Seek"
        Me.Seek.Size = New System.Drawing.Size(192, 20)
        Me.Seek.TabIndex = 0
        '
        'Clock
        '
        Me.Clock.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Clock.Font = New System.Drawing.Font("Segoe UI", 7.5!)
        Me.Clock.ForeColor = System.Drawing.Color.Gainsboro
        Me.Clock.Location = New System.Drawing.Point(208, 9)
        Me.Clock.Name = "Clock"
        Me.Clock.Size = New System.Drawing.Size(84, 14)
        Me.Clock.TabIndex = 1
        Me.Clock.Text = "0:00 / 0:00"
        Me.Clock.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Rewind
        '
        Me.Rewind.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Rewind.BackColor = System.Drawing.Color.Transparent
        Me.Rewind.FlatAppearance.BorderSize = 0
        Me.Rewind.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Rewind.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(48, Byte), Integer), CType(CType(48, Byte), Integer), CType(CType(48, Byte), Integer))
        Me.Rewind.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Rewind.Image = Global.FenreVel.My.Resources.Resources.button_rewind
        Me.Rewind.Location = New System.Drawing.Point(96, 28)
        Me.Rewind.Name = "Rewind"
        Me.Rewind.Size = New System.Drawing.Size(32, 32)
        Me.Rewind.TabIndex = 2
        Me.Rewind.TabStop = False
        Me.Rewind.UseVisualStyleBackColor = False
        '
        'Knob
        '
        Me.Knob.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Knob.BackColor = System.Drawing.Color.Transparent
        Me.Knob.FlatAppearance.BorderSize = 0
        Me.Knob.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Knob.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(48, Byte), Integer), CType(CType(48, Byte), Integer), CType(CType(48, Byte), Integer))
        Me.Knob.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Knob.Image = Global.FenreVel.My.Resources.Resources.button_play
        Me.Knob.Location = New System.Drawing.Point(134, 28)
        Me.Knob.Name = "Knob"
        Me.Knob.Size = New System.Drawing.Size(32, 32)
        Me.Knob.TabIndex = 3
        Me.Knob.TabStop = False
        Me.Knob.UseVisualStyleBackColor = False
        '
        'Forward
        '
        Me.Forward.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Forward.BackColor = System.Drawing.Color.Transparent
        Me.Forward.FlatAppearance.BorderSize = 0
        Me.Forward.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Forward.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(48, Byte), Integer), CType(CType(48, Byte), Integer), CType(CType(48, Byte), Integer))
        Me.Forward.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Forward.Image = Global.FenreVel.My.Resources.Resources.button_fast_forward
        Me.Forward.Location = New System.Drawing.Point(172, 28)
        Me.Forward.Name = "Forward"
        Me.Forward.Size = New System.Drawing.Size(32, 32)
        Me.Forward.TabIndex = 4
        Me.Forward.TabStop = False
        Me.Forward.UseVisualStyleBackColor = False
        '
        'Words
        '
        Me.Words.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Words.BackColor = System.Drawing.Color.Transparent
        Me.Words.Enabled = False
        Me.Words.FlatAppearance.BorderSize = 0
        Me.Words.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Words.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(48, Byte), Integer), CType(CType(48, Byte), Integer), CType(CType(48, Byte), Integer))
        Me.Words.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Words.Image = Global.FenreVel.My.Resources.Resources.button_captions
        Me.Words.Location = New System.Drawing.Point(132, 64)
        Me.Words.Name = "Words"
        Me.Words.Size = New System.Drawing.Size(32, 32)
        Me.Words.TabIndex = 5
        Me.Words.TabStop = False
        Me.Words.UseVisualStyleBackColor = False
        '
        'Horn
        '
        Me.Horn.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Horn.BackColor = System.Drawing.Color.Transparent
        Me.Horn.FlatAppearance.BorderSize = 0
        Me.Horn.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Horn.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(48, Byte), Integer), CType(CType(48, Byte), Integer), CType(CType(48, Byte), Integer))
        Me.Horn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Horn.Image = Global.FenreVel.My.Resources.Resources.button_mute
        Me.Horn.Location = New System.Drawing.Point(170, 64)
        Me.Horn.Name = "Horn"
        Me.Horn.Size = New System.Drawing.Size(32, 32)
        Me.Horn.TabIndex = 6
        Me.Horn.TabStop = False
        Me.Horn.UseVisualStyleBackColor = False
        '
        'Loudness
        '
        Me.Loudness.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Loudness.Filled = System.Drawing.Color.FromArgb(CType(CType(150, Byte), Integer), CType(CType(150, Byte), Integer), CType(CType(150, Byte), Integer))
        Me.Loudness.Grip = True
        Me.Loudness.Location = New System.Drawing.Point(206, 70)
        Me.Loudness.Name = "Loudness"
        Me.Loudness.Size = New System.Drawing.Size(52, 20)
        Me.Loudness.Slides = True
        Me.Loudness.TabIndex = 7
        '
        'Wide
        '
        Me.Wide.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Wide.BackColor = System.Drawing.Color.Transparent
        Me.Wide.FlatAppearance.BorderSize = 0
        Me.Wide.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Wide.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(48, Byte), Integer), CType(CType(48, Byte), Integer), CType(CType(48, Byte), Integer))
        Me.Wide.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Wide.Image = Global.FenreVel.My.Resources.Resources.button_fullscreen
        Me.Wide.Location = New System.Drawing.Point(264, 64)
        Me.Wide.Name = "Wide"
        Me.Wide.Size = New System.Drawing.Size(32, 32)
        Me.Wide.TabIndex = 8
        Me.Wide.TabStop = False
        Me.Wide.UseVisualStyleBackColor = False
        '
        'StepBack
        '
        Me.StepBack.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.StepBack.BackColor = System.Drawing.Color.Transparent
        Me.StepBack.FlatAppearance.BorderSize = 0
        Me.StepBack.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.StepBack.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(48, Byte), Integer), CType(CType(48, Byte), Integer), CType(CType(48, Byte), Integer))
        Me.StepBack.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.StepBack.Image = Global.FenreVel.My.Resources.Resources.button_frame_back
        Me.StepBack.Location = New System.Drawing.Point(58, 28)
        Me.StepBack.Name = "StepBack"
        Me.StepBack.Size = New System.Drawing.Size(32, 32)
        Me.StepBack.TabIndex = 9
        Me.StepBack.TabStop = False
        Me.StepBack.UseVisualStyleBackColor = False
        Me.StepBack.Visible = False
        '
        'StepForward
        '
        Me.StepForward.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.StepForward.BackColor = System.Drawing.Color.Transparent
        Me.StepForward.FlatAppearance.BorderSize = 0
        Me.StepForward.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.StepForward.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(48, Byte), Integer), CType(CType(48, Byte), Integer), CType(CType(48, Byte), Integer))
        Me.StepForward.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.StepForward.Image = Global.FenreVel.My.Resources.Resources.button_frame_forward
        Me.StepForward.Location = New System.Drawing.Point(210, 28)
        Me.StepForward.Name = "StepForward"
        Me.StepForward.Size = New System.Drawing.Size(32, 32)
        Me.StepForward.TabIndex = 10
        Me.StepForward.TabStop = False
        Me.StepForward.UseVisualStyleBackColor = False
        Me.StepForward.Visible = False
        '
        'Loop_
        '
        Me.Loop_.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Loop_.BackColor = System.Drawing.Color.Transparent
        Me.Loop_.FlatAppearance.BorderSize = 0
        Me.Loop_.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Loop_.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(48, Byte), Integer), CType(CType(48, Byte), Integer), CType(CType(48, Byte), Integer))
        Me.Loop_.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Loop_.Image = Global.FenreVel.My.Resources.Resources.button_loop_off
        Me.Loop_.Location = New System.Drawing.Point(20, 28)
        Me.Loop_.Name = "Loop_"
        Me.Loop_.Size = New System.Drawing.Size(32, 32)
        Me.Loop_.TabIndex = 11
        Me.Loop_.TabStop = False
        Me.Loop_.UseVisualStyleBackColor = False
        Me.Loop_.Visible = False
        '
        'Previous
        '
        Me.Previous.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Previous.BackColor = System.Drawing.Color.Transparent
        Me.Previous.FlatAppearance.BorderSize = 0
        Me.Previous.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Previous.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(48, Byte), Integer), CType(CType(48, Byte), Integer), CType(CType(48, Byte), Integer))
        Me.Previous.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Previous.Image = Global.FenreVel.My.Resources.Resources.button_skip_back
        Me.Previous.Location = New System.Drawing.Point(58, 28)
        Me.Previous.Name = "Previous"
        Me.Previous.Size = New System.Drawing.Size(32, 32)
        Me.Previous.TabIndex = 12
        Me.Previous.TabStop = False
        Me.Previous.UseVisualStyleBackColor = False
        Me.Previous.Visible = False
        '
        'Next_
        '
        Me.Next_.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Next_.BackColor = System.Drawing.Color.Transparent
        Me.Next_.FlatAppearance.BorderSize = 0
        Me.Next_.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Next_.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(48, Byte), Integer), CType(CType(48, Byte), Integer), CType(CType(48, Byte), Integer))
        Me.Next_.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Next_.Image = Global.FenreVel.My.Resources.Resources.button_skip_forward
        Me.Next_.Location = New System.Drawing.Point(210, 28)
        Me.Next_.Name = "Next_"
        Me.Next_.Size = New System.Drawing.Size(32, 32)
        Me.Next_.TabIndex = 13
        Me.Next_.TabStop = False
        Me.Next_.UseVisualStyleBackColor = False
        Me.Next_.Visible = False
        '
        'Mix
        '
        Me.Mix.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Mix.BackColor = System.Drawing.Color.Transparent
        Me.Mix.FlatAppearance.BorderSize = 0
        Me.Mix.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Mix.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(48, Byte), Integer), CType(CType(48, Byte), Integer), CType(CType(48, Byte), Integer))
        Me.Mix.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Mix.Image = Global.FenreVel.My.Resources.Resources.button_shuffle
        Me.Mix.Location = New System.Drawing.Point(20, 64)
        Me.Mix.Name = "Mix"
        Me.Mix.Size = New System.Drawing.Size(32, 32)
        Me.Mix.TabIndex = 14
        Me.Mix.TabStop = False
        Me.Mix.UseVisualStyleBackColor = False
        Me.Mix.Visible = False
        '
        'Bin
        '
        Me.Bin.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Bin.BackColor = System.Drawing.Color.Transparent
        Me.Bin.FlatAppearance.BorderSize = 0
        Me.Bin.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Bin.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(48, Byte), Integer), CType(CType(48, Byte), Integer), CType(CType(48, Byte), Integer))
        Me.Bin.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Bin.Image = Global.FenreVel.My.Resources.Resources.button_bin
        Me.Bin.Location = New System.Drawing.Point(58, 64)
        Me.Bin.Name = "Bin"
        Me.Bin.Size = New System.Drawing.Size(32, 32)
        Me.Bin.TabIndex = 15
        Me.Bin.TabStop = False
        Me.Bin.UseVisualStyleBackColor = False
        Me.Bin.Visible = False
        '
        'Restart
        '
        Me.Restart.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Restart.BackColor = System.Drawing.Color.Transparent
        Me.Restart.FlatAppearance.BorderSize = 0
        Me.Restart.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Restart.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(48, Byte), Integer), CType(CType(48, Byte), Integer), CType(CType(48, Byte), Integer))
        Me.Restart.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Restart.Image = Global.FenreVel.My.Resources.Resources.button_restart
        Me.Restart.Location = New System.Drawing.Point(58, 28)
        Me.Restart.Name = "Restart"
        Me.Restart.Size = New System.Drawing.Size(32, 32)
        Me.Restart.TabIndex = 16
        Me.Restart.TabStop = False
        Me.Restart.UseVisualStyleBackColor = False
        '
        'TransportBar
        '
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(24, Byte), Integer), CType(CType(24, Byte), Integer))
        Me.Controls.Add(Me.Seek)
        Me.Controls.Add(Me.Clock)
        Me.Controls.Add(Me.Rewind)
        Me.Controls.Add(Me.Knob)
        Me.Controls.Add(Me.Forward)
        Me.Controls.Add(Me.Words)
        Me.Controls.Add(Me.Horn)
        Me.Controls.Add(Me.Loudness)
        Me.Controls.Add(Me.Wide)
        Me.Controls.Add(Me.StepBack)
        Me.Controls.Add(Me.StepForward)
        Me.Controls.Add(Me.Loop_)
        Me.Controls.Add(Me.Previous)
        Me.Controls.Add(Me.Next_)
        Me.Controls.Add(Me.Mix)
        Me.Controls.Add(Me.Bin)
        Me.Controls.Add(Me.Restart)
        Me.ForeColor = System.Drawing.Color.Gainsboro
        Me.Name = "TransportBar"
        Me.Size = New System.Drawing.Size(300, 100)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Seek As Rail
    Friend WithEvents Clock As Label
    Friend WithEvents Rewind As Button
    Friend WithEvents Knob As Button
    Friend WithEvents Forward As Button
    Friend WithEvents Words As Button
    Friend WithEvents Horn As Button
    Friend WithEvents Loudness As Rail
    Friend WithEvents Wide As Button
    Friend WithEvents StepBack As Button
    Friend WithEvents StepForward As Button
    Friend WithEvents Loop_ As Button
    Friend WithEvents Previous As Button
    Friend WithEvents Next_ As Button
    Friend WithEvents Mix As Button
    Friend WithEvents Bin As Button
    Friend WithEvents Restart As Button

End Class
