<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Frame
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Frame))
        Desktops = New Desktop_Tabs()
        cmd_Exit = New Button()
        cmd_About = New Button()
        Sidebar = New FenreVel.SlideBox()
        Facts = New PropertyView()
        RightColumn = New Panel()
        TopBand = New Panel()
        SuspendLayout()
        '
        'Desktops
        '
        Desktops.Name = "Desktops"
        Desktops.Dock = DockStyle.Fill
        Desktops.Location = New Point(0, 0)
        Desktops.Size = New Size(894, 488)
        Desktops.TabIndex = 0
        '
        'cmd_Exit
        '
        cmd_Exit.Anchor = CType((AnchorStyles.Bottom Or AnchorStyles.Right), AnchorStyles)
        cmd_Exit.Size = New Size(76, 22)
        cmd_Exit.Font = New Font("Segoe UI", 8.0!)
        cmd_Exit.Name = "cmd_Exit"
        cmd_Exit.TabIndex = 5
        cmd_Exit.Text = "Exit"
        cmd_Exit.UseVisualStyleBackColor = True
        '
        'cmd_About
        '
        cmd_About.Anchor = CType((AnchorStyles.Bottom Or AnchorStyles.Right), AnchorStyles)
        cmd_About.Size = New Size(76, 22)
        cmd_About.Font = New Font("Segoe UI", 8.0!)
        cmd_About.Name = "cmd_About"
        cmd_About.TabIndex = 6
        cmd_About.Text = "About"
        cmd_About.UseVisualStyleBackColor = True
        '
        'Sidebar
        '
        Sidebar.Edge = FenreVel.SlideBox.Edges.Right
        Sidebar.StripThickness = 20
        Sidebar.StripColor = SystemColors.Menu
        Sidebar.PanelExtent = 300
        Sidebar.AllowCollapse = True
        Sidebar.Translucent = False
        Sidebar.Name = "Sidebar"
        Sidebar.TabIndex = 8
        '
        'RightColumn
        '
        RightColumn.Dock = DockStyle.Right
        RightColumn.Name = "RightColumn"
        RightColumn.Size = New Size(20, 488)
        RightColumn.TabIndex = 7
        RightColumn.Controls.Add(Sidebar)
        RightColumn.Controls.Add(TopBand)
        '
        'TopBand
        '
        TopBand.Dock = DockStyle.Top
        TopBand.Name = "TopBand"
        TopBand.Size = New Size(20, 32)
        TopBand.TabIndex = 0
        '
        'Frame
        '
        AutoScaleDimensions = New SizeF(7.0!, 15.0!)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(894, 488)
        Controls.Add(Desktops)
        Controls.Add(RightColumn)
        DoubleBuffered = True
        FormBorderStyle = FormBorderStyle.None
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        Name = "Frame"
        StartPosition = FormStartPosition.Manual
        Text = "Desktop Minder"
        WindowState = FormWindowState.Maximized
        PropertiesPane = AddSidePanel("Properties", SystemColors.Control)
        PlaylistPane = AddSidePanel("Jukebox", SystemColors.Window)
        '
        'Facts
        '
        Facts.Dock = DockStyle.Fill
        Facts.Name = "Facts"
        PropertiesPane.Controls.Add(Facts)
        Sidebar.Collapse()
        ResumeLayout(False)

    End Sub

    Friend WithEvents Sidebar As FenreVel.SlideBox
    Friend WithEvents RightColumn As System.Windows.Forms.Panel
    Friend WithEvents TopBand As System.Windows.Forms.Panel
    ' The properties drawer and the jukebox drawer on the side strip.
    Friend WithEvents PropertiesPane As FenreVel.SlidePanel
    Friend WithEvents PlaylistPane As FenreVel.SlidePanel
    Friend WithEvents Facts As PropertyView
    Public WithEvents Desktops As Desktop_Tabs
    Friend WithEvents cmd_Exit As System.Windows.Forms.Button
    Friend WithEvents cmd_About As System.Windows.Forms.Button

End Class
