Imports FenreVel

''' <summary>Asks which kind of picture file a picture is to be written as, at what quality,
''' and whether its details (camera, place, dates) go with it: the Convert to, Any... entry.
''' The file is written beside the picture, under the same name.</summary>
<System.ComponentModel.DesignerCategory("Code")>
Public NotInheritable Class ConvertDialog
    Inherits Form

    ''' <summary>What was chosen: the file to write, its quality (1 to 100, for the kinds that
    ''' lose some of the picture), and whether the details are left out.</summary>
    Public NotInheritable Class Choice
        Public Property Target As String = ""
        Public Property Quality As Integer = PictureConvert.DefaultQuality
        Public Property Strip As Boolean
    End Class

    Private ReadOnly Source As String
    Private ReadOnly Kinds As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 160}
    Private ReadOnly Quality As New NumericUpDown With {.Width = 64, .Minimum = 1, .Maximum = 100,
        .Value = PictureConvert.DefaultQuality, .TextAlign = HorizontalAlignment.Right}
    Private ReadOnly Strip As New CheckBox With {.Text = "Leave out the picture's details (camera, place and dates)", .AutoSize = True}
    Private ReadOnly Said As New Label With {.AutoSize = True, .ForeColor = SystemColors.GrayText, .MaximumSize = New Size(360, 0)}
    Private ReadOnly Go As New Button With {.Text = "Convert", .DialogResult = DialogResult.OK, .AutoSize = True, .MinimumSize = New Size(80, 0)}
    Private ReadOnly Leave As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .AutoSize = True, .MinimumSize = New Size(80, 0)}

    ''' <summary>Asks how to convert the picture at FullPath; Nothing when you cancel.</summary>
    Public Shared Function Ask(Owner As Control, FullPath As String) As Choice
        Using One As New ConvertDialog(FullPath)
            If One.ShowDialog(GeneralCommands.Window_(Owner)) <> DialogResult.OK OrElse One.Kinds.SelectedItem Is Nothing Then Return Nothing
            Return New Choice With {
                .Target = PictureConvert.Beside(FullPath, DirectCast(One.Kinds.SelectedItem, Shown).Kind),
                .Quality = CInt(One.Quality.Value),
                .Strip = One.Strip.Checked}
        End Using
    End Function

    ''' <summary>A kind as the list shows it.</summary>
    Private NotInheritable Class Shown
        Public ReadOnly Kind As PictureConvert.Kind
        Public Sub New(Kind As PictureConvert.Kind)
            Me.Kind = Kind
        End Sub
        Public Overrides Function ToString() As String
            Return Kind.Caption & " (" & Kind.Extension & ")"
        End Function
    End Class

    Private Sub New(FullPath As String)
        Source = FullPath
        Text = "Convert"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        Font = New Font("Segoe UI", 9)
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        AcceptButton = Go
        CancelButton = Leave

        ' The picture's own kind is listed too, so it can be written again at another quality
        ' or without its details; the first other kind is chosen to begin with.
        Dim Own As PictureConvert.Kind = PictureConvert.KindOf(FullPath)
        For Each Kind_ As PictureConvert.Kind In PictureConvert.Kinds
            Kinds.Items.Add(New Shown(Kind_))
        Next
        Kinds.SelectedIndex = Math.Max(0, PictureConvert.Kinds.FindIndex(Function(K) K IsNot Own))

        Dim Body As New TableLayoutPanel With {.AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Padding = New Padding(12), .ColumnCount = 2, .Dock = DockStyle.Fill}
        Dim Ask As New Label With {.Text = "Write " & IO.Path.GetFileName(FullPath) & " as:", .AutoSize = True, .Margin = New Padding(0, 0, 0, 10)}
        Body.Controls.Add(Ask, 0, 0) : Body.SetColumnSpan(Ask, 2)
        Body.Controls.Add(New Label With {.Text = "Kind", .AutoSize = True, .Margin = New Padding(0, 6, 12, 0)}, 0, 1)
        Body.Controls.Add(Kinds, 1, 1)
        Body.Controls.Add(New Label With {.Text = "Quality", .AutoSize = True, .Margin = New Padding(0, 6, 12, 0)}, 0, 2)
        Body.Controls.Add(Quality, 1, 2)
        Strip.Margin = New Padding(0, 8, 0, 0)
        Body.Controls.Add(Strip, 0, 3) : Body.SetColumnSpan(Strip, 2)
        Said.Margin = New Padding(0, 8, 0, 0)
        Body.Controls.Add(Said, 0, 4) : Body.SetColumnSpan(Said, 2)
        Dim Buttons As New FlowLayoutPanel With {.FlowDirection = FlowDirection.RightToLeft, .AutoSize = True,
            .Anchor = AnchorStyles.Right, .Margin = New Padding(0, 10, 0, 0)}
        Buttons.Controls.Add(Leave)
        Buttons.Controls.Add(Go)
        Body.Controls.Add(Buttons, 0, 5) : Body.SetColumnSpan(Buttons, 2)
        Controls.Add(Body)

        AddHandler Kinds.SelectedIndexChanged, Sub() Described()
        Described()
    End Sub

    ''' <summary>Says where the file goes, and allows a quality only for the kinds that lose some
    ''' of the picture.</summary>
    Private Sub Described()
        Dim Chosen = TryCast(Kinds.SelectedItem, Shown)
        If Chosen Is Nothing Then Return
        Quality.Enabled = Chosen.Kind.Lossy
        Dim Target As String = PictureConvert.Beside(Source, Chosen.Kind)
        Said.Text = If(String.Equals(Target, Source, StringComparison.OrdinalIgnoreCase),
            "It is written again in place of itself.",
            "It is written beside it as " & IO.Path.GetFileName(Target) & If(IO.File.Exists(Target), ", which is already there.", "."))
    End Sub

End Class
