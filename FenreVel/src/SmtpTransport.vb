Imports System.Net.Sockets
Imports MailKit
Imports MailKit.Net.Smtp
Imports MailKit.Security
Imports MimeKit
Imports IO = System.IO

''' <summary>
''' Carry a letter out through an SMTP server: connect, sign in when the server asks
''' for it, and hand the letter to the server.
''' </summary>
Public NotInheritable Class SmtpTransport
    Implements ISmtpPort, IReplyingPort
    ''' <summary>
    ''' The server's answer to the last letter it was handed, just as it comes from the
    ''' server, so whoever calls can show it to the user.
    ''' </summary>
    Private _Reply As String
    Private ReadOnly Host As String
    Private ReadOnly Port As Integer
    Private ReadOnly Security As String
    ''' <summary>
    ''' The sign-in name and password for the server.
    ''' </summary>
    Private ReadOnly User As String
    Private ReadOnly Password As String
    ''' <summary>
    ''' One client serves this transport for its whole life; Dispose releases it.
    ''' </summary>
    Private ReadOnly Client As New SmtpClient()

    Public ReadOnly Property Reply As String Implements IReplyingPort.Reply
        Get
            Return _Reply
        End Get
    End Property
    Sub New(Host As String, Port As Integer, Security As String, User As String, Password As String)
        Me.Host = Host
        Me.Port = Port
        ' Nothing becomes StartTls; an empty or unknown word also ends up as StartTls in Options.
        Me.Security = If(Security, "StartTls")
        Me.User = User
        Me.Password = Password
        ' Can't have the server just sitting there:
        Client.Timeout = 30000
        ' The domain of the sign-in address is the name given to the server when saying hello:
        Dim at = If(User, "").LastIndexOf("@"c)
        If at >= 0 AndAlso at < User.Length - 1 Then Client.LocalDomain = User.Substring(at + 1).Trim()
    End Sub
    ''' <summary>
    ''' The way of talking from the account's say-so: SslOnConnect for "ssl", where it is
    ''' made safe from the first (port 465), None for "none", and StartTls otherwise, where
    ''' the connection is started plain and then made safe (port 587) (Tasks 90, 98, 305).
    ''' </summary>
    Private Function Options() As SecureSocketOptions
        ' Security is never Nothing after the constructor. The match ignores case.
        Select Case Security.ToLowerInvariant()
            Case "ssl", "sslonconnect" : Return SecureSocketOptions.SslOnConnect
            Case "none" : Return SecureSocketOptions.None
            Case Else : Return SecureSocketOptions.StartTls
        End Select
    End Function
    ''' <summary>
    ''' Connect to the server. A network failure and a failed secure handshake are each
    ''' turned into an exception with a message for the user.
    ''' </summary>
    Public Sub Connect() Implements ISmtpPort.Connect
        ' Thrown before any network work is done, with no inner exception.
        If String.IsNullOrWhiteSpace(Host) Then Throw New MailRefusedException("This mailbox has no outgoing mail server set. Open its Settings and fill one in.", Nothing)
        Try
            Client.Connect(Host, Port, Options())
        Catch ex As Exception When Network(ex)
            Throw New MailNetworkException($"Could not reach {Host}: {ex.Message}", ex)
        Catch ex As SslHandshakeException
            Throw New MailRefusedException($"The connection to {Host} could not be made safe: {ex.Message}", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sign in, but only if the server advertises that it takes a sign-in (Tasks 90, 96).
    ''' </summary>
    Public Sub Authenticate() Implements ISmtpPort.Authenticate
        ' The capabilities are only known after Connect, so Connect must come first. A server that
        ' offers no sign-in is sent none, and User and Password go unused.
        If Client.Capabilities.HasFlag(SmtpCapabilities.Authentication) Then
            Try
                Client.Authenticate(User, Password)
            Catch ex As MailKit.Security.AuthenticationException
                Throw New MailRefusedException($"The server did not accept the sign-in for {User}.", ex)
            Catch ex As SmtpCommandException
                Throw New MailRefusedException($"The server did not accept the sign-in: {ex.Message}", ex)
            Catch ex As Exception When Network(ex)
                Throw New MailNetworkException($"The connection was lost while signing in: {ex.Message}", ex)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Hand the server the letter, who it is from and the addresses it is to (Tasks 96, 98).
    ''' If the server refuses it, the user hears exactly what went wrong in the server's
    ''' own words, while the letter can still be fixed.
    ''' </summary>
    Public Sub Send(Message As MimeMessage, From As MailboxAddress, Recipients As IList(Of MailboxAddress)) Implements ISmtpPort.Send
        ' When sending throws, Reply still holds the answer to the letter sent before.
        Try
            ' The server's answer to the letter is kept as the Reply.
            _Reply = Client.Send(Message, From, Recipients)
        Catch ex As SmtpCommandException
            ' A refusal in the server's own words stays a refusal, not a network failure.
            Throw New MailRefusedException($"The server said: {ex.Message}", ex)
        Catch ex As SmtpProtocolException
            Throw New MailNetworkException($"The connection was lost while sending: {ex.Message}", ex)
        Catch ex As Exception When Network(ex)
            Throw New MailNetworkException($"The connection was lost while sending: {ex.Message}", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Disconnect(True) says goodbye to the server before closing. Nothing is done when already
    ''' disconnected, so calling this twice is harmless.
    ''' </summary>
    Public Sub Disconnect() Implements ISmtpPort.Disconnect
        ' Say goodbye to the server properly:
        If Client.IsConnected Then Client.Disconnect(True)
    End Sub

    ''' <summary>
    ''' A failure that comes not from the server's word but from the connection with it
    ''' being cut or timing out.
    ''' </summary>
    Private Shared Function Network(ex As Exception) As Boolean
        ' SmtpProtocolException counts as a network failure, so Connect and Authenticate report it
        ' as a lost connection.
        Return TypeOf ex Is SocketException OrElse
               TypeOf ex Is IO.IOException OrElse
               TypeOf ex Is TimeoutException OrElse
               TypeOf ex Is OperationCanceledException OrElse
               TypeOf ex Is ServiceNotConnectedException OrElse
               TypeOf ex Is SmtpProtocolException
    End Function
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Errors while disposing are swallowed, so Dispose never throws.
        Try : Client.Dispose() : Catch : End Try
    End Sub

End Class
