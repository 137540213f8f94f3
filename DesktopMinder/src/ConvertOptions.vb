Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports FenreVel

<DesignerCategory("Code")>
Partial Public Class ConvertOptions

	#Region "Hosting"

	''' <summary>Optional: picks where a converted picture goes, given the suggested full path; "" declines. Nothing set,
	''' a save dialog asks.</summary>
	Public Shared Property WhereFor As Func(Of String, String)

	''' <summary>Optional: answers the box without showing it. Called with the plan; returns True when the picture is
	''' to be converted and written beside the original at once, False to decline.</summary>
	Public Shared Property AnswerFor As Func(Of ConvertPlan, Boolean)

	' the answer -- the choices being made
	Private Plan As ConvertPlan

	''' <summary>The full path of the picture being converted; the converted copy is named after it. ReadOnly: it is
	''' never written over.</summary>
	Private ReadOnly OriginalPath As String

	Private Setting As Boolean	' when true Edited ignores every control, while their values are being set

	''' <summary>Read after ShowDialog: the File written, or nothing when the Convert was not carried out.</summary>
	<Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
	Public Property Wrote As String

	#End Region 'Hosting

	#Region "Layout"

	''' <summary>The box for converting the picture at FullPath by the Plan: the preview at the left, the choices at the
	''' right, each edit shown again in the preview after a pause.</summary>
	Public Sub New(FullPath As String, Plan As ConvertPlan)

		OriginalPath = FullPath
		Me.Plan = Plan
		Text = "Convert: " & IO.Path.GetFileName(FullPath)
		Font = New Font("Segoe UI", 9.0F)
		FormBorderStyle = FormBorderStyle.Sizable : MinimizeBox = False : MaximizeBox = False : ShowInTaskbar = False
		StartPosition = FormStartPosition.CenterParent : ClientSize = New Size(900, 600)
		Tips = New ToolTip With {.ShowAlways = True}
		Settle = New Timer With {.Interval = 300}

		Preview = New PictureBox With {.Dock = DockStyle.Fill, .SizeMode = PictureBoxSizeMode.Zoom, .BackColor = Color.FromArgb(40, 40, 40)}
		Info = New Label With {.Dock = DockStyle.Bottom, .Height = 22, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(8, 0, 0, 0)}
		Dim Choices As New FlowLayoutPanel With {.Dock = DockStyle.Right, .Width = 300, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoScroll = True, .Padding = New Padding(12, 4, 12, 4)}

		HueBar = New TrackBar With {.Minimum = -180, .Maximum = 180, .TickFrequency = 30, .Width = 260}
		SatBar = New TrackBar With {.Minimum = -180, .Maximum = 180, .TickFrequency = 30, .Width = 260}
		GrayBox = New CheckBox With {.Text = "Grayscale", .AutoSize = True}
		Kinds = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 260}
		For Each Kind In ConvertPlan.Formats : Kinds.Items.Add(Kind.Item1 & " (" & Kind.Item2 & ")") : Next
		QualityBar = New TrackBar With {.Minimum = 10, .Maximum = 100, .TickFrequency = 10, .Width = 260}
		QualityNote = New Label With {.AutoSize = True, .ForeColor = SystemColors.GrayText}
		Depths = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 260}
		Estimate = New Label With {.AutoSize = True}
		Visible_ = New TextBox With {.Width = 260}
		Hidden = New TextBox With {.Width = 260}
		Choices.Controls.AddRange(New Control() {
			Heading("Colour"), Caption("Hue"), HueBar, Caption("Saturation"), SatBar, GrayBox,
			Heading("Kind"), Kinds, Caption("Quality"), QualityBar, QualityNote, Caption("Bit depth"), Depths, Estimate,
			Heading("Marks"), Caption("Written on the picture"), Visible_, Caption("Hidden in its tags"), Hidden})
		Tips.SetToolTip(Visible_, "Words written in a corner of the converted picture; empty writes none")
		Tips.SetToolTip(Hidden, "Words kept in the converted picture's tags, unseen; empty keeps none")

		Go = New Button With {.Text = "Convert", .AutoSize = True}
		GoAs = New Button With {.Text = "Convert As...", .AutoSize = True}
		Leave = New Button With {.Text = "Cancel", .AutoSize = True, .DialogResult = DialogResult.Cancel}
		Tips.SetToolTip(Go, "Write the converted picture beside the original, under a name not taken")
		Tips.SetToolTip(GoAs, "Choose where the converted picture is written")
		Dim Buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 40, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(8, 4, 8, 4)}
		Buttons.Controls.AddRange(New Control() {Leave, GoAs, Go})
		AcceptButton = Go : CancelButton = Leave

		AddHandler HueBar.ValueChanged, AddressOf Edited
		AddHandler SatBar.ValueChanged, AddressOf Edited
		AddHandler GrayBox.CheckedChanged, AddressOf Edited
		AddHandler Kinds.SelectedIndexChanged, AddressOf Edited
		AddHandler QualityBar.ValueChanged, AddressOf Edited
		AddHandler Depths.SelectedIndexChanged, AddressOf Edited
		AddHandler Visible_.TextChanged, AddressOf Edited
		AddHandler Hidden.TextChanged, AddressOf Edited
		AddHandler Go.Click, Sub() Converted(False)
		AddHandler GoAs.Click, Sub() Converted(True)

		' Docking lays out the last added first: the buttons along the bottom, the choices at the right.
		Controls.Add(Preview) : Controls.Add(Info) : Controls.Add(Choices) : Controls.Add(Buttons)

	End Sub

	Private Shared Function Heading(Text As String) As Label

		Return New Label With {.Text = Text, .AutoSize = True, .Font = New Font("Segoe UI Semibold", 10.0F), .Margin = New Padding(0, 10, 0, 4)}

	End Function

	Private Shared Function Caption(Text As String) As Label

		Return New Label With {.Text = Text, .AutoSize = True, .Margin = New Padding(0, 4, 0, 0), .ForeColor = SystemColors.GrayText}

	End Function

	#End Region 'Layout

#Disable Warning IDE0002 ' Simplify Member Access

	Shared Function Ask(Owner As IWin32Window, FullPath As String) As String
		'answer: the full path written; "" when declined or on trouble

		Dim Plan = ConvertPlan.FromText(Preferences.ConvertAsked)
		Plan.VisibleMark = "" : Plan.HiddenMark = ""	' marks are not carried from one convert to the next

		If AnswerFor IsNot Nothing Then
			If Not AnswerFor(Plan) Then Return ""

			Using Box As New ConvertOptions(FullPath, Plan)
				Try
					Box.Source = Opened(FullPath)
				Catch
					Return ""
				End Try

				Box.SourceDepth = CInt(Box.Source.Depth)

				Dim Target = ConvertPlan.FreeName(IO.Path.ChangeExtension(FullPath, Plan.Extension))
				' The preferences are saved only after a successful write. A failed write ends at
				' the final Return "".
				If Box.WriteTo(Target) = "" Then Preferences.ConvertAsked = Plan.ToText() : Return Target

			End Using
		Else
			Using Box As New ConvertOptions(FullPath, Plan)
				Try
					Using New Busy(False) : Box.Source = Opened(FullPath) : End Using
				Catch Ex As Exception
					MessageBox.Show(Owner, "This picture could not be read for converting:" & vbCrLf & vbCrLf & Ex.Message, "Convert", MessageBoxButtons.OK, MessageBoxIcon.Warning)
					Return ""
				End Try
				Box.SourceDepth = CInt(Box.Source.Depth)
				' Show_ fills the controls from the Plan before the box appears, so it opens on
				' the last choices.
				Box.Show_() : Box.ShowDialog(Owner)
				Return Box.Wrote
			End Using
		End If

		Return ""

	End Function

	Private Shared Function Opened(FullPath As String) As ImageMagick.MagickImage

		Dim Got As New ImageMagick.MagickImage(FullPath) : Got.AutoOrient() : Return Got

	End Function

	#Region "Settings"

	Private Sub Show_()

		' Setting a control's value raises Edited. Without this guard, the first control set would
		' copy the other, not yet set, controls back into the Plan.
		Setting = True
		Try
			HueBar.Value = Plan.Hue
			SatBar.Value = Plan.Saturation
			GrayBox.Checked = Plan.Grayscale

			QualityBar.Value = Plan.Quality
			Dim Here = 0
			' An extension not in Formats falls back to the first kind. When several entries
			' match, the last one wins.
			For n = 0 To ConvertPlan.Formats.Length - 1 : If ConvertPlan.Formats(n).Item2 = Plan.Extension Then Here = n
			Next
			Kinds.SelectedIndex = Here

			' The depth list and the enabling both read the extension just chosen, so they come
			' after Kinds.
			Depths_ : Enabling()
		Finally
			Setting = False
		End Try

		' This runs outside the guarded block, so one preview is started once every control holds
		' the Plan's values.
		Again()

	End Sub

	''' <summary>16-bit is offered only when the source is deeper than 8 bits and the kind stores at least 16;
	''' otherwise the File is written 8-bit.</summary>
	Private Sub Depths_()

		' The previous value is kept so that a call from inside Show_ does not end Show_'s guard
		' early.
		Dim WasSetting = Setting
		Setting = True	' clearing and adding change the selection

		Depths.Items.Clear() : Depths.Items.Add("8-bit")
		Dim CanDeep = SourceDepth > 8 AndAlso Plan.DeepestStored() >= 16
		If CanDeep Then Depths.Items.Add("16-bit")
		Depths.SelectedIndex = If(CanDeep AndAlso Plan.BitDepth = 16, 1, 0)

		Setting = WasSetting

	End Sub

	Private Sub Enabling()

		SatBar.Enabled = Not Plan.Grayscale
		QualityBar.Enabled = Plan.Lossy()
		QualityNote.Text = If(Plan.Lossy, "", "This kind keeps every detail; quality does not apply.")

	End Sub

	Private Sub Edited(sender As Object, e As EventArgs)

		If Setting Then Exit Sub

		Dim Was = Plan.Extension

		Plan.Hue = HueBar.Value
		Plan.Saturation = SatBar.Value
		Plan.Grayscale = GrayBox.Checked

		If Kinds.SelectedIndex >= 0 Then Plan.Extension = ConvertPlan.Formats(Kinds.SelectedIndex).Item2

		Plan.Quality = QualityBar.Value

		' With no selection (-1), the File is written 8-bit.
		Plan.BitDepth = If(Depths.SelectedIndex = 1, 16, 8)

		Plan.VisibleMark = Visible_.Text.Trim : Plan.HiddenMark = Hidden.Text.Trim

		' The depth list is rebuilt only when the kind changes. That is because rebuilding it
		' resets the selection.
		If Plan.Extension <> Was Then Depths_
		Enabling() : Again()

	End Sub

	#End Region 'Settings

	#Region "After"

	Private Sub Again()

		' Restarting the timer on each edit means a burst of edits makes only one preview, after
		' the pause.
		Settle.Stop() : Settle.Start() 'debounce
		Info.Text = "Working..."

	End Sub

	Private Shared Function Sized(Bytes As Long) As String

		' For example, 1536 bytes shows as "1.5 KB" and 1048576 bytes as "1 MB".
		If Bytes < 1024 Then Return Bytes & " bytes"
		If Bytes < 1024 * 1024 Then Return (Bytes / 1024.0).ToString("0.#") & " KB"
		Return (Bytes / (1024.0 * 1024.0)).ToString("0.##") & " MB"

	End Function

	Private Sub Converted(Asking As Boolean)

		Dim Suggested As String
		If Asking Then
			' Here the chosen path is taken as it is. The save dialog itself asks before
			' overwriting.
			Suggested = Where_(IO.Path.ChangeExtension(OriginalPath, Plan.Extension))
		Else
			Suggested = ConvertPlan.FreeName(IO.Path.ChangeExtension(OriginalPath, Plan.Extension))
		End If
		If String.IsNullOrEmpty(Suggested) Then Exit Sub

		Dim Trouble = WriteTo(Suggested)
		' Setting DialogResult closes the modal box, and Ask then returns Wrote.
		If Trouble = "" Then Preferences.ConvertAsked = Plan.ToText() : Wrote = Suggested : DialogResult = DialogResult.OK Else MessageBox.Show(Me, "The picture could not be written as " & IO.Path.GetFileName(Suggested) & "." & vbCrLf & vbCrLf & Trouble, "Convert", MessageBoxButtons.OK, MessageBoxIcon.Warning)

	End Sub

	''' <summary>Where shall the new File be written: WhereFor if one is set, a save dialog otherwise; "" on a declined dialog.</summary>
	Private Function Where_(Suggested As String) As String

		If WhereFor IsNot Nothing Then Return WhereFor(Suggested)

		' GetDirectoryName gives Nothing for a root path, so "" is used instead.
		Using Save As New SaveFileDialog With {.Title = "Convert As", .FileName = IO.Path.GetFileName(Suggested), .InitialDirectory = If(IO.Path.GetDirectoryName(Suggested), ""), .Filter = Plan.Extension.TrimStart("."c).ToUpperInvariant & " file|*" & Plan.Extension, .OverwritePrompt = True, .AddExtension = True, .DefaultExt = Plan.Extension.TrimStart("."c)}
			If Save.ShowDialog(Me) <> DialogResult.OK Then Return ""
			Return Save.FileName
		End Using

	End Function

	''' <summary>The only Write of a Convert: the Source made with a copy of the Plan into the full path given;
	''' returns "" or the trouble. The original is never written over.</summary>
	Public Function WriteTo(FullPath As String) As String

		If Source Is Nothing Then Return "There is no picture to convert."
		' Windows paths ignore case, so "A.JPG" and "a.jpg" count as the original.
		If String.Equals(FullPath, OriginalPath, StringComparison.OrdinalIgnoreCase) Then Return "That is the picture itself; the original is never written over by Convert."

		Using New Busy(False) : Return Plan.Copy.Written(Source, FullPath, False) : End Using

	End Function

	#End Region 'After

	#Region "Peak"

	Protected Overrides Sub Dispose(disposing As Boolean)

		' The timer is stopped first so no tick runs against disposed images.
		If disposing Then Settle.Stop() : Settle.Dispose() : Preview.Image?.Dispose() : Source?.Dispose() : Source = Nothing : Tips.Dispose()
		MyBase.Dispose(disposing)

	End Sub

	#End Region 'Peak

End Class
