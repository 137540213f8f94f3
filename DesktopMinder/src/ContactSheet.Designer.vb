<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ContactSheet
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
            If disposing Then Tips.Dispose()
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
        lbl_Name = New Label()
        txt_Name = New TextBox()
        lbl_Nickname = New Label()
        txt_Nickname = New TextBox()
        lbl_Organization = New Label()
        txt_Organization = New ComboBox()
        lbl_Title = New Label()
        txt_Title = New ComboBox()
        lbl_Phones = New Label()
        txt_Phones = New TextBox()
        lbl_Emails = New Label()
        txt_Emails = New TextBox()
        lbl_Web = New Label()
        txt_Web = New TextBox()
        lbl_Address = New Label()
        txt_Address = New TextBox()
        lbl_Birthday = New Label()
        txt_Birthday = New TextBox()
        lbl_Note = New Label()
        txt_Note = New TextBox()
        grp_Categories = New GroupBox()
        lst_Categories = New CheckedListBox()
        txt_NewCategory = New TextBox()
        cmd_AddCategory = New Button()
        grp_Photo = New GroupBox()
        pic_Photo = New PictureBox()
        cmd_Browse = New Button()
        cmd_Paste = New Button()
        cmd_Web = New Button()
        cmd_BringIn = New Button()
        cmd_Remove = New Button()
        lbl_PhotoInfo = New Label()
        grp_Links = New GroupBox()
        lst_Links = New ListView()
        col_LinkName = New ColumnHeader()
        col_LinkRelation = New ColumnHeader()
        col_LinkCategories = New ColumnHeader()
        cmd_LinkAdd = New Button()
        cmd_LinkRemove = New Button()
        lbl_LinksInfo = New Label()
        grp_Categories.SuspendLayout()
        grp_Photo.SuspendLayout()
        grp_Links.SuspendLayout()
        CType(pic_Photo, System.ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' lbl_Name
        ' 
        lbl_Name.AutoSize = True
        lbl_Name.Location = New Point(12, 17)
        lbl_Name.Name = "lbl_Name"
        lbl_Name.Text = "Name"
        ' 
        ' txt_Name
        ' 
        txt_Name.Location = New Point(96, 14)
        txt_Name.Name = "txt_Name"
        txt_Name.Size = New Size(260, 23)
        txt_Name.TabIndex = 0
        ' 
        ' lbl_Nickname
        ' 
        lbl_Nickname.AutoSize = True
        lbl_Nickname.Location = New Point(12, 47)
        lbl_Nickname.Name = "lbl_Nickname"
        lbl_Nickname.Text = "Nickname"
        ' 
        ' txt_Nickname
        ' 
        txt_Nickname.Location = New Point(96, 44)
        txt_Nickname.Name = "txt_Nickname"
        txt_Nickname.Size = New Size(260, 23)
        txt_Nickname.TabIndex = 1
        ' 
        ' lbl_Organization
        ' 
        lbl_Organization.AutoSize = True
        lbl_Organization.Location = New Point(12, 77)
        lbl_Organization.Name = "lbl_Organization"
        lbl_Organization.Text = "Organization"
        ' 
        ' txt_Organization
        ' 
        txt_Organization.AutoCompleteMode = AutoCompleteMode.SuggestAppend
        txt_Organization.AutoCompleteSource = AutoCompleteSource.ListItems
        txt_Organization.DropDownStyle = ComboBoxStyle.DropDown
        txt_Organization.Location = New Point(96, 74)
        txt_Organization.Name = "txt_Organization"
        txt_Organization.Size = New Size(260, 23)
        txt_Organization.TabIndex = 2
        ' 
        ' lbl_Title
        ' 
        lbl_Title.AutoSize = True
        lbl_Title.Location = New Point(12, 107)
        lbl_Title.Name = "lbl_Title"
        lbl_Title.Text = "Title"
        ' 
        ' txt_Title
        ' 
        txt_Title.AutoCompleteMode = AutoCompleteMode.SuggestAppend
        txt_Title.AutoCompleteSource = AutoCompleteSource.ListItems
        txt_Title.DropDownStyle = ComboBoxStyle.DropDown
        txt_Title.Location = New Point(96, 104)
        txt_Title.Name = "txt_Title"
        txt_Title.Size = New Size(260, 23)
        txt_Title.TabIndex = 3
        ' 
        ' lbl_Phones
        ' 
        lbl_Phones.AutoSize = True
        lbl_Phones.Location = New Point(12, 137)
        lbl_Phones.Name = "lbl_Phones"
        lbl_Phones.Text = "Phones"
        ' 
        ' txt_Phones
        ' 
        txt_Phones.AcceptsReturn = True
        txt_Phones.Location = New Point(96, 134)
        txt_Phones.Multiline = True
        txt_Phones.Name = "txt_Phones"
        txt_Phones.ScrollBars = ScrollBars.Vertical
        txt_Phones.Size = New Size(260, 62)
        txt_Phones.TabIndex = 4
        ' 
        ' lbl_Emails
        ' 
        lbl_Emails.AutoSize = True
        lbl_Emails.Location = New Point(12, 207)
        lbl_Emails.Name = "lbl_Emails"
        lbl_Emails.Text = "Emails"
        ' 
        ' txt_Emails
        ' 
        txt_Emails.AcceptsReturn = True
        txt_Emails.Location = New Point(96, 204)
        txt_Emails.Multiline = True
        txt_Emails.Name = "txt_Emails"
        txt_Emails.ScrollBars = ScrollBars.Vertical
        txt_Emails.Size = New Size(260, 46)
        txt_Emails.TabIndex = 5
        ' 
        ' lbl_Web
        ' 
        lbl_Web.AutoSize = True
        lbl_Web.Location = New Point(12, 261)
        lbl_Web.Name = "lbl_Web"
        lbl_Web.Text = "Web"
        ' 
        ' txt_Web
        ' 
        txt_Web.AcceptsReturn = True
        txt_Web.Location = New Point(96, 258)
        txt_Web.Multiline = True
        txt_Web.Name = "txt_Web"
        txt_Web.ScrollBars = ScrollBars.Vertical
        txt_Web.Size = New Size(260, 40)
        txt_Web.TabIndex = 6
        ' 
        ' lbl_Address
        ' 
        lbl_Address.AutoSize = True
        lbl_Address.Location = New Point(12, 309)
        lbl_Address.Name = "lbl_Address"
        lbl_Address.Text = "Address"
        ' 
        ' txt_Address
        ' 
        txt_Address.AcceptsReturn = True
        txt_Address.Location = New Point(96, 306)
        txt_Address.Multiline = True
        txt_Address.Name = "txt_Address"
        txt_Address.ScrollBars = ScrollBars.Vertical
        txt_Address.Size = New Size(260, 66)
        txt_Address.TabIndex = 7
        ' 
        ' lbl_Birthday
        ' 
        lbl_Birthday.AutoSize = True
        lbl_Birthday.Location = New Point(12, 383)
        lbl_Birthday.Name = "lbl_Birthday"
        lbl_Birthday.Text = "Birthday"
        ' 
        ' txt_Birthday
        ' 
        txt_Birthday.Location = New Point(96, 380)
        txt_Birthday.Name = "txt_Birthday"
        FenreVel.Net48.PlaceholderText(txt_Birthday) = "1970-02-15, or --02-15 without the year"
        txt_Birthday.Size = New Size(260, 23)
        txt_Birthday.TabIndex = 8
        ' 
        ' lbl_Note
        ' 
        lbl_Note.AutoSize = True
        lbl_Note.Location = New Point(12, 413)
        lbl_Note.Name = "lbl_Note"
        lbl_Note.Text = "Note"
        ' 
        ' txt_Note
        ' 
        txt_Note.AcceptsReturn = True
        txt_Note.Location = New Point(96, 410)
        txt_Note.Multiline = True
        txt_Note.Name = "txt_Note"
        txt_Note.ScrollBars = ScrollBars.Vertical
        txt_Note.Size = New Size(260, 70)
        txt_Note.TabIndex = 9
        ' 
        ' grp_Categories
        ' 
        grp_Categories.Controls.Add(lst_Categories)
        grp_Categories.Controls.Add(txt_NewCategory)
        grp_Categories.Controls.Add(cmd_AddCategory)
        grp_Categories.Location = New Point(372, 8)
        grp_Categories.Name = "grp_Categories"
        grp_Categories.Size = New Size(350, 236)
        grp_Categories.TabIndex = 10
        grp_Categories.TabStop = False
        grp_Categories.Text = "Categories"
        ' 
        ' lst_Categories
        ' 
        lst_Categories.CheckOnClick = True
        lst_Categories.IntegralHeight = False
        lst_Categories.Location = New Point(10, 22)
        lst_Categories.Name = "lst_Categories"
        lst_Categories.Size = New Size(330, 164)
        lst_Categories.TabIndex = 0
        ' 
        ' txt_NewCategory
        ' 
        txt_NewCategory.Location = New Point(10, 196)
        txt_NewCategory.Name = "txt_NewCategory"
        FenreVel.Net48.PlaceholderText(txt_NewCategory) = "New category"
        txt_NewCategory.Size = New Size(250, 23)
        txt_NewCategory.TabIndex = 1
        ' 
        ' cmd_AddCategory
        ' 
        cmd_AddCategory.Location = New Point(266, 195)
        cmd_AddCategory.Name = "cmd_AddCategory"
        cmd_AddCategory.Size = New Size(74, 25)
        cmd_AddCategory.TabIndex = 2
        cmd_AddCategory.Text = "Add"
        cmd_AddCategory.UseVisualStyleBackColor = True
        ' 
        ' grp_Photo
        ' 
        grp_Photo.Controls.Add(pic_Photo)
        grp_Photo.Controls.Add(cmd_Browse)
        grp_Photo.Controls.Add(cmd_Paste)
        grp_Photo.Controls.Add(cmd_Web)
        grp_Photo.Controls.Add(cmd_BringIn)
        grp_Photo.Controls.Add(cmd_Remove)
        grp_Photo.Controls.Add(lbl_PhotoInfo)
        grp_Photo.Location = New Point(372, 252)
        grp_Photo.Name = "grp_Photo"
        grp_Photo.Size = New Size(350, 236)
        grp_Photo.TabIndex = 11
        grp_Photo.TabStop = False
        grp_Photo.Text = "Picture"
        ' 
        ' pic_Photo
        ' 
        pic_Photo.BackColor = Color.WhiteSmoke
        pic_Photo.BorderStyle = BorderStyle.FixedSingle
        pic_Photo.Location = New Point(10, 22)
        pic_Photo.Name = "pic_Photo"
        pic_Photo.Size = New Size(200, 200)
        pic_Photo.SizeMode = PictureBoxSizeMode.Zoom
        pic_Photo.TabIndex = 0
        pic_Photo.TabStop = False
        ' 
        ' cmd_Browse
        ' 
        cmd_Browse.Location = New Point(222, 22)
        cmd_Browse.Name = "cmd_Browse"
        cmd_Browse.Size = New Size(118, 26)
        cmd_Browse.TabIndex = 1
        cmd_Browse.Text = "Browse..."
        cmd_Browse.UseVisualStyleBackColor = True
        ' 
        ' cmd_Paste
        ' 
        cmd_Paste.Location = New Point(222, 54)
        cmd_Paste.Name = "cmd_Paste"
        cmd_Paste.Size = New Size(118, 26)
        cmd_Paste.TabIndex = 2
        cmd_Paste.Text = "Paste"
        cmd_Paste.UseVisualStyleBackColor = True
        ' 
        ' cmd_Web
        ' 
        cmd_Web.Location = New Point(222, 86)
        cmd_Web.Name = "cmd_Web"
        cmd_Web.Size = New Size(118, 26)
        cmd_Web.TabIndex = 3
        cmd_Web.Text = "Web Address..."
        cmd_Web.UseVisualStyleBackColor = True
        ' 
        ' cmd_BringIn
        ' 
        cmd_BringIn.Enabled = False
        cmd_BringIn.Location = New Point(222, 118)
        cmd_BringIn.Name = "cmd_BringIn"
        cmd_BringIn.Size = New Size(118, 26)
        cmd_BringIn.TabIndex = 5
        cmd_BringIn.Text = "Bring In"
        cmd_BringIn.UseVisualStyleBackColor = True
        ' 
        ' cmd_Remove
        ' 
        cmd_Remove.Location = New Point(222, 150)
        cmd_Remove.Name = "cmd_Remove"
        cmd_Remove.Size = New Size(118, 26)
        cmd_Remove.TabIndex = 4
        cmd_Remove.Text = "Remove"
        cmd_Remove.UseVisualStyleBackColor = True
        ' 
        ' lbl_PhotoInfo
        ' 
        lbl_PhotoInfo.ForeColor = Color.DimGray
        lbl_PhotoInfo.Location = New Point(222, 184)
        lbl_PhotoInfo.Name = "lbl_PhotoInfo"
        lbl_PhotoInfo.Size = New Size(118, 48)
        lbl_PhotoInfo.Text = "Drop a picture here, or paste one."
        ' 
        ' grp_Links
        ' 
        grp_Links.Controls.Add(lst_Links)
        grp_Links.Controls.Add(cmd_LinkAdd)
        grp_Links.Controls.Add(cmd_LinkRemove)
        grp_Links.Controls.Add(lbl_LinksInfo)
        grp_Links.Location = New Point(12, 496)
        grp_Links.Name = "grp_Links"
        grp_Links.Size = New Size(710, 150)
        grp_Links.TabIndex = 12
        grp_Links.TabStop = False
        grp_Links.Text = "Links to other contacts"
        ' 
        ' lst_Links
        ' 
        lst_Links.Columns.AddRange(New ColumnHeader() {col_LinkName, col_LinkRelation, col_LinkCategories})
        lst_Links.FullRowSelect = True
        lst_Links.HeaderStyle = ColumnHeaderStyle.Nonclickable
        lst_Links.HideSelection = False
        lst_Links.Location = New Point(10, 22)
        lst_Links.MultiSelect = False
        lst_Links.Name = "lst_Links"
        lst_Links.Size = New Size(580, 118)
        lst_Links.TabIndex = 0
        lst_Links.UseCompatibleStateImageBehavior = False
        lst_Links.View = View.Details
        ' 
        ' col_LinkName
        ' 
        col_LinkName.Text = "Contact"
        col_LinkName.Width = 260
        ' 
        ' col_LinkRelation
        ' 
        col_LinkRelation.Text = "Is their"
        col_LinkRelation.Width = 130
        ' 
        ' col_LinkCategories
        ' 
        col_LinkCategories.Text = "Categories"
        col_LinkCategories.Width = 150
        ' 
        ' cmd_LinkAdd
        ' 
        cmd_LinkAdd.Location = New Point(600, 22)
        cmd_LinkAdd.Name = "cmd_LinkAdd"
        cmd_LinkAdd.Size = New Size(100, 26)
        cmd_LinkAdd.TabIndex = 1
        cmd_LinkAdd.Text = "Link to..."
        cmd_LinkAdd.UseVisualStyleBackColor = True
        ' 
        ' cmd_LinkRemove
        ' 
        cmd_LinkRemove.Enabled = False
        cmd_LinkRemove.Location = New Point(600, 54)
        cmd_LinkRemove.Name = "cmd_LinkRemove"
        cmd_LinkRemove.Size = New Size(100, 26)
        cmd_LinkRemove.TabIndex = 2
        cmd_LinkRemove.Text = "Unlink"
        cmd_LinkRemove.UseVisualStyleBackColor = True
        ' 
        ' lbl_LinksInfo
        ' 
        lbl_LinksInfo.ForeColor = Color.DimGray
        lbl_LinksInfo.Location = New Point(600, 90)
        lbl_LinksInfo.Name = "lbl_LinksInfo"
        lbl_LinksInfo.Size = New Size(100, 50)
        lbl_LinksInfo.Text = "Double-click one to open it."
        ' 
        ' ContactSheet
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        AutoScroll = True
        BackColor = Color.White
        Size = New Size(734, 660)
        Controls.Add(lbl_Name)
        Controls.Add(txt_Name)
        Controls.Add(lbl_Nickname)
        Controls.Add(txt_Nickname)
        Controls.Add(lbl_Organization)
        Controls.Add(txt_Organization)
        Controls.Add(lbl_Title)
        Controls.Add(txt_Title)
        Controls.Add(lbl_Phones)
        Controls.Add(txt_Phones)
        Controls.Add(lbl_Emails)
        Controls.Add(txt_Emails)
        Controls.Add(lbl_Web)
        Controls.Add(txt_Web)
        Controls.Add(lbl_Address)
        Controls.Add(txt_Address)
        Controls.Add(lbl_Birthday)
        Controls.Add(txt_Birthday)
        Controls.Add(lbl_Note)
        Controls.Add(txt_Note)
        Controls.Add(grp_Categories)
        Controls.Add(grp_Photo)
        Controls.Add(grp_Links)
        Font = New Font("Segoe UI", 9F)
        Name = "ContactSheet"
        grp_Categories.ResumeLayout(False)
        grp_Categories.PerformLayout()
        grp_Links.ResumeLayout(False)
        grp_Photo.ResumeLayout(False)
        CType(pic_Photo, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents lbl_Name As Label
    Friend WithEvents txt_Name As TextBox
    Friend WithEvents lbl_Nickname As Label
    Friend WithEvents txt_Nickname As TextBox
    Friend WithEvents lbl_Organization As Label
    Friend WithEvents txt_Organization As ComboBox
    Friend WithEvents lbl_Title As Label
    Friend WithEvents txt_Title As ComboBox
    Friend WithEvents lbl_Phones As Label
    Friend WithEvents txt_Phones As TextBox
    Friend WithEvents lbl_Emails As Label
    Friend WithEvents txt_Emails As TextBox
    Friend WithEvents lbl_Web As Label
    Friend WithEvents txt_Web As TextBox
    Friend WithEvents lbl_Address As Label
    Friend WithEvents txt_Address As TextBox
    Friend WithEvents lbl_Birthday As Label
    Friend WithEvents txt_Birthday As TextBox
    Friend WithEvents lbl_Note As Label
    Friend WithEvents txt_Note As TextBox
    Friend WithEvents grp_Categories As GroupBox
    Friend WithEvents lst_Categories As CheckedListBox
    Friend WithEvents txt_NewCategory As TextBox
    Friend WithEvents cmd_AddCategory As Button
    Friend WithEvents grp_Photo As GroupBox
    Friend WithEvents pic_Photo As PictureBox
    Friend WithEvents cmd_Browse As Button
    Friend WithEvents cmd_Paste As Button
    Friend WithEvents cmd_Web As Button
    Friend WithEvents cmd_BringIn As Button
    Friend WithEvents cmd_Remove As Button
    Friend WithEvents lbl_PhotoInfo As Label
    Friend WithEvents grp_Links As GroupBox
    Friend WithEvents lst_Links As ListView
    Friend WithEvents col_LinkName As ColumnHeader
    Friend WithEvents col_LinkRelation As ColumnHeader
    Friend WithEvents col_LinkCategories As ColumnHeader
    Friend WithEvents cmd_LinkAdd As Button
    Friend WithEvents cmd_LinkRemove As Button
    Friend WithEvents lbl_LinksInfo As Label

End Class
