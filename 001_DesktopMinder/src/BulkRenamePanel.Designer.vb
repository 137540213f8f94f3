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

    ' The groups of rules scroll down the panel; under them the buttons, the preview of the
    ' old and new names, and the status line.
    Public Sub New()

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

        SuspendLayout()
        Stack = New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 300, .AutoScroll = True,
                                          .FlowDirection = FlowDirection.TopDown, .WrapContents = False,
                                          .Padding = New Padding(4)}
        Dim Row As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .Padding = New Padding(4, 2, 4, 2)}
        For Each Label As String In {"Preview", "Rename", "Revert", "Reset"}
            Dim Caption As String = Label
            Dim One As New Button With {.Text = Caption, .AutoSize = True}
            AddHandler One.Click, Sub() Pressed(Caption)
            Buttons(Caption) = One
            Why(Caption) = ""
            Row.Controls.Add(One)
        Next
        Shown_ = New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True,
                                    .HeaderStyle = ColumnHeaderStyle.Nonclickable}
        Shown_.Columns.Add("Name", 170)
        Shown_.Columns.Add("New name", 170)
        Said = New Label With {.Dock = DockStyle.Bottom, .AutoSize = True, .Padding = New Padding(4)}
        Controls.Add(Shown_)
        Controls.Add(Said)
        Controls.Add(Row)
        Controls.Add(Stack)
        BuildGroups()
        Reload()
        ResumeLayout(False)
        AddHandler Resize, Sub() FitCards()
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
