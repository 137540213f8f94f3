<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TagSheet
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        MetadataBox = New GroupBox()
        FieldRows = New TableLayoutPanel()
        txt_NewField = New TextBox()
        cmd_AddField = New Button()
        CoverBox = New GroupBox()
        Cover = New PictureBox()
        CoverInfo = New Label()
        AddCover = New Button()
        SaveCover = New Button()
        RemoveCover = New Button()
        MetadataBox.SuspendLayout()
        CoverBox.SuspendLayout()
        CType(Cover, System.ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' MetadataBox
        ' 
        MetadataBox.Controls.Add(FieldRows)
        MetadataBox.Controls.Add(txt_NewField)
        MetadataBox.Controls.Add(cmd_AddField)
        MetadataBox.Location = New Point(12, 8)
        MetadataBox.Name = "MetadataBox"
        MetadataBox.Size = New Size(380, 440)
        MetadataBox.TabIndex = 0
        MetadataBox.TabStop = False
        MetadataBox.Text = "Metadata"
        ' 
        ' FieldRows
        ' 
        FieldRows.AutoScroll = True
        FieldRows.ColumnCount = 3
        FieldRows.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        FieldRows.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        FieldRows.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 30F))
        FieldRows.Location = New Point(10, 22)
        FieldRows.Name = "FieldRows"
        FieldRows.Size = New Size(360, 372)
        FieldRows.TabIndex = 0
        ' 
        ' txt_NewField
        ' 
        txt_NewField.CharacterCasing = CharacterCasing.Upper
        txt_NewField.Location = New Point(10, 404)
        txt_NewField.Name = "txt_NewField"
        FenreVel.Net48.PlaceholderText(txt_NewField) = "New field: MOOD, CATALOG, anything at all"
        txt_NewField.Size = New Size(300, 23)
        txt_NewField.TabIndex = 1
        ' 
        ' cmd_AddField
        ' 
        cmd_AddField.Location = New Point(316, 403)
        cmd_AddField.Name = "cmd_AddField"
        cmd_AddField.Size = New Size(54, 25)
        cmd_AddField.TabIndex = 2
        cmd_AddField.Text = "Add"
        cmd_AddField.UseVisualStyleBackColor = True
        ' 
        ' CoverBox
        ' 
        CoverBox.Controls.Add(Cover)
        CoverBox.Controls.Add(CoverInfo)
        CoverBox.Controls.Add(AddCover)
        CoverBox.Controls.Add(SaveCover)
        CoverBox.Controls.Add(RemoveCover)
        CoverBox.Location = New Point(404, 8)
        CoverBox.Name = "CoverBox"
        CoverBox.Size = New Size(210, 440)
        CoverBox.TabIndex = 1
        CoverBox.TabStop = False
        CoverBox.Text = "Cover"
        ' 
        ' Cover
        ' 
        Cover.BorderStyle = BorderStyle.FixedSingle
        Cover.Location = New Point(10, 22)
        Cover.Name = "Cover"
        Cover.Size = New Size(160, 160)
        Cover.SizeMode = PictureBoxSizeMode.Zoom
        Cover.TabIndex = 0
        Cover.TabStop = False
        ' 
        ' CoverInfo
        ' 
        CoverInfo.Location = New Point(10, 192)
        CoverInfo.Name = "CoverInfo"
        CoverInfo.Size = New Size(160, 80)
        CoverInfo.TabIndex = 1
        CoverInfo.Text = "No cover"
        CoverInfo.TextAlign = ContentAlignment.TopCenter
        ' 
        ' AddCover
        ' 
        AddCover.Location = New Point(176, 22)
        AddCover.Name = "AddCover"
        AddCover.Size = New Size(44, 28)
        AddCover.TabIndex = 2
        AddCover.Text = "+"
        AddCover.UseVisualStyleBackColor = True
        ' 
        ' SaveCover
        ' 
        SaveCover.Enabled = False
        SaveCover.Location = New Point(176, 58)
        SaveCover.Name = "SaveCover"
        SaveCover.Size = New Size(44, 28)
        SaveCover.TabIndex = 3
        SaveCover.Text = "Save"
        SaveCover.UseVisualStyleBackColor = True
        ' 
        ' RemoveCover
        ' 
        RemoveCover.Enabled = False
        RemoveCover.ForeColor = Color.Firebrick
        RemoveCover.Location = New Point(176, 94)
        RemoveCover.Name = "RemoveCover"
        RemoveCover.Size = New Size(44, 28)
        RemoveCover.TabIndex = 4
        RemoveCover.Text = "X"
        RemoveCover.UseVisualStyleBackColor = True
        ' 
        ' TagSheet
        ' 
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.White
        Controls.Add(MetadataBox)
        Controls.Add(CoverBox)
        Font = New Font("Segoe UI", 9F)
        MinimumSize = New Size(560, 380)
        Name = "TagSheet"
        Size = New Size(626, 456)
        MetadataBox.ResumeLayout(False)
        MetadataBox.PerformLayout()
        CoverBox.ResumeLayout(False)
        CType(Cover, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    Friend WithEvents MetadataBox As GroupBox
    Friend WithEvents FieldRows As TableLayoutPanel
    Friend WithEvents txt_NewField As TextBox
    Friend WithEvents cmd_AddField As Button
    Friend WithEvents CoverBox As GroupBox
    Friend WithEvents Cover As PictureBox
    Friend WithEvents CoverInfo As Label
    Friend WithEvents AddCover As Button
    Friend WithEvents SaveCover As Button
    Friend WithEvents RemoveCover As Button
End Class
