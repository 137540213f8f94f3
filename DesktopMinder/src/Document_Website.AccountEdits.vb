Imports System.Threading

Partial Public Class Document_Website
    Inherits Document_Base

    Partial Friend NotInheritable Class HostEdits

        ''' <summary>Which host account this edits</summary>
        Public Site As String

        ''' <summary>Writes a change to the account and returns why saving failed</summary>
        Public Write As Func(Of Action(Of HostAccount), String)

        ''' <summary>The row the validation result is shown in</summary>
        Public ResultRow As PropertyRow

        ''' <summary>Posts work back to the window's own thread</summary>
        Public Context As SynchronizationContext

        ''' <summary>Shows the validation result</summary>
        Public ShowValidation As Action(Of String)

        ''' <summary>Has Doing edit the account, saves it and returns why saving failed</summary>
        Friend Function WriteThrough(Doing As Action(Of HostAccount)) As String

            ' Gets the account
            Dim Account As HostAccount = HostAccount.Of_(Site)

            ' Has Doing edit it and saves it
            Doing(Account)
            ' The password is kept only after a save that reported no problem.
            Dim Problem As String = Account.Save()

            ' Keeps the password when it was saved and is wanted
            If Problem = "" AndAlso Account.SavePassword AndAlso Account.Password <> "" Then Account.ToBookAsync(Form.ActiveForm)

            ' Hands back the reason saving failed
            Return Problem

        End Function

        Friend Function ReplaceServer(Typed As String) As String
            Return Write(Sub(A As HostAccount) A.Server = Typed.Trim)
        End Function

        Friend Function ReplaceSiteName(Typed As String) As String
            Return Write(Sub(A As HostAccount) A.SiteName = Typed.Trim)
        End Function

        Friend Function ReplaceUserName(Typed As String) As String
            Return Write(Sub(A As HostAccount) A.UserName = Typed.Trim)
        End Function

        Friend Function ReplacePassword(Typed As String) As String
            ' The password is kept exactly as typed, spaces included; the other text fields are
            ' trimmed.
            Return Write(Sub(A As HostAccount) A.Password = Typed)
        End Function

        Friend Sub ReplaceSavePassword(Ticked As Boolean)
            ' The reason saving failed is not handed back to the caller here.
            Write(Sub(A As HostAccount) A.SavePassword = Ticked)
        End Sub

        Friend Function ReplaceDestinationUrl(Typed As String) As String
            Return Write(Sub(A As HostAccount) A.DestinationUrl = Typed.Trim)
        End Function

        Friend Sub ReplaceOpenAfter(Ticked As Boolean)
            Write(Sub(A As HostAccount) A.OpenAfter = Ticked)
        End Sub

        Friend Sub Validate()

            ' Shows a result in the window's own thread
            If ShowValidation Is Nothing Then
                ' Built once and reused by later checks.
                ShowValidation = Sub(Words As String)
                          Dim Shown As Action = Sub()
                                                    ResultRow.Value = Words
                                                    ResultRow.Pending = False
                                                End Sub
                          If Context IsNot Nothing Then
                              ' The result is queued to the window's thread because the check runs
                              ' on a pool thread.
                              Context.Post(Sub(State As Object) Shown(), Nothing)
                              Return
                          End If
                          ' With no context, ResultRow is set on whichever thread the result came from.
                          Shown()
                      End Sub
            End If
            ' Captured now so this run reports through the handler set at this moment, even if ShowValidation
            ' is replaced before the check ends.
            Dim ShowResult As Action(Of String) = ShowValidation

            ' Validate returns at once and the task is never awaited, so every failure must be
            ' caught inside and shown as a message.
            Task.Run(Async Function()

                         Try

                             Dim Account As HostAccount = HostAccount.Of_(Site)

                             ' Runs the hook when there is one
                             If Validating IsNot Nothing Then
                                 ' A hook replaces the whole check, including the usability test.
                                 ShowResult(Await Validating(Account))
                                 Return
                             End If

                             ' Names the reason when this account can't be tried
                             Dim Reason As String = HostUpload.Unusable(Account)
                             ' Only a non-empty reason stops the check before the host is reached.
                             If Reason <> "" Then
                                 ShowResult(Reason)
                                 Return
                             End If

                             ' Reaches the host and shows what happened
                             Dim Outcome As HostUpload.Outcome = Await HostUpload.ValidateAsync(Account, CancellationToken.None)
                             ShowResult(If(Outcome.Worked, "The host accepted this account.", Outcome.Why))

                         Catch ex As Exception
                             ShowResult(ex.Message)
                         End Try

                     End Function)

        End Sub

    End Class 'HostEdits

    Private Enum NodeKind
        Root
        [Page]
        Folder
        File
    End Enum

    Public Delegate Sub ShowingChangedEventHandler()

    Public Enum SiteView
        Organization
        Folder
    End Enum

End Class 'Document_Website
