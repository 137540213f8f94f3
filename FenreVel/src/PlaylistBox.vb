<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class PlaylistBox
    Inherits UserControl

    Public Event Woke As WokeEventHandler
    Public Event Changed_ As Changed_EventHandler
    Private Held_ As Busy
    Private Ahead_ As Task
    Private Was As List(Of String)
    Private Const Dip As Integer = 300
    Public Event SettingsChanged As SettingsChangedEventHandler
    Friend WithEvents Cue As New System.Windows.Forms.Timer
    Private Film As MediaBox
    Public Event FilmMade As FilmMadeEventHandler
    Public Event FilmBegan As FilmBeganEventHandler
    Public Event FilmMoved As FilmMovedEventHandler
    Public Event FilmPutDown As FilmPutDownEventHandler
    Private Lent As Control
    ''' <summary>
    ''' Matches the Pane and Sleeve height set in InitializeComponent.
    ''' </summary>
    Private Const PaneHeight As Integer = 220
    ''' <summary>
    ''' Matches the Playing_ label height and the Aside width.
    ''' </summary>
    Private Const TitleHeight As Integer = 38
    ''' <summary>
    ''' Height of PlayerHalf: Pane 220 plus Bar 136 plus the title row 38 gives 394.
    ''' </summary>
    Private Const StripHalf As Integer = 394
    Public Event ExpandAsked As ExpandAskedEventHandler
    Public Event ContractAsked As ContractAskedEventHandler
    Public Event Expanded As ExpandedEventHandler
    Public Event Contracted As ContractedEventHandler
    Private _Words As Func(Of String, TrackWords)
    Private Stage_ As Stage
    Private BoldSong As Font
    Private Lasso As RowLasso
    Private Const Between_ As Integer = 14

    <DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Sleeve = New PictureBox
        Bar = New TransportBar
        Playing_ = New Label
        Joins = New Panel
        Never_ = New RadioButton
        Auto_ = New RadioButton
        Always_ = New RadioButton
        Slider = New TrackBar
        Says = New Label
        Room = New Panel
        Songs = New BandListBox
        Verses = New TextBox
        Sung_ = New Label
        Next__ = New Label
        DirectCast(Sleeve, ComponentModel.ISupportInitialize).BeginInit()
        DirectCast(Slider, ComponentModel.ISupportInitialize).BeginInit()
        PlayerHalf = New Panel
        Pane = New Panel
        Aside = New Panel
        Hop = New Button
        PlayerHalf.SuspendLayout()
        Pane.SuspendLayout()
        Aside.SuspendLayout()
        Joins.SuspendLayout()
        Room.SuspendLayout()
        SuspendLayout()
        ' 
        ' PlayerHalf
        ' 
        PlayerHalf.BackColor = Color.FromArgb(CByte(24), CByte(24), CByte(24))
        PlayerHalf.Controls.Add(Playing_)
        PlayerHalf.Controls.Add(Bar)
        PlayerHalf.Controls.Add(Pane)
        PlayerHalf.Dock = DockStyle.Top
        PlayerHalf.Name = "PlayerHalf"
        PlayerHalf.Size = New Size(300, 394)
        PlayerHalf.TabIndex = 0
        ' 
        ' Pane
        ' 
        Pane.BackColor = Color.FromArgb(CByte(24), CByte(24), CByte(24))
        Pane.Controls.Add(Sleeve)
        Pane.Controls.Add(Aside)
        Pane.Dock = DockStyle.Top
        Pane.Name = "Pane"
        Pane.Size = New Size(300, 220)
        Pane.TabIndex = 0
        ' 
        ' Aside
        ' 
        Aside.BackColor = Color.FromArgb(CByte(24), CByte(24), CByte(24))
        Aside.Controls.Add(Hop)
        Aside.Dock = DockStyle.Left
        Aside.Name = "Aside"
        Aside.Size = New Size(38, 220)
        Aside.TabIndex = 1
        ' 
        ' Hop
        ' 
        Hop.BackColor = Color.Transparent
        Hop.FlatAppearance.BorderSize = 0
        Hop.FlatAppearance.MouseDownBackColor = Color.FromArgb(CByte(64), CByte(64), CByte(64))
        Hop.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(48), CByte(48), CByte(48))
        Hop.FlatStyle = FlatStyle.Flat
        Hop.Image = My.Resources.Resources.button_expand
        Hop.Location = New Point(3, 0)
        Hop.Name = "Hop"
        Hop.Size = New Size(32, 32)
        Hop.TabIndex = 0
        Hop.TabStop = False
        Hop.UseVisualStyleBackColor = False
        ' 
        ' Sleeve
        ' 
        Sleeve.Controls.Add(Sung_)
        Sleeve.Controls.Add(Next__)
        Sleeve.BackColor = Color.FromArgb(CByte(24), CByte(24), CByte(24))
        Sleeve.Dock = DockStyle.Fill
        Sleeve.Location = New Point(0, 0)
        Sleeve.Name = "Sleeve"
        Sleeve.Size = New Size(300, 220)
        Sleeve.SizeMode = PictureBoxSizeMode.Zoom
        Sleeve.TabIndex = 0
        Sleeve.TabStop = False
        ' 
        ' Bar
        ' 
        Bar.BackColor = Color.FromArgb(CByte(24), CByte(24), CByte(24))
        Bar.Dock = DockStyle.Top
        Bar.ForeColor = Color.Gainsboro
        Bar.Location = New Point(0, 220)
        Bar.Name = "Bar"
        Bar.Size = New Size(300, 136)
        Bar.TabIndex = 1
        ' 
        ' Playing_
        ' 
        Playing_.AutoEllipsis = True
        Playing_.BackColor = Color.FromArgb(CByte(24), CByte(24), CByte(24))
        Playing_.Dock = DockStyle.Top
        Playing_.Font = New Font("Segoe UI", 8.5F)
        Playing_.ForeColor = Color.Gainsboro
        Playing_.Location = New Point(0, 358)
        Playing_.Name = "Playing_"
        Playing_.Padding = New Padding(10, 2, 10, 2)
        Playing_.Size = New Size(300, 38)
        Playing_.TabIndex = 3
        Playing_.TextAlign = ContentAlignment.MiddleLeft
        Playing_.UseMnemonic = False
        ' 
        ' Joins
        ' 
        Joins.BackColor = Color.FromArgb(CByte(24), CByte(24), CByte(24))
        Joins.Controls.Add(Says)
        Joins.Controls.Add(Slider)
        Joins.Controls.Add(Always_)
        Joins.Controls.Add(Auto_)
        Joins.Controls.Add(Never_)
        Joins.Dock = DockStyle.Top
        Joins.Location = New Point(0, 396)
        Joins.Name = "Joins"
        Joins.Size = New Size(300, 84)
        Joins.TabIndex = 4
        ' 
        ' Never_
        ' 
        Never_.AutoSize = True
        Never_.BackColor = Color.Transparent
        Never_.Font = New Font("Segoe UI", 8F)
        Never_.ForeColor = Color.FromArgb(CByte(210), CByte(210), CByte(210))
        Never_.Location = New Point(60, 4)
        Never_.Name = "Never_"
        Never_.Size = New Size(56, 17)
        Never_.TabIndex = 0
        Never_.Text = "Never"
        Never_.UseVisualStyleBackColor = False
        ' 
        ' Auto_
        ' 
        Auto_.AutoSize = True
        Auto_.BackColor = Color.Transparent
        Auto_.Checked = True
        Auto_.Font = New Font("Segoe UI", 8F)
        Auto_.ForeColor = Color.FromArgb(CByte(210), CByte(210), CByte(210))
        Auto_.Location = New Point(130, 4)
        Auto_.Name = "Auto_"
        Auto_.Size = New Size(48, 17)
        Auto_.TabIndex = 1
        Auto_.TabStop = True
        Auto_.Text = "Auto"
        Auto_.UseVisualStyleBackColor = False
        ' 
        ' Always_
        ' 
        Always_.AutoSize = True
        Always_.BackColor = Color.Transparent
        Always_.Font = New Font("Segoe UI", 8F)
        Always_.ForeColor = Color.FromArgb(CByte(210), CByte(210), CByte(210))
        Always_.Location = New Point(192, 4)
        Always_.Name = "Always_"
        Always_.Size = New Size(60, 17)
        Always_.TabIndex = 2
        Always_.Text = "Always"
        Always_.UseVisualStyleBackColor = False
        ' 
        ' Slider
        ' 
        Slider.AutoSize = False
        Slider.BackColor = Color.FromArgb(CByte(24), CByte(24), CByte(24))
        Slider.LargeChange = 4
        Slider.Location = New Point(4, 26)
        Slider.Maximum = 8
        Slider.Minimum = -8
        Slider.Name = "Slider"
        Slider.Size = New Size(292, 34)
        Slider.SmallChange = 1
        Slider.TabIndex = 3
        Slider.TickFrequency = 4
        ' 
        ' Says
        ' 
        Says.BackColor = Color.Transparent
        Says.Font = New Font("Segoe UI", 8F)
        Says.ForeColor = Color.FromArgb(CByte(210), CByte(210), CByte(210))
        Says.Location = New Point(4, 62)
        Says.Name = "Says"
        Says.Size = New Size(292, 18)
        Says.TabIndex = 4
        Says.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' Room
        ' 
        Room.BackColor = SystemColors.Window
        Room.Controls.Add(Verses)
        Room.Controls.Add(Songs)
        Room.Dock = DockStyle.Fill
        Room.Location = New Point(0, 480)
        Room.Name = "Room"
        Room.Padding = New Padding(8, 6, 6, 8)
        Room.Size = New Size(300, 120)
        Room.TabIndex = 5
        ' 
        ' Songs
        ' 
        Songs.AllowDrop = True
        Songs.BorderStyle = BorderStyle.None
        Songs.Dock = DockStyle.Fill
        Songs.DrawMode = DrawMode.OwnerDrawFixed
        Songs.Font = New Font("Segoe UI", 8.5F)
        Songs.IntegralHeight = False
        Songs.ItemHeight = 20
        Songs.Location = New Point(8, 6)
        Songs.Name = "Songs"
        Songs.SelectionMode = SelectionMode.MultiExtended
        Songs.Size = New Size(286, 176)
        Songs.TabIndex = 0
        ' 
        ' Verses
        ' 
        Verses.BackColor = Color.White
        Verses.BorderStyle = BorderStyle.None
        Verses.Dock = DockStyle.Fill
        Verses.Font = New Font("Segoe UI", 9.5F)
        Verses.ForeColor = Color.Black
        Verses.Location = New Point(8, 6)
        Verses.Multiline = True
        Verses.Name = "Verses"
        Verses.ReadOnly = True
        Verses.ScrollBars = ScrollBars.Vertical
        Verses.Size = New Size(286, 176)
        Verses.TabIndex = 1
        Verses.TabStop = False
        Verses.Visible = False
        ' 
        ' Sung_
        ' 
        Sung_.AutoEllipsis = True
        Sung_.BackColor = Color.FromArgb(CByte(150), CByte(0), CByte(0), CByte(0))
        Sung_.Dock = DockStyle.Bottom
        Sung_.Font = New Font("Segoe UI", 10.5F, FontStyle.Bold)
        Sung_.ForeColor = Color.White
        Sung_.Location = New Point(0, 174)
        Sung_.Name = "Sung_"
        Sung_.Size = New Size(300, 24)
        Sung_.TabIndex = 0
        Sung_.TextAlign = ContentAlignment.MiddleCenter
        Sung_.UseMnemonic = False
        Sung_.Visible = False
        ' 
        ' Next__
        ' 
        Next__.AutoEllipsis = True
        Next__.BackColor = Color.FromArgb(CByte(150), CByte(0), CByte(0), CByte(0))
        Next__.Dock = DockStyle.Bottom
        Next__.Font = New Font("Segoe UI", 9F)
        Next__.ForeColor = Color.FromArgb(CByte(200), CByte(200), CByte(200))
        Next__.Location = New Point(0, 198)
        Next__.Name = "Next__"
        Next__.Size = New Size(300, 22)
        Next__.TabIndex = 1
        Next__.TextAlign = ContentAlignment.MiddleCenter
        Next__.UseMnemonic = False
        Next__.Visible = False
        ' 
        ' PlaylistBox
        ' 
        BackColor = Color.FromArgb(CByte(24), CByte(24), CByte(24))
        Padding = New Padding(0, 10, 0, 0)
        Controls.Add(Room)
        Controls.Add(Joins)
        Controls.Add(PlayerHalf)
        Name = "PlaylistBox"
        Size = New Size(300, 600)
        DirectCast(Sleeve, ComponentModel.ISupportInitialize).EndInit()
        DirectCast(Slider, ComponentModel.ISupportInitialize).EndInit()
        Aside.ResumeLayout(False)
        Pane.ResumeLayout(False)
        Pane.PerformLayout()
        PlayerHalf.ResumeLayout(False)
        PlayerHalf.PerformLayout()
        Joins.ResumeLayout(False)
        Joins.PerformLayout()
        Room.ResumeLayout(False)
        ResumeLayout(False)
    End Sub

    Friend WithEvents PlayerHalf As Panel
    ''' <summary>
    ''' Aside is added after Sleeve, so it docks first and takes the left 38 pixels, and Sleeve
    ''' fills the rest: 262 wide at the design width of 300.
    ''' </summary>
    Friend WithEvents Pane As Panel
    Friend WithEvents Aside As Panel
    ''' <summary>
    ''' 32 wide at x 3 inside the 38-wide Aside, leaving 3 pixels on each side.
    ''' </summary>
    Friend WithEvents Hop As Button
    ''' <summary>
    ''' Zoom scales the cover without stretching it; Sung_ and Next__ sit inside it, docked along
    ''' its bottom edge.
    ''' </summary>
    Friend WithEvents Sleeve As PictureBox
    Friend WithEvents Bar As TransportBar
    ''' <summary>
    ''' AutoEllipsis cuts a long title with an ellipsis, and UseMnemonic off shows an ampersand as
    ''' written.
    ''' </summary>
    Friend WithEvents Playing_ As Label
    Friend WithEvents Joins As Panel
    ''' <summary>
    ''' The three choices share the Joins panel, so checking one clears the others; Auto_ is the one
    ''' checked at start.
    ''' </summary>
    Friend WithEvents Auto_ As RadioButton
    Friend WithEvents Always_ As RadioButton
    ''' <summary>
    ''' Runs from -8 to 8 with a tick every 4, giving five ticks at -8, -4, 0, 4 and 8.
    ''' </summary>
    Friend WithEvents Slider As TrackBar
    Friend WithEvents Says As Label
    ''' <summary>
    ''' Docked to fill, it gets the height left under PlayerHalf and Joins after the control's 10
    ''' pixel top padding: 600 - 10 - 394 - 84 = 112 at design size. Its padding insets Songs and
    ''' Verses.
    ''' </summary>
    Friend WithEvents Room As Panel
    ''' <summary>
    ''' Rows are owner drawn at a fixed 20 pixels, and IntegralHeight off lets the list fill Room
    ''' exactly instead of snapping to whole rows.
    ''' </summary>
    Friend WithEvents Songs As BandListBox
    ''' <summary>
    ''' Starts hidden over the same Room area as Songs, so the playlist is what shows first.
    ''' </summary>
    Friend WithEvents Verses As TextBox
    ''' <summary>
    ''' Hidden at start. Black at alpha 150 lets the cover show through, and UseMnemonic off keeps
    ''' an ampersand in a title literal.
    ''' </summary>
    Friend WithEvents Sung_ As Label
    ''' <summary>
    ''' Added after Sung_, so it docks lowest: Next__ takes 198 to 220 and Sung_ sits above it at
    ''' 174 to 198.
    ''' </summary>
    Friend WithEvents Next__ As Label

End Class
