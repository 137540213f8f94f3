' Builds a modal dialog with one editor per setting of an operation, and holds helpers for a
' settings file kept in a folder. Each editor writes straight into its setting's Value and calls
' Changed, which restarts a short timer. When the timer ticks after a quiet spell, Tried receives
' the operation, or Nothing when Preview is unticked. Ask places the dialog beside an area and,
' unless the result is OK, writes back the values captured in Before in the same order as the
' settings. SettingsFiles is a static group that finds, hides and test-reads that file, and it
' returns empty or False rather than raising.
<System.ComponentModel.DesignerCategory("Code")>
Partial Friend NotInheritable Class SettingsDialog : Inherits Form

    Private ReadOnly Op As Operation
    Private ReadOnly Tried As Action(Of Operation)
    Private ReadOnly Before As New List(Of Object)
    Private ReadOnly Showing As CheckBox
    Private ReadOnly Go As Button
    Private ReadOnly Leave As Button
    Private WithEvents Settle As New Timer

    ''' <summary>
    ''' Picks an editor by the setting's kind; each editor writes the setting on every user change
    ''' and then calls Changed.
    ''' </summary>
    Private Function Asking(One As Setting) As Control
        Select Case One.Kind
            Case SettingKind.Number : Return Numbered(One)
            Case SettingKind.Color : Return Colored(One)
            Case Else
                'any other kind asks for its state by a checkbox
                Dim Asked As New CheckBox With {.Checked = CBool(One.Value), .AutoSize = True, .Anchor = AnchorStyles.Left}
                AddHandler Asked.CheckedChanged, Sub()
                                                     One.Value = Asked.Checked : Changed()
                                                 End Sub
                Return Asked
        End Select
    End Function

    Private Function Numbered(One As Setting) As Control
        ' Bounds are widened to whole numbers, so a range of 0.5 to 9.2 becomes 0 to 10; the
        ' current value is clamped into them for the slider only.
        Dim Low As Integer = CInt(Math.Floor(One.Minimum))
        Dim High As Integer = CInt(Math.Ceiling(One.Maximum))
        Dim Now As Integer = CInt(CDbl(One.Value))
        Dim Lane As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Margin = New Padding(0)}
        ' LargeChange is a tenth of the span, but at least 1: a span of 100 steps by 10, and a
        ' span of 5 steps by 1.
        Dim Slider As New TrackBar With {.Minimum = Low, .Maximum = High, .Value = Math.Max(Low, Math.Min(High, Now)), .TickStyle = TickStyle.None, .Width = 220, .AutoSize = False, .Height = 28, .SmallChange = 1, .LargeChange = Math.Max(1, (High - Low) \ 10)}
        Dim Entry As New NumericUpDown With {.Minimum = CDec(Low), .Maximum = CDec(High), .Value = CDec(Slider.Value), .Width = 64, .Margin = New Padding(6, 4, 0, 0)}
        Dim Of_ As New Label With {.Text = One.Unit, .AutoSize = True, .Margin = New Padding(4, 7, 0, 0), .ForeColor = SystemColors.GrayText}
        ' Held stops the mirror update from echoing back; setting Entry.Value raises Entry's
        ' ValueChanged, which returns early, so the setting is written once per user move.
        Dim Held As Boolean = False
        AddHandler Slider.ValueChanged, Sub()
                                            If Held Then Return
                                            Held = True : Entry.Value = CDec(Slider.Value) : Held = False
                                            One.Value = CDbl(Slider.Value) : Changed()
                                        End Sub
        AddHandler Entry.ValueChanged, Sub()
                                           If Held Then Return
                                           Held = True : Slider.Value = CInt(Entry.Value) : Held = False
                                           One.Value = CDbl(Entry.Value) : Changed()
                                       End Sub
        Lane.Controls.Add(Slider) : Lane.Controls.Add(Entry)
        ' The unit label is left out when the unit is empty.
        If One.Unit <> "" Then Lane.Controls.Add(Of_)
        Return Lane
    End Function

    Private Function Colored(One As Setting) As Control
        Dim Lane As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Margin = New Padding(0)}
        Dim Swatch As New Button With {.Width = 64, .Height = 26, .FlatStyle = FlatStyle.Flat, .BackColor = CType(One.Value, Color), .Text = ""}
        Swatch.FlatAppearance.BorderColor = SystemColors.ControlDark
        Dim Hex As New Label With {.AutoSize = True, .Margin = New Padding(6, 6, 12, 0), .Text = PixelWork.Called(CType(One.Value, Color))}
        ' Keeps the setting, the swatch colour and the shown name in step, whether the colour
        ' comes from the chooser or from a chip.
        Dim Set_ As Action(Of Color) = Sub(C)
                                           One.Value = C : Swatch.BackColor = C : Hex.Text = PixelWork.Called(C) : Changed()
                                       End Sub
        AddHandler Swatch.Click, Sub()
                                     Using chooser As New ColorDialog With {.Color = CType(One.Value, Color), .FullOpen = True, .AnyColor = True}
                                         ' A cancelled chooser changes nothing.
                                         If chooser.ShowDialog(Me) = DialogResult.OK Then Set_(chooser.Color)
                                     End Using
                                 End Sub
        Lane.Controls.Add(Swatch) : Lane.Controls.Add(Hex)
        'a couple of chips for a fast reach at the usual pick
        For Each Shade As Color In {Color.Black, Color.White}
            Dim Dot As New Button With {.Width = 22, .Height = 22, .FlatStyle = FlatStyle.Flat, .BackColor = Shade, .Margin = New Padding(2, 2, 2, 0), .TabStop = False}
            Dot.FlatAppearance.BorderColor = SystemColors.ControlDark
            AddHandler Dot.Click, Sub() Set_(Shade)
            Lane.Controls.Add(Dot)
        Next
        Return Lane
    End Function

    'a pick settled: the check passes just once the fingers stop, enough and no more
    Private Sub Changed()
        ' Restarting the timer on each change means only the last change in a burst reaches Tried,
        ' 350 ms after input stops.
        Settle.Stop() : Settle.Start()
    End Sub

    'the check passing when it comes, by what it asked for
    Private Sub Settle_Tick(sender As Object, e As EventArgs) Handles Settle.Tick
        ' Stopping first makes each tick a one-shot.
        Settle.Stop()
        ' Unticking Preview also gets here, so Tried is told Nothing; any exception from it is
        ' swallowed, which keeps the dialog open.
        Try : Tried?.Invoke(If(Showing.Checked, Op, Nothing)) : Catch : End Try
    End Sub

    'the first check once the box opens
    Protected Overrides Sub OnShown(e As EventArgs)
        ' The first preview uses the starting values.
        MyBase.OnShown(e) : Changed()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The timer is stopped before disposal so that no tick reaches Tried after the dialog is
        ' gone.
        If disposing Then Settle.Stop() : Settle.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>A dialog asking for each of the operation's settings by its kind; Tried hears of
    ''' each settled change while Preview is ticked.</summary>
    Private Sub New(Op As Operation, Tried As Action(Of Operation))
        Me.Op = Op
        Me.Tried = Tried
        ' An ampersand marks a mnemonic in a caption, so "&Blur" is shown as "Blur".
        Text = Op.Caption.Replace("&", "")
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False : ShowInTaskbar = False
        ' Manual placement is needed because Ask sets Location itself.
        StartPosition = FormStartPosition.Manual
        AutoSize = True : AutoSizeMode = AutoSizeMode.GrowAndShrink
        Font = New Font("Segoe UI", 9)
        Settle.Interval = 350
        ' With two columns, each setting fills one row: its name on the left and its editor on the
        ' right.
        Dim Grid As New TableLayoutPanel With {.AutoSize = True, .ColumnCount = 2, .Padding = New Padding(12)}
        For Each One As Setting In Op.Settings
            ' Kept so a cancel can put every setting back as it was.
            Before.Add(One.Value)
            Grid.Controls.Add(New Label With {.Text = One.Name, .AutoSize = True, .Anchor = AnchorStyles.Left, .Margin = New Padding(0, 6, 12, 6)})
            Grid.Controls.Add(Asking(One))
        Next
        Showing = New CheckBox With {.Text = "Preview", .Checked = True, .AutoSize = True, .Margin = New Padding(0, 8, 24, 0)}
        AddHandler Showing.CheckedChanged, Sub() Changed()
        Go = New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
        Leave = New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
        Dim Row As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Anchor = AnchorStyles.Right, .Margin = New Padding(0, 12, 0, 0)}
        Row.Controls.Add(Showing) : Row.Controls.Add(Go) : Row.Controls.Add(Leave)
        Grid.Controls.Add(Row)
        ' The button row spans both columns and is anchored to the right edge.
        Grid.SetColumnSpan(Row, 2)
        Controls.Add(Grid)
        ' Enter accepts and Esc cancels through these buttons.
        AcceptButton = Go : CancelButton = Leave
    End Sub

    ''' <summary>Ask an operation for its options beside the given area; True when accepted. Cancelled,
    ''' each setting is put back as it was. Operations.AnswerFor, when set, answers instead.</summary>
    Public Shared Function Ask(Owner As IWin32Window, Op As Operation, Beside As Rectangle, Tried As Action(Of Operation)) As Boolean
        ' With AnswerFor set, no dialog appears, Tried is never called and no settings are
        ' restored.
        If Operations.AnswerFor IsNot Nothing Then Return Operations.AnswerFor(Op)
        Using Panel As New SettingsDialog(Op, Tried)
            Dim Wanted As Size = Panel.PreferredSize
            Dim Bounds As Rectangle = Screen.FromRectangle(Beside).WorkingArea
            ' Aims 16 px inside Beside's right edge, then clamps into the working area; for
            ' example, with Beside.Right 1000 and width 300, x is 684, but with Beside.Right 200
            ' it would be -116, so it is clamped to the screen's left edge.
            Panel.Location = New Point(Math.Max(Bounds.Left, Math.Min(Beside.Right - Wanted.Width - 16, Bounds.Right - Wanted.Width)),
                                       Math.Max(Bounds.Top, Math.Min(Beside.Top + 16, Bounds.Bottom - Wanted.Height)))

            ' Any result other than OK, including the close box, falls through to the restore.
            If Panel.ShowDialog(Owner) = DialogResult.OK Then Return True
            'canceled: each setting back as it was
            For Index As Integer = 0 To Op.Settings.Count - 1
                ' The values are restored directly, and Tried is not called again here.
                Op.Settings(Index).Value = Panel.Before(Index)
            Next
            Return False
        End Using
    End Function
End Class

Public NotInheritable Class SettingsFiles
    ''' <summary>
    ''' The settings file is found under this fixed name inside a folder.
    ''' </summary>
    Public Const Name As String = "Desktop.dmini"

    Private Sub New()
    End Sub

    Public Shared Function IsOurs(FileName As String) As Boolean
        ' Compares a bare file name without regard to case, so a full path never matches.
        Return String.Equals(FileName, Name, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Shared Function Current(Folder As String) As String
        Return IO.Path.Combine(Folder, Name)
    End Function

    ''' <summary>The settings file within the folder, hidden when found; empty when there is none or it can't be reached.</summary>
    Public Shared Function Existing(Folder As String) As String
        Try
            Dim Path_ As String = Current(Folder)
            If Not IO.File.Exists(Path_) Then Return ""
            Hide(Path_) : Return Path_
        Catch : Return "" : End Try
    End Function

    ''' <summary>Hide a file from view, keeping it off most listings while readable to any as asks anything of it.</summary>
    Public Shared Sub Hide(FullPath As String)
        Try
            Dim Stuff As IO.FileAttributes = IO.File.GetAttributes(FullPath)
            ' Hidden is added to the existing attributes with Or, and the file is skipped if
            ' already hidden; errors are ignored.
            If (Stuff And IO.FileAttributes.Hidden) = 0 Then IO.File.SetAttributes(FullPath, Stuff Or IO.FileAttributes.Hidden)
        Catch : End Try
    End Sub

    Public Shared Function Readable(FullPath As String) As Boolean
        ' Reads the whole file as a test, and any exception, such as a lock or denied access,
        ' counts as unreadable.
        Try : IO.File.ReadAllBytes(FullPath) : Return True : Catch : Return False : End Try
    End Function
End Class
