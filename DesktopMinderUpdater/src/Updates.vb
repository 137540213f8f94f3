' Signs update content with P-256 ECDSA over SHA-256 and verifies it against a Base64 public key,
' with the signature kept at the file's address plus ".sig". Keys travel as Base64 of the 32-byte
' X followed by the 32-byte Y, and signatures as Base64 of the 64-byte fixed-field r followed by
' s, so PublicKeyText pairs with KeyFrom and Sign pairs with Verify. Verification returns False
' for every bad input rather than throwing. A separate check rejects unsafe archive entry names
' before extraction, and an enumeration lists the outcomes of an update check.
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Signs and verifies update content with a P-256 key, the signature
''' kept beside the file under the same address plus ".sig".
''' </summary>
Public NotInheritable Class UpdateSigning

    Public Const SignatureEnding As String = ".sig"

    Private Sub New()
    End Sub

    ''' <summary>The address of the signature that goes with a file, or
    ''' Nothing.</summary>
    Public Shared Function SignatureAddress(Address As Uri) As Uri
        If Address Is Nothing Then
            Return Nothing
        End If
        Dim signatureUri As Uri = Nothing
        If Uri.TryCreate(Address.GetLeftPart(UriPartial.Path) & SignatureEnding, UriKind.Absolute, signatureUri) Then
            Return signatureUri
        End If
        Return Nothing
    End Function

    ''' <summary>The key in a Base64 text of the point's X and Y, or
    ''' Nothing when the text is not one.</summary>
    Public Shared Function KeyFrom(PublicKey As String) As ECDsa
        Try
            Dim keyBytes As Byte() = Convert.FromBase64String(If(PublicKey, "").Trim())
            ' Only 64 bytes can hold both 32-byte coordinates; a null or empty text becomes an
            ' empty array here and so returns Nothing.
            If keyBytes.Length <> 64 Then
                Return Nothing
            End If
            Dim parameters As ECParameters = Nothing
            parameters.Curve = ECCurve.NamedCurves.nistP256
            parameters.Q.X = keyBytes.Take(32).ToArray()
            parameters.Q.Y = keyBytes.Skip(32).ToArray()
            ' A point that Create rejects throws, and the Catch turns that into Nothing.
            Return ECDsa.Create(parameters)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>The public half of a key as KeyFrom reads it.</summary>
    Public Shared Function PublicKeyText(Key As ECDsa) As String
        ' False exports only the public point, and the caller still owns and disposes Key.
        Dim parameters As ECParameters = Key.ExportParameters(False)
        Return Convert.ToBase64String(parameters.Q.X.Concat(parameters.Q.Y).ToArray())
    End Function

    Public Shared Function Sign(Content As Byte(), Key As ECDsa) As String
        Return Convert.ToBase64String(Key.SignData(Content, HashAlgorithmName.SHA256, DSASignatureFormat.IeeeP1363FixedFieldConcatenation))
    End Function

    Public Shared Function Verify(Content As Byte(), SignatureText As String, PublicKey As String) As Boolean
        Try
            If Content Is Nothing OrElse String.IsNullOrWhiteSpace(SignatureText) Then
                Return False
            End If
            Dim signature As Byte() = Convert.FromBase64String(SignatureText.Trim())
            ' A P-256 signature in IEEE P1363 form is always 64 bytes, so any other length is
            ' refused before a key is built.
            If signature.Length <> 64 Then
                Return False
            End If
            ' Using disposes the key built here on every return path.
            Using key As ECDsa = KeyFrom(PublicKey)
                If key Is Nothing Then
                    Return False
                End If
                Return key.VerifyData(Content, signature, HashAlgorithmName.SHA256, DSASignatureFormat.IeeeP1363FixedFieldConcatenation)
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function Verify(Content As Byte(), SignatureFile As Byte(), PublicKey As String) As Boolean
        If SignatureFile Is Nothing Then
            Return False
        End If
        ' The .sig file is read as ASCII text, and the Trim in the other overload lets a trailing
        ' newline pass.
        Return Verify(Content, Encoding.ASCII.GetString(SignatureFile), PublicKey)
    End Function

End Class

''' <summary>
''' Checks the entry names of an update archive before anything is
''' extracted.
''' </summary>
Public NotInheritable Class ZipEntryNames

    Private Sub New()
    End Sub

    ''' <summary>Why the name is unsafe, or "" when it is safe.</summary>
    Public Shared Function Unsafe(EntryPath As String) As String
        If String.IsNullOrEmpty(EntryPath) Then
            Return "an empty name"
        ElseIf EntryPath.Length > 240 Then
            Return "a name that is far too long"
        ElseIf EntryPath.IndexOf(":"c) >= 0 Then
            Return "a colon in " & EntryPath
        ElseIf EntryPath.IndexOf("\"c) >= 0 Then
            Return "a backslash in " & EntryPath
        ElseIf EntryPath.StartsWith("/", StringComparison.Ordinal) Then
            Return "a leading slash in " & EntryPath
        End If

        ' The slash is taken out of the set because it separates parts, which the loop below
        ' checks one by one.
        If EntryPath.IndexOfAny(IO.Path.GetInvalidFileNameChars().Where(Function(C) C <> "/"c).ToArray()) >= 0 Then
            Return "a character no file name has in " & EntryPath
        End If

        ' For example, "a//b" and a trailing slash as in "dir/" both give an empty part, so
        ' directory entries ending in a slash are refused.
        For Each part As String In EntryPath.Split("/"c, StringSplitOptions.None)
            If part = "" Then
                Return "an empty part in " & EntryPath
            End If
            If part = "." OrElse part = ".." Then
                Return "a '" & part & "' part in " & EntryPath
            End If
            ' Windows drops trailing dots and spaces, so "setup.exe." would be written as
            ' "setup.exe".
            If part.EndsWith(".", StringComparison.Ordinal) OrElse part.EndsWith(" ", StringComparison.Ordinal) Then
                Return "a name Windows would change in " & EntryPath
            End If
        Next
        Return ""
    End Function

End Class

Public Enum UpdateState
    Newer
    Current
    NotPosted
    Unreachable
    Unreadable
    Unsigned
End Enum
