<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class IconGallery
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
        Me.components = New System.ComponentModel.Container()
        Me.Question = New System.Windows.Forms.Label()
        Me.Icons = New System.Windows.Forms.ListView()
        Me.Pictures = New System.Windows.Forms.ImageList(Me.components)
        Me.Note = New System.Windows.Forms.Label()
        Me.cmd_Add = New System.Windows.Forms.Button()
        Me.cmd_Remove = New System.Windows.Forms.Button()
        Me.cmd_Rename = New System.Windows.Forms.Button()
        Me.cmd_None = New System.Windows.Forms.Button()
        Me.cmd_OK = New System.Windows.Forms.Button()
        Me.cmd_Cancel = New System.Windows.Forms.Button()
        Me.SuspendLayout
        '
        'Question
        '
        Me.Question.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left)  _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.Question.Location = New System.Drawing.Point(14, 12)
        Me.Question.Name = "Question"
        Me.Question.Size = New System.Drawing.Size(572, 34)
        Me.Question.TabIndex = 0
        Me.Question.Text = "Choose an icon."
        '
        'Pictures
        '
        Me.Pictures.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
        Me.Pictures.ImageSize = New System.Drawing.Size(48, 48)
        Me.Pictures.TransparentColor = System.Drawing.Color.Transparent
        '
        'Icons
        '
        Me.Icons.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom)  _
            Or System.Windows.Forms.AnchorStyles.Left)  _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.Icons.HideSelection = false
        Me.Icons.LabelEdit = true
        Me.Icons.LargeImageList = Me.Pictures
        Me.Icons.Location = New System.Drawing.Point(14, 52)
        Me.Icons.MultiSelect = false
        Me.Icons.Name = "Icons"
        Me.Icons.Size = New System.Drawing.Size(572, 272)
        Me.Icons.TabIndex = 1
        Me.Icons.View = System.Windows.Forms.View.LargeIcon
        '
        'Note
        '
        Me.Note.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left)  _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.Note.ForeColor = System.Drawing.Color.DimGray
        Me.Note.Location = New System.Drawing.Point(14, 332)
        Me.Note.Name = "Note"
        Me.Note.Size = New System.Drawing.Size(572, 32)
        Me.Note.TabIndex = 2
        Me.Note.Text = "Drop a picture here to add it. Anything that can be read as a picture is turned i"& _ 
    "nto an icon at every size Windows asks for."
        '
        'cmd_Add
        '
        Me.cmd_Add.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left),System.Windows.Forms.AnchorStyles)
        Me.cmd_Add.Location = New System.Drawing.Point(14, 374)
        Me.cmd_Add.Name = "cmd_Add"
        Me.cmd_Add.Size = New System.Drawing.Size(104, 27)
        Me.cmd_Add.TabIndex = 3
        Me.cmd_Add.Text = "Add Picture..."
        Me.cmd_Add.UseVisualStyleBackColor = true
        '
        'cmd_Remove
        '
        Me.cmd_Remove.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left),System.Windows.Forms.AnchorStyles)
        Me.cmd_Remove.Location = New System.Drawing.Point(124, 374)
        Me.cmd_Remove.Name = "cmd_Remove"
        Me.cmd_Remove.Size = New System.Drawing.Size(88, 27)
        Me.cmd_Remove.TabIndex = 4
        Me.cmd_Remove.Text = "Remove"
        Me.cmd_Remove.UseVisualStyleBackColor = true
        '
        'cmd_Rename
        '
        Me.cmd_Rename.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left),System.Windows.Forms.AnchorStyles)
        Me.cmd_Rename.Location = New System.Drawing.Point(218, 374)
        Me.cmd_Rename.Name = "cmd_Rename"
        Me.cmd_Rename.Size = New System.Drawing.Size(88, 27)
        Me.cmd_Rename.TabIndex = 5
        Me.cmd_Rename.Text = "Rename"
        Me.cmd_Rename.UseVisualStyleBackColor = true
        '
        'cmd_None
        '
        Me.cmd_None.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.cmd_None.Location = New System.Drawing.Point(324, 374)
        Me.cmd_None.Name = "cmd_None"
        Me.cmd_None.Size = New System.Drawing.Size(88, 27)
        Me.cmd_None.TabIndex = 6
        Me.cmd_None.Text = "No Icon"
        Me.cmd_None.UseVisualStyleBackColor = true
        '
        'cmd_OK
        '
        Me.cmd_OK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.cmd_OK.Location = New System.Drawing.Point(420, 374)
        Me.cmd_OK.Name = "cmd_OK"
        Me.cmd_OK.Size = New System.Drawing.Size(80, 27)
        Me.cmd_OK.TabIndex = 7
        Me.cmd_OK.Text = "OK"
        Me.cmd_OK.UseVisualStyleBackColor = true
        '
        'cmd_Cancel
        '
        Me.cmd_Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.cmd_Cancel.Location = New System.Drawing.Point(506, 374)
        Me.cmd_Cancel.Name = "cmd_Cancel"
        Me.cmd_Cancel.Size = New System.Drawing.Size(80, 27)
        Me.cmd_Cancel.TabIndex = 8
        Me.cmd_Cancel.Text = "Cancel"
        Me.cmd_Cancel.UseVisualStyleBackColor = true
        '
        'IconGallery
        '
        Me.AcceptButton = Me.cmd_OK
        Me.CancelButton = Me.cmd_Cancel
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(600, 413)
        Me.Controls.Add(Me.Question)
        Me.Controls.Add(Me.Icons)
        Me.Controls.Add(Me.Note)
        Me.Controls.Add(Me.cmd_Add)
        Me.Controls.Add(Me.cmd_Remove)
        Me.Controls.Add(Me.cmd_Rename)
        Me.Controls.Add(Me.cmd_None)
        Me.Controls.Add(Me.cmd_OK)
        Me.Controls.Add(Me.cmd_Cancel)
        Me.Font = New System.Drawing.Font("Segoe UI", 9!)
        Me.MinimizeBox = false
        Me.MinimumSize = New System.Drawing.Size(606, 380)
        Me.Name = "IconGallery"
        Me.ShowInTaskbar = false
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Choose Icon"
        Me.ResumeLayout(false)

End Sub

    Friend WithEvents Question As Label
    Friend WithEvents Icons As ListView
    Friend WithEvents Pictures As ImageList
    Friend WithEvents Note As Label
    Friend WithEvents cmd_Add As Button
    Friend WithEvents cmd_Remove As Button
    Friend WithEvents cmd_Rename As Button
    Friend WithEvents cmd_None As Button
    Friend WithEvents cmd_OK As Button
    Friend WithEvents cmd_Cancel As Button
End Class
