<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class TrackNumbersDialog
  Inherits System.Windows.Forms.Form

  'Form overrides dispose to clean up the component list.
  <System.Diagnostics.DebuggerNonUserCode()>
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

  'Required by the Windows Form Designer
  Private components As System.ComponentModel.IContainer

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.  
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()>
  Private Sub InitializeComponent()
    TrackGroup = New GroupBox()
    NumberTracks = New CheckBox()
    TrackBeginLabel = New Label()
    TrackBegin = New NumericUpDown()
    TrackTotal = New CheckBox()
    TrackCount = New NumericUpDown()
    TrackZeros = New CheckBox()
    TrackDigits = New NumericUpDown()
    DiscGroup = New GroupBox()
    NumberDiscs = New CheckBox()
    DiscBeginLabel = New Label()
    DiscBegin = New NumericUpDown()
    DiscTotal = New CheckBox()
    DiscCount = New NumericUpDown()
    DiscZeros = New CheckBox()
    DiscDigits = New NumericUpDown()
    NextDisc = New CheckBox()
    ResetTracks = New CheckBox()
    OK = New Button()
    Cancel = New Button()
    TrackGroup.SuspendLayout()
    CType(TrackBegin, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(TrackCount, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(TrackDigits, System.ComponentModel.ISupportInitialize).BeginInit()
    DiscGroup.SuspendLayout()
    CType(DiscBegin, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(DiscCount, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(DiscDigits, System.ComponentModel.ISupportInitialize).BeginInit()
    SuspendLayout()
    ' 
    ' TrackGroup
    ' 
    TrackGroup.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
    TrackGroup.Controls.Add(NumberTracks)
    TrackGroup.Controls.Add(TrackBeginLabel)
    TrackGroup.Controls.Add(TrackBegin)
    TrackGroup.Controls.Add(TrackTotal)
    TrackGroup.Controls.Add(TrackCount)
    TrackGroup.Controls.Add(TrackZeros)
    TrackGroup.Controls.Add(TrackDigits)
    TrackGroup.Location = New Point(12, 12)
    TrackGroup.Name = "TrackGroup"
    TrackGroup.Size = New Size(356, 118)
    TrackGroup.TabIndex = 0
    TrackGroup.TabStop = False
    ' 
    ' NumberTracks
    ' 
    NumberTracks.AutoSize = True
    NumberTracks.Checked = True
    NumberTracks.CheckState = CheckState.Checked
    NumberTracks.Location = New Point(10, 0)
    NumberTracks.Name = "NumberTracks"
    NumberTracks.Size = New Size(105, 19)
    NumberTracks.TabIndex = 0
    NumberTracks.Text = "Track numbers"
    NumberTracks.UseVisualStyleBackColor = True
    ' 
    ' TrackBeginLabel
    ' 
    TrackBeginLabel.AutoSize = True
    TrackBeginLabel.Location = New Point(28, 30)
    TrackBeginLabel.Name = "TrackBeginLabel"
    TrackBeginLabel.Size = New Size(55, 15)
    TrackBeginLabel.TabIndex = 1
    TrackBeginLabel.Text = "Begin at:"
    ' 
    ' TrackBegin
    ' 
    TrackBegin.Anchor = AnchorStyles.Top Or AnchorStyles.Right
    TrackBegin.Location = New Point(280, 27)
    TrackBegin.Maximum = New Decimal(New Integer() {9999, 0, 0, 0})
    TrackBegin.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
    TrackBegin.Name = "TrackBegin"
    TrackBegin.Size = New Size(64, 23)
    TrackBegin.TabIndex = 2
    TrackBegin.Value = New Decimal(New Integer() {1, 0, 0, 0})
    ' 
    ' TrackTotal
    ' 
    TrackTotal.AutoSize = True
    TrackTotal.Location = New Point(28, 58)
    TrackTotal.Name = "TrackTotal"
    TrackTotal.Size = New Size(170, 19)
    TrackTotal.TabIndex = 3
    TrackTotal.Text = "Save total count of tracks"
    TrackTotal.UseVisualStyleBackColor = True
    ' 
    ' TrackCount
    ' 
    TrackCount.Anchor = AnchorStyles.Top Or AnchorStyles.Right
    TrackCount.Increment = New Decimal(New Integer() {0, 0, 0, 0})
    TrackCount.Location = New Point(280, 56)
    TrackCount.Maximum = New Decimal(New Integer() {99999, 0, 0, 0})
    TrackCount.Name = "TrackCount"
    TrackCount.ReadOnly = True
    TrackCount.Size = New Size(64, 23)
    TrackCount.TabIndex = 4
    TrackCount.TabStop = False
    ' 
    ' TrackZeros
    ' 
    TrackZeros.AutoSize = True
    TrackZeros.Checked = True
    TrackZeros.CheckState = CheckState.Checked
    TrackZeros.Location = New Point(28, 86)
    TrackZeros.Name = "TrackZeros"
    TrackZeros.Size = New Size(242, 19)
    TrackZeros.TabIndex = 5
    TrackZeros.Text = "Leading zeros, to this many digits:"
    TrackZeros.UseVisualStyleBackColor = True
    ' 
    ' TrackDigits
    ' 
    TrackDigits.Anchor = AnchorStyles.Top Or AnchorStyles.Right
    TrackDigits.Location = New Point(280, 84)
    TrackDigits.Maximum = New Decimal(New Integer() {6, 0, 0, 0})
    TrackDigits.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
    TrackDigits.Name = "TrackDigits"
    TrackDigits.Size = New Size(64, 23)
    TrackDigits.TabIndex = 6
    TrackDigits.Value = New Decimal(New Integer() {2, 0, 0, 0})
    ' 
    ' DiscGroup
    ' 
    DiscGroup.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
    DiscGroup.Controls.Add(NumberDiscs)
    DiscGroup.Controls.Add(DiscBeginLabel)
    DiscGroup.Controls.Add(DiscBegin)
    DiscGroup.Controls.Add(DiscTotal)
    DiscGroup.Controls.Add(DiscCount)
    DiscGroup.Controls.Add(DiscZeros)
    DiscGroup.Controls.Add(DiscDigits)
    DiscGroup.Location = New Point(12, 142)
    DiscGroup.Name = "DiscGroup"
    DiscGroup.Size = New Size(356, 118)
    DiscGroup.TabIndex = 1
    DiscGroup.TabStop = False
    ' 
    ' NumberDiscs
    ' 
    NumberDiscs.AutoSize = True
    NumberDiscs.Location = New Point(10, 0)
    NumberDiscs.Name = "NumberDiscs"
    NumberDiscs.Size = New Size(100, 19)
    NumberDiscs.TabIndex = 0
    NumberDiscs.Text = "Disc numbers"
    NumberDiscs.UseVisualStyleBackColor = True
    ' 
    ' DiscBeginLabel
    ' 
    DiscBeginLabel.AutoSize = True
    DiscBeginLabel.Location = New Point(28, 30)
    DiscBeginLabel.Name = "DiscBeginLabel"
    DiscBeginLabel.Size = New Size(55, 15)
    DiscBeginLabel.TabIndex = 1
    DiscBeginLabel.Text = "Begin at:"
    ' 
    ' DiscBegin
    ' 
    DiscBegin.Anchor = AnchorStyles.Top Or AnchorStyles.Right
    DiscBegin.Location = New Point(280, 27)
    DiscBegin.Maximum = New Decimal(New Integer() {999, 0, 0, 0})
    DiscBegin.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
    DiscBegin.Name = "DiscBegin"
    DiscBegin.Size = New Size(64, 23)
    DiscBegin.TabIndex = 2
    DiscBegin.Value = New Decimal(New Integer() {1, 0, 0, 0})
    ' 
    ' DiscTotal
    ' 
    DiscTotal.AutoSize = True
    DiscTotal.Location = New Point(28, 58)
    DiscTotal.Name = "DiscTotal"
    DiscTotal.Size = New Size(162, 19)
    DiscTotal.TabIndex = 3
    DiscTotal.Text = "Save total count of discs"
    DiscTotal.UseVisualStyleBackColor = True
    ' 
    ' DiscCount
    ' 
    DiscCount.Anchor = AnchorStyles.Top Or AnchorStyles.Right
    DiscCount.Increment = New Decimal(New Integer() {0, 0, 0, 0})
    DiscCount.Location = New Point(280, 56)
    DiscCount.Maximum = New Decimal(New Integer() {9999, 0, 0, 0})
    DiscCount.Name = "DiscCount"
    DiscCount.ReadOnly = True
    DiscCount.Size = New Size(64, 23)
    DiscCount.TabIndex = 4
    DiscCount.TabStop = False
    ' 
    ' DiscZeros
    ' 
    DiscZeros.AutoSize = True
    DiscZeros.Location = New Point(28, 86)
    DiscZeros.Name = "DiscZeros"
    DiscZeros.Size = New Size(236, 19)
    DiscZeros.TabIndex = 5
    DiscZeros.Text = "Leading zeros, to this many digits:"
    DiscZeros.UseVisualStyleBackColor = True
    ' 
    ' DiscDigits
    ' 
    DiscDigits.Anchor = AnchorStyles.Top Or AnchorStyles.Right
    DiscDigits.Location = New Point(280, 84)
    DiscDigits.Maximum = New Decimal(New Integer() {6, 0, 0, 0})
    DiscDigits.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
    DiscDigits.Name = "DiscDigits"
    DiscDigits.Size = New Size(64, 23)
    DiscDigits.TabIndex = 6
    DiscDigits.Value = New Decimal(New Integer() {2, 0, 0, 0})
    ' 
    ' NextDisc
    ' 
    NextDisc.AutoSize = True
    NextDisc.Location = New Point(22, 272)
    NextDisc.Name = "NextDisc"
    NextDisc.Size = New Size(190, 19)
    NextDisc.TabIndex = 2
    NextDisc.Text = "Next disc on change of folder"
    NextDisc.UseVisualStyleBackColor = True
    ' 
    ' ResetTracks
    ' 
    ResetTracks.AutoSize = True
    ResetTracks.Checked = True
    ResetTracks.CheckState = CheckState.Checked
    ResetTracks.Location = New Point(22, 297)
    ResetTracks.Name = "ResetTracks"
    ResetTracks.Size = New Size(196, 19)
    ResetTracks.TabIndex = 3
    ResetTracks.Text = "Reset track counter on next disc"
    ResetTracks.UseVisualStyleBackColor = True
    ' 
    ' OK
    ' 
    OK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
    OK.Location = New Point(192, 334)
    OK.Name = "OK"
    OK.Size = New Size(84, 28)
    OK.TabIndex = 4
    OK.Text = "OK"
    OK.UseVisualStyleBackColor = True
    ' 
    ' Cancel
    ' 
    Cancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
    Cancel.DialogResult = DialogResult.Cancel
    Cancel.Location = New Point(284, 334)
    Cancel.Name = "Cancel"
    Cancel.Size = New Size(84, 28)
    Cancel.TabIndex = 5
    Cancel.Text = "Cancel"
    Cancel.UseVisualStyleBackColor = True
    ' 
    ' TrackNumbersDialog
    ' 
    AcceptButton = OK
    CancelButton = Cancel
    AutoScaleMode = AutoScaleMode.Font
    ClientSize = New Size(380, 374)
    Controls.Add(TrackGroup)
    Controls.Add(DiscGroup)
    Controls.Add(NextDisc)
    Controls.Add(ResetTracks)
    Controls.Add(OK)
    Controls.Add(Cancel)
    Font = New Font("Segoe UI", 9F)
    FormBorderStyle = FormBorderStyle.FixedDialog
    MaximizeBox = False
    MinimizeBox = False
    Name = "TrackNumbersDialog"
    ShowInTaskbar = False
    StartPosition = FormStartPosition.CenterParent
    Text = "Set Track Numbers"
    TrackGroup.ResumeLayout(False)
    TrackGroup.PerformLayout()
    CType(TrackBegin, System.ComponentModel.ISupportInitialize).EndInit()
    CType(TrackCount, System.ComponentModel.ISupportInitialize).EndInit()
    CType(TrackDigits, System.ComponentModel.ISupportInitialize).EndInit()
    DiscGroup.ResumeLayout(False)
    DiscGroup.PerformLayout()
    CType(DiscBegin, System.ComponentModel.ISupportInitialize).EndInit()
    CType(DiscCount, System.ComponentModel.ISupportInitialize).EndInit()
    CType(DiscDigits, System.ComponentModel.ISupportInitialize).EndInit()
    ResumeLayout(False)
    PerformLayout()
  End Sub
  Friend WithEvents TrackGroup As GroupBox
  Friend WithEvents NumberTracks As CheckBox
  Friend WithEvents TrackBeginLabel As Label
  Friend WithEvents TrackBegin As NumericUpDown
  Friend WithEvents TrackTotal As CheckBox
  Friend WithEvents TrackCount As NumericUpDown
  Friend WithEvents TrackZeros As CheckBox
  Friend WithEvents TrackDigits As NumericUpDown
  Friend WithEvents DiscGroup As GroupBox
  Friend WithEvents NumberDiscs As CheckBox
  Friend WithEvents DiscBeginLabel As Label
  Friend WithEvents DiscBegin As NumericUpDown
  Friend WithEvents DiscTotal As CheckBox
  Friend WithEvents DiscCount As NumericUpDown
  Friend WithEvents DiscZeros As CheckBox
  Friend WithEvents DiscDigits As NumericUpDown
  Friend WithEvents NextDisc As CheckBox
  Friend WithEvents ResetTracks As CheckBox
  Friend WithEvents OK As Button
  Friend WithEvents Cancel As Button
End Class
