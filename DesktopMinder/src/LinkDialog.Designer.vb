<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LinkDialog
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
        lbl_Find = New Label()
        txt_Find = New TextBox()
        lst_Contacts = New ListView()
        col_Name = New ColumnHeader()
        col_Categories = New ColumnHeader()
        lbl_Relation = New Label()
        cbo_Relation = New ComboBox()
        lbl_Preview = New Label()
        OK = New Button()
        Cancel = New Button()
        SuspendLayout()
        ' 
        ' lbl_Find
        ' 
        lbl_Find.AutoSize = True
        lbl_Find.Location = New Point(12, 14)
        lbl_Find.Name = "lbl_Find"
        lbl_Find.Text = "Find a contact"
        ' 
        ' txt_Find
        ' 
        txt_Find.Location = New Point(12, 34)
        txt_Find.Name = "txt_Find"
        FenreVel.Net48.PlaceholderText(txt_Find) = "Name, email, phone..."
        txt_Find.Size = New Size(396, 23)
        txt_Find.TabIndex = 0
        ' 
        ' lst_Contacts
        ' 
        lst_Contacts.Columns.AddRange(New ColumnHeader() {col_Name, col_Categories})
        lst_Contacts.FullRowSelect = True
        lst_Contacts.HeaderStyle = ColumnHeaderStyle.Nonclickable
        lst_Contacts.HideSelection = False
        lst_Contacts.Location = New Point(12, 64)
        lst_Contacts.MultiSelect = False
        lst_Contacts.Name = "lst_Contacts"
        lst_Contacts.Size = New Size(396, 200)
        lst_Contacts.TabIndex = 1
        lst_Contacts.UseCompatibleStateImageBehavior = False
        lst_Contacts.View = View.Details
        ' 
        ' col_Name
        ' 
        col_Name.Text = "Contact"
        col_Name.Width = 250
        ' 
        ' col_Categories
        ' 
        col_Categories.Text = "Categories"
        col_Categories.Width = 120
        ' 
        ' lbl_Relation
        ' 
        lbl_Relation.AutoSize = True
        lbl_Relation.Location = New Point(12, 279)
        lbl_Relation.Name = "lbl_Relation"
        lbl_Relation.Text = "They are this contact's"
        ' 
        ' cbo_Relation
        ' 
        cbo_Relation.DropDownStyle = ComboBoxStyle.DropDownList
        cbo_Relation.Location = New Point(158, 276)
        cbo_Relation.Name = "cbo_Relation"
        cbo_Relation.Size = New Size(150, 23)
        cbo_Relation.TabIndex = 2
        ' 
        ' lbl_Preview
        ' 
        lbl_Preview.ForeColor = Color.DimGray
        lbl_Preview.Location = New Point(12, 308)
        lbl_Preview.Name = "lbl_Preview"
        lbl_Preview.Size = New Size(396, 38)
        ' 
        ' OK
        ' 
        OK.DialogResult = DialogResult.OK
        OK.Enabled = False
        OK.Location = New Point(232, 356)
        OK.Name = "OK"
        OK.Size = New Size(80, 27)
        OK.TabIndex = 3
        OK.Text = "OK"
        OK.UseVisualStyleBackColor = True
        ' 
        ' Cancel
        ' 
        Cancel.DialogResult = DialogResult.Cancel
        Cancel.Location = New Point(328, 356)
        Cancel.Name = "Cancel"
        Cancel.Size = New Size(80, 27)
        Cancel.TabIndex = 4
        Cancel.Text = "Cancel"
        Cancel.UseVisualStyleBackColor = True
        ' 
        ' LinkDialog
        ' 
        AcceptButton = OK
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        CancelButton = Cancel
        ClientSize = New Size(420, 396)
        Controls.Add(lbl_Find)
        Controls.Add(txt_Find)
        Controls.Add(lst_Contacts)
        Controls.Add(lbl_Relation)
        Controls.Add(cbo_Relation)
        Controls.Add(lbl_Preview)
        Controls.Add(OK)
        Controls.Add(Cancel)
        Font = New Font("Segoe UI", 9F)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "LinkDialog"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = "Link to a Contact"
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents lbl_Find As Label
    Friend WithEvents txt_Find As TextBox
    Friend WithEvents lst_Contacts As ListView
    Friend WithEvents col_Name As ColumnHeader
    Friend WithEvents col_Categories As ColumnHeader
    Friend WithEvents lbl_Relation As Label
    Friend WithEvents cbo_Relation As ComboBox
    Friend WithEvents lbl_Preview As Label
    Friend WithEvents OK As Button
    Friend WithEvents Cancel As Button
End Class
