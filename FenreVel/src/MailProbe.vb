Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions

''' <summary>
''' Knocks on a POP server before an account is set up with it: whether it answers on its port and
''' greets as a POP server does, and, over SSL, whether its certificate is good for the name it was
''' reached by and trusted here. Nothing is signed in to.
''' </summary>
Public NotInheritable Class MailProbe

    Private Sub New()
    End Sub

    ''' <summary>How long a knock waits for the connection, and then for the greeting, in milliseconds.</summary>
    Private Const Patience As Integer = 15000

    ''' <summary>
    ''' What Host says on Port. Reached when it greeted with +OK; Certified when, over SSL, its
    ''' certificate is good for Host and trusted (without SSL there is no certificate to doubt).
    ''' Trouble says what went wrong, and Instead names the host the certificate is made out to when
    ''' that is another.
    ''' </summary>
    Public Shared Function Knock(Host As String, Port As Integer, Ssl As Boolean) As ProbeResult
        Dim Answer As New ProbeResult()
        Dim Where As String = Host & " (port " & Port.ToString() & ")"
        Try
            Using Line As New TcpClient()
                Try
                    If Not Line.ConnectAsync(Host, Port).Wait(Patience) Then
                        Answer.Trouble = "Nothing answered at " & Where & "."
                        Return Answer
                    End If
                Catch ex As Exception
                    Answer.Trouble = "Nothing answered at " & Where & ": " & ex.GetBaseException().Message
                    Return Answer
                End Try
                Line.ReceiveTimeout = Patience
                Line.SendTimeout = Patience
                Dim Talk As Stream = Line.GetStream()
                Dim Found As SslPolicyErrors = SslPolicyErrors.None
                If Ssl Then
                    ' Every certificate is let through here, so what is wrong with it can be told.
                    Dim Secure As New SslStream(Talk, False, Function(Sender, Cert, Chain, Errors)
                                                                 Found = Errors
                                                                 Return True
                                                             End Function)
                    Try
                        Secure.AuthenticateAsClient(Host)
                    Catch ex As Exception
                        Answer.Trouble = Where & " answered, but not with SSL: " & ex.GetBaseException().Message
                        Return Answer
                    End Try
                    Talk = Secure
                    Certificate(Answer, New X509Certificate2(Secure.RemoteCertificate))
                End If
                Answer.Greeting = Greeted(Talk)
                If Not Answer.Greeting.StartsWith("+OK", StringComparison.OrdinalIgnoreCase) Then
                    Answer.Trouble = Where & " answered, but not as a POP server does" & If(Answer.Greeting = "", ".", ": " & Answer.Greeting)
                    Return Answer
                End If
                Answer.Reached = True
                Try
                    Dim Quit As Byte() = Text.Encoding.ASCII.GetBytes("QUIT" & ControlChars.CrLf)
                    Talk.Write(Quit, 0, Quit.Length)
                Catch ex As Exception
                End Try
                Answer.Certified = Found = SslPolicyErrors.None
                If (Found And SslPolicyErrors.RemoteCertificateNameMismatch) <> 0 Then
                    Answer.Instead = If(Answer.GoodFor.Split({", "}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault(Function(Name) Not Name.Contains("*")), "")
                    Answer.Trouble = "The server's certificate is made out to " & If(Answer.GoodFor = "", "no name", Answer.GoodFor) & ", not to " & Host & "."
                ElseIf Found <> SslPolicyErrors.None Then
                    Answer.Trouble = "The server's certificate is not one this computer trusts" &
                        If(Answer.Expires < Date.Now, ": it ran out on " & Answer.Expires.ToString("d MMMM yyyy") & ".", ".")
                End If
            End Using
        Catch ex As Exception
            Answer.Reached = False
            Answer.Trouble = Where & " did not finish its greeting: " & ex.GetBaseException().Message
        End Try
        Return Answer
    End Function

    ''' <summary>The names a certificate is good for, and when it runs out.</summary>
    Private Shared Sub Certificate(Answer As ProbeResult, Cert As X509Certificate2)
        Answer.Expires = Cert.NotAfter
        Dim Names As New List(Of String)
        Dim Alternatives As X509Extension = Cert.Extensions("2.5.29.17")
        If Alternatives IsNot Nothing Then
            For Each Said As Match In Regex.Matches(Alternatives.Format(False), "DNS[ -]Name=([^,\s]+)", RegexOptions.IgnoreCase)
                Names.Add(Said.Groups(1).Value)
            Next
        End If
        If Names.Count = 0 Then Names.Add(Cert.GetNameInfo(X509NameType.DnsName, False))
        Answer.GoodFor = String.Join(", ", Names.Where(Function(Name) Name <> "").Distinct(StringComparer.OrdinalIgnoreCase))
    End Sub

    ''' <summary>The server's first line, without its line end; at most 512 bytes are read.</summary>
    Private Shared Function Greeted(Talk As Stream) As String
        Dim Said As New List(Of Byte)
        Dim One As Integer = Talk.ReadByte()
        While One >= 0 AndAlso One <> 10 AndAlso Said.Count < 512
            Said.Add(CByte(One))
            One = Talk.ReadByte()
        End While
        Return Text.Encoding.UTF8.GetString(Said.ToArray()).TrimEnd(ControlChars.Cr).Trim()
    End Function

End Class
