' Stand-in for the parts of the Windows Runtime that the program's password book calls for
' Windows Hello (Windows.Security.Credentials.KeyCredentialManager and its results, and
' Windows.Security.Cryptography.CryptographicBuffer). The Windows Runtime is not in .NET
' Framework 4.8 nor under Mono, and there is no Windows Hello device here: the manager says it is
' not supported and finds, makes and signs nothing. CryptographicBuffer does its plain work on
' bytes for real. It lies under WindowsRuntime, not under a global Windows namespace, which would
' hide System.Windows from every file that writes Windows.Forms; the one file that calls it names
' it with an import alias.
Imports System.Threading.Tasks

Namespace WindowsRuntime.Windows.Storage.Streams

    ''' <summary>A run of bytes handed to and from the runtime.</summary>
    Public Interface IBuffer
        ReadOnly Property Length As UInteger
    End Interface

End Namespace

Namespace WindowsRuntime.Windows.Security.Cryptography

    Public NotInheritable Class CryptographicBuffer

        Private Sub New()
        End Sub

        Private NotInheritable Class Held
            Implements Storage.Streams.IBuffer
            Friend ReadOnly Bytes As Byte()
            Friend Sub New(Bytes As Byte())
                Me.Bytes = If(Bytes, Array.Empty(Of Byte)())
            End Sub
            Public ReadOnly Property Length As UInteger Implements Storage.Streams.IBuffer.Length
                Get
                    Return CUInt(Bytes.Length)
                End Get
            End Property
        End Class

        ''' <summary>A buffer holding a copy of the bytes.</summary>
        Public Shared Function CreateFromByteArray(Value As Byte()) As Storage.Streams.IBuffer
            Return New Held(If(Value Is Nothing, Nothing, CType(Value.Clone(), Byte())))
        End Function

        ''' <summary>A copy of the buffer's bytes; Nothing for no buffer.</summary>
        Public Shared Sub CopyToByteArray(Buffer As Storage.Streams.IBuffer, ByRef Value As Byte())
            Dim Kept = TryCast(Buffer, Held)
            Value = If(Kept Is Nothing, Nothing, CType(Kept.Bytes.Clone(), Byte()))
        End Sub

    End Class

End Namespace

Namespace WindowsRuntime.Windows.Security.Credentials

    Public Enum KeyCredentialStatus
        Success
        UnknownError
        NotFound
        UserCanceled
        UserPrefersPassword
        CredentialAlreadyExists
        SecurityDeviceLocked
    End Enum

    Public Enum KeyCredentialCreationOption
        ReplaceExisting
        FailIfExists
    End Enum

    Public NotInheritable Class KeyCredentialOperationResult
        Public Property Status As KeyCredentialStatus
        Public Property Result As Storage.Streams.IBuffer
    End Class

    ''' <summary>A Hello key; here there is none, so it signs nothing.</summary>
    Public NotInheritable Class KeyCredential
        Public Function RequestSignAsync(Data As Storage.Streams.IBuffer) As Task(Of KeyCredentialOperationResult)
            Return Task.FromResult(New KeyCredentialOperationResult With {.Status = KeyCredentialStatus.UnknownError})
        End Function
    End Class

    Public NotInheritable Class KeyCredentialRetrievalResult
        Public Property Status As KeyCredentialStatus
        Public Property Credential As KeyCredential
    End Class

    ''' <summary>Windows Hello's keys: there is no Hello device here.</summary>
    Public NotInheritable Class KeyCredentialManager

        Private Sub New()
        End Sub

        Public Shared Function IsSupportedAsync() As Task(Of Boolean)
            Return Task.FromResult(False)
        End Function

        Public Shared Function OpenAsync(Name As String) As Task(Of KeyCredentialRetrievalResult)
            Return Task.FromResult(New KeyCredentialRetrievalResult With {.Status = KeyCredentialStatus.NotFound})
        End Function

        Public Shared Function RequestCreateAsync(Name As String, Options As KeyCredentialCreationOption) As Task(Of KeyCredentialRetrievalResult)
            Return Task.FromResult(New KeyCredentialRetrievalResult With {.Status = KeyCredentialStatus.UnknownError})
        End Function

    End Class

End Namespace
