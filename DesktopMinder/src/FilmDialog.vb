Imports System.IO
Imports FenreVel

''' <summary>
''' One film, renamed to the normal filename form, with the settings
''' the person picks.
''' 
''' The film's own thumbnail confirms which film it is, and whatever
''' tags the file already carries fill the fields. The filename
''' underneath says what the settings give; on Rename, the tags that
''' changed are written back and the file takes its new name. A series
''' episode carries its season and episode numbers, and a title may
''' have its article moved to the end.
''' </summary>
Public Class FilmDialog
	'The file, and its ending, which stays whatever it was before
	Private ReadOnly FullPath As String
	Private ReadOnly Extension As String

	'What the tags say, so only what changes is written back
	Private ReadOnly Had As Dictionary(Of String, String)

	'While fields are filling their selves, the preview stays still
	Private Loading As Boolean

	'What the file's called after, which is its old path if it isn't
	'renamed
	Private _Became As String = ""

	'Made for one file, with its thumbnail, its tags and the name
	'guessed from it
	Public Sub New(ByVal Path_ As String)
		MyBase.New()
		InitializeComponent()

		FullPath = Path_
		Extension = IO.Path.GetExtension(Path_)
		' Starts as the old path so Cancel leaves Became pointing at the file.
		_Became = Path_

		Genre.Items.AddRange(FilmNames.Genres)

		Original.Text = IO.Path.GetFileName(Path_)
		Text = "Normalize Filename: " & IO.Path.GetFileName(Path_)

		' A thumbnail that can't be made leaves the frame empty rather than stopping the dialog.
		Try
			Dim describer As Document_Base = Document_Type_Registry.DescriberFor(Path_, FileKind.Film)
			If describer IsNot Nothing Then Frame.Image = describer.Thumbnail(Path_, Frame.Width, True)
		Catch ex As Exception
		End Try

		Had = TagFields.Read(Path_)
		Dim Name As FilmNames.Guess = FilmNames.Parsed(Path_)

		' Every field set below fires an event; Previewed ignores them until Loading is back to
		' False.
		Loading = True
		Try
			Dim Style_ As FilmNames.Style = FilmNames.Style.Kept()
			YearFirst.Checked = Style_.YearFirst
			WithResolution.Checked = Style_.WithResolution
			ArticleLast.Checked = Style_.ArticleLast

			Dim Tagged As String = Said("TITLE")
			Dim Which As String = If(Tagged <> "" AndAlso Not FilmNames.Suspect(Tagged), FilmNames.ArticleRestored(Tagged), Name.Title)
			Dim SeasonNumber As Integer = Name.Season
			Dim EpisodeNumber As Integer = Name.Episode
			Dim Show As Boolean = Name.IsEpisode
			Dim RestOfTitle As String = ""
			Dim Taken As Integer
			Dim Has As Integer
			' A season and episode in the title always come out of it, but their numbers are taken
			' only when the filename didn't already say it's an episode.
			If FilmNames.TryEpisode(Which, Taken, Has, RestOfTitle) Then
				Which = RestOfTitle
				If Not Show Then
					Show = True
					SeasonNumber = Taken
					EpisodeNumber = Has
				End If
			End If
			Title.Text = Which

			SeriesEpisode.Checked = Show
			' NumericUpDown throws for a value outside Minimum to Maximum, so a parsed number is
			' clamped first; season 120 shows as 99, and a negative one shows as 0.
			Season.Value = Math.Min(Season.Maximum, Math.Max(Season.Minimum, CDec(SeasonNumber)))
			Episode.Value = Math.Min(Episode.Maximum, Math.Max(Episode.Minimum, CDec(EpisodeNumber)))
			Year.Text = If(Said("YEAR") <> "", Said("YEAR"), If(Name.Year > 0, Name.Year.ToString(), ""))
			Resolution.Text = Name.Resolution
			Genre.Text = Said("GENRE")
			Director.Text = Said("DIRECTOR")
			Artist.Text = Said("ARTIST")
		Finally
			Loading = False
		End Try

		' While loading, the Checked change above didn't update the preview, and a box left
		' unchecked fires nothing, so the enabled states and the first preview are set here.
		Series_Changed(Nothing, EventArgs.Empty)
		Previewed()
	End Sub

	'What the file's called after the dialog
	Public ReadOnly Property Became As String
		Get
			Return _Became
		End Get
	End Property

	'From the tags, the one written under this name
	Private Function Said(ByVal Name As String) As String
		Dim Value As String = ""
		' TryGetValue sets Value to Nothing when the tag is missing, so the empty default doesn't
		' survive a miss.
		Had.TryGetValue(Name, Value)
		Return If(Value, "").Trim()
	End Function

	'The settings to rename it with
	Public ReadOnly Property Choices As FilmNames.Style
		Get
			Return New FilmNames.Style() With {.YearFirst = YearFirst.Checked, .WithResolution = WithResolution.Checked, .ArticleLast = ArticleLast.Checked}
		End Get
	End Property

	'What's in the year box
	Private ReadOnly Property YearTyped As Integer
		Get
			Dim Number As Integer = 0
			' A failed parse leaves 0, which means no year, so YEAR is queued as empty.
			Integer.TryParse(Year.Text.Trim(), Number)
			Return Number
		End Get
	End Property

	'Said in writing, what the filename becomes; with no filename,
	'there's nothing to rename to
	Private Sub Previewed()
		If Loading Then Return
		NewName.Text = FilmNames.Normal(Title.Text, YearTyped, Resolution.Text, Choices, Extension, SeriesEpisode.Checked, CInt(Season.Value), CInt(Episode.Value))
		OK.Enabled = (NewName.Text <> "")
	End Sub

	'A setting moved; say what it's shaping up to
	Private Sub Anything_Changed(sender As Object, e As EventArgs) Handles Year.TextChanged, Resolution.TextChanged, Title.TextChanged, YearFirst.CheckedChanged, WithResolution.CheckedChanged, ArticleLast.CheckedChanged, Season.ValueChanged, Episode.ValueChanged
		Previewed()
	End Sub

	'Showing the title's own way of being an episode or not: a TV
	'episode has no year at the front to speak of
	Private Sub Series_Changed(sender As Object, e As EventArgs) Handles SeriesEpisode.CheckedChanged
		Season.Enabled = SeriesEpisode.Checked
		Episode.Enabled = SeriesEpisode.Checked
		YearFirst.Enabled = Not SeriesEpisode.Checked
		Previewed()
	End Sub

	'A year is digits only
	Private Sub Year_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Year.KeyPress
		' Control keys pass so Backspace works; pasted text can still bring non-digits, and then
		' YearTyped is 0.
		If Not Char.IsControl(e.KeyChar) AndAlso Not Char.IsDigit(e.KeyChar) Then e.Handled = True
	End Sub

	'Keeps the settings, writes the tags that changed and renames the
	'file; what a tag won't write, and a new name the file won't take,
	'are said
	Private Sub OK_Click(sender As Object, e As EventArgs) Handles OK.Click
		Choices.Keep()

		Dim WouldNot As New List(Of String)
		Dim Renamed_ As String
		Using New Busy(False)
			Dim Adds As New List(Of KeyValuePair(Of String, String))
			Wanting(Adds, "TITLE", FilmNames.ArticleRestored(Title.Text))
			Wanting(Adds, "YEAR", If(YearTyped > 0, YearTyped.ToString(), ""))
			Wanting(Adds, "GENRE", Genre.Text)
			Wanting(Adds, "DIRECTOR", Director.Text)
			Wanting(Adds, "ARTIST", Artist.Text)
			' Write gives back only true or false, so on failure every queued tag is named.
			If Adds.Count > 0 AndAlso Not TagFields.Write(FullPath, Adds) Then WouldNot.AddRange(Adds.Select(Function(P) P.Key.ToLowerInvariant()))

			Renamed_ = FilmNames.Renamed(FullPath, NewName.Text)
		End Using
		If WouldNot.Count > 0 Then MessageBox.Show(Me, "The file would not take " & String.Join(", ", WouldNot) & ".", "Normalize Filename", MessageBoxButtons.OK, MessageBoxIcon.Warning)
		' An empty result means no rename; the old path is kept so Became still points at the
		' file, and the dialog still counts as confirmed.
		If Renamed_ = "" Then
			MessageBox.Show(Me, "Not renamed: something is already called " & NewName.Text & ", or the file would not move.", "Normalize Filename", MessageBoxButtons.OK, MessageBoxIcon.Warning)
			Renamed_ = FullPath
		End If
		_Became = Renamed_
		DialogResult = DialogResult.OK
		Close()
	End Sub

	'Queues a tag up, but only where the value really is new, so a
	'tag that already says it leaves the file alone
	Private Sub Wanting(ByVal Changed As List(Of KeyValuePair(Of String, String)), ByVal Name As String, ByVal Value As String)
		Dim Encoded As String = If(Value, "").Trim()
		' Compared exactly after trimming, so a change in case alone is written, and a blank field
		' against a missing tag writes nothing.
		If Not String.Equals(Encoded, Said(Name), StringComparison.Ordinal) Then Changed.Add(New KeyValuePair(Of String, String)(Name, Encoded))
	End Sub

	''' <summary>
	''' Each file on its own, in the order given; Cancel for one stops
	''' the rest as well. True if any was confirmed, for the list out
	''' there to show what became of it.
	''' </summary>
	Public Shared Function Normalize(ByVal Owner As IWin32Window, ByVal Paths As IEnumerable(Of String)) As Boolean
		Dim Did As Boolean = False
		For Each Path As String In If(Paths, Array.Empty(Of String)())
			If String.IsNullOrEmpty(Path) OrElse Not File.Exists(Path) Then Continue For
			Using Dialog As New FilmDialog(Path)
				' Cancel stops every file still to come; ones already renamed stay renamed.
				If Dialog.ShowDialog(Owner) <> DialogResult.OK Then Exit For
				Did = True
			End Using
		Next
		Return Did
	End Function
End Class
