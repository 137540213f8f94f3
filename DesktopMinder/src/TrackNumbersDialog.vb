''' <summary>A small dialog that takes the user's choices about renumbering a disc of tracks.</summary>
Public Class TrackNumbersDialog
  ' ----------------------------------------------------------------------------------------------------------------------
  ' The dialog that sets the numbering and whether to include the total number of tracks and discs and pad the numbers 
  ' with leading zeros.  The controls open showing the choices made the last time the dialog was confirmed.
  ' ----------------------------------------------------------------------------------------------------------------------

  Public Sub New(ByVal NewPaths As IEnumerable(Of String))
    InitializeComponent()
    ' A null list counts as empty, and null or empty paths are dropped. Paths must be filled
    ' before Shown_, because its call to Recounted plans against them.
    Me.Paths = (If(NewPaths, {})).Where(Function(P) Not String.IsNullOrEmpty(P)).ToList
    Text = $"Set Track Numbers: {Me.Paths.Count}{If(Me.Paths.Count = 1, " file", " files")}"
    ' Last is shared, so a new dialog opens with the choices last confirmed in any instance during
    ' this process. Until one is confirmed, the defaults of a new TrackNumbering are used.
    Shown_(If(Last, New TrackNumbering()))
  End Sub

  Public Shared Function Assign(ByVal Owner As IWin32Window, ByVal Paths As IEnumerable(Of String)) As Boolean
    ' -----------------------------------------------------------------------------------------------------------------------
    ' Decides whether the user wants to choose the numbers to write onto any of these tracks.
    '
    ' Begin   - The parent for the dialog and the audio files we are after.
    ' Return  - True to renumber the files, false if they decided not.
    ' -----------------------------------------------------------------------------------------------------------------------

    Using Wanted As New TrackNumbersDialog(Paths)
      ' With no files, no dialog is shown.
      If Wanted.Paths.Count = 0 Then ' nothing to renumber.
        Return False

        ' And if there is something to do, we ask them what numbers they would like to carry on them.
      Else
        ' True only after OK, by which time OK_Click has already written the tags.
        Return Wanted.ShowDialog(Owner) = DialogResult.OK
      End If
    End Using
  End Function

  Public ReadOnly Property Choices As TrackNumbering
    ' -----------------------------------------------------------------------------------------------------------------------
    ' Just the numbering the dialog takes, ready to hand on to the write of the new numbers.
    '
    ' Return  - The numbering as the user has it set at this point.
    ' -----------------------------------------------------------------------------------------------------------------------

    Get
      ' A fresh snapshot is built on every read, so later edits to the controls do not change it.
      Return New TrackNumbering With {
        .Numbering = NumberTracks.Checked,
        .Begin = CInt(TrackBegin.Value),
        .SaveTotal = TrackTotal.Checked,
        .LeadingZeros = TrackZeros.Checked,
        .Digits = CInt(TrackDigits.Value),
        .Discs = NumberDiscs.Checked,
        .DiscBegin = CInt(DiscBegin.Value),
        .DiscSaveTotal = DiscTotal.Checked,
        .DiscLeadingZeros = DiscZeros.Checked,
        .DiscDigits = CInt(DiscDigits.Value),
        .NextDiscOnFolder = NextDisc.Checked,
        .ResetTrackOnDisc = ResetTracks.Checked}
    End Get
  End Property

  Private Shared Last As TrackNumbering = Nothing
  Private Loading As Boolean = False ' true while we are placing the old numbering onto the controls.

  Private Sub Shown_(ByVal Wanted As TrackNumbering)
    ' -----------------------------------------------------------------------------------------------------------------------
    ' Places the last renumbering onto the form so the user is going to be amending it in many cases.
    '
    ' Wanted  - The numbering as it was.
    ' -----------------------------------------------------------------------------------------------------------------------

    Loading = True : Try
      NumberTracks.Checked = Wanted.Numbering
      ' NumericUpDown throws when Value is set outside Minimum to Maximum, so saved values are
      ' clamped first. A saved begin of 12000 shows as 9999.
      TrackBegin.Value = Math.Max(TrackBegin.Minimum, Math.Min(TrackBegin.Maximum, Wanted.Begin))
      TrackTotal.Checked = Wanted.SaveTotal
      TrackZeros.Checked = Wanted.LeadingZeros
      TrackDigits.Value = Math.Max(TrackDigits.Minimum, Math.Min(TrackDigits.Maximum, Wanted.Digits))
      NumberDiscs.Checked = Wanted.Discs
      DiscBegin.Value = Math.Max(DiscBegin.Minimum, Math.Min(DiscBegin.Maximum, Wanted.DiscBegin))
      DiscTotal.Checked = Wanted.DiscSaveTotal
      DiscZeros.Checked = Wanted.DiscLeadingZeros
      DiscDigits.Value = Math.Max(DiscDigits.Minimum, Math.Min(DiscDigits.Maximum, Wanted.DiscDigits))
      NextDisc.Checked = Wanted.NextDiscOnFolder
      ResetTracks.Checked = Wanted.ResetTrackOnDisc
    Finally : Loading = False : End Try
    ' Each setter above raises Anything_Changed. Loading holds those off so the plan is worked out
    ' once, from a complete set of controls.
    Recounted()
  End Sub

  Private Sub Recounted()
    ' -----------------------------------------------------------------------------------------------------------------------
    ' Keeps the readout down the side up to date as the user changes the numbers on the dialog.
    ' -----------------------------------------------------------------------------------------------------------------------

    If Loading Then Exit Sub
    Dim Planned = Choices.Plan(Paths)
    ' The largest total over all planned files is shown. An empty plan shows 0.
    TrackCount.Value = If(Planned.Count = 0, 0, Planned.Max(Function(N) N.TrackTotal))
    DiscCount.Value = If(Planned.Count = 0, 0, Planned.First.DiscTotal)

    TrackBeginLabel.Enabled = NumberTracks.Checked
    TrackBegin.Enabled = NumberTracks.Checked
    TrackTotal.Enabled = NumberTracks.Checked
    TrackCount.Enabled = NumberTracks.Checked AndAlso TrackTotal.Checked
    TrackZeros.Enabled = NumberTracks.Checked
    TrackDigits.Enabled = NumberTracks.Checked AndAlso TrackZeros.Checked

    DiscBeginLabel.Enabled = NumberDiscs.Checked
    DiscBegin.Enabled = NumberDiscs.Checked
    DiscTotal.Enabled = NumberDiscs.Checked
    DiscCount.Enabled = NumberDiscs.Checked AndAlso DiscTotal.Checked
    DiscZeros.Enabled = NumberDiscs.Checked
    DiscDigits.Enabled = NumberDiscs.Checked AndAlso DiscZeros.Checked

    ' Must be numbering something.
    OK.Enabled = NumberTracks.Checked OrElse NumberDiscs.Checked
  End Sub

  Private ReadOnly Paths As List(Of String) ' the audio files to renumber.

  Private Async Sub OK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OK.Click
    ' -----------------------------------------------------------------------------------------------------------------------
    ' Begins the renumbering, which rewrites the tags of the tracks in the background, then closes the dialog.
    '
    ' sender  - The button that sent the click.
    ' e       - The details of the click.
    ' -----------------------------------------------------------------------------------------------------------------------

    Dim Use = Choices ' as it is set
    ' The choices are remembered before writing, so they are kept even if some writes fail.
    Last = Use
    ' The background task works on its own copy of the list, not the one the form holds.
    Dim Paths = Me.Paths.ToList ' a copy for the background task
    Dim Failed As Integer
    ' Disabling the whole form stops a second click or edit, including Cancel, while the await
    ' runs.
    Enabled = False : Using New FenreVel.Busy(False)
      Failed = Await Task.Run(Function() Use.Apply(Paths))
    End Using

    ' The form may have been closed meanwhile, so best to check.
    If IsDisposed Then Exit Sub
    Enabled = True
    If Failed > 0 Then
      MessageBox.Show(Me, $"{Failed} of the writes failed: a file that would not take the change.", "Set Track Numbers",
        MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End If
    ' The OK button sets no DialogResult in the designer, so it is set here. It is OK even when
    ' some writes failed.
    DialogResult = DialogResult.OK
    Close()
  End Sub

  Private Sub Anything_Changed(ByVal sender As Object, ByVal e As EventArgs) _
  Handles NumberTracks.CheckedChanged, NumberDiscs.CheckedChanged, TrackBegin.ValueChanged, DiscBegin.ValueChanged,
           TrackTotal.CheckedChanged, DiscTotal.CheckedChanged, TrackZeros.CheckedChanged, DiscZeros.CheckedChanged,
           TrackDigits.ValueChanged, DiscDigits.ValueChanged, NextDisc.CheckedChanged, ResetTracks.CheckedChanged
    ' -----------------------------------------------------------------------------------------------------------------------
    ' Any change to the choices updates the counts and which controls are enabled.
    ' -----------------------------------------------------------------------------------------------------------------------

    Recounted()
  End Sub

End Class
