<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Wizard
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
        Me.lbl_Kind = New System.Windows.Forms.Label()
        Me.cbo_Kind = New System.Windows.Forms.ComboBox()
        Me.lbl_Called = New System.Windows.Forms.Label()
        Me.txt_Called = New PlaceholderTextBox()
        Me.lbl_Name = New System.Windows.Forms.Label()
        Me.txt_Name = New System.Windows.Forms.TextBox()
        Me.lbl_Address = New System.Windows.Forms.Label()
        Me.txt_Address = New System.Windows.Forms.TextBox()
        Me.lbl_Password = New System.Windows.Forms.Label()
        Me.txt_Password = New PlaceholderTextBox()
        Me.chk_Show = New System.Windows.Forms.CheckBox()
        Me.lnk_Note = New System.Windows.Forms.LinkLabel()
        Me.lbl_Where = New System.Windows.Forms.Label()
        Me.grp_Servers = New System.Windows.Forms.GroupBox()
        Me.cmd_Check = New System.Windows.Forms.Button()
        Me.lbl_Result = New System.Windows.Forms.Label()
        Me.lbl_In = New System.Windows.Forms.Label()
        Me.lbl_Host = New System.Windows.Forms.Label()
        Me.txt_Host = New System.Windows.Forms.TextBox()
        Me.lbl_Port = New System.Windows.Forms.Label()
        Me.txt_Port = New System.Windows.Forms.TextBox()
        Me.chk_Ssl = New System.Windows.Forms.CheckBox()
        Me.lbl_User = New System.Windows.Forms.Label()
        Me.txt_User = New System.Windows.Forms.TextBox()
        Me.lbl_Mode = New System.Windows.Forms.Label()
        Me.opt_Copy = New System.Windows.Forms.RadioButton()
        Me.opt_Move = New System.Windows.Forms.RadioButton()
        Me.lbl_Out = New System.Windows.Forms.Label()
        Me.lbl_Smtp = New System.Windows.Forms.Label()
        Me.txt_Smtp = New System.Windows.Forms.TextBox()
        Me.lbl_SmtpPort = New System.Windows.Forms.Label()
        Me.txt_SmtpPort = New System.Windows.Forms.TextBox()
        Me.grp_Spam = New System.Windows.Forms.GroupBox()
        Me.chk_SelfSpam = New System.Windows.Forms.CheckBox()
        Me.chk_Bitcoin = New System.Windows.Forms.CheckBox()
        Me.chk_Age = New System.Windows.Forms.CheckBox()
        Me.chk_Feeds = New System.Windows.Forms.CheckBox()
        Me.chk_Replace = New System.Windows.Forms.CheckBox()
        Me.lbl_NewsKeep = New System.Windows.Forms.Label()
        Me.nud_NewsKeep = New System.Windows.Forms.NumericUpDown()
        Me.lbl_NewsDay = New System.Windows.Forms.Label()
        Me.lbl_Keep = New System.Windows.Forms.Label()
        Me.nud_Keep = New System.Windows.Forms.NumericUpDown()
        Me.lbl_Days = New System.Windows.Forms.Label()
        Me.lbl_Crowd = New System.Windows.Forms.Label()
        Me.nud_Crowd = New System.Windows.Forms.NumericUpDown()
        Me.lbl_Crowded = New System.Windows.Forms.Label()
        Me.lbl_Known = New System.Windows.Forms.Label()
        Me.nud_Known = New System.Windows.Forms.NumericUpDown()
        Me.lbl_Percent = New System.Windows.Forms.Label()
        Me.cmd_OK = New System.Windows.Forms.Button()
        Me.cmd_Cancel = New System.Windows.Forms.Button()
        Me.tip_Mode = New System.Windows.Forms.ToolTip(Me.components)
        Me.grp_Servers.SuspendLayout()
        Me.grp_Spam.SuspendLayout()
        CType(Me.nud_Keep, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nud_NewsKeep, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nud_Crowd, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nud_Known, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lbl_Kind
        '
        Me.lbl_Kind.Location = New System.Drawing.Point(14, 16)
        Me.lbl_Kind.Name = "lbl_Kind"
        Me.lbl_Kind.Size = New System.Drawing.Size(112, 20)
        Me.lbl_Kind.TabIndex = 0
        Me.lbl_Kind.Text = "Account"
        '
        'cbo_Kind
        '
        Me.cbo_Kind.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbo_Kind.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbo_Kind.Location = New System.Drawing.Point(132, 14)
        Me.cbo_Kind.Name = "cbo_Kind"
        Me.cbo_Kind.Size = New System.Drawing.Size(348, 23)
        Me.cbo_Kind.TabIndex = 1
        '
        'lbl_Called
        '
        Me.lbl_Called.Location = New System.Drawing.Point(14, 46)
        Me.lbl_Called.Name = "lbl_Called"
        Me.lbl_Called.Size = New System.Drawing.Size(112, 20)
        Me.lbl_Called.TabIndex = 2
        Me.lbl_Called.Text = "Call it"
        '
        'txt_Called
        '
        Me.txt_Called.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txt_Called.Location = New System.Drawing.Point(132, 44)
        Me.txt_Called.Name = "txt_Called"
        Me.txt_Called.PlaceholderText = "anything you like -- Work Gmail, Old Yahoo, Norbenia"
        Me.txt_Called.Size = New System.Drawing.Size(348, 23)
        Me.txt_Called.TabIndex = 3
        '
        'lbl_Name
        '
        Me.lbl_Name.Location = New System.Drawing.Point(14, 76)
        Me.lbl_Name.Name = "lbl_Name"
        Me.lbl_Name.Size = New System.Drawing.Size(112, 20)
        Me.lbl_Name.TabIndex = 4
        Me.lbl_Name.Text = "Your name"
        '
        'txt_Name
        '
        Me.txt_Name.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txt_Name.Location = New System.Drawing.Point(132, 74)
        Me.txt_Name.Name = "txt_Name"
        Me.txt_Name.Size = New System.Drawing.Size(348, 23)
        Me.txt_Name.TabIndex = 5
        '
        'lbl_Address
        '
        Me.lbl_Address.Location = New System.Drawing.Point(14, 106)
        Me.lbl_Address.Name = "lbl_Address"
        Me.lbl_Address.Size = New System.Drawing.Size(112, 20)
        Me.lbl_Address.TabIndex = 6
        Me.lbl_Address.Text = "Email address"
        '
        'txt_Address
        '
        Me.txt_Address.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txt_Address.Location = New System.Drawing.Point(132, 104)
        Me.txt_Address.Name = "txt_Address"
        Me.txt_Address.Size = New System.Drawing.Size(348, 23)
        Me.txt_Address.TabIndex = 7
        '
        'lbl_Password
        '
        Me.lbl_Password.Location = New System.Drawing.Point(14, 136)
        Me.lbl_Password.Name = "lbl_Password"
        Me.lbl_Password.Size = New System.Drawing.Size(112, 20)
        Me.lbl_Password.TabIndex = 8
        Me.lbl_Password.Text = "Password"
        '
        'txt_Password
        '
        Me.txt_Password.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txt_Password.Location = New System.Drawing.Point(132, 134)
        Me.txt_Password.Name = "txt_Password"
        Me.txt_Password.Size = New System.Drawing.Size(348, 23)
        Me.txt_Password.TabIndex = 9
        Me.txt_Password.UseSystemPasswordChar = True
        '
        'chk_Show
        '
        Me.chk_Show.Location = New System.Drawing.Point(132, 160)
        Me.chk_Show.Name = "chk_Show"
        Me.chk_Show.Size = New System.Drawing.Size(220, 20)
        Me.chk_Show.TabIndex = 10
        Me.chk_Show.Text = "Show what I am typing"
        Me.chk_Show.UseVisualStyleBackColor = True
        '
        'lnk_Note
        '
        Me.lnk_Note.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnk_Note.ForeColor = System.Drawing.Color.DimGray
        Me.lnk_Note.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lnk_Note.Location = New System.Drawing.Point(14, 186)
        Me.lnk_Note.Name = "lnk_Note"
        Me.lnk_Note.Size = New System.Drawing.Size(466, 62)
        Me.lnk_Note.TabIndex = 11
        '
        'lbl_Where
        '
        Me.lbl_Where.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl_Where.AutoEllipsis = True
        Me.lbl_Where.ForeColor = System.Drawing.Color.DimGray
        Me.lbl_Where.Location = New System.Drawing.Point(14, 252)
        Me.lbl_Where.Name = "lbl_Where"
        Me.lbl_Where.Size = New System.Drawing.Size(466, 18)
        Me.lbl_Where.TabIndex = 12
        '
        'grp_Servers
        '
        Me.grp_Servers.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grp_Servers.Controls.Add(Me.cmd_Check)
        Me.grp_Servers.Controls.Add(Me.lbl_Result)
        Me.grp_Servers.Controls.Add(Me.lbl_In)
        Me.grp_Servers.Controls.Add(Me.lbl_Host)
        Me.grp_Servers.Controls.Add(Me.txt_Host)
        Me.grp_Servers.Controls.Add(Me.lbl_Port)
        Me.grp_Servers.Controls.Add(Me.txt_Port)
        Me.grp_Servers.Controls.Add(Me.chk_Ssl)
        Me.grp_Servers.Controls.Add(Me.lbl_User)
        Me.grp_Servers.Controls.Add(Me.txt_User)
        Me.grp_Servers.Controls.Add(Me.lbl_Mode)
        Me.grp_Servers.Controls.Add(Me.opt_Copy)
        Me.grp_Servers.Controls.Add(Me.opt_Move)
        Me.grp_Servers.Controls.Add(Me.lbl_Out)
        Me.grp_Servers.Controls.Add(Me.lbl_Smtp)
        Me.grp_Servers.Controls.Add(Me.txt_Smtp)
        Me.grp_Servers.Controls.Add(Me.lbl_SmtpPort)
        Me.grp_Servers.Controls.Add(Me.txt_SmtpPort)
        Me.grp_Servers.Location = New System.Drawing.Point(14, 278)
        Me.grp_Servers.Name = "grp_Servers"
        Me.grp_Servers.Size = New System.Drawing.Size(466, 318)
        Me.grp_Servers.TabIndex = 13
        Me.grp_Servers.TabStop = False
        Me.grp_Servers.Text = "Mail Servers"
        '
        'cmd_Check
        '
        Me.cmd_Check.Location = New System.Drawing.Point(12, 24)
        Me.cmd_Check.Name = "cmd_Check"
        Me.cmd_Check.Size = New System.Drawing.Size(112, 27)
        Me.cmd_Check.TabIndex = 0
        Me.cmd_Check.Text = "Check Server"
        Me.cmd_Check.UseVisualStyleBackColor = True
        '
        'lbl_Result
        '
        Me.lbl_Result.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl_Result.ForeColor = System.Drawing.Color.DimGray
        Me.lbl_Result.Location = New System.Drawing.Point(130, 20)
        Me.lbl_Result.Name = "lbl_Result"
        Me.lbl_Result.Size = New System.Drawing.Size(324, 48)
        Me.lbl_Result.TabIndex = 1
        Me.lbl_Result.Text = "Nothing is sent and no password is used: this only asks whether the server is the" &
    "re and whether its certificate is made out to the name below."
        '
        'lbl_In
        '
        Me.lbl_In.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl_In.Font = New System.Drawing.Font("Segoe UI", 8.5!, System.Drawing.FontStyle.Bold)
        Me.lbl_In.ForeColor = System.Drawing.Color.DimGray
        Me.lbl_In.Location = New System.Drawing.Point(12, 78)
        Me.lbl_In.Name = "lbl_In"
        Me.lbl_In.Size = New System.Drawing.Size(442, 18)
        Me.lbl_In.TabIndex = 2
        Me.lbl_In.Text = "MAIL COMING IN"
        '
        'lbl_Host
        '
        Me.lbl_Host.Location = New System.Drawing.Point(12, 102)
        Me.lbl_Host.Name = "lbl_Host"
        Me.lbl_Host.Size = New System.Drawing.Size(104, 20)
        Me.lbl_Host.TabIndex = 3
        Me.lbl_Host.Text = "Server"
        '
        'txt_Host
        '
        Me.txt_Host.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txt_Host.Location = New System.Drawing.Point(118, 100)
        Me.txt_Host.Name = "txt_Host"
        Me.txt_Host.Size = New System.Drawing.Size(336, 23)
        Me.txt_Host.TabIndex = 4
        '
        'lbl_Port
        '
        Me.lbl_Port.Location = New System.Drawing.Point(12, 132)
        Me.lbl_Port.Name = "lbl_Port"
        Me.lbl_Port.Size = New System.Drawing.Size(104, 20)
        Me.lbl_Port.TabIndex = 5
        Me.lbl_Port.Text = "Port"
        '
        'txt_Port
        '
        Me.txt_Port.Location = New System.Drawing.Point(118, 130)
        Me.txt_Port.Name = "txt_Port"
        Me.txt_Port.Size = New System.Drawing.Size(70, 23)
        Me.txt_Port.TabIndex = 6
        Me.txt_Port.Text = "995"
        '
        'chk_Ssl
        '
        Me.chk_Ssl.Checked = True
        Me.chk_Ssl.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chk_Ssl.Location = New System.Drawing.Point(202, 131)
        Me.chk_Ssl.Name = "chk_Ssl"
        Me.chk_Ssl.Size = New System.Drawing.Size(200, 20)
        Me.chk_Ssl.TabIndex = 7
        Me.chk_Ssl.Text = "Encrypted (recommended)"
        Me.chk_Ssl.UseVisualStyleBackColor = True
        '
        'lbl_User
        '
        Me.lbl_User.Location = New System.Drawing.Point(12, 162)
        Me.lbl_User.Name = "lbl_User"
        Me.lbl_User.Size = New System.Drawing.Size(104, 20)
        Me.lbl_User.TabIndex = 8
        Me.lbl_User.Text = "Sign in as"
        '
        'txt_User
        '
        Me.txt_User.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txt_User.Location = New System.Drawing.Point(118, 160)
        Me.txt_User.Name = "txt_User"
        Me.txt_User.Size = New System.Drawing.Size(336, 23)
        Me.txt_User.TabIndex = 9
        '
        'lbl_Mode
        '
        Me.lbl_Mode.Location = New System.Drawing.Point(12, 192)
        Me.lbl_Mode.Name = "lbl_Mode"
        Me.lbl_Mode.Size = New System.Drawing.Size(104, 20)
        Me.lbl_Mode.TabIndex = 10
        Me.lbl_Mode.Text = "Collect by"
        '
        'opt_Copy
        '
        Me.opt_Copy.Location = New System.Drawing.Point(118, 190)
        Me.opt_Copy.Name = "opt_Copy"
        Me.opt_Copy.Size = New System.Drawing.Size(160, 22)
        Me.opt_Copy.TabIndex = 11
        Me.opt_Copy.TabStop = True
        Me.opt_Copy.Text = "Copy from host"
        Me.opt_Copy.UseVisualStyleBackColor = True
        '
        'opt_Move
        '
        Me.opt_Move.Checked = True
        Me.opt_Move.Location = New System.Drawing.Point(284, 190)
        Me.opt_Move.Name = "opt_Move"
        Me.opt_Move.Size = New System.Drawing.Size(160, 22)
        Me.opt_Move.TabIndex = 12
        Me.opt_Move.TabStop = True
        Me.opt_Move.Text = "Move from host"
        Me.opt_Move.UseVisualStyleBackColor = True
        '
        'lbl_Out
        '
        Me.lbl_Out.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl_Out.Font = New System.Drawing.Font("Segoe UI", 8.5!, System.Drawing.FontStyle.Bold)
        Me.lbl_Out.ForeColor = System.Drawing.Color.DimGray
        Me.lbl_Out.Location = New System.Drawing.Point(12, 228)
        Me.lbl_Out.Name = "lbl_Out"
        Me.lbl_Out.Size = New System.Drawing.Size(442, 18)
        Me.lbl_Out.TabIndex = 13
        Me.lbl_Out.Text = "MAIL GOING OUT"
        '
        'lbl_Smtp
        '
        Me.lbl_Smtp.Location = New System.Drawing.Point(12, 252)
        Me.lbl_Smtp.Name = "lbl_Smtp"
        Me.lbl_Smtp.Size = New System.Drawing.Size(104, 20)
        Me.lbl_Smtp.TabIndex = 14
        Me.lbl_Smtp.Text = "Server"
        '
        'txt_Smtp
        '
        Me.txt_Smtp.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txt_Smtp.Location = New System.Drawing.Point(118, 250)
        Me.txt_Smtp.Name = "txt_Smtp"
        Me.txt_Smtp.Size = New System.Drawing.Size(336, 23)
        Me.txt_Smtp.TabIndex = 15
        '
        'lbl_SmtpPort
        '
        Me.lbl_SmtpPort.Location = New System.Drawing.Point(12, 282)
        Me.lbl_SmtpPort.Name = "lbl_SmtpPort"
        Me.lbl_SmtpPort.Size = New System.Drawing.Size(104, 20)
        Me.lbl_SmtpPort.TabIndex = 16
        Me.lbl_SmtpPort.Text = "Port"
        '
        'txt_SmtpPort
        '
        Me.txt_SmtpPort.Location = New System.Drawing.Point(118, 280)
        Me.txt_SmtpPort.Name = "txt_SmtpPort"
        Me.txt_SmtpPort.Size = New System.Drawing.Size(70, 23)
        Me.txt_SmtpPort.TabIndex = 17
        Me.txt_SmtpPort.Text = "587"
        '
        'grp_Spam
        '
        Me.grp_Spam.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grp_Spam.Controls.Add(Me.chk_SelfSpam)
        Me.grp_Spam.Controls.Add(Me.chk_Bitcoin)
        Me.grp_Spam.Controls.Add(Me.chk_Age)
        Me.grp_Spam.Controls.Add(Me.chk_Feeds)
        Me.grp_Spam.Controls.Add(Me.chk_Replace)
        Me.grp_Spam.Controls.Add(Me.lbl_NewsKeep)
        Me.grp_Spam.Controls.Add(Me.nud_NewsKeep)
        Me.grp_Spam.Controls.Add(Me.lbl_NewsDay)
        Me.grp_Spam.Controls.Add(Me.lbl_Keep)
        Me.grp_Spam.Controls.Add(Me.nud_Keep)
        Me.grp_Spam.Controls.Add(Me.lbl_Days)
        Me.grp_Spam.Controls.Add(Me.lbl_Crowd)
        Me.grp_Spam.Controls.Add(Me.nud_Crowd)
        Me.grp_Spam.Controls.Add(Me.lbl_Crowded)
        Me.grp_Spam.Controls.Add(Me.lbl_Known)
        Me.grp_Spam.Controls.Add(Me.nud_Known)
        Me.grp_Spam.Controls.Add(Me.lbl_Percent)
        Me.grp_Spam.Location = New System.Drawing.Point(14, 604)
        Me.grp_Spam.Name = "grp_Spam"
        Me.grp_Spam.Size = New System.Drawing.Size(466, 252)
        Me.grp_Spam.TabIndex = 14
        Me.grp_Spam.TabStop = False
        Me.grp_Spam.Text = "Spam Watch"
        '
        'chk_SelfSpam
        '
        Me.chk_SelfSpam.Checked = True
        Me.chk_SelfSpam.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chk_SelfSpam.Location = New System.Drawing.Point(12, 24)
        Me.chk_SelfSpam.Name = "chk_SelfSpam"
        Me.chk_SelfSpam.Size = New System.Drawing.Size(442, 22)
        Me.chk_SelfSpam.TabIndex = 0
        Me.chk_SelfSpam.Text = "Mail from my own address that my host does not vouch for is spam"
        Me.chk_SelfSpam.UseVisualStyleBackColor = True
        '
        'chk_Bitcoin
        '
        Me.chk_Bitcoin.Checked = True
        Me.chk_Bitcoin.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chk_Bitcoin.Location = New System.Drawing.Point(12, 50)
        Me.chk_Bitcoin.Name = "chk_Bitcoin"
        Me.chk_Bitcoin.Size = New System.Drawing.Size(442, 22)
        Me.chk_Bitcoin.TabIndex = 1
        Me.chk_Bitcoin.Text = "A Bitcoin address in a message counts against it"
        Me.chk_Bitcoin.UseVisualStyleBackColor = True
        '
        'chk_Age
        '
        Me.chk_Age.Checked = True
        Me.chk_Age.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chk_Age.Location = New System.Drawing.Point(12, 76)
        Me.chk_Age.Name = "chk_Age"
        Me.chk_Age.Size = New System.Drawing.Size(442, 22)
        Me.chk_Age.TabIndex = 2
        Me.chk_Age.Text = "Look up how old a sender's website is"
        Me.chk_Age.UseVisualStyleBackColor = True
        '
        'chk_Feeds
        '
        Me.chk_Feeds.Checked = True
        Me.chk_Feeds.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chk_Feeds.Location = New System.Drawing.Point(12, 102)
        Me.chk_Feeds.Name = "chk_Feeds"
        Me.chk_Feeds.Size = New System.Drawing.Size(442, 22)
        Me.chk_Feeds.TabIndex = 3
        Me.chk_Feeds.Text = "Check links against the daily list of phishing pages"
        Me.chk_Feeds.UseVisualStyleBackColor = True
        '
        'chk_Replace
        '
        Me.chk_Replace.Checked = True
        Me.chk_Replace.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chk_Replace.Location = New System.Drawing.Point(12, 128)
        Me.chk_Replace.Name = "chk_Replace"
        Me.chk_Replace.Size = New System.Drawing.Size(290, 22)
        Me.chk_Replace.TabIndex = 4
        Me.chk_Replace.Text = "Replace yesterday's newsletter with today's"
        Me.chk_Replace.UseVisualStyleBackColor = True
        '
        'lbl_NewsKeep
        '
        Me.lbl_NewsKeep.Location = New System.Drawing.Point(306, 131)
        Me.lbl_NewsKeep.Name = "lbl_NewsKeep"
        Me.lbl_NewsKeep.Size = New System.Drawing.Size(54, 20)
        Me.lbl_NewsKeep.TabIndex = 20
        Me.lbl_NewsKeep.Text = "keeping"
        '
        'nud_NewsKeep
        '
        Me.nud_NewsKeep.Location = New System.Drawing.Point(360, 127)
        Me.nud_NewsKeep.Maximum = New Decimal(New Integer() {99, 0, 0, 0})
        Me.nud_NewsKeep.Name = "nud_NewsKeep"
        Me.nud_NewsKeep.Size = New System.Drawing.Size(44, 23)
        Me.nud_NewsKeep.TabIndex = 21
        '
        'lbl_NewsDay
        '
        Me.lbl_NewsDay.Location = New System.Drawing.Point(408, 131)
        Me.lbl_NewsDay.Name = "lbl_NewsDay"
        Me.lbl_NewsDay.Size = New System.Drawing.Size(50, 20)
        Me.lbl_NewsDay.TabIndex = 22
        Me.lbl_NewsDay.Text = "a day"
        '
        'lbl_Keep
        '
        Me.lbl_Keep.Location = New System.Drawing.Point(12, 162)
        Me.lbl_Keep.Name = "lbl_Keep"
        Me.lbl_Keep.Size = New System.Drawing.Size(86, 20)
        Me.lbl_Keep.TabIndex = 5
        Me.lbl_Keep.Text = "Keep spam for"
        '
        'nud_Keep
        '
        Me.nud_Keep.Location = New System.Drawing.Point(100, 159)
        Me.nud_Keep.Maximum = New Decimal(New Integer() {87600, 0, 0, 0})
        Me.nud_Keep.Name = "nud_Keep"
        Me.nud_Keep.Size = New System.Drawing.Size(64, 23)
        Me.nud_Keep.TabIndex = 6
        Me.nud_Keep.Value = New Decimal(New Integer() {24, 0, 0, 0})
        '
        'lbl_Days
        '
        Me.lbl_Days.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl_Days.Location = New System.Drawing.Point(172, 162)
        Me.lbl_Days.Name = "lbl_Days"
        Me.lbl_Days.Size = New System.Drawing.Size(282, 20)
        Me.lbl_Days.TabIndex = 7
        Me.lbl_Days.Text = "hours, then delete it"
        '
        'lbl_Crowd
        '
        Me.lbl_Crowd.Location = New System.Drawing.Point(12, 190)
        Me.lbl_Crowd.Name = "lbl_Crowd"
        Me.lbl_Crowd.Size = New System.Drawing.Size(86, 20)
        Me.lbl_Crowd.TabIndex = 8
        Me.lbl_Crowd.Text = "Too many is"
        '
        'nud_Crowd
        '
        Me.nud_Crowd.Location = New System.Drawing.Point(100, 187)
        Me.nud_Crowd.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nud_Crowd.Name = "nud_Crowd"
        Me.nud_Crowd.Size = New System.Drawing.Size(64, 23)
        Me.nud_Crowd.TabIndex = 9
        Me.nud_Crowd.Value = New Decimal(New Integer() {20, 0, 0, 0})
        '
        'lbl_Crowded
        '
        Me.lbl_Crowded.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl_Crowded.Location = New System.Drawing.Point(172, 190)
        Me.lbl_Crowded.Name = "lbl_Crowded"
        Me.lbl_Crowded.Size = New System.Drawing.Size(282, 20)
        Me.lbl_Crowded.TabIndex = 10
        Me.lbl_Crowded.Text = "strangers on one message (0 = never)"
        '
        'lbl_Known
        '
        Me.lbl_Known.Location = New System.Drawing.Point(12, 218)
        Me.lbl_Known.Name = "lbl_Known"
        Me.lbl_Known.Size = New System.Drawing.Size(86, 20)
        Me.lbl_Known.TabIndex = 11
        Me.lbl_Known.Text = "Unless I know"
        '
        'nud_Known
        '
        Me.nud_Known.Location = New System.Drawing.Point(100, 215)
        Me.nud_Known.Maximum = New Decimal(New Integer() {100, 0, 0, 0})
        Me.nud_Known.Name = "nud_Known"
        Me.nud_Known.Size = New System.Drawing.Size(64, 23)
        Me.nud_Known.TabIndex = 12
        Me.nud_Known.Value = New Decimal(New Integer() {75, 0, 0, 0})
        '
        'lbl_Percent
        '
        Me.lbl_Percent.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbl_Percent.Location = New System.Drawing.Point(172, 218)
        Me.lbl_Percent.Name = "lbl_Percent"
        Me.lbl_Percent.Size = New System.Drawing.Size(282, 20)
        Me.lbl_Percent.TabIndex = 13
        Me.lbl_Percent.Text = "% of the people on it"
        '
        'cmd_OK
        '
        Me.cmd_OK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmd_OK.Location = New System.Drawing.Point(274, 872)
        Me.cmd_OK.Name = "cmd_OK"
        Me.cmd_OK.Size = New System.Drawing.Size(120, 27)
        Me.cmd_OK.TabIndex = 15
        Me.cmd_OK.Text = "Make Mailbox"
        Me.cmd_OK.UseVisualStyleBackColor = True
        '
        'cmd_Cancel
        '
        Me.cmd_Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmd_Cancel.Location = New System.Drawing.Point(400, 872)
        Me.cmd_Cancel.Name = "cmd_Cancel"
        Me.cmd_Cancel.Size = New System.Drawing.Size(80, 27)
        Me.cmd_Cancel.TabIndex = 16
        Me.cmd_Cancel.Text = "Cancel"
        Me.cmd_Cancel.UseVisualStyleBackColor = True
        '
        'tip_Mode
        '
        Me.tip_Mode.AutoPopDelay = 20000
        Me.tip_Mode.InitialDelay = 400
        Me.tip_Mode.SetToolTip(Me.opt_Copy, "Copy: the host keeps its copy of every message you collect." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Nothing is ever deleted from it.")
        Me.tip_Mode.SetToolTip(Me.opt_Move, "Move: once a message has been collected and is safe on this computer, the host's " &
        "copy is deleted." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "A message is never deleted from the host unless it is on this computer.")
        Me.tip_Mode.SetToolTip(Me.chk_SelfSpam, "Anybody can write any From line, and ""from you, to you"" is what a forger writes to say they have your account." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Mail that really went through your own host is not affected. Untick this if" &
        " you mail yourself by some other route.")
        Me.tip_Mode.SetToolTip(Me.chk_Bitcoin, "A Bitcoin address is in every exchange's receipt and in some invoices, so it only " &
        "counts a little." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Untick this if you deal in Bitcoin. The extortion message is a scam whatever this says.")
        Me.tip_Mode.SetToolTip(Me.chk_Age, "A great deal of spam comes from a domain registered days ago." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Each domain is asked about once, from the registry that holds it, and the answer is" &
        " kept." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "The registry sees the domain's name and nothing about whose mail it is.")
        Me.tip_Mode.SetToolTip(Me.chk_Feeds, "A published list of web pages used for phishing is downloaded once a day and matc" &
        "hed here." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Nothing about your mail is sent anywhere: only the list is fetched.")
        Me.tip_Mode.SetToolTip(Me.chk_Replace, "When a newer newsletter arrives from the same sender, the older ones are deleted -" &
        "- to the Recycle Bin," & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "and only once the host's copy of them is gone. Needs Move from host: with Copy, n" &
        "othing is deleted.")
        Me.tip_Mode.SetToolTip(Me.nud_NewsKeep, "How many newsletters of one kind to keep, the newest of them. 0 keeps all of the " &
        "newest day's," & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "because some senders send several editions a day. 1 keeps only the latest." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "A newsletter is one name from one site, whichever of the site's addresses it came" &
        " from.")
        Me.tip_Mode.SetToolTip(Me.nud_Keep, "How many hours spam is kept before it is deleted, to the Recycle Bin. 24 is a day" &
        "." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "0 deletes it as soon as the host has let go of its copy. Never while the host s" &
        "till has it," & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "so it needs Move from host: with Copy, nothing is deleted.")
        '
        'Wizard
        '
        Me.AcceptButton = Me.cmd_OK
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(494, 912)
        Me.Controls.Add(Me.lbl_Kind)
        Me.Controls.Add(Me.cbo_Kind)
        Me.Controls.Add(Me.lbl_Called)
        Me.Controls.Add(Me.txt_Called)
        Me.Controls.Add(Me.lbl_Name)
        Me.Controls.Add(Me.txt_Name)
        Me.Controls.Add(Me.lbl_Address)
        Me.Controls.Add(Me.txt_Address)
        Me.Controls.Add(Me.lbl_Password)
        Me.Controls.Add(Me.txt_Password)
        Me.Controls.Add(Me.chk_Show)
        Me.Controls.Add(Me.lnk_Note)
        Me.Controls.Add(Me.lbl_Where)
        Me.Controls.Add(Me.grp_Servers)
        Me.Controls.Add(Me.grp_Spam)
        Me.Controls.Add(Me.cmd_OK)
        Me.Controls.Add(Me.cmd_Cancel)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Wizard"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Set Up Email"
        Me.grp_Servers.ResumeLayout(False)
        Me.grp_Servers.PerformLayout()
        Me.grp_Spam.ResumeLayout(False)
        CType(Me.nud_Keep, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nud_NewsKeep, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nud_Crowd, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nud_Known, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lbl_Kind As Label
    Friend WithEvents cbo_Kind As ComboBox
    Friend WithEvents lbl_Name As Label
    Friend WithEvents txt_Name As TextBox
    Friend WithEvents lbl_Address As Label
    Friend WithEvents txt_Address As TextBox
    Friend WithEvents lbl_Password As Label
    Friend WithEvents txt_Password As PlaceholderTextBox
    Friend WithEvents chk_Show As CheckBox
    Friend WithEvents lnk_Note As LinkLabel
    Friend WithEvents lbl_Called As Label
    Friend WithEvents txt_Called As PlaceholderTextBox
    Friend WithEvents lbl_Where As Label
    Friend WithEvents grp_Servers As GroupBox
    Friend WithEvents lbl_In As Label
    Friend WithEvents lbl_Host As Label
    Friend WithEvents txt_Host As TextBox
    Friend WithEvents lbl_Port As Label
    Friend WithEvents txt_Port As TextBox
    Friend WithEvents chk_Ssl As CheckBox
    Friend WithEvents lbl_User As Label
    Friend WithEvents txt_User As TextBox
    Friend WithEvents lbl_Mode As Label
    Friend WithEvents opt_Copy As RadioButton
    Friend WithEvents opt_Move As RadioButton
    Friend WithEvents lbl_Out As Label
    Friend WithEvents lbl_Smtp As Label
    Friend WithEvents txt_Smtp As TextBox
    Friend WithEvents lbl_SmtpPort As Label
    Friend WithEvents txt_SmtpPort As TextBox
    Friend WithEvents cmd_Check As Button
    Friend WithEvents lbl_Result As Label
    Friend WithEvents grp_Spam As GroupBox
    Friend WithEvents chk_SelfSpam As CheckBox
    Friend WithEvents chk_Bitcoin As CheckBox
    Friend WithEvents chk_Age As CheckBox
    Friend WithEvents chk_Feeds As CheckBox
    Friend WithEvents chk_Replace As CheckBox
    Friend WithEvents lbl_NewsKeep As Label
    Friend WithEvents nud_NewsKeep As NumericUpDown
    Friend WithEvents lbl_NewsDay As Label
    Friend WithEvents lbl_Keep As Label
    Friend WithEvents nud_Keep As NumericUpDown
    Friend WithEvents lbl_Days As Label
    Friend WithEvents lbl_Crowd As Label
    Friend WithEvents nud_Crowd As NumericUpDown
    Friend WithEvents lbl_Crowded As Label
    Friend WithEvents lbl_Known As Label
    Friend WithEvents nud_Known As NumericUpDown
    Friend WithEvents lbl_Percent As Label
    Friend WithEvents cmd_OK As Button
    Friend WithEvents cmd_Cancel As Button
    Friend tip_Mode As ToolTip
End Class
