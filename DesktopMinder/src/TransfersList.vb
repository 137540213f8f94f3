' Shows the transfers held in Transfers.Queued, one row each, and lets the user cancel the
' selected one. Open keeps a single window at a time. The constructor subscribes to
' Transfers.Changed and Dispose unsubscribes. Every change rebuilds the rows through Fill, which
' keeps the same job selected by reference. The window closes itself as soon as the queue is
' empty.
Imports System.ComponentModel

''' <summary>The few things waiting behind the current one, and the means to drop any of them.</summary>
<DesignerCategory("Code")>
Friend Class TransfersList
    Inherits Form

    Private WithEvents Jobs As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}
    Private WithEvents cmd_Cancel As New Button With {.Text = "Cancel", .Dock = DockStyle.Right, .Width = 90}
    Private ReadOnly Foot As New Panel With {.Dock = DockStyle.Bottom, .Height = 34, .Padding = New Padding(6)}
    ''' <summary>
    ''' The one list on screen, if any; it is never cleared, so Open tests IsDisposed to tell a
    ''' closed window from a live one.
    ''' </summary>
    Private Shared Showing As TransfersList = Nothing

    Public Shared Sub Open(ByVal Owner As Form)
        If Not Showing Is Nothing AndAlso Not Showing.IsDisposed Then
            Showing.Activate()
            Return
        End If
        Dim Frm As New TransfersList
        ' Fill in the constructor calls Close when nothing is queued, and this check keeps such a
        ' form from being stored or shown.
        If Frm.IsDisposed Then Return
        Showing = Frm
        Showing.Show(Owner)
    End Sub

    Public Sub New()
        Text = "Transfers"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        ShowInTaskbar = False
        ClientSize = New Size(420, 220)
        Foot.Controls.Add(cmd_Cancel)
        Controls.Add(Jobs)
        Controls.Add(Foot)
        AddHandler Transfers.Changed, AddressOf Transfers_Changed
        Fill()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Transfers.Changed is reached through the type rather than an instance, so without this
        ' removal a closed list would still be called on every change.
        If disposing Then RemoveHandler Transfers.Changed, AddressOf Transfers_Changed
        MyBase.Dispose(disposing)
    End Sub

    Private Sub Fill()
        ' The selection is matched by job reference after the rebuild: with A, B, C queued and B
        ' selected, a new queue of B, C reselects B; if B is gone, the first row is taken.
        Dim Keep = TryCast(Jobs.SelectedItem, Row)?.Job
        Jobs.BeginUpdate()
        Jobs.Items.Clear()
        For Each One In Transfers.Queued
            Jobs.Items.Add(New Row(One))
        Next
        Jobs.EndUpdate()
        Dim Same As Row = Nothing
        For Each One As Object In Jobs.Items
            Dim R = TryCast(One, Row)
            If Not R Is Nothing AndAlso R.Job Is Keep Then Same = R
        Next
        If Not Same Is Nothing Then Jobs.SelectedItem = Same
        If Jobs.SelectedIndex < 0 AndAlso Jobs.Items.Count > 0 Then Jobs.SelectedIndex = 0
        cmd_Cancel.Enabled = Not Jobs.SelectedItem Is Nothing
        If Jobs.Items.Count = 0 Then Close()
    End Sub

    Private Sub Transfers_Changed(ByVal sender As Object, ByVal e As EventArgs)
        If IsDisposed Then Return
        Fill()
    End Sub

    Private Sub cmd_Cancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmd_Cancel.Click
        Dim R = TryCast(Jobs.SelectedItem, Row)
        ' The row stays until Transfers raises Changed, which refills the list.
        If Not R Is Nothing Then R.Job.Cancel()
    End Sub

    Private Sub Jobs_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Jobs.SelectedIndexChanged
        cmd_Cancel.Enabled = Not Jobs.SelectedItem Is Nothing
    End Sub

    Private NotInheritable Class Row
        Public ReadOnly Job As Transfers.Job
        Public Sub New(ByVal One As Transfers.Job)
            Job = One
        End Sub
        Public Overrides Function ToString() As String
            If Job.Running Then
                Return TransfersStrip.Saying(Job.Verb, Job.Done, Job.Count, Job.Into, Job.Current, Job.Waiting) & If(Job.Waiting, "", "   " & Job.Percent.ToString & "%")
            End If
            ' A job not running is passed Done 0 and no current item, so Saying gives its total,
            ' e.g. "(waiting) Copying 4 items to Music".
            Return If(Job.Canceled, "(canceled) ", "(waiting) ") & TransfersStrip.Saying(Job.Verb, 0, Job.Count, Job.Into, "", False)
        End Function
    End Class

End Class
