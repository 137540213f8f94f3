' A modal dialog that collects a target kind, a quality level and, for a single source, an output
' path for converting one or more recordings. Shared Ask builds the dialog from the first source
' and the count, shows it, and turns the closed dialog into a Choice; it returns Nothing on an
' empty list or a cancel. The constructor preselects the detected kind and calls KindChanged,
' which refills the levels and, while NameFollows is true, rewrites the path from
' AudioConvert.Beside. OnFormClosing checks an OK close, fixes the extension, asks before
' overwriting and writes the final path back into the box that Ask then reads.
Imports System.Drawing
Imports System.Windows.Forms

<System.ComponentModel.DesignerCategory("Code")>
Public Class AudioConvertDialog
    Inherits Form

    ''' <summary>
    ''' Path of the first or only recording; it feeds the title, kind detection, the suggested
    ''' target and the overwrite check.
    ''' </summary>
    Private ReadOnly Source As String

    ''' <summary>
    ''' Number of recordings. Above 1, the path row is never added and the path checks are skipped.
    ''' </summary>
    Private ReadOnly Several As Integer

    Private ReadOnly Kinds As ComboBox

    Private ReadOnly Levels As ComboBox

    Private ReadOnly LevelNote As Label

    Private ReadOnly Where As TextBox

    Private ReadOnly Browse As Button

    Private ReadOnly Go As Button

    Private ReadOnly Leave As Button

    ''' <summary>
    ''' True while the path box should follow kind changes. Typing into the box or a successful
    ''' Browse clears it for good.
    ''' </summary>
    Private NameFollows As Boolean

    ''' <summary>
    ''' Private, so instances only come from Ask. Count defaults to 1 for a single recording.
    ''' </summary>
    Private Sub New(NewSource As String, Optional Count As Integer = 1)
        MyBase.New()

        Kinds = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 200}
        Levels = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 260}
        LevelNote = New Label With {.AutoSize = True, .ForeColor = SystemColors.GrayText}
        Where = New TextBox With {.Width = 360}
        Browse = New Button With {.Text = "Browse...", .AutoSize = True}
        Go = New Button With {.Text = "Convert", .DialogResult = DialogResult.OK, .AutoSize = True}
        Leave = New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .AutoSize = True}
        NameFollows = True
        Source = NewSource
        Several = Count

        ' With Several = 3 the title reads "Convert 3 recordings"; with 1 it shows only the
        ' source's file name.
        Text = If(Several > 1, "Convert " & Several & " recordings", "Convert " & IO.Path.GetFileName(Source))
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(560, 180)
        ' Both buttons carry a DialogResult, so Enter or Escape closes the form, and an OK close
        ' still passes through OnFormClosing's checks.
        AcceptButton = Go
        CancelButton = Leave

        Dim Layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .Padding = New Padding(12), .ColumnCount = 3, .RowCount = 4}
        Layout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        Layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        Layout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))

        For Each K As AudioConvert.Kind In AudioConvert.Kinds
            Kinds.Items.Add(K)
        Next

        Dim Detected As AudioConvert.Kind = AudioConvert.KindOf(Source)
        ' Falls back to the first kind when KindOf recognises nothing in the source.
        Kinds.SelectedItem = If(Detected Is Nothing, AudioConvert.Kinds(0), Detected)

        Layout.Controls.Add(New Label With {.Text = "Kind:", .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, 0)
        Layout.Controls.Add(Kinds, 1, 0)

        ' Levels and its note share one table cell, so the note sits right of the dropdown.
        Dim Ranges As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Margin = New Padding(0)}
        Ranges.Controls.Add(Levels)
        Ranges.Controls.Add(LevelNote)
        LevelNote.Margin = New Padding(8, 6, 0, 0)

        Layout.Controls.Add(New Label With {.Text = "Quality:", .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, 1)
        Layout.Controls.Add(Ranges, 1, 1)

        ' With several sources, Where and Browse are never placed, and each output goes beside its
        ' own source.
        If Several > 1 Then
            Layout.Controls.Add(New Label With {.Text = "Each is written beside itself, under its own name.", .AutoSize = True, .ForeColor = SystemColors.GrayText, .Anchor = AnchorStyles.Left}, 1, 2)
        Else
            Layout.Controls.Add(New Label With {.Text = "Save as:", .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, 2)
            Where.Anchor = AnchorStyles.Left Or AnchorStyles.Right
            Layout.Controls.Add(Where, 1, 2)
            Layout.Controls.Add(Browse, 2, 2)
        End If

        ' Right-to-left flow puts Cancel, added first, at the far right with Convert to its left.
        Dim Buttons As New FlowLayoutPanel With {.FlowDirection = FlowDirection.RightToLeft, .AutoSize = True, .Anchor = AnchorStyles.Right}
        Buttons.Controls.Add(Leave)
        Buttons.Controls.Add(Go)
        Layout.Controls.Add(Buttons, 1, 3)
        Layout.SetColumnSpan(Buttons, 2)

        Controls.Add(Layout)

        AddHandler Kinds.SelectedIndexChanged, AddressOf KindChanged
        ' Only edits made while the box has focus count as the user's, so KindChanged's own writes
        ' keep NameFollows true.
        AddHandler Where.TextChanged, Sub()
                                          If Where.Focused Then NameFollows = False
                                      End Sub
        AddHandler Browse.Click, AddressOf Browsed

        '...Suggest a real target at once, so OK works on its own: no Browse needed for the common case.
        KindChanged()
    End Sub

    ''' <summary>
    ''' Nothing when no kind is selected.
    ''' </summary>
    Private ReadOnly Property ChosenKind As AudioConvert.Kind
        Get
            Return TryCast(Kinds.SelectedItem, AudioConvert.Kind)
        End Get
    End Property

    Private ReadOnly Property ChosenLevel As AudioConvert.Level
        Get
            Return TryCast(Levels.SelectedItem, AudioConvert.Level)
        End Get
    End Property

    ''' <summary>
    ''' Runs on every kind selection and once from the constructor; it exits without change if no
    ''' kind is selected.
    ''' </summary>
    Private Sub KindChanged()
        Dim K As AudioConvert.Kind = ChosenKind
        If K Is Nothing Then Exit Sub

        Levels.Items.Clear()
        For Each L As AudioConvert.Level In K.Levels
            Levels.Items.Add(L)
        Next

        ' Each kind supplies its own level list, so the old levels are cleared and the kind's
        ' default is selected.
        Levels.SelectedItem = K.Default_
        ' Lossless kinds get a note in place of a quality hint; lossy kinds clear it.
        LevelNote.Text = If(K.Lossy, "", K.Caption & " loses nothing")

        If NameFollows Then
            Where.Text = AudioConvert.Beside(Source, K)
        End If
    End Sub

    ''' <summary>
    ''' Starts from the current path's folder and name, and offers one filter entry per kind.
    ''' </summary>
    Private Sub Browsed()
        Using D As New SaveFileDialog
            D.Title = "Convert to"
            D.InitialDirectory = IO.Path.GetDirectoryName(Where.Text)
            D.FileName = IO.Path.GetFileName(Where.Text)
            D.Filter = String.Join("|", AudioConvert.Kinds.Select(Function(K) K.Caption & " (*" & K.Extension & ")|*" & K.Extension))
            D.OverwritePrompt = False  'Asked below, once the form's own checks pass too.
            Dim Choice As AudioConvert.Kind = ChosenKind
            ' FilterIndex counts from 1, hence the +1 on the list position.
            If Choice IsNot Nothing Then D.FilterIndex = AudioConvert.Kinds.ToList.IndexOf(Choice) + 1

            If D.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            ' NameFollows is cleared before the kind switches below, so the KindChanged call that
            ' switch triggers leaves the picked path alone.
            NameFollows = False
            Where.Text = D.FileName
            Dim Found As AudioConvert.Kind = AudioConvert.KindOf(D.FileName)
            If Found IsNot Nothing Then Kinds.SelectedItem = Found
        End Using
    End Sub

    ''' <summary>
    ''' Runs on every close, but only an OK close is checked; setting e.Cancel keeps the dialog
    ''' open.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        MyBase.OnFormClosing(e)

        If DialogResult <> DialogResult.OK Then Exit Sub

        ' Several sources have no path to check; only a chosen kind is required.
        If Several > 1 Then
            If ChosenKind Is Nothing Then e.Cancel = True
            Exit Sub
        End If

        Dim K As AudioConvert.Kind = ChosenKind
        Dim Wanted As String = Where.Text.Trim
        ' A blank path or a missing kind keeps the dialog open without a message.
        If K Is Nothing OrElse Wanted = "" Then
            e.Cancel = True
            Exit Sub
        End If

        '...A chosen kind that the filename does not carry rides the dropdown instead.
        If AudioConvert.KindOf(Wanted) Is Nothing Then Wanted = IO.Path.ChangeExtension(Wanted, K.Extension)

        ' No prompt when the target is the source itself, compared ignoring case. No is the
        ' default button.
        If IO.File.Exists(Wanted) AndAlso Not String.Equals(Wanted, Source, StringComparison.OrdinalIgnoreCase) Then
            If MessageBox.Show(Me, IO.Path.GetFileName(Wanted) & " already exists." & vbCrLf & vbCrLf & "Overwrite it?", "Convert", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                e.Cancel = True
                Exit Sub
            End If
        End If

        ' The normalised path goes back into the box because Ask reads the result from there.
        Where.Text = Wanted
    End Sub

    ''' <summary>
    ''' What Ask hands back. Target is empty when several recordings were chosen.
    ''' </summary>
    Public NotInheritable Class Choice
        Public Target As String
        Public Kind As AudioConvert.Kind
        Public Level As AudioConvert.Level
    End Class

    ''' <summary>
    ''' Wraps the single source in a one-item list.
    ''' </summary>
    Public Shared Function Ask(Owner As IWin32Window, Source As String) As Choice
        Return Ask(Owner, New List(Of String) From {Source})
    End Function

    ''' <summary>
    ''' Returns Nothing for a null or empty list or a cancelled dialog.
    ''' </summary>
    Public Shared Function Ask(Owner As IWin32Window, Sources As IList(Of String)) As Choice
        If Sources Is Nothing OrElse Sources.Count = 0 Then Return Nothing

        Using Dialog As New AudioConvertDialog(Sources(0), Sources.Count)
            If Dialog.ShowDialog(Owner) <> DialogResult.OK Then Return Nothing
            If Sources.Count > 1 Then Return New Choice With {.Target = "", .Kind = Dialog.ChosenKind, .Level = Dialog.ChosenLevel}

            ' A kind named by the target's extension wins over the dropdown. The chosen level is
            ' kept only if that is the same kind; otherwise the kind's default level is used.
            Dim Chosen As AudioConvert.Kind = If(AudioConvert.KindOf(Dialog.Where.Text), Dialog.ChosenKind)
            Return New Choice With {.Target = Dialog.Where.Text, .Kind = Chosen, .Level = If(Chosen Is Dialog.ChosenKind, Dialog.ChosenLevel, Chosen.Default_)}
        End Using
    End Function

End Class
