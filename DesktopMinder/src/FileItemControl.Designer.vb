<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FileItemControl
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
        Me.Image = New System.Windows.Forms.PictureBox()
        Me.Text = New System.Windows.Forms.Label()
        CType(Me.Image, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Image
        '
        Me.Image.BackColor = System.Drawing.Color.Transparent
        Me.Image.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.Image.Location = New System.Drawing.Point(22, 7)
        Me.Image.Name = "Image"
        Me.Image.Size = New System.Drawing.Size(48, 48)
        Me.Image.TabIndex = 0
        Me.Image.TabStop = False
        '
        'Text
        '
        Me.Text.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Text.BackColor = System.Drawing.Color.Transparent
        Me.Text.Font = New System.Drawing.Font("Segoe UI", 8.0!)
        Me.Text.Location = New System.Drawing.Point(8, 58)
        Me.Text.Margin = New System.Windows.Forms.Padding(0)
        Me.Text.Name = "Text"
        Me.Text.Size = New System.Drawing.Size(77, 48)
        Me.Text.TabIndex = 1
        Me.Text.Text = "Text"
        Me.Text.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'ItemDisplay
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.Text)
        Me.Controls.Add(Me.Image)
        Me.Name = "ItemDisplay"
        Me.Padding = New System.Windows.Forms.Padding(4)
        Me.Size = New System.Drawing.Size(90, 110)
        CType(Me.Image, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Image As PictureBox
    Friend WithEvents Text As Label

End Class
