<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ComposeSheet
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        lbl_From = New Label()
        lbl_FromName = New Label()
        lbl_To = New Label()
        txt_To = New TextBox()
        lbl_Cc = New Label()
        txt_Cc = New TextBox()
        lbl_Bcc = New Label()
        txt_Bcc = New TextBox()
        lbl_Subject = New Label()
        txt_Subject = New TextBox()
        box_Body = New FenreVel.HtmlBox()
        lst_Files = New ListView()
        cmd_Detach = New Button()
        rad_Plain = New RadioButton()
        rad_Formatted = New RadioButton()
        lbl_Size = New Label()
        cmd_Draft = New Button()
        cmd_Send = New Button()
        lbl_Status = New Label()
        SuspendLayout()
        ' 
        ' lbl_From
        ' 
        lbl_From.AutoSize = True
        lbl_From.Location = New Point(12, 14)
        lbl_From.Name = "lbl_From"
        lbl_From.Text = "From"
        ' 
        ' lbl_FromName
        ' 
        lbl_FromName.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lbl_FromName.AutoEllipsis = True
        lbl_FromName.ForeColor = Color.DimGray
        lbl_FromName.Location = New Point(80, 14)
        lbl_FromName.Name = "lbl_FromName"
        lbl_FromName.Size = New Size(608, 18)
        ' 
        ' lbl_To
        ' 
        lbl_To.AutoSize = True
        lbl_To.Location = New Point(12, 44)
        lbl_To.Name = "lbl_To"
        lbl_To.Text = "To"
        ' 
        ' txt_To
        ' 
        txt_To.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        txt_To.Location = New Point(80, 41)
        txt_To.Name = "txt_To"
        txt_To.Size = New Size(608, 23)
        txt_To.TabIndex = 0
        ' 
        ' lbl_Cc
        ' 
        lbl_Cc.AutoSize = True
        lbl_Cc.Location = New Point(12, 74)
        lbl_Cc.Name = "lbl_Cc"
        lbl_Cc.Text = "Cc"
        ' 
        ' txt_Cc
        ' 
        txt_Cc.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        txt_Cc.Location = New Point(80, 71)
        txt_Cc.Name = "txt_Cc"
        txt_Cc.Size = New Size(608, 23)
        txt_Cc.TabIndex = 1
        ' 
        ' lbl_Bcc
        ' 
        lbl_Bcc.AutoSize = True
        lbl_Bcc.Location = New Point(12, 104)
        lbl_Bcc.Name = "lbl_Bcc"
        lbl_Bcc.Text = "Bcc"
        ' 
        ' txt_Bcc
        ' 
        txt_Bcc.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        txt_Bcc.Location = New Point(80, 101)
        txt_Bcc.Name = "txt_Bcc"
        txt_Bcc.Size = New Size(608, 23)
        txt_Bcc.TabIndex = 2
        ' 
        ' lbl_Subject
        ' 
        lbl_Subject.AutoSize = True
        lbl_Subject.Location = New Point(12, 134)
        lbl_Subject.Name = "lbl_Subject"
        lbl_Subject.Text = "Subject"
        ' 
        ' txt_Subject
        ' 
        txt_Subject.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        txt_Subject.Location = New Point(80, 131)
        txt_Subject.Name = "txt_Subject"
        txt_Subject.Size = New Size(608, 23)
        txt_Subject.TabIndex = 3
        ' 
        ' box_Body
        ' 
        box_Body.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        box_Body.Location = New Point(12, 164)
        box_Body.Name = "box_Body"
        box_Body.Size = New Size(676, 214)
        box_Body.TabIndex = 4
        ' 
        ' lst_Files
        ' 
        lst_Files.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        lst_Files.HideSelection = False
        lst_Files.Location = New Point(12, 386)
        lst_Files.MultiSelect = True
        lst_Files.Name = "lst_Files"
        lst_Files.ShowItemToolTips = True
        lst_Files.Size = New Size(676, 68)
        lst_Files.TabIndex = 5
        lst_Files.UseCompatibleStateImageBehavior = False
        lst_Files.View = View.LargeIcon
        ' 
        ' cmd_Detach
        ' 
        cmd_Detach.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        cmd_Detach.Location = New Point(12, 462)
        cmd_Detach.Name = "cmd_Detach"
        cmd_Detach.Size = New Size(90, 27)
        cmd_Detach.TabIndex = 7
        cmd_Detach.Text = "Remove"
        cmd_Detach.UseVisualStyleBackColor = True
        ' 
        ' rad_Plain
        ' 
        rad_Plain.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        rad_Plain.AutoSize = True
        rad_Plain.Location = New Point(334, 466)
        rad_Plain.Name = "rad_Plain"
        rad_Plain.TabIndex = 10
        rad_Plain.Text = "Plain"
        rad_Plain.UseVisualStyleBackColor = True
        ' 
        ' rad_Formatted
        ' 
        rad_Formatted.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        rad_Formatted.AutoSize = True
        rad_Formatted.Location = New Point(398, 466)
        rad_Formatted.Name = "rad_Formatted"
        rad_Formatted.TabIndex = 11
        rad_Formatted.Text = "Formatted"
        rad_Formatted.UseVisualStyleBackColor = True
        ' 
        ' lbl_Size
        ' 
        lbl_Size.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        lbl_Size.ForeColor = Color.DimGray
        lbl_Size.Location = New Point(108, 467)
        lbl_Size.Name = "lbl_Size"
        lbl_Size.Size = New Size(220, 18)
        ' 
        ' cmd_Draft
        ' 
        cmd_Draft.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        cmd_Draft.Location = New Point(504, 462)
        cmd_Draft.Name = "cmd_Draft"
        cmd_Draft.Size = New Size(90, 27)
        cmd_Draft.TabIndex = 8
        cmd_Draft.Text = "Save Draft"
        cmd_Draft.UseVisualStyleBackColor = True
        ' 
        ' cmd_Send
        ' 
        cmd_Send.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        cmd_Send.Location = New Point(600, 462)
        cmd_Send.Name = "cmd_Send"
        cmd_Send.Size = New Size(88, 27)
        cmd_Send.TabIndex = 9
        cmd_Send.Text = "Send"
        cmd_Send.UseVisualStyleBackColor = True
        ' 
        ' lbl_Status
        ' 
        lbl_Status.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        lbl_Status.AutoEllipsis = True
        lbl_Status.ForeColor = Color.DimGray
        lbl_Status.Location = New Point(12, 494)
        lbl_Status.Name = "lbl_Status"
        lbl_Status.Size = New Size(676, 18)
        ' 
        ' ComposeSheet
        ' 
        AllowDrop = True
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        Controls.Add(lbl_From)
        Controls.Add(lbl_FromName)
        Controls.Add(lbl_To)
        Controls.Add(txt_To)
        Controls.Add(lbl_Cc)
        Controls.Add(txt_Cc)
        Controls.Add(lbl_Bcc)
        Controls.Add(txt_Bcc)
        Controls.Add(lbl_Subject)
        Controls.Add(txt_Subject)
        Controls.Add(box_Body)
        Controls.Add(lst_Files)
        Controls.Add(cmd_Detach)
        Controls.Add(rad_Plain)
        Controls.Add(rad_Formatted)
        Controls.Add(lbl_Size)
        Controls.Add(cmd_Draft)
        Controls.Add(cmd_Send)
        Controls.Add(lbl_Status)
        Name = "ComposeSheet"
        Size = New Size(700, 520)
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents lbl_From As Label
    Friend WithEvents lbl_FromName As Label
    Friend WithEvents lbl_To As Label
    Friend WithEvents txt_To As TextBox
    Friend WithEvents lbl_Cc As Label
    Friend WithEvents txt_Cc As TextBox
    Friend WithEvents lbl_Bcc As Label
    Friend WithEvents txt_Bcc As TextBox
    Friend WithEvents lbl_Subject As Label
    Friend WithEvents txt_Subject As TextBox
    Friend WithEvents box_Body As FenreVel.HtmlBox
    Friend WithEvents lst_Files As ListView
    Friend WithEvents cmd_Detach As Button
    Friend WithEvents rad_Plain As RadioButton
    Friend WithEvents rad_Formatted As RadioButton
    Friend WithEvents lbl_Size As Label
    Friend WithEvents cmd_Draft As Button
    Friend WithEvents cmd_Send As Button
    Friend WithEvents lbl_Status As Label
End Class
