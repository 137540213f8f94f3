<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ContactDialog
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
        Sheet = New DesktopMinder.ContactSheet()
        OK = New Button()
        Cancel = New Button()
        SuspendLayout()
        ' 
        ' Sheet
        ' 
        Sheet.Location = New Point(0, 0)
        Sheet.Name = "Sheet"
        Sheet.Size = New Size(734, 496)
        Sheet.TabIndex = 0
        ' 
        ' OK
        ' 
        OK.DialogResult = DialogResult.OK
        OK.Location = New Point(556, 504)
        OK.Name = "OK"
        OK.Size = New Size(80, 27)
        OK.TabIndex = 1
        OK.Text = "OK"
        OK.UseVisualStyleBackColor = True
        ' 
        ' Cancel
        ' 
        Cancel.DialogResult = DialogResult.Cancel
        Cancel.Location = New Point(642, 504)
        Cancel.Name = "Cancel"
        Cancel.Size = New Size(80, 27)
        Cancel.TabIndex = 2
        Cancel.Text = "Cancel"
        Cancel.UseVisualStyleBackColor = True
        ' 
        ' ContactDialog
        ' 
        AcceptButton = OK
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        CancelButton = Cancel
        ClientSize = New Size(734, 544)
        Controls.Add(Sheet)
        Controls.Add(OK)
        Controls.Add(Cancel)
        Font = New Font("Segoe UI", 9F)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "ContactDialog"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = "Contact"
        ResumeLayout(False)
    End Sub

    Friend WithEvents Sheet As ContactSheet
    Friend WithEvents OK As Button
    Friend WithEvents Cancel As Button
End Class
