''' <summary>
''' Holds mail metadata as plain property bags and integer constant sets. MailRow describes one
''' message and keeps its marks as a bitmask in Flags, which MailMark's constants set and test.
''' MailKept holds a hash, message id and size. HostState and MailMark only carry constants; their
''' private constructors stop instances.
''' </summary>
Public Class MailRow
    Public Property Id As Long
    ''' <summary>
    ''' Text properties start as empty strings rather than Nothing.
    ''' </summary>
    Public Property Print As String = ""
    Public Property ServerUid As String = ""
    Public Property Basket As MailBasket = MailBasket.Inbox
    Public Property Path As String = ""
    Public Property Present As Boolean = False
    Public Property FromName As String = ""
    Public Property FromAddress As String = ""
    Public Property ToLine As String = ""
    Public Property CcLine As String = ""
    Public Property Subject As String = ""
    Public Property Sent As DateTime
    Public Property Received As DateTime
    Public Property Bytes As Long
    Public Property Flags As Integer
    Public Property SpamScore As Double
    Public Property SpamReason As String = ""
    Public Property ServerState As Integer
    Public Property Filed As DateTime
    Public Property SendState As Integer
    Public Property Trouble As String = ""

    ''' <summary>
    ''' Tests the Read bit of Flags: Flags 5 (Read plus Answered) gives 5 And 1 = 1, so True; Flags
    ''' 4 gives False.
    ''' </summary>
    Public ReadOnly Property Read As Boolean
        Get
            Return (Flags And MailMark.Read) <> 0
        End Get
    End Property

End Class

Public Class MailKept
    Public Property Sha As String = ""
    Public Property MessageId As String = ""
    Public Property Bytes As Long
End Class

''' <summary>
''' Each value is a distinct power of two, so marks combine with Or and are tested with And.
''' </summary>
Public NotInheritable Class MailMark
    Public Const Read As Integer = 1
    Public Const Flagged As Integer = 2
    Public Const Answered As Integer = 4
    Public Const Forwarded As Integer = 8
    Public Const HasAttachment As Integer = 16
    Public Const RemoteAllowed As Integer = 32
    Public Const Draft As Integer = 64
    Public Const Cleared As Integer = 128
    Private Sub New()
    End Sub
End Class

''' <summary>
''' These values run in sequence instead of being powers of two, so Or does not keep them apart:
''' Asked Or Gone gives 3, the same as Learned.
''' </summary>
Public NotInheritable Class HostState
    Public Const Held As Integer = 0
    Public Const Asked As Integer = 1
    Public Const Gone As Integer = 2
    Public Const Learned As Integer = 3
    Private Sub New()
    End Sub
End Class
