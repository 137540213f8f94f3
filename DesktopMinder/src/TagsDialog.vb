' A modal dialog around the Sheet control, built from either a set of paths or a TagSource, each
' handed to Sheet.Present, with the title taken from the sheet's caption. The shared Edit
' functions create, show and dispose the dialog and report whether it closed with OK. The public
' members pass straight through to the sheet, so callers can read, choose and apply values without
' showing the dialog. Clicking OK applies the sheet's changes, warns with a count of failed
' writes, and then closes.
Option Explicit On
Option Infer Off

Imports System.ComponentModel

Public Class TagsDialog

    Public Sub New(ByVal NewPaths As IEnumerable(Of String))

        Call InitializeComponent()

        Call Sheet.Present(NewPaths)

        ' The caption is read only after Present has run, so the title reflects what was
        ' presented.
        Me.Text = "Tags: " & Sheet.Caption

    End Sub

    Public Sub New(ByVal NewSource As TagSource)

        Call InitializeComponent()

        Call Sheet.Present(NewSource)

        Me.Text = "Tags: " & Sheet.Caption

    End Sub

    Public Shared Function Edit(ByVal Owner As IWin32Window,
                                ByVal Source As TagSource) As Boolean

        Using NewDialog As New TagsDialog(Source)
            Edit = NewDialog.ShowDialog(Owner) = DialogResult.OK
        End Using

    End Function

    Public Shared Function Edit(ByVal Owner As IWin32Window,
                                ByVal Paths As IEnumerable(Of String)) As Boolean

        Using NewDialog As New TagsDialog(Paths)

            ' When presenting the paths yields no recordings, the dialog is never shown and Edit
            ' returns False; the Using block still disposes it on this early return.
            If NewDialog.Sheet.Recordings.Count = 0 Then Return False

            Edit = NewDialog.ShowDialog(Owner) = DialogResult.OK

        End Using

    End Function

    Public ReadOnly Property Contents As TagSheet
        Get
            Return Sheet
        End Get
    End Property

    Public Function ShownValue(ByVal Name As String) As String

        Return Sheet.ShownValue(Name)

    End Function

    Public Function Choices(ByVal Name As String) As List(Of String)

        Return Sheet.Choices(Name)

    End Function

    Public Sub Choose(ByVal Name As String,
                      ByVal Value As String)

        Call Sheet.Choose(Name, Value)

    End Sub

    Public Function Apply() As Integer

        Return Sheet.Apply()

    End Function

    Private Sub OK_Click(sender As Object,
                         e As EventArgs) Handles OK.Click

        ' Apply returns the number of writes that failed, so zero means every change was taken.
        Dim NewErrors As Integer = Sheet.Apply()

        If NewErrors > 0 Then

            Call MessageBox.Show(Me, NewErrors & " of the writes failed. A number that " &
                                 "is not a number, or a file that would not take the " &
                                 "change.",
                                 "Tags", MessageBoxButtons.OK, MessageBoxIcon.Warning)

        End If

        ' The result is OK even after failed writes, so Edit still returns True once the warning
        ' has been shown.
        Me.DialogResult = DialogResult.OK
        Call Me.Close()

    End Sub

End Class
