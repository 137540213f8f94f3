Partial NotInheritable Class BulkRenamePanel
    Inherits UserControl

    ' The stack of group cards, the preview of the new names, the status line and the
    ' tooltips.
    Private ReadOnly Stack As FlowLayoutPanel
    Private ReadOnly Shown_ As ListView
    Private ReadOnly Said As Label
    Private ReadOnly Tips As ToolTip

    ' After a change the preview is not computed straight away: each change starts the
    ' countdown again, and only a pause makes the preview come.
    Private WithEvents Settle As Timer

    ' Telling the host of the changed rules also waits for a pause in the editing.
    Private WithEvents Remember As Timer

    ''' <summary>Builds the panel: the group cards in a stack that scrolls, and below them the
    ''' buttons, the status line and the preview of the new names.</summary>
    Public Sub New()

        Font = New Font("Segoe UI", 9)
        Dock = DockStyle.Fill
        _Rules = New BulkRules
        LastDone = New List(Of BulkMove)
        Fields = New Dictionary(Of String, Control)
        Loaders = New List(Of Action)
        Bodies = New List(Of Control)
        Ons = New Dictionary(Of String, CheckBox)
        Buttons = New Dictionary(Of String, Button)
        Why = New Dictionary(Of String, String)
        Tips = New ToolTip
        Settle = New Timer With {.Interval = 400}
        Remember = New Timer With {.Interval = 1500}
        Stack = New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .FlowDirection = FlowDirection.TopDown,
                                          .WrapContents = False}
        Said = New Label With {.AutoSize = True, .Margin = New Padding(4)}
        Shown_ = New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True,
                                    .HeaderStyle = ColumnHeaderStyle.Nonclickable}
        Shown_.Columns.Add("Name", 160)
        Shown_.Columns.Add("New name", 160)
        BuildGroups()
        AddHandler Stack.Resize, Sub() FitCards()

        ' Preview and Rename, Revert, and the small Reset.
        Dim Row As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Margin = New Padding(4, 4, 0, 0)}
        For Each Label As String In {"Preview", "Rename", "Revert", "Reset"}
            Dim Press As New Button With {.Text = Label, .AutoSize = True, .Name = Label}
            If Label = "Reset" Then Press.Font = New Font(Font.FontFamily, 7.5!) : Press.Margin = New Padding(12, 6, 0, 0)
            Dim Said_ As String = Label
            AddHandler Press.Click, Sub() Pressed(Said_)
            Buttons(Label) = Press
            Row.Controls.Add(Press)
        Next

        ' The groups over the buttons, the status line and the preview.
        Dim Layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1}
        Layout.RowStyles.Add(New RowStyle(SizeType.Percent, 60))
        Layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Layout.RowStyles.Add(New RowStyle(SizeType.Percent, 40))
        Layout.Controls.Add(Stack, 0, 0)
        Layout.Controls.Add(Row, 0, 1)
        Layout.Controls.Add(Said, 0, 2)
        Layout.Controls.Add(Shown_, 0, 3)
        Controls.Add(Layout)
        Reload()
        Grayed()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)

        ' Rules edited just before closing are still told to the host.
        If disposing Then
            Flush()
            Settle.Dispose()
            Remember.Dispose()
            Tips.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
