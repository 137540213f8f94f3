''' <summary>Asks for a picture's tags: its title, description, tags, rating, author and
''' copyright, each in a box of its own, filled with what the picture has now.</summary>
<System.ComponentModel.DesignerCategory("Code")>
Public NotInheritable Class PictureTagsDialog
    Inherits Form

    ''' <summary>The way the tags are asked of the user: the owner, the picture's name and its
    ''' tags now; the tags entered come back, or Nothing when the user cancels. By default it is
    ''' this dialog; a host may set it to one of its own.</summary>
    Public Shared Property Asker As Func(Of IWin32Window, String, Dictionary(Of String, String), Dictionary(Of String, String)) = AddressOf Asked

    Private ReadOnly Boxes As New Dictionary(Of String, TextBox)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Hints As New ToolTip With {.ShowAlways = True}

    Private Shared Function Asked(Owner As IWin32Window, PictureName As String, Now_ As Dictionary(Of String, String)) As Dictionary(Of String, String)
        Using One As New PictureTagsDialog(PictureName, Now_)
            ' Cancel or closing the window gives Nothing, and nothing is changed.
            If One.ShowDialog(Owner) <> DialogResult.OK Then Return Nothing
            ' The boxes are read inside the Using block, before the dialog is disposed.
            Dim Entered As Dictionary(Of String, String) = PictureTags.Blank()
            For Each Pair In One.Boxes
                Entered(Pair.Key) = Pair.Value.Text
            Next
            Return Entered
        End Using
    End Function

    Private Sub New(PictureName As String, Now_ As Dictionary(Of String, String))
        Text = "Tags: " & PictureName
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        AutoScaleMode = AutoScaleMode.Font
        Font = New Drawing.Font("Segoe UI", 9)
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink

        Dim Body As New TableLayoutPanel With {
            .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Padding = New Padding(12), .ColumnCount = 2, .Dock = DockStyle.Fill
        }
        Body.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        Body.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        Dim Row As Integer = 0
        For Each Name As String In PictureTags.Names
            Dim Value As String = Nothing
            If Now_ IsNot Nothing Then Now_.TryGetValue(Name, Value)
            ' The description may run over several lines; every other tag is one line.
            Dim Lines As Boolean = Name = PictureTags.Description
            Dim Box As New TextBox With {
                .Width = 320, .Multiline = Lines, .Height = If(Lines, 72, 23),
                .ScrollBars = If(Lines, ScrollBars.Vertical, ScrollBars.None),
                .Text = If(Value, "").Replace(vbLf, vbCrLf)
            }
            Boxes(Name) = Box
            Body.Controls.Add(New Label With {.Text = Name, .AutoSize = True, .Margin = New Padding(0, 6, 12, 0)}, 0, Row)
            Body.Controls.Add(Box, 1, Row)
            Row += 1
        Next
        Hints.SetToolTip(Boxes(PictureTags.Tags), "Tags: Words to find the picture by, with a ; between them")
        Hints.SetToolTip(Boxes(PictureTags.Rating), "Rating: 1 to 5 stars; empty for none")

        Dim Done As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .AutoSize = True}
        Dim Leave As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .AutoSize = True}
        Hints.SetToolTip(Done, "OK: Change the tags; it goes into the picture's history and can be undone")
        Hints.SetToolTip(Leave, "Cancel: Leave the tags as they are")
        Dim Buttons As New FlowLayoutPanel With {
            .FlowDirection = FlowDirection.RightToLeft, .AutoSize = True,
            .Anchor = AnchorStyles.Right, .Margin = New Padding(0, 10, 0, 0)
        }
        ' With right-to-left flow the first control added sits rightmost.
        Buttons.Controls.Add(Leave)
        Buttons.Controls.Add(Done)
        Body.Controls.Add(Buttons, 0, Row)
        Body.SetColumnSpan(Buttons, 2)
        Controls.Add(Body)
        AcceptButton = Done
        CancelButton = Leave
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then Hints.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
