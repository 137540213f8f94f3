<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SignInDialog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Question = New System.Windows.Forms.Label()
        Me.Who = New System.Windows.Forms.Label()
        Me.lbl_Password = New System.Windows.Forms.Label()
        Me.txt_Password = New System.Windows.Forms.TextBox()
        Me.chk_Show = New System.Windows.Forms.CheckBox()
        Me.Note = New System.Windows.Forms.Label()
        Me.cmd_OK = New System.Windows.Forms.Button()
        Me.cmd_Cancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Question
        '
        Me.Question.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Question.Location = New System.Drawing.Point(14, 14)
        Me.Question.Name = "Question"
        Me.Question.Size = New System.Drawing.Size(394, 18)
        Me.Question.TabIndex = 0
        Me.Question.Text = "Sign in to collect mail for"
        '
        'Who
        '
        Me.Who.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Who.AutoEllipsis = True
        Me.Who.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.Who.Location = New System.Drawing.Point(14, 34)
        Me.Who.Name = "Who"
        Me.Who.Size = New System.Drawing.Size(394, 20)
        Me.Who.TabIndex = 1
        Me.Who.Text = ""
        '
        'lbl_Password
        '
        Me.lbl_Password.Location = New System.Drawing.Point(14, 68)
        Me.lbl_Password.Name = "lbl_Password"
        Me.lbl_Password.Size = New System.Drawing.Size(70, 20)
        Me.lbl_Password.TabIndex = 2
        Me.lbl_Password.Text = "Password"
        Me.lbl_Password.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txt_Password
        '
        Me.txt_Password.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txt_Password.Location = New System.Drawing.Point(88, 66)
        Me.txt_Password.Name = "txt_Password"
        Me.txt_Password.Size = New System.Drawing.Size(320, 23)
        Me.txt_Password.TabIndex = 3
        Me.txt_Password.UseSystemPasswordChar = True
        '
        'chk_Show
        '
        Me.chk_Show.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chk_Show.Location = New System.Drawing.Point(88, 94)
        Me.chk_Show.Name = "chk_Show"
        Me.chk_Show.Size = New System.Drawing.Size(180, 20)
        Me.chk_Show.TabIndex = 4
        Me.chk_Show.Text = "Show what I am typing"
        Me.chk_Show.UseVisualStyleBackColor = True
        '
        'Note
        '
        Me.Note.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Note.ForeColor = System.Drawing.Color.DimGray
        Me.Note.Location = New System.Drawing.Point(14, 122)
        Me.Note.Name = "Note"
        Me.Note.Size = New System.Drawing.Size(394, 46)
        Me.Note.TabIndex = 5
        Me.Note.Text = "Kept on this computer, for you, scrambled so that nothing else can read it. Sign" & _
    " out at any time to remove it."
        '
        'cmd_OK
        '
        Me.cmd_OK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmd_OK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmd_OK.Location = New System.Drawing.Point(246, 178)
        Me.cmd_OK.Name = "cmd_OK"
        Me.cmd_OK.Size = New System.Drawing.Size(80, 27)
        Me.cmd_OK.TabIndex = 6
        Me.cmd_OK.Text = "Sign In"
        Me.cmd_OK.UseVisualStyleBackColor = True
        '
        'cmd_Cancel
        '
        Me.cmd_Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmd_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmd_Cancel.Location = New System.Drawing.Point(332, 178)
        Me.cmd_Cancel.Name = "cmd_Cancel"
        Me.cmd_Cancel.Size = New System.Drawing.Size(80, 27)
        Me.cmd_Cancel.TabIndex = 7
        Me.cmd_Cancel.Text = "Cancel"
        Me.cmd_Cancel.UseVisualStyleBackColor = True
        '
        'SignInDialog
        '
        Me.AcceptButton = Me.cmd_OK
        Me.CancelButton = Me.cmd_Cancel
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(426, 217)
        Me.Controls.Add(Me.Question)
        Me.Controls.Add(Me.Who)
        Me.Controls.Add(Me.lbl_Password)
        Me.Controls.Add(Me.txt_Password)
        Me.Controls.Add(Me.chk_Show)
        Me.Controls.Add(Me.Note)
        Me.Controls.Add(Me.cmd_OK)
        Me.Controls.Add(Me.cmd_Cancel)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SignInDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Sign In"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Question As System.Windows.Forms.Label
    Friend WithEvents Who As System.Windows.Forms.Label
    Friend WithEvents lbl_Password As System.Windows.Forms.Label
    Friend WithEvents txt_Password As System.Windows.Forms.TextBox
    Friend WithEvents chk_Show As System.Windows.Forms.CheckBox
    Friend WithEvents Note As System.Windows.Forms.Label
    Friend WithEvents cmd_OK As System.Windows.Forms.Button
    Friend WithEvents cmd_Cancel As System.Windows.Forms.Button
End Class
