<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SpamDialog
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
        Heading = New Label()
        Regarding = New Label()
        How = New GroupBox()
        ByAddress = New CheckBox()
        ByDomain = New CheckBox()
        ByList = New CheckBox()
        BySubject = New CheckBox()
        Phrase = New TextBox()
        ByBody = New CheckBox()
        BodyPhrase = New TextBox()
        Effect = New Label()
        OK = New Button()
        Cancel = New Button()
        How.SuspendLayout()
        SuspendLayout()
        ' 
        ' Heading
        ' 
        Heading.AutoEllipsis = True
        Heading.Font = New Drawing.Font("Segoe UI", 9F, Drawing.FontStyle.Bold)
        Heading.Location = New Drawing.Point(12, 12)
        Heading.Name = "Heading"
        Heading.Size = New Drawing.Size(436, 19)
        Heading.TabIndex = 0
        Heading.Text = "From"
        ' 
        ' Regarding
        ' 
        Regarding.AutoEllipsis = True
        Regarding.ForeColor = Drawing.SystemColors.GrayText
        Regarding.Location = New Drawing.Point(12, 33)
        Regarding.Name = "Regarding"
        Regarding.Size = New Drawing.Size(436, 19)
        Regarding.TabIndex = 1
        Regarding.Text = "Subject"
        ' 
        ' How
        ' 
        How.Controls.Add(ByAddress)
        How.Controls.Add(ByDomain)
        How.Controls.Add(ByList)
        How.Controls.Add(BySubject)
        How.Controls.Add(Phrase)
        How.Controls.Add(ByBody)
        How.Controls.Add(BodyPhrase)
        How.Location = New Drawing.Point(12, 62)
        How.Name = "How"
        How.Size = New Drawing.Size(436, 228)
        How.TabIndex = 2
        How.TabStop = False
        How.Text = "Recognize it again by any of these"
        ' 
        ' ByAddress
        ' 
        ByAddress.AutoSize = True
        ByAddress.Checked = True
        ByAddress.Location = New Drawing.Point(14, 26)
        ByAddress.Name = "ByAddress"
        ByAddress.Size = New Drawing.Size(100, 19)
        ByAddress.TabIndex = 0
        ByAddress.TabStop = True
        ByAddress.Text = "This sender"
        ByAddress.UseVisualStyleBackColor = True
        ' 
        ' ByDomain
        ' 
        ByDomain.AutoSize = True
        ByDomain.Location = New Drawing.Point(14, 54)
        ByDomain.Name = "ByDomain"
        ByDomain.Size = New Drawing.Size(100, 19)
        ByDomain.TabIndex = 1
        ByDomain.Text = "Anyone at"
        ByDomain.UseVisualStyleBackColor = True
        ' 
        ' ByList
        ' 
        ByList.AutoSize = True
        ByList.Location = New Drawing.Point(14, 82)
        ByList.Name = "ByList"
        ByList.Size = New Drawing.Size(220, 19)
        ByList.TabIndex = 2
        ByList.Text = "Anything from this mailing list"
        ByList.UseVisualStyleBackColor = True
        ' 
        ' BySubject
        ' 
        BySubject.AutoSize = True
        BySubject.Location = New Drawing.Point(14, 110)
        BySubject.Name = "BySubject"
        BySubject.Size = New Drawing.Size(220, 19)
        BySubject.TabIndex = 3
        BySubject.Text = "This word or phrase in the subject or the sender's name:"
        BySubject.UseVisualStyleBackColor = True
        ' 
        ' Phrase
        ' 
        Phrase.Location = New Drawing.Point(32, 134)
        Phrase.Name = "Phrase"
        Phrase.Size = New Drawing.Size(388, 23)
        Phrase.TabIndex = 4
        ' 
        ' ByBody
        ' 
        ByBody.AutoSize = True
        ByBody.Location = New Drawing.Point(14, 166)
        ByBody.Name = "ByBody"
        ByBody.Size = New Drawing.Size(220, 19)
        ByBody.TabIndex = 5
        ByBody.Text = "This word or phrase in the message text:"
        ByBody.UseVisualStyleBackColor = True
        ' 
        ' BodyPhrase
        ' 
        BodyPhrase.Location = New Drawing.Point(32, 190)
        BodyPhrase.Name = "BodyPhrase"
        BodyPhrase.Size = New Drawing.Size(388, 23)
        BodyPhrase.TabIndex = 6
        ' 
        ' Effect
        ' 
        Effect.Location = New Drawing.Point(12, 300)
        Effect.Name = "Effect"
        Effect.Size = New Drawing.Size(436, 84)
        Effect.TabIndex = 3
        ' 
        ' OK
        ' 
        OK.Location = New Drawing.Point(272, 394)
        OK.Name = "OK"
        OK.Size = New Drawing.Size(84, 28)
        OK.TabIndex = 4
        OK.Text = "Spam"
        OK.UseVisualStyleBackColor = True
        ' 
        ' Cancel
        ' 
        Cancel.DialogResult = Windows.Forms.DialogResult.Cancel
        Cancel.Location = New Drawing.Point(364, 394)
        Cancel.Name = "Cancel"
        Cancel.Size = New Drawing.Size(84, 28)
        Cancel.TabIndex = 5
        Cancel.Text = "Cancel"
        Cancel.UseVisualStyleBackColor = True
        ' 
        ' SpamDialog
        ' 
        AcceptButton = OK
        CancelButton = Cancel
        AutoScaleMode = Windows.Forms.AutoScaleMode.Font
        ClientSize = New Drawing.Size(460, 434)
        Controls.Add(Heading)
        Controls.Add(Regarding)
        Controls.Add(How)
        Controls.Add(Effect)
        Controls.Add(OK)
        Controls.Add(Cancel)
        Font = New Drawing.Font("Segoe UI", 9F)
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "SpamDialog"
        ShowInTaskbar = False
        StartPosition = Windows.Forms.FormStartPosition.CenterParent
        Text = "Mark as Spam"
        How.ResumeLayout(False)
        How.PerformLayout()
        ResumeLayout(False)
    End Sub

    Friend WithEvents Heading As Label
    Friend WithEvents Regarding As Label
    Friend WithEvents How As GroupBox
    Friend WithEvents ByAddress As CheckBox
    Friend WithEvents ByDomain As CheckBox
    Friend WithEvents ByList As CheckBox
    Friend WithEvents BySubject As CheckBox
    Friend WithEvents Phrase As TextBox
    Friend WithEvents ByBody As CheckBox
    Friend WithEvents BodyPhrase As TextBox
    Friend WithEvents Effect As Label
    Friend WithEvents OK As Button
    Friend WithEvents Cancel As Button
End Class
