<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FilmDialog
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
		Me.Frame = New System.Windows.Forms.PictureBox()
		Me.OriginalLabel = New System.Windows.Forms.Label()
		Me.Original = New System.Windows.Forms.Label()
		Me.TitleLabel = New System.Windows.Forms.Label()
		Me.Title = New System.Windows.Forms.TextBox()
		Me.YearLabel = New System.Windows.Forms.Label()
		Me.Year = New System.Windows.Forms.TextBox()
		Me.ResolutionLabel = New System.Windows.Forms.Label()
		Me.Resolution = New System.Windows.Forms.TextBox()
		Me.GenreLabel = New System.Windows.Forms.Label()
		Me.Genre = New System.Windows.Forms.ComboBox()
		Me.DirectorLabel = New System.Windows.Forms.Label()
		Me.Director = New System.Windows.Forms.TextBox()
		Me.ArtistLabel = New System.Windows.Forms.Label()
		Me.Artist = New System.Windows.Forms.TextBox()
		Me.YearFirst = New System.Windows.Forms.CheckBox()
		Me.WithResolution = New System.Windows.Forms.CheckBox()
		Me.ArticleLast = New System.Windows.Forms.CheckBox()
		Me.EpisodeGroup = New System.Windows.Forms.GroupBox()
		Me.SeriesEpisode = New System.Windows.Forms.CheckBox()
		Me.SeasonLabel = New System.Windows.Forms.Label()
		Me.Season = New System.Windows.Forms.NumericUpDown()
		Me.EpisodeLabel = New System.Windows.Forms.Label()
		Me.Episode = New System.Windows.Forms.NumericUpDown()
		Me.NewLabel = New System.Windows.Forms.Label()
		Me.NewName = New System.Windows.Forms.TextBox()
		Me.OK = New System.Windows.Forms.Button()
		Me.Cancel = New System.Windows.Forms.Button()
		CType(Me.Frame, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(Me.Season, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(Me.Episode, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'Frame
		'
		Me.Frame.Location = New System.Drawing.Point(12, 12)
		Me.Frame.Name = "Frame"
		Me.Frame.Size = New System.Drawing.Size(240, 240)
		Me.Frame.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
		Me.Frame.TabIndex = 0
		Me.Frame.TabStop = False
		'
		'OriginalLabel
		'
		Me.OriginalLabel.AutoSize = True
		Me.OriginalLabel.Location = New System.Drawing.Point(264, 12)
		Me.OriginalLabel.Name = "OriginalLabel"
		Me.OriginalLabel.Size = New System.Drawing.Size(103, 15)
		Me.OriginalLabel.TabIndex = 1
		Me.OriginalLabel.Text = "Original filename:"
		'
		'Original
		'
		Me.Original.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.Original.AutoEllipsis = True
		Me.Original.Location = New System.Drawing.Point(264, 30)
		Me.Original.Name = "Original"
		Me.Original.Size = New System.Drawing.Size(392, 34)
		Me.Original.TabIndex = 2
		'
		'TitleLabel
		'
		Me.TitleLabel.AutoSize = True
		Me.TitleLabel.Location = New System.Drawing.Point(264, 72)
		Me.TitleLabel.Name = "TitleLabel"
		Me.TitleLabel.Size = New System.Drawing.Size(32, 15)
		Me.TitleLabel.TabIndex = 3
		Me.TitleLabel.Text = "Title:"
		'
		'Title
		'
		Me.Title.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.Title.Location = New System.Drawing.Point(336, 69)
		Me.Title.Name = "Title"
		Me.Title.Size = New System.Drawing.Size(320, 23)
		Me.Title.TabIndex = 4
		'
		'YearLabel
		'
		Me.YearLabel.AutoSize = True
		Me.YearLabel.Location = New System.Drawing.Point(264, 101)
		Me.YearLabel.Name = "YearLabel"
		Me.YearLabel.Size = New System.Drawing.Size(32, 15)
		Me.YearLabel.TabIndex = 5
		Me.YearLabel.Text = "Year:"
		'
		'Year
		'
		Me.Year.Location = New System.Drawing.Point(336, 98)
		Me.Year.MaxLength = 4
		Me.Year.Name = "Year"
		Me.Year.Size = New System.Drawing.Size(64, 23)
		Me.Year.TabIndex = 6
		'
		'ResolutionLabel
		'
		Me.ResolutionLabel.AutoSize = True
		Me.ResolutionLabel.Location = New System.Drawing.Point(430, 101)
		Me.ResolutionLabel.Name = "ResolutionLabel"
		Me.ResolutionLabel.Size = New System.Drawing.Size(66, 15)
		Me.ResolutionLabel.TabIndex = 7
		Me.ResolutionLabel.Text = "Resolution:"
		'
		'Resolution
		'
		Me.Resolution.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.Resolution.Location = New System.Drawing.Point(576, 98)
		Me.Resolution.MaxLength = 6
		Me.Resolution.Name = "Resolution"
		Me.Resolution.Size = New System.Drawing.Size(80, 23)
		Me.Resolution.TabIndex = 8
		'
		'GenreLabel
		'
		Me.GenreLabel.AutoSize = True
		Me.GenreLabel.Location = New System.Drawing.Point(264, 130)
		Me.GenreLabel.Name = "GenreLabel"
		Me.GenreLabel.Size = New System.Drawing.Size(41, 15)
		Me.GenreLabel.TabIndex = 9
		Me.GenreLabel.Text = "Genre:"
		'
		'Genre
		'
		Me.Genre.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.Genre.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown
		Me.Genre.Location = New System.Drawing.Point(336, 127)
		Me.Genre.Name = "Genre"
		Me.Genre.Size = New System.Drawing.Size(320, 23)
		Me.Genre.TabIndex = 10
		'
		'DirectorLabel
		'
		Me.DirectorLabel.AutoSize = True
		Me.DirectorLabel.Location = New System.Drawing.Point(264, 159)
		Me.DirectorLabel.Name = "DirectorLabel"
		Me.DirectorLabel.Size = New System.Drawing.Size(52, 15)
		Me.DirectorLabel.TabIndex = 11
		Me.DirectorLabel.Text = "Director:"
		'
		'Director
		'
		Me.Director.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.Director.Location = New System.Drawing.Point(336, 156)
		Me.Director.Name = "Director"
		Me.Director.Size = New System.Drawing.Size(320, 23)
		Me.Director.TabIndex = 12
		'
		'ArtistLabel
		'
		Me.ArtistLabel.AutoSize = True
		Me.ArtistLabel.Location = New System.Drawing.Point(264, 188)
		Me.ArtistLabel.Name = "ArtistLabel"
		Me.ArtistLabel.Size = New System.Drawing.Size(40, 15)
		Me.ArtistLabel.TabIndex = 13
		Me.ArtistLabel.Text = "Artist:"
		'
		'Artist
		'
		Me.Artist.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.Artist.Location = New System.Drawing.Point(336, 185)
		Me.Artist.Name = "Artist"
		Me.Artist.Size = New System.Drawing.Size(320, 23)
		Me.Artist.TabIndex = 14
		'
		'YearFirst
		'
		Me.YearFirst.AutoSize = True
		Me.YearFirst.Location = New System.Drawing.Point(264, 222)
		Me.YearFirst.Name = "YearFirst"
		Me.YearFirst.Size = New System.Drawing.Size(157, 19)
		Me.YearFirst.TabIndex = 15
		Me.YearFirst.Text = "Put year in front of title"
		Me.YearFirst.UseVisualStyleBackColor = True
		'
		'WithResolution
		'
		Me.WithResolution.AutoSize = True
		Me.WithResolution.Location = New System.Drawing.Point(264, 245)
		Me.WithResolution.Name = "WithResolution"
		Me.WithResolution.Size = New System.Drawing.Size(165, 19)
		Me.WithResolution.TabIndex = 16
		Me.WithResolution.Text = "Include vertical resolution"
		Me.WithResolution.UseVisualStyleBackColor = True
		'
		'ArticleLast
		'
		Me.ArticleLast.AutoSize = True
		Me.ArticleLast.Location = New System.Drawing.Point(264, 268)
		Me.ArticleLast.Name = "ArticleLast"
		Me.ArticleLast.Size = New System.Drawing.Size(210, 19)
		Me.ArticleLast.TabIndex = 17
		Me.ArticleLast.Text = "Move a leading The, A or An to the end"
		Me.ArticleLast.UseVisualStyleBackColor = True
		'
		'EpisodeGroup
		'
		Me.EpisodeGroup.Controls.Add(Me.SeriesEpisode)
		Me.EpisodeGroup.Controls.Add(Me.SeasonLabel)
		Me.EpisodeGroup.Controls.Add(Me.Season)
		Me.EpisodeGroup.Controls.Add(Me.EpisodeLabel)
		Me.EpisodeGroup.Controls.Add(Me.Episode)
		Me.EpisodeGroup.Location = New System.Drawing.Point(490, 212)
		Me.EpisodeGroup.Name = "EpisodeGroup"
		Me.EpisodeGroup.Size = New System.Drawing.Size(166, 106)
		Me.EpisodeGroup.TabIndex = 18
		Me.EpisodeGroup.TabStop = False
		Me.EpisodeGroup.Text = "Series Episode"
		'
		'SeriesEpisode
		'
		Me.SeriesEpisode.AutoSize = True
		Me.SeriesEpisode.Location = New System.Drawing.Point(12, 20)
		Me.SeriesEpisode.Name = "SeriesEpisode"
		Me.SeriesEpisode.Size = New System.Drawing.Size(82, 19)
		Me.SeriesEpisode.TabIndex = 0
		Me.SeriesEpisode.Text = "Is Episode"
		Me.SeriesEpisode.UseVisualStyleBackColor = True
		'
		'SeasonLabel
		'
		Me.SeasonLabel.AutoSize = True
		Me.SeasonLabel.Location = New System.Drawing.Point(12, 52)
		Me.SeasonLabel.Name = "SeasonLabel"
		Me.SeasonLabel.Size = New System.Drawing.Size(48, 15)
		Me.SeasonLabel.TabIndex = 1
		Me.SeasonLabel.Text = "Season:"
		'
		'Season
		'
		Me.Season.Location = New System.Drawing.Point(88, 49)
		Me.Season.Maximum = New Decimal(New Integer() {99, 0, 0, 0})
		Me.Season.Name = "Season"
		Me.Season.Size = New System.Drawing.Size(64, 23)
		Me.Season.TabIndex = 2
		'
		'EpisodeLabel
		'
		Me.EpisodeLabel.AutoSize = True
		Me.EpisodeLabel.Location = New System.Drawing.Point(12, 81)
		Me.EpisodeLabel.Name = "EpisodeLabel"
		Me.EpisodeLabel.Size = New System.Drawing.Size(52, 15)
		Me.EpisodeLabel.TabIndex = 3
		Me.EpisodeLabel.Text = "Episode:"
		'
		'Episode
		'
		Me.Episode.Location = New System.Drawing.Point(88, 78)
		Me.Episode.Maximum = New Decimal(New Integer() {999, 0, 0, 0})
		Me.Episode.Name = "Episode"
		Me.Episode.Size = New System.Drawing.Size(64, 23)
		Me.Episode.TabIndex = 4
		'
		'NewLabel
		'
		Me.NewLabel.AutoSize = True
		Me.NewLabel.Location = New System.Drawing.Point(12, 328)
		Me.NewLabel.Name = "NewLabel"
		Me.NewLabel.Size = New System.Drawing.Size(85, 15)
		Me.NewLabel.TabIndex = 23
		Me.NewLabel.Text = "New filename:"
		'
		'NewName
		'
		Me.NewName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.NewName.Location = New System.Drawing.Point(12, 346)
		Me.NewName.Name = "NewName"
		Me.NewName.ReadOnly = True
		Me.NewName.Size = New System.Drawing.Size(644, 23)
		Me.NewName.TabIndex = 24
		Me.NewName.TabStop = False
		'
		'OK
		'
		Me.OK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.OK.Location = New System.Drawing.Point(480, 384)
		Me.OK.Name = "OK"
		Me.OK.Size = New System.Drawing.Size(84, 28)
		Me.OK.TabIndex = 25
		Me.OK.Text = "Rename"
		Me.OK.UseVisualStyleBackColor = True
		'
		'Cancel
		'
		Me.Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.Cancel.Location = New System.Drawing.Point(572, 384)
		Me.Cancel.Name = "Cancel"
		Me.Cancel.Size = New System.Drawing.Size(84, 28)
		Me.Cancel.TabIndex = 26
		Me.Cancel.Text = "Cancel"
		Me.Cancel.UseVisualStyleBackColor = True
		'
		'FilmDialog
		'
		Me.AcceptButton = Me.OK
		Me.CancelButton = Me.Cancel
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(668, 424)
		Me.Controls.Add(Me.Frame)
		Me.Controls.Add(Me.OriginalLabel)
		Me.Controls.Add(Me.Original)
		Me.Controls.Add(Me.TitleLabel)
		Me.Controls.Add(Me.Title)
		Me.Controls.Add(Me.YearLabel)
		Me.Controls.Add(Me.Year)
		Me.Controls.Add(Me.ResolutionLabel)
		Me.Controls.Add(Me.Resolution)
		Me.Controls.Add(Me.GenreLabel)
		Me.Controls.Add(Me.Genre)
		Me.Controls.Add(Me.DirectorLabel)
		Me.Controls.Add(Me.Director)
		Me.Controls.Add(Me.ArtistLabel)
		Me.Controls.Add(Me.Artist)
		Me.Controls.Add(Me.YearFirst)
		Me.Controls.Add(Me.WithResolution)
		Me.Controls.Add(Me.ArticleLast)
		Me.Controls.Add(Me.EpisodeGroup)
		Me.Controls.Add(Me.NewLabel)
		Me.Controls.Add(Me.NewName)
		Me.Controls.Add(Me.OK)
		Me.Controls.Add(Me.Cancel)
		Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "FilmDialog"
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Text = "Normalize Filename"
		CType(Me.Frame, System.ComponentModel.ISupportInitialize).EndInit()
		CType(Me.Season, System.ComponentModel.ISupportInitialize).EndInit()
		CType(Me.Episode, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub

	Friend WithEvents Frame As PictureBox
	Friend WithEvents OriginalLabel As Label
	Friend WithEvents Original As Label
	Friend WithEvents TitleLabel As Label
	Friend WithEvents Title As TextBox
	Friend WithEvents YearLabel As Label
	Friend WithEvents Year As TextBox
	Friend WithEvents ResolutionLabel As Label
	Friend WithEvents Resolution As TextBox
	Friend WithEvents GenreLabel As Label
	Friend WithEvents Genre As ComboBox
	Friend WithEvents DirectorLabel As Label
	Friend WithEvents Director As TextBox
	Friend WithEvents ArtistLabel As Label
	Friend WithEvents Artist As TextBox
	Friend WithEvents YearFirst As CheckBox
	Friend WithEvents WithResolution As CheckBox
	Friend WithEvents ArticleLast As CheckBox
	Friend WithEvents EpisodeGroup As GroupBox
	Friend WithEvents SeriesEpisode As CheckBox
	Friend WithEvents SeasonLabel As Label
	Friend WithEvents Season As NumericUpDown
	Friend WithEvents EpisodeLabel As Label
	Friend WithEvents Episode As NumericUpDown
	Friend WithEvents NewLabel As Label
	Friend WithEvents NewName As TextBox
	Friend WithEvents OK As Button
	Friend WithEvents Cancel As Button
End Class
