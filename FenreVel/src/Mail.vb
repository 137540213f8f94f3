''' <summary>
''' Lets one holder at a time work on an account's mail, across windows and
''' programs alike, by a named lock per account, so one waits only for that
''' same account. The caller gives how long to wait; when it runs out,
''' Granted says the lock was not got.
''' </summary>
Friend NotInheritable Class MailLock
    Implements IDisposable
    Private ReadOnly Gate As Threading.Mutex
    Public ReadOnly Property Granted As Boolean = False
    Public Sub New(AccountId As String, Wait As TimeSpan)
        ' "Local\" limits the lock to the current session; the same AccountId there always names
        ' the same lock.
        Gate = New Threading.Mutex(False, "Local\Norbenia.Mail." & AccountId)
        Try
            ' False when Wait runs out; a zero Wait tries once without waiting.
            Granted = Gate.WaitOne(Wait)
        Catch _Left As Threading.AbandonedMutexException
            ' The holder before it ended while holding the lock; the lock is
            ' now this one's, so the waiting is said done.
            Granted = True
        End Try
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' A Mutex belongs to the thread that took it; a release from any other thread throws,
            ' and that throw is swallowed here.
            If Granted Then Gate.ReleaseMutex()
        Catch _Ex As Exception
        End Try
        Try
            Gate.Dispose()
        Catch _Ex As Exception
        End Try
    End Sub
End Class

''' <summary>
''' Makes the older code pages, such as those for Cyrillic, Japanese and
''' Chinese mail, readable by registering the code pages provider.
''' </summary>
Public NotInheritable Class MailCharsets
    Private Sub New()
    End Sub

    Private Shared Registered As Boolean = False

    ''' <summary>
    ''' Registers the code pages provider once; after that it returns at once.
    ''' </summary>
    Public Shared Sub Ready()
        If Registered Then Return
        Try
            Text.Encoding.RegisterProvider(Text.CodePagesEncodingProvider.Instance)
        Catch
        End Try
        ' Set even when registering threw, so a failed attempt is not repeated.
        Registered = True
    End Sub
End Class
