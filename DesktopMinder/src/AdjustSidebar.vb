Imports System.ComponentModel

''' <summary>
''' The part that every one of the adjusting sidebars has in common: a stack of rows (sliders,
''' boxes and choices), a list of presets with the values last applied, the blending options
''' and the Apply and Reset buttons. A derived class adds its rows and says which of them
''' <see cref="OnlyLooks" />.
''' </summary>
<DesignerCategory("Code")>
Friend MustInherit Class AdjustSidebar : Inherits UserControl

	''' <summary>
	''' Reports when a change has been constructed (or nothing if all controls are neutral) by a
	''' zero interval timer.
	''' </summary>
	Event Tried(Op As Operation_Adjusting)

	''' <summary>
	''' Reports when the Apply button has been clicked.
	''' </summary>
	Event ApplyAsked(Op As Operation_Adjusting)

	''' <summary>
	''' Reports when some interaction is detected.
	''' </summary>
	Event Touched()


	''' <summary>
	''' Makes a new, neutral operation of the kind that this sidebar adjusts.
	''' </summary>
	Private ReadOnly Make As Func(Of Operation_Adjusting)

	''' <summary>
	''' The numbers - or words or a tick - in the order that they are added to the panel on
	''' screen.
	''' </summary>
	Private ReadOnly Rows As New List(Of Row)

	''' <summary>
	''' The list that holds <see cref="Rows" /> in a flow layout-position.
	''' </summary>
	Private ReadOnly Stack As New FlowLayoutPanel With {
		.Dock = DockStyle.Top, .AutoSize = True, .FlowDirection = FlowDirection.TopDown,
		.WrapContents = False, .Padding = New Padding(8)}

	''' <summary>
	''' The list of presets that are added to the program.
	''' </summary>
	Private ReadOnly Presets As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 170}

	''' <summary>
	''' The button that puts every control back to neutral.
	''' </summary>
	Private ReadOnly Resetter As New Button With {.Text = "↺", .Font = New Font("Segoe UI Symbol", 11),
		.FlatStyle = FlatStyle.Flat, .Size = New Size(30, 26), .Margin = New Padding(0), .AccessibleName = "Reset"}

	''' <summary>
	''' The primary button used to confirm an action or change.
	''' </summary>
	Private ReadOnly Applier As New Button With {.Text = "Apply", .Size = New Size(120, 30), .FlatStyle = FlatStyle.Flat,
		.ForeColor = Color.White, .Margin = New Padding(0, 12, 0, 4)}

	''' <summary>
	''' The Label that says, in words, how the change will be laid over the picture.
	''' </summary>
	Private ReadOnly BlendHead As New Label With {.AutoSize = True, .Cursor = Cursors.Hand,
		.Font = New Font("Segoe UI Semibold", 9.5), .Margin = New Padding(0, 10, 0, 4)}

	''' <summary>
	''' The panel that holds the Opacity and Mode rows.
	''' </summary>
	Private ReadOnly BlendBody As New FlowLayoutPanel With {.AutoSize = True, .FlowDirection = FlowDirection.TopDown,
		.WrapContents = False, .Margin = New Padding(0)}

	Private ReadOnly Tips As New ToolTip

	''' <summary>
	''' <see cref="Timer"/> used to run some functions late enough so that earlier events are complete
	''' when the <see cref="Timer"/> ticks.
	''' </summary>
	Private WithEvents Settle As New Timer With {.Interval = 140}

	''' <summary>
	''' The title of the sidebar, the key into <see cref="LastUsed" />.
	''' </summary>
	Private ReadOnly Heading As String

	''' <summary>
	''' Whether the blending options are open.
	''' </summary>
	Private Blending As Boolean

	''' <summary>
	''' Whether changes of the controls are made by the code and are not to be reported.
	''' </summary>
	Private Quiet As Boolean

	Private Shown As Boolean

	''' <summary>
	''' Whether the sidebar keeps showing once it has been put on.
	''' </summary>
	Protected KeepsShowing As Boolean

	Private Const LastUsedWords As String = "<Last used>"

	''' <summary>
	''' The values last applied on each sidebar, by its heading, kept while the program runs.
	''' </summary>
	Private Shared ReadOnly LastUsed As New Dictionary(Of String, Dictionary(Of String, Double))


	''' <summary>
	''' Constructs an <see cref="AdjustSidebar" /> level class.
	''' </summary>
	Protected Sub New(Title As String, Make As Func(Of Operation_Adjusting))
		' Rows are remembered under this title.
		Heading = Title

		Me.Make = Make

		Font = New Font("Segoe UI", 9)

		Dock = DockStyle.Fill

		AutoScroll = True

		' The big name of the sidebar at the top with Reset at the edge
		Dim HeadRow As New TableLayoutPanel With {.AutoSize = False, .Size = New Size(268, 30),
			.ColumnCount = 2, .RowCount = 1, .Margin = New Padding(0, 0, 0, 6)}
		HeadRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
		HeadRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 34))
		HeadRow.Controls.Add(New Label With {.Text = Title, .AutoSize = True, .Font = New Font("Segoe UI Semibold", 10),
			.Anchor = AnchorStyles.Left}, 0, 0)
		HeadRow.Controls.Add(Resetter, 1, 0)
		Stack.Controls.Add(HeadRow)

		Resetter.FlatAppearance.BorderColor = Color.FromArgb(200, 200, 200)
		Tips.SetToolTip(Resetter, "Reset: Put every control back to where it was and take the preview off the picture.")


		' <Last used> is at the top of the presets so that the change that was last applied
		' can come back onto the sidebar.
		Presets.Items.Add(LastUsedWords)
		' Chosen before the handler is added, and SelectionChangeCommitted only fires on a user's
		' choice.
		Presets.SelectedIndex = 0

		Dim PresetsRowPanel As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False,
			.Margin = New Padding(0, 0, 0, 6)}
		PresetsRowPanel.Controls.Add(New Label With {.Text = "Presets:", .AutoSize = True, .Margin = New Padding(0, 6, 8, 0)})
		PresetsRowPanel.Controls.Add(Presets)
		Stack.Controls.Add(PresetsRowPanel)

		Tips.SetToolTip(Presets, "Presets: Choose <Last used> to bring back the controls as they were when you last pressed Apply.")


		Controls.Add(Stack)

		AddHandler Resetter.Click, Sub() PressReset()
		AddHandler Applier.Click, Sub() PressApply()
		AddHandler Presets.SelectionChangeCommitted, Sub() Bring()
		AddHandler BlendHead.Click, Sub() Blended(Not Blending)

		Tips.SetToolTip(Applier, "Apply: Make this change to the picture, or to what is selected. It goes into the list of changes and can be undone.")
		Tips.SetToolTip(BlendHead, "Blending options: How much of the change is laid over the picture, and how it is laid.")
	End Sub

#Region "Build the Rows"
	''' <summary>
	''' Adds a number <see cref="Row" /> to the stack.
	''' </summary>
	Protected Sub Slider(Name As String, Scale As Integer, Digits As Integer, Tip As String)
		Dim This = Slid(Name, Scale, Digits, Tip)
		For Each Line In This.Lines : Stack.Controls.Add(Line) : Next
	End Sub

	''' <summary>
	''' Makes a number <see cref="Row" />.
	''' </summary>
	Private Function Slid(Name As String, Scale As Integer, Digits As Integer, Tip As String) As Row
		' The neutral value comes from the setting of a new, neutral operation.
		Dim Level = Make.Invoke
		' First throws if the neutral operation has no setting with this name, so every slider
		' name must match one of its settings.
		Dim One = Level.Settings.First(Function(S) S.Name = Name)
		Dim This As New Row With {.Name = Name, .Scale = Scale, .Digits = Digits,
			.Unit = One.Unit, .Neutral = One.Value}

		Dim HolderRow As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Margin = New Padding(0)}
		Dim Namely As New Label With {.Text = Name, .AutoSize = False, .Size = New Size(78, 26),
			.TextAlign = ContentAlignment.MiddleLeft, .Margin = New Padding(0)}

		' The bar counts in steps of 1/Scale. For example, a range of -1 to 1 with Scale 100 gives
		' -100 to 100, and LargeChange is a tenth of that, 20 steps.
		This.Slider = New TrackBar With {.Minimum = One.Minimum * Scale, .Maximum = One.Maximum * Scale,
			.TickStyle = TickStyle.None, .AutoSize = False, .Size = New Size(132, 26), .Margin = New Padding(0),
			.SmallChange = 1, .LargeChange = Math.Max(1, CInt((One.Maximum - One.Minimum) * Scale / 10)),
			.AccessibleName = Name}
		' Set before the ValueChanged handler is added, so the start value is not reported.
		This.Slider.Value = This.Neutral * Scale

		This.Valued = New Label With {.AutoSize = False, .Size = New Size(52, 26), .TextAlign = ContentAlignment.MiddleRight,
			.Margin = New Padding(0)}

		HolderRow.Controls.AddRange({Namely, This.Slider, This.Valued})
		This.Lines = New List(Of Control) From {HolderRow}

		Tips.SetToolTip(Namely, Name & ": " & Tip & " Double-click the name to put it back.")
		Tips.SetToolTip(This.Slider, Name & ": " & Tip)

		' The neutral value goes through Put, so the double-click is reported like a move.
		AddHandler Namely.DoubleClick, Sub() Put(Name, This.Neutral)
		AddHandler This.Slider.ValueChanged, Sub()
				Written(This)
				' The readout follows the bar even while Quiet.
				If Not Quiet Then Moved()
			End Sub

		Written(This)
		Rows.Add(This)
		Return This
	End Function

	''' <summary>
	''' Adds a box <see cref="Row" /> on a line.
	''' </summary>
	Protected Sub Tick(Name As String, Tip As String)
		Dim This As New Row With {.Name = Name}

		This.Box = New CheckBox With {.Text = Name, .AutoSize = True, .Margin = New Padding(0, 4, 0, 4),
			.AccessibleName = Name}
		Tips.SetToolTip(This.Box, Name & ": " & Tip)
		AddHandler This.Box.CheckedChanged, Sub() If Not Quiet Then Moved()

		Rows.Add(This)
		Stack.Controls.Add(This.Box)
	End Sub

	''' <summary>
	''' Adds a words on a line <see cref="Row" /> letting you choose the name.
	''' </summary>
	Protected Sub Choice(Name As String, Caption As String, Choices As IEnumerable(Of String), Tip As String)
		Row_Choice(Name, Caption, Choices, Tip, Stack.Controls)
	End Sub

	''' <summary>
	''' The same as <see cref="Choice" />, except that the row is put into the given
	''' <see cref="Control.ControlCollection" />.
	''' </summary>
	Private Sub Row_Choice(Name As String, Caption As String, Choices As IEnumerable(Of String), Tip As String,
						   Into As Control.ControlCollection)
		Dim This As New Row With {.Name = Name}

		This.Combo = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 150,
			.Margin = New Padding(0, 2, 0, 2), .AccessibleName = Name}
		This.Combo.Items.AddRange(Choices.Cast(Of Object).ToArray)
		' Chosen before the handler is added, so the start is not reported. An empty Choices makes
		' this throw. Index 0 is taken as neutral by Neutralize.
		This.Combo.SelectedIndex = 0

		Dim HolderRow As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Margin = New Padding(0)}
		HolderRow.Controls.Add(New Label With {.Text = Caption, .AutoSize = False, .Size = New Size(78, 26),
			.TextAlign = ContentAlignment.MiddleLeft, .Margin = New Padding(0)})
		HolderRow.Controls.Add(This.Combo)

		Tips.SetToolTip(This.Combo, Name & ": " & Tip)
		AddHandler This.Combo.SelectedIndexChanged, Sub() If Not Quiet Then Moved()

		Rows.Add(This)
		Into.Add(HolderRow)
	End Sub

	''' <summary>
	''' Stacks the Opacity and Mode, the Blending, the fold and the Apply button on the bottom.
	''' </summary>
	Protected Sub Finish(Optional Blends As Boolean = True)
		If Blends Then
			Stack.Controls.Add(BlendHead)

			Dim OpacityRow = Slid("Opacity", 1, 0, "How much of the change is laid over the picture: none of it " &
				"at 0, all of it at 100.")
			' The Opacity row goes into BlendBody rather than Stack, so it folds with the blending
			' options.
			BlendBody.Controls.Add(OpacityRow.Lines(0))

			Row_Choice("Mode", "Mode", PictureAdjust.BlendNames, "How the change is laid over the picture. Normal " &
					"replaces it; the others mix the two as the layer modes of a photo editor do.", BlendBody.Controls)

			Stack.Controls.Add(BlendBody)
			' The blending options start closed.
			Blended(False)
		End If

		Stack.Controls.Add(Applier)
		' Paints once all rows exist, so Apply starts greyed when everything is neutral.
		Paint()
	End Sub

	''' <summary>
	''' Determines whether the setting named only changes how the picture is looked at; such
	''' settings are not kept in <see cref="LastUsed" />.
	''' </summary>
	Protected Overridable Function OnlyLooks(Name As String) As Boolean
		Return False
	End Function
#End Region

#Region "The blending options"
	''' <summary>
	''' Opens or closes the Blending options and gives them a headliner.
	''' </summary>
	Private Sub Blended(Open As Boolean)
		Blending = Open
		BlendHead.Text = If(Open, "▾", "▸") & "  Blending options"
		BlendBody.Visible = Open
	End Sub
#End Region

#Region "The readout and the timing"
	''' <summary>
	''' Shows the value of the number row <see cref="Row.Slider" /> with its unit on the
	''' readout at Valued side.
	''' </summary>
	Private Sub Written(One As Row)
		' Value 37 with Scale 10 reads 3.7, and with Digits 1 the format "0.0" shows "3.7"
		' followed by the unit.
		Dim Numbered As Double = One.Slider.Value / One.Scale
		One.Valued.Text = Numbered.ToString(If(One.Digits > 0, "0." & New String("0"c, One.Digits), "0")) & One.Unit
	End Sub

	''' <summary>
	''' Notes that a control has moved: marks the sidebar shown, reports Touched, paints the
	''' Apply button and restarts <see cref="Settle" />.
	''' </summary>
	Private Sub Moved()
		Shown = True

		RaiseEvent Touched()

		Paint()

		' Stop then Start restarts the 140 ms count, so Tried goes out only once the controls have
		' been still that long.
		Settle.Stop()
		Settle.Start()
	End Sub

	''' <summary>
	''' Announces the change once <see cref="Settle" /> has waited for it.
	''' </summary>
	Private Sub Settle_Tick(sender As Object, e As EventArgs) Handles Settle.Tick
		Flush()
	End Sub

	''' <summary>
	''' Brings the waiting change forward now, instead of in a moment. It does nothing when
	''' nothing is waiting.
	''' </summary>
	Public Sub Flush()
		If Not Settle.Enabled Then Return
		' The Timer repeats until stopped. Stopping it first means each burst of moves gives
		' exactly one Tried.
		Settle.Stop()
		Try
			' Nothing is sent when every row is neutral. Any exception from Build or from a Tried
			' handler is dropped here, so the tick never throws.
			RaiseEvent Tried(If(IsNeutral, Nothing, Build))
		Catch : End Try
	End Sub
#End Region

	''' <summary>
	''' Greens the Apply button if there is something to Apply.
	''' </summary>
	Private Sub Paint()
		' Each call builds a whole operation from the rows.
		Dim Shapes = Not IsNeutral

		Applier.Enabled = Shapes
		Applier.BackColor = If(Shapes, Color.FromArgb(46, 160, 67), Color.FromArgb(225, 225, 225))
		Applier.ForeColor = If(Shapes, Color.White, SystemColors.GrayText)
		Applier.FlatAppearance.BorderColor = If(Shapes, Color.FromArgb(36, 130, 54), Color.FromArgb(200, 200, 200))
	End Sub

	''' <summary>
	''' Makes the <see cref="Operation_Adjusting" /> that the controls say as it is now.
	''' </summary>
	Public Function Build() As Operation_Adjusting
		' Every row is put, in the order rows were added, including Opacity and Mode when Finish
		' added them.
		Build = Make.Invoke
		For Each One In Rows : Build.Put(One.Name, ValueOf(One)) : Next
	End Function

	''' <summary>
	''' Determines the value of the <see cref="Row" /> as it says in the readout.
	''' </summary>
	Private Shared Function ValueOf(One As Row) As Double
		If One.Slider IsNot Nothing Then
			Return One.Slider.Value / One.Scale
		ElseIf One.Box IsNot Nothing Then
			Return If(One.Box.Checked, 1, 0)
		Else
			' A choice is stored as its index, which Set_ clamps back into the list.
			Return One.Combo.SelectedIndex
		End If
	End Function


	''' <summary>
	''' Determines whether the sidebar says nothing.
	''' </summary>
	<Browsable(False)>
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
	Public ReadOnly Property IsNeutral As Boolean ' Namely, Build.IsNeutral
		Get
			Return Build().IsNeutral
		End Get
	End Property


	''' <summary>
	''' Determines whether the sidebar lets the rest of the program think that something
	''' is on. A normal box says neutral there; a box that keeps showing always says so
	''' once it has been put on.
	''' </summary>
	<Browsable(False)>
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
	Public ReadOnly Property Showing As Boolean
		Get
			' A KeepsShowing sidebar stays showing after a move even if it returns to neutral,
			' until Neutralize.
			Return If(KeepsShowing, Shown, Not IsNeutral)
		End Get
	End Property

	''' <summary>
	''' Asks a <see cref="KeepsShowing" /> box if it can be shown. The same notice goes out
	''' as when the adjusting comes off the bar a moment later, but quickly.
	''' </summary>
	Public Sub Offer()
		' This runs at most once until Neutralize clears Shown, and only on a sidebar that
		' KeepsShowing.
		If Not KeepsShowing OrElse Shown Then Return

		Shown = True

		RaiseEvent Touched()

		Paint()

		Try
			' Unlike Flush, this sends a built operation even when every row is neutral.
			RaiseEvent Tried(Build)
		Catch : End Try
	End Sub


	''' <summary>
	''' Neutralizes all the values again.
	''' </summary>
	Public Sub Neutralize()
		Settle.Stop()
		Shown = False

		' Quiet keeps each control's change from calling Moved, so a reset raises no Touched and
		' starts no Settle. Finally clears it even if a setter throws.
		Quiet = True
		Try
			For Each One In Rows
				If One.Slider IsNot Nothing Then
					One.Slider.Value = One.Neutral * One.Scale

					' Redraws the readout even when the bar was already neutral and ValueChanged
					' did not fire.
					Written(One)
				ElseIf One.Box IsNot Nothing Then
					One.Box.Checked = False
				Else
					One.Combo.SelectedIndex = 0 ' First is always neutral
				End If
			Next

			' Setting SelectedIndex from code does not raise SelectionChangeCommitted, so this
			' does not call Bring.
			Presets.SelectedIndex = 0 ' Puts it to "<Last used>"
		Finally : Quiet = False
		End Try

		Paint()
	End Sub

	Private Sub PressReset()
		Neutralize()

		' Neutralize stopped Settle, so the reset is reported here at once rather than after the
		' pause.
		RaiseEvent Tried(Nothing)
	End Sub

	Private Sub PressApply()
		If IsNeutral Then Return

		' The operation is built before Remember, from the same values that Remember stores.
		Dim Op = Build()

		Remember()

		' Settle is stopped before ApplyAsked so that a waiting Tried does not arrive after the
		' change is applied.
		Settle.Stop()
		RaiseEvent ApplyAsked(Op)
	End Sub


	''' <summary>
	''' Remembers what values the sidebar is in, except for those that
	''' <see cref="OnlyLooks" />.
	''' </summary>
	Private Sub Remember()
		Dim Values As New Dictionary(Of String, Double)
		For Each One In Rows
			' Rows that only change the view are not stored, so Bring leaves them as they are.
			If OnlyLooks(One.Name) Then Continue For
			Values(One.Name) = ValueOf(One)
		Next

		' The whole set for this heading is replaced. Sidebars sharing a title share the stored
		' values.
		LastUsed(Heading) = Values
	End Sub

	''' <summary>
	''' Brings the value of <see cref="Rows" /> that show in <see cref="LastUsed" />.
	''' </summary>
	Private Sub Bring()
		Dim LastUsedValue As Dictionary(Of String, Double) = Nothing
		' With nothing applied yet under this heading, choosing <Last used> changes nothing and
		' reports nothing.
		If Not LastUsed.TryGetValue(Heading, LastUsedValue) Then Return

		' The rows are set quietly and then Moved runs once at the end, so bringing back many
		' values gives one Touched and one restart of Settle.
		Quiet = True
		Try
			For Each One In Rows
				If OnlyLooks(One.Name) Then Continue For
				' Nothing here is 0.
				Dim Value As Double = Nothing
				If LastUsedValue.TryGetValue(One.Name, Value) Then
					Set_(One, Value)
				End If
			Next
		Finally : Quiet = False
		End Try

		Moved()
	End Sub

	''' <summary>
	''' Assigns the value onto the <see cref="Row" />.
	''' </summary>
	Private Sub Set_(One As Row, Value As Double)
		If One.Slider IsNot Nothing Then
			' Slider values are clamped to the bar's range before being set, so a remembered or
			' passed value outside it lands on the nearest end. CInt rounds halves to even, so
			' with Scale 10 a value of 0.25 gives step 2, not 3.
			One.Slider.Value = Math.Max(One.Slider.Minimum, Math.Min(One.Slider.Maximum, CInt(Value * One.Scale)))

			Written(One)
		ElseIf One.Box IsNot Nothing Then
			One.Box.Checked = Value <> 0
		Else
			One.Combo.SelectedIndex = Math.Max(0, Math.Min(One.Combo.Items.Count - 1, CInt(Value)))
		End If
	End Sub


	''' <summary>
	''' Puts value onto the control name on the sidebar.
	''' </summary>
	Public Function Put(Name As String, Value As Double) As Boolean
		' Names are matched exactly, and only the first row with a name is reachable.
		Dim One = Rows.FirstOrDefault(Function(R) R.Name = Name)
		If One Is Nothing Then Return False

		Set_(One, Value)

		' Moved runs even if the value did not change, so Touched is raised and Settle restarts.
		Moved()

		Return True
	End Function

	''' <summary>
	''' Gets the value of the control name on the sidebar, or 0 if there is none.
	''' </summary>
	Public Function Get_(Name As String) As Double
		Dim One = Rows.FirstOrDefault(Function(R) R.Name = Name)
		If One IsNot Nothing Then Return ValueOf(One)

		' A missing name cannot be told apart from a row whose value is 0.
		Return 0
	End Function

	''' <summary>
	''' Gets the readout of the number row name on the sidebar, or nothing written if there
	''' is none.
	''' </summary>
	Public Function Written_(Name As String) As String
		Dim One = Rows.FirstOrDefault(Function(R) R.Name = Name)
		If One IsNot Nothing AndAlso One.Valued IsNot Nothing Then Return One.Valued.Text

		' Tick and choice rows have no readout, so they also give "".
		Return ""
	End Function

	''' <summary>
	''' Lists the names of the rows on the sidebar.
	''' </summary>
	Public Function Names() As List(Of String)
		Return Rows.Select(Function(R) R.Name).ToList
	End Function


	''' <summary>
	''' Asks for an Apply as if the user pressed the <see cref="Applier" /> button themself.
	''' </summary>
	Public Function PressApplyNow() As Boolean
		' Applier.Enabled is only as current as the last Paint.
		If Not Applier.Enabled Then Return False

		PressApply()

		Return True
	End Function

	''' <summary>
	''' Asks for a Reset right now, as if the user pressed Resetter themself.
	''' </summary>
	Public Sub PressResetNow()
		PressReset()
	End Sub

	''' <summary>
	''' Brings back the values last applied, as if the user chose Last used in Presets.
	''' </summary>
	Public Sub PressLastUsed()
		Bring()
	End Sub


	''' <summary>
	''' Determines whether the change that has been made and is shown can be applied in the
	''' moment.
	''' </summary>
	Public ReadOnly Property CanApply As Boolean
		Get
			Return Applier.Enabled
		End Get
	End Property

	''' <summary>
	''' Determines whether it is settling, what has been made that has not yet been answered
	''' about <see cref="Tried" />.
	''' </summary>
	Public ReadOnly Property Waiting As Boolean
		Get
			Return Settle.Enabled
		End Get
	End Property


	''' <summary>
	''' Opens or closes the blending options.
	''' </summary>
	Public Sub UnfoldBlending(Open As Boolean)
		Blended(Open)
	End Sub

	''' <summary>
	''' Determines whether <see cref="BlendBody" /> is shown, <c>False</c> namely at start.
	''' </summary>
	Public ReadOnly Property BlendingOpen As Boolean
		Get
			Return Blending
		End Get
	End Property


	Protected Overrides Sub Dispose(disposing As Boolean)
		If disposing Then
			' Stopped so that nothing brings this forward after its Dispose
			Settle.Stop()
			Settle.Dispose()

			Tips.Dispose()
		End If

		MyBase.Dispose(disposing)
	End Sub


	''' <summary>
	''' One row of the sidebar: a number, a box or a choice.
	''' </summary>
	Private NotInheritable Class Row

		''' <summary>
		''' The slider for a number, or nothing.
		''' </summary>
		Public Slider As TrackBar

		''' <summary>
		''' Shows the value of <see cref="Slider" />.
		''' </summary>
		Public Valued As Label


		''' <summary>
		''' The box for a tick, or nothing.
		''' </summary>
		Public Box As CheckBox

		''' <summary>
		''' A word that is written to choose from, or nothing.
		''' </summary>
		Public Combo As ComboBox


		''' <summary>
		''' The name of the setting.
		''' </summary>
		Public Name As String

		''' <summary>
		''' How many steps of the slider make one unit of the value.
		''' </summary>
		Public Scale As Integer = 1


		''' <summary>
		''' The controls that make the row on the stack.
		''' </summary>
		Public Lines As List(Of Control)


		Public Digits As Integer

		Public Unit As String = ""

		Public Neutral As Double

	End Class

End Class
