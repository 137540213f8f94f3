''' <summary>
''' Stands in for the task dialog of newer .NET (System.Windows.Forms.TaskDialog and its page,
''' buttons, icon and tick box), which .NET Framework 4.8 and Mono do not have: a plain form with
''' the icon, the heading, the text, the tick box and the buttons, giving back the button pressed.
''' </summary>
Public NotInheritable Class TaskDialog

    ''' <summary>
    ''' No instance is ever made; only the shared ShowDialog methods are used.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function ShowDialog(Page As TaskDialogPage, Optional StartupLocation As TaskDialogStartupLocation = TaskDialogStartupLocation.CenterOwner) As TaskDialogButton
        ' No owner is passed, so the window opens in the middle of the screen even when
        ' CenterOwner is asked for, because the start position uses CenterParent only when there
        ' is an owner.
        Return ShowDialog(Nothing, Page, StartupLocation)
    End Function

    ''' <summary>
    ''' Shows the page and returns the button pressed; closing the window returns Cancel.
    ''' </summary>
    Public Shared Function ShowDialog(Owner As IWin32Window, Page As TaskDialogPage, Optional StartupLocation As TaskDialogStartupLocation = TaskDialogStartupLocation.CenterOwner) As TaskDialogButton
        ' A page with no buttons gets OK added to its own list, so the caller's page changes and a
        ' second showing already holds that OK.
        If Page.Buttons.Count = 0 Then Page.Buttons.Add(TaskDialogButton.OK)
        ' Pressed starts as a new Cancel and stays that way if the window closes before any click.
        ' The closing check compares it by kind through Equals, not by reference.
        Dim Pressed As TaskDialogButton = TaskDialogButton.Cancel
        Using Box As New Form With {.Text = Page.Caption, .FormBorderStyle = FormBorderStyle.FixedDialog, .MinimizeBox = False,
                                    .MaximizeBox = False, .ShowInTaskbar = False, .AutoSize = True,
                                    .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Padding = New Padding(12),
                                    .StartPosition = If(Owner IsNot Nothing AndAlso StartupLocation = TaskDialogStartupLocation.CenterOwner,
                                                        FormStartPosition.CenterParent, FormStartPosition.CenterScreen)}
            ' The grid has two columns: the icon sits in column 0, the words in column 1, and the
            ' row of buttons in row 1 spans both columns.
            Dim Body As New TableLayoutPanel With {.AutoSize = True, .ColumnCount = 2, .Dock = DockStyle.Fill}
            If Page.Icon IsNot Nothing Then Body.Controls.Add(New PictureBox With {.Image = Page.Icon.Picture.ToBitmap(), .Size = New Size(32, 32), .Margin = New Padding(0, 0, 12, 0)}, 0, 0)
            Dim Words As New FlowLayoutPanel With {.AutoSize = True, .FlowDirection = FlowDirection.TopDown, .WrapContents = False}
            ' A maximum size of 440 wide and 0 high makes the label wrap at 440 pixels and grow
            ' downward as far as its text needs.
            If Not String.IsNullOrEmpty(Page.Heading) Then Words.Controls.Add(New Label With {.Text = Page.Heading, .AutoSize = True, .MaximumSize = New Size(440, 0), .Font = New Font(Box.Font.FontFamily, 11, FontStyle.Bold), .Margin = New Padding(0, 0, 0, 8)})
            If Not String.IsNullOrEmpty(Page.Text) Then Words.Controls.Add(New Label With {.Text = Page.Text, .AutoSize = True, .MaximumSize = New Size(440, 0), .Margin = New Padding(0, 0, 0, 8)})
            Dim Tick As CheckBox = Nothing
            If Page.Verification IsNot Nothing Then
                Tick = New CheckBox With {.Text = Page.Verification.Text, .Checked = Page.Verification.Checked, .AutoSize = True}
                Words.Controls.Add(Tick)
            End If
            Body.Controls.Add(Words, 1, 0)
            ' Because the row flows right to left, the first plain button in Page.Buttons lands at
            ' the right edge.
            Dim Row As New FlowLayoutPanel With {.AutoSize = True, .FlowDirection = FlowDirection.RightToLeft, .Dock = DockStyle.Fill, .Margin = New Padding(0, 8, 0, 0)}
            ' Command links stand one under another above the row of plain buttons.
            For Each One As TaskDialogButton In Page.Buttons
                Dim Link As TaskDialogCommandLinkButton = TryCast(One, TaskDialogCommandLinkButton)
                ' A command link shows its words and its description on two lines. DescriptionText
                ' is never Nothing, because its constructor turns Nothing into "".
                Dim Made As New Button With {.Text = If(Link IsNot Nothing AndAlso Link.DescriptionText <> "", One.Text & vbCrLf & Link.DescriptionText, One.Text),
                                             .AutoSize = True, .Enabled = One.Enabled, .MinimumSize = New Size(80, 26),
                                             .TextAlign = If(Link IsNot Nothing, ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter)}
                If Link IsNot Nothing Then Made.MaximumSize = New Size(440, 0)
                ' The click handler records the button before it closes the window. A button with
                ' AllowCloseDialog off still sets Pressed, so a later close of the window returns
                ' that button rather than Cancel.
                Dim This As TaskDialogButton = One
                AddHandler Made.Click, Sub()
                                           Pressed = This
                                           If This.AllowCloseDialog Then Box.Close()
                                       End Sub
                If Link IsNot Nothing Then Words.Controls.Add(Made) Else Row.Controls.Add(Made)
                ' Both statements after the colon belong to the If. Equals lets a default made by
                ' TaskDialogButton.OK match the separate OK object in the list, and the matching
                ' button answers Enter and takes the focus.
                If One.Equals(Page.DefaultButton) Then Box.AcceptButton = Made : Box.ActiveControl = Made
                ' Any button of the Cancel kind answers the Escape key.
                If One.Equals(TaskDialogButton.Cancel) Then Box.CancelButton = Made
            Next
            Body.Controls.Add(Row, 0, 1)
            Body.SetColumnSpan(Row, 2)
            Box.Controls.Add(Body)
            ' Without a way to cancel, the window stays until a button is pressed.
            AddHandler Box.FormClosing, Sub(Sender As Object, E As FormClosingEventArgs)
                                            ' Closing is refused only when all of these hold: the
                                            ' user closed the window, nothing but Cancel has been
                                            ' recorded, the page does not allow cancelling, and no
                                            ' Cancel button is offered. A click on the Cancel
                                            ' button itself always closes the window, because
                                            ' Cancel is then in the list.
                                            If E.CloseReason = CloseReason.UserClosing AndAlso Pressed.Equals(TaskDialogButton.Cancel) AndAlso
                                                    Not Page.AllowCancel AndAlso Not Page.Buttons.Contains(TaskDialogButton.Cancel) Then E.Cancel = True
                                        End Sub
            ' This call blocks until the form has closed.
            If Owner Is Nothing Then Box.ShowDialog() Else Box.ShowDialog(Owner)
            ' The tick box's state is copied back after closing, so the caller reads it from
            ' Page.Verification.
            If Tick IsNot Nothing Then Page.Verification.Checked = Tick.Checked
        End Using
        ' The result is the very object from Page.Buttons that was clicked, or the new Cancel made
        ' at the start.
        Return Pressed
    End Function

End Class

Public Enum TaskDialogStartupLocation
    CenterScreen
    CenterOwner
End Enum

''' <summary>What the task dialog shows and offers.</summary>
Public NotInheritable Class TaskDialogPage
    ''' <summary>
    ''' The empty defaults let the heading and text labels be skipped by the empty-string checks.
    ''' </summary>
    Public Property Caption As String = ""
    Public Property Heading As String = ""
    Public Property Text As String = ""
    Public Property Icon As TaskDialogIcon
    Public Property AllowCancel As Boolean
    Public Property Verification As TaskDialogVerificationCheckBox
    ''' <summary>
    ''' Callers fill this list; ShowDialog may add OK to it.
    ''' </summary>
    Public ReadOnly Property Buttons As New List(Of TaskDialogButton)
    Public Property DefaultButton As TaskDialogButton
End Class

''' <summary>
''' A button of the task dialog. The standard ones (OK, Yes, No, Cancel) are made anew on each ask
''' and equal one another by their kind; a button of one's own equals only itself.
''' </summary>
Public Class TaskDialogButton

    ''' <summary>
    ''' None marks a button of one's own; the standard buttons carry their DialogResult as their
    ''' kind.
    ''' </summary>
    Private ReadOnly Standard As DialogResult = DialogResult.None

    Public ReadOnly Property Text As String
    Public ReadOnly Property Enabled As Boolean
    Public ReadOnly Property AllowCloseDialog As Boolean

    Public Sub New(Text As String, Optional Enabled As Boolean = True, Optional AllowCloseDialog As Boolean = True)
        Me.Text = Text
        Me.Enabled = Enabled
        Me.AllowCloseDialog = AllowCloseDialog
    End Sub

    ''' <summary>
    ''' Only the four shared properties reach this constructor. The text plays no part in equality.
    ''' </summary>
    Private Sub New(Text As String, Kind As DialogResult)
        Me.New(Text)
        Standard = Kind
    End Sub

    ''' <summary>
    ''' Each get returns a new object, so buttons must be compared with Equals, never with Is.
    ''' </summary>
    Public Shared ReadOnly Property OK As TaskDialogButton
        Get
            Return New TaskDialogButton("OK", DialogResult.OK)
        End Get
    End Property

    Public Shared ReadOnly Property Yes As TaskDialogButton
        Get
            Return New TaskDialogButton("Yes", DialogResult.Yes)
        End Get
    End Property

    Public Shared ReadOnly Property No As TaskDialogButton
        Get
            Return New TaskDialogButton("No", DialogResult.No)
        End Get
    End Property

    Public Shared ReadOnly Property Cancel As TaskDialogButton
        Get
            Return New TaskDialogButton("Cancel", DialogResult.Cancel)
        End Get
    End Property

    Public Overrides Function Equals(Other As Object) As Boolean
        Dim Them As TaskDialogButton = TryCast(Other, TaskDialogButton)
        If Them Is Nothing Then Return False
        ' For example, TaskDialogButton.OK.Equals(TaskDialogButton.OK) is True for two separate
        ' objects, while a button of one's own labelled "OK" is not equal to the standard OK.
        If Standard = DialogResult.None OrElse Them.Standard = DialogResult.None Then Return ReferenceEquals(Me, Them)
        Return Standard = Them.Standard
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' The hash follows Equals: standard buttons hash by their kind, and buttons of one's own
        ' hash by identity.
        Return If(Standard = DialogResult.None, MyBase.GetHashCode(), Standard.GetHashCode())
    End Function

End Class

''' <summary>A button with a line of description under its words.</summary>
Public NotInheritable Class TaskDialogCommandLinkButton
    Inherits TaskDialogButton

    Public ReadOnly Property DescriptionText As String

    Public Sub New(Text As String, DescriptionText As String, Optional Enabled As Boolean = True, Optional AllowCloseDialog As Boolean = True)
        MyBase.New(Text, Enabled, AllowCloseDialog)
        ' Nothing becomes "", so the dialog's check for an empty description never meets a null.
        Me.DescriptionText = If(DescriptionText, "")
    End Sub

End Class

''' <summary>The picture beside the words.</summary>
Public NotInheritable Class TaskDialogIcon

    Public ReadOnly Property Picture As Icon

    Private Sub New(Picture As Icon)
        Me.Picture = Picture
    End Sub

    ''' <summary>
    ''' Each of these is made once, and every page that uses it shares it.
    ''' </summary>
    Public Shared ReadOnly Property Warning As New TaskDialogIcon(SystemIcons.Warning)
    Public Shared ReadOnly Property Information As New TaskDialogIcon(SystemIcons.Information)

End Class

''' <summary>The tick box under the words.</summary>
Public NotInheritable Class TaskDialogVerificationCheckBox

    Public Property Text As String
    ''' <summary>
    ''' ShowDialog writes the tick box's final state here once the window has closed.
    ''' </summary>
    Public Property Checked As Boolean

    Public Sub New(Text As String, Optional Checked As Boolean = False)
        Me.Text = Text
        Me.Checked = Checked
    End Sub

End Class
