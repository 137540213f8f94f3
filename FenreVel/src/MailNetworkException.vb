''' <summary>
''' A mail transaction was lost on the way: the connection broke or
''' timed out, the TLS handshake failed, the host name does not
''' resolve, a proxy refused.
''' </summary>
Public Class MailNetworkException
    Inherits Exception

    ''' <summary>
    ''' Why becomes the Message. When this exception reaches Check, that Message is what the report
    ''' gives as its trouble.
    ''' </summary>
    Public Sub New(Why As String, Optional Inner As Exception = Nothing)
        MyBase.New(Why, Inner)
    End Sub
End Class

''' <summary>
''' The server was reached but declined the transaction, for example a
''' wrong password or a refused message.  Trying again unchanged would
''' only be refused again.
''' </summary>
Public Class MailRefusedException
    Inherits Exception

    ''' <summary>
    ''' This has the same shape as the network case; only the type tells a caller whether trying
    ''' again could help.
    ''' </summary>
    Public Sub New(Why As String, Optional Inner As Exception = Nothing)
        MyBase.New(Why, Inner)
    End Sub
End Class
