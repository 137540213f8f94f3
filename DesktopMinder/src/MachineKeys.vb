Imports System.IO
Imports System.Security.Cryptography
Imports System.Threading.Tasks
Imports Windows = WindowsRuntime.Windows

''' <summary>the keys that make this installation's secrets unreadable without it: a windows key kept by
''' dpapi for the current user, or a windows hello key</summary>
Friend NotInheritable Class MachineKeys
    Private Sub New()
    End Sub
    Private Const CredentialName = "DesktopMinder.PasswordBook"
    'the message hello signs, so the key comes out the same every time
    Private Shared ReadOnly Challenge() As Byte = System.Text.Encoding.UTF8.GetBytes("Desktop Minder password book: the key for this computer")
    ''' <summary>
    ''' Protect and Unprotect must be given the same entropy, so changing this text leaves an
    ''' existing key file unreadable and WindowsKey returns nothing.
    ''' </summary>
    Private Shared ReadOnly Entropy() As Byte = System.Text.Encoding.UTF8.GetBytes("Desktop Minder password book, Windows key")

    ''' <summary>where the windows key is kept</summary>
    Public Shared ReadOnly Property WindowsKeyFile As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Contoso", "Desktop Minder", "Passwords.key")
        End Get
    End Property

    ''' <summary>the windows key: raw bytes, dpapi protected, or nothing</summary>
    Public Shared Function WindowsKey(ByVal Create As Boolean) As Byte()
        ' Any failure, including a file that another user protected, gives nothing rather than an
        ' exception.
        Try
            Dim Location As String = WindowsKeyFile
            If File.Exists(Location) Then
                Dim Raw() As Byte = ProtectedData.Unprotect(File.ReadAllBytes(Location), Entropy, DataProtectionScope.CurrentUser)
                ' An existing file that does not hold exactly 32 bytes gives nothing, and it is
                ' not overwritten even when Create is set.
                Return If(Raw.Length = 32, Raw, Nothing)
            End If
            If Not Create Then Return Nothing
            Dim Key() As Byte = FenreVel.Net48.RandomBytes(32)
            Directory.CreateDirectory(Path.GetDirectoryName(Location))
            File.WriteAllBytes(Location, ProtectedData.Protect(Key, Entropy, DataProtectionScope.CurrentUser))
            Return Key
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>whether windows hello can be used here</summary>
    Public Shared Async Function HelloAvailableAsync() As Task(Of Boolean)
        Try
            Return Await Windows.Security.Credentials.KeyCredentialManager.IsSupportedAsync()
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>the hello key: proof from the pin, face or fingerprint, the same answer each time</summary>
    Public Shared Async Function HelloKeyAsync(ByVal Create As Boolean) As Task(Of Byte())
        Try
            If Not Await HelloAvailableAsync() Then Return Nothing
            Dim Retrieved = Await Windows.Security.Credentials.KeyCredentialManager.OpenAsync(CredentialName)
            If Retrieved.Status = Windows.Security.Credentials.KeyCredentialStatus.NotFound Then
                If Not Create Then Return Nothing
                ' FailIfExists keeps a credential made since the open from being replaced; a new
                ' credential would sign differently and give another key.
                Retrieved = Await Windows.Security.Credentials.KeyCredentialManager.RequestCreateAsync(CredentialName, Windows.Security.Credentials.KeyCredentialCreationOption.FailIfExists)
            End If
            If Retrieved.Status <> Windows.Security.Credentials.KeyCredentialStatus.Success OrElse Retrieved.Credential Is Nothing Then Return Nothing
            Dim Proof = Await Retrieved.Credential.RequestSignAsync(Windows.Security.Cryptography.CryptographicBuffer.CreateFromByteArray(Challenge))
            If Proof.Status <> Windows.Security.Credentials.KeyCredentialStatus.Success OrElse Proof.Result Is Nothing Then Return Nothing
            Dim Signature() As Byte = Nothing
            Windows.Security.Cryptography.CryptographicBuffer.CopyToByteArray(Proof.Result, Signature)
            If Signature Is Nothing OrElse Signature.Length = 0 Then Return Nothing
            ' Hashing makes the key 32 bytes whatever the signature's length, the same size as the
            ' windows key.
            Return FenreVel.Net48.Sha256Data(Signature)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
