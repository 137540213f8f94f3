<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AboutBox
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
        Me.lbl_AppName = New System.Windows.Forms.Label()
        Me.lbl_Version = New System.Windows.Forms.Label()
        Me.lbl_Copyright = New System.Windows.Forms.Label()
        Me.lbl_PoweredBy = New System.Windows.Forms.Label()
        Me.pic_Logo = New System.Windows.Forms.PictureBox()
        Me.cmd_OK = New System.Windows.Forms.Button()
        CType(Me.pic_Logo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lbl_AppName
        '
        Me.lbl_AppName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl_AppName.Font = New System.Drawing.Font("Segoe UI", 16.0!, System.Drawing.FontStyle.Bold)
        Me.lbl_AppName.Location = New System.Drawing.Point(12, 146)
        Me.lbl_AppName.Name = "lbl_AppName"
        Me.lbl_AppName.Size = New System.Drawing.Size(360, 30)
        Me.lbl_AppName.TabIndex = 4
        Me.lbl_AppName.Text = "AppName"
        Me.lbl_AppName.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbl_Version
        '
        Me.lbl_Version.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl_Version.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lbl_Version.Location = New System.Drawing.Point(12, 181)
        Me.lbl_Version.Name = "lbl_Version"
        Me.lbl_Version.Size = New System.Drawing.Size(360, 20)
        Me.lbl_Version.TabIndex = 3
        Me.lbl_Version.Text = "Version 1.0.0"
        Me.lbl_Version.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbl_Copyright
        '
        Me.lbl_Copyright.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl_Copyright.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lbl_Copyright.Location = New System.Drawing.Point(12, 201)
        Me.lbl_Copyright.Name = "lbl_Copyright"
        Me.lbl_Copyright.Size = New System.Drawing.Size(360, 22)
        Me.lbl_Copyright.TabIndex = 2
        Me.lbl_Copyright.Text = "by Author"
        Me.lbl_Copyright.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbl_PoweredBy
        '
        Me.lbl_PoweredBy.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl_PoweredBy.Font = New System.Drawing.Font("Segoe UI", 8.0!)
        Me.lbl_PoweredBy.ForeColor = System.Drawing.Color.Gray
        Me.lbl_PoweredBy.Location = New System.Drawing.Point(12, 225)
        Me.lbl_PoweredBy.Name = "lbl_PoweredBy"
        Me.lbl_PoweredBy.Size = New System.Drawing.Size(360, 30)
        Me.lbl_PoweredBy.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.lbl_PoweredBy.TabIndex = 1
        '
        'pic_Logo
        '
        Me.pic_Logo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pic_Logo.Location = New System.Drawing.Point(128, 15)
        Me.pic_Logo.Name = "pic_Logo"
        Me.pic_Logo.Size = New System.Drawing.Size(128, 128)
        Me.pic_Logo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pic_Logo.TabIndex = 0
        Me.pic_Logo.TabStop = False
        '
        'cmd_OK
        '
        Me.cmd_OK.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmd_OK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmd_OK.Location = New System.Drawing.Point(135, 266)
        Me.cmd_OK.Name = "cmd_OK"
        Me.cmd_OK.Size = New System.Drawing.Size(114, 28)
        Me.cmd_OK.TabIndex = 0
        Me.cmd_OK.Text = "OK"
        Me.cmd_OK.UseVisualStyleBackColor = True
        '
        'AboutBox
        '
        Me.AcceptButton = Me.cmd_OK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        ' Titled before it is sized: under Mono a caption that comes to a form with no control box
        ' later is taken out of its client area, and the OK button was cut off.
        Me.Text = "About"
        Me.ClientSize = New System.Drawing.Size(384, 306)
        Me.ControlBox = False
        Me.Controls.Add(Me.cmd_OK)
        Me.Controls.Add(Me.lbl_PoweredBy)
        Me.Controls.Add(Me.lbl_Copyright)
        Me.Controls.Add(Me.lbl_Version)
        Me.Controls.Add(Me.lbl_AppName)
        Me.Controls.Add(Me.pic_Logo)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AboutBox"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        CType(Me.pic_Logo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend pic_Logo As System.Windows.Forms.PictureBox
    Friend lbl_AppName As System.Windows.Forms.Label
    Friend lbl_Version As System.Windows.Forms.Label
    Friend lbl_Copyright As System.Windows.Forms.Label
    Friend lbl_PoweredBy As System.Windows.Forms.Label
    Friend WithEvents cmd_OK As System.Windows.Forms.Button

End Class
