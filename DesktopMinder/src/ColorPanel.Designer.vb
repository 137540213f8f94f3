Partial Class ColorPanel
    Inherits UserControl

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            RemoveHandler ColorsNews.Changed, AddressOf ColorsChangedByAnother
            Settle.Dispose()
            Watch.Dispose()
            Tips.Dispose()
            Heading.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private ReadOnly Tips As New ToolTip

    Private ReadOnly Chooser As New SchemeChooser With {.Dock = DockStyle.Fill}

    Private ReadOnly KindBox As ComboBox = Chooser.KindBox
    Private ReadOnly AngleBar As TrackBar = Chooser.AngleBar
    Private ReadOnly SaturationBar As TrackBar = Chooser.SaturationBar
    Private ReadOnly LightnessBar As TrackBar = Chooser.LightnessBar

    Private ReadOnly Palette As New ColorPaletteBox With {.Dock = DockStyle.Fill}
    Private ReadOnly RoleList As New ColorRoleList With {.Dock = DockStyle.Fill}

    Private ReadOnly MapButton As New Button With {.Text = "Map Automatically", .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink}
    Private ReadOnly RevertButton As New Button With {.Text = "Revert", .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink}

    Private ReadOnly StatusLine As New Label With {.AutoSize = True, .Margin = New Padding(0, 2, 0, 2)}
    Private ReadOnly Preview As New ColorPreview With {.Dock = DockStyle.Fill}

    Private ReadOnly TopStack As New TableLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .ColumnCount = 1}
    Private ReadOnly BottomStack As New TableLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .ColumnCount = 1}
    Private ReadOnly RolesBox As New Panel With {.Dock = DockStyle.Fill}
    Private ReadOnly RolesHeading As New Label With {.AutoSize = True, .Dock = DockStyle.Top, .Text = "Roles", .Padding = New Padding(0, 4, 0, 2)}

    Private ReadOnly Settle As New Timer() With {.Interval = 600}
    Private ReadOnly Watch As New Timer() With {.Interval = 1500}

End Class
