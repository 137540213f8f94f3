<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ScanDialog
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
		Me.Where = New System.Windows.Forms.Label()
		Me.Progress = New System.Windows.Forms.Label()
		Me.Cancel = New System.Windows.Forms.Button()
		Me.SuspendLayout()
		'
		'Where
		'
		Me.Where.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.Where.AutoEllipsis = True
		Me.Where.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold)
		Me.Where.Location = New System.Drawing.Point(14, 12)
		Me.Where.Name = "Where"
		Me.Where.Size = New System.Drawing.Size(392, 22)
		Me.Where.TabIndex = 0
		Me.Where.Text = "M:\"
		'
		'Progress
		'
		Me.Progress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.Progress.AutoEllipsis = True
		Me.Progress.Location = New System.Drawing.Point(14, 40)
		Me.Progress.Name = "Progress"
		Me.Progress.Size = New System.Drawing.Size(392, 44)
		Me.Progress.TabIndex = 1
		Me.Progress.Text = "Looking over the folders..."
		'
		'Cancel
		'
		Me.Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.Cancel.Location = New System.Drawing.Point(322, 92)
		Me.Cancel.Name = "Cancel"
		Me.Cancel.Size = New System.Drawing.Size(84, 28)
		Me.Cancel.TabIndex = 2
		Me.Cancel.Text = "Cancel"
		Me.Cancel.UseVisualStyleBackColor = True
		'
		'ScanDialog
		'
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(420, 132)
		Me.Controls.Add(Me.Where)
		Me.Controls.Add(Me.Progress)
		Me.Controls.Add(Me.Cancel)
		Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "ScanDialog"
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Text = "Scanning"
		Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Where As Label
    Friend WithEvents Progress As Label
    Friend WithEvents Cancel As Button
End Class
