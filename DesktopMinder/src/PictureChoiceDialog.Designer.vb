<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class PictureChoiceDialog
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
        lbl_Question = New Label()
        lbl_Mine = New Label()
        lbl_Theirs = New Label()
        pic_Mine = New PictureBox()
        pic_Theirs = New PictureBox()
        lbl_MineSize = New Label()
        lbl_TheirsSize = New Label()
        cmd_KeepMine = New Button()
        cmd_UseTheirs = New Button()
        cmd_Later = New Button()
        CType(pic_Mine, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(pic_Theirs, System.ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' lbl_Question
        ' 
        lbl_Question.Location = New Point(16, 14)
        lbl_Question.Name = "lbl_Question"
        lbl_Question.Size = New Size(498, 40)
        ' 
        ' lbl_Mine
        ' 
        lbl_Mine.AutoSize = True
        lbl_Mine.Font = New Font("Segoe UI", 9F, FontStyle.Bold)
        lbl_Mine.Location = New Point(16, 62)
        lbl_Mine.Name = "lbl_Mine"
        lbl_Mine.Text = "The one you chose"
        ' 
        ' lbl_Theirs
        ' 
        lbl_Theirs.AutoSize = True
        lbl_Theirs.Font = New Font("Segoe UI", 9F, FontStyle.Bold)
        lbl_Theirs.Location = New Point(274, 62)
        lbl_Theirs.Name = "lbl_Theirs"
        lbl_Theirs.Text = "The one on the web now"
        ' 
        ' pic_Mine
        ' 
        pic_Mine.BorderStyle = BorderStyle.FixedSingle
        pic_Mine.Location = New Point(16, 86)
        pic_Mine.Name = "pic_Mine"
        pic_Mine.Size = New Size(240, 240)
        pic_Mine.SizeMode = PictureBoxSizeMode.Zoom
        pic_Mine.TabStop = False
        ' 
        ' pic_Theirs
        ' 
        pic_Theirs.BorderStyle = BorderStyle.FixedSingle
        pic_Theirs.Location = New Point(274, 86)
        pic_Theirs.Name = "pic_Theirs"
        pic_Theirs.Size = New Size(240, 240)
        pic_Theirs.SizeMode = PictureBoxSizeMode.Zoom
        pic_Theirs.TabStop = False
        ' 
        ' lbl_MineSize
        ' 
        lbl_MineSize.ForeColor = Color.DimGray
        lbl_MineSize.Location = New Point(16, 330)
        lbl_MineSize.Name = "lbl_MineSize"
        lbl_MineSize.Size = New Size(240, 18)
        ' 
        ' lbl_TheirsSize
        ' 
        lbl_TheirsSize.ForeColor = Color.DimGray
        lbl_TheirsSize.Location = New Point(274, 330)
        lbl_TheirsSize.Name = "lbl_TheirsSize"
        lbl_TheirsSize.Size = New Size(240, 18)
        ' 
        ' cmd_KeepMine
        ' 
        cmd_KeepMine.DialogResult = DialogResult.No
        cmd_KeepMine.Location = New Point(122, 362)
        cmd_KeepMine.Name = "cmd_KeepMine"
        cmd_KeepMine.Size = New Size(120, 30)
        cmd_KeepMine.TabIndex = 0
        cmd_KeepMine.Text = "Keep Mine"
        cmd_KeepMine.UseVisualStyleBackColor = True
        ' 
        ' cmd_UseTheirs
        ' 
        cmd_UseTheirs.DialogResult = DialogResult.Yes
        cmd_UseTheirs.Location = New Point(252, 362)
        cmd_UseTheirs.Name = "cmd_UseTheirs"
        cmd_UseTheirs.Size = New Size(120, 30)
        cmd_UseTheirs.TabIndex = 1
        cmd_UseTheirs.Text = "Use Theirs"
        cmd_UseTheirs.UseVisualStyleBackColor = True
        ' 
        ' cmd_Later
        ' 
        cmd_Later.DialogResult = DialogResult.Cancel
        cmd_Later.Location = New Point(382, 362)
        cmd_Later.Name = "cmd_Later"
        cmd_Later.Size = New Size(120, 30)
        cmd_Later.TabIndex = 2
        cmd_Later.Text = "Ask Me Later"
        cmd_Later.UseVisualStyleBackColor = True
        ' 
        ' PictureChoiceDialog
        ' 
        AcceptButton = cmd_KeepMine
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        CancelButton = cmd_Later
        ClientSize = New Size(530, 410)
        Controls.Add(lbl_Question)
        Controls.Add(lbl_Mine)
        Controls.Add(lbl_Theirs)
        Controls.Add(pic_Mine)
        Controls.Add(pic_Theirs)
        Controls.Add(lbl_MineSize)
        Controls.Add(lbl_TheirsSize)
        Controls.Add(cmd_KeepMine)
        Controls.Add(cmd_UseTheirs)
        Controls.Add(cmd_Later)
        Font = New Font("Segoe UI", 9F)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "PictureChoiceDialog"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = "Which Picture?"
        CType(pic_Mine, System.ComponentModel.ISupportInitialize).EndInit()
        CType(pic_Theirs, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents lbl_Question As Label
    Friend WithEvents lbl_Mine As Label
    Friend WithEvents lbl_Theirs As Label
    Friend WithEvents pic_Mine As PictureBox
    Friend WithEvents pic_Theirs As PictureBox
    Friend WithEvents lbl_MineSize As Label
    Friend WithEvents lbl_TheirsSize As Label
    Friend WithEvents cmd_KeepMine As Button
    Friend WithEvents cmd_UseTheirs As Button
    Friend WithEvents cmd_Later As Button
End Class
