' Stand-in for System.Security.Cryptography.AesGcm (.NET Core 3.0 and later; .NET Framework 4.8 and
' Mono have no AES-GCM): the same calls, with the served package BouncyCastle.Cryptography doing
' the enciphering.
Imports Org.BouncyCastle.Crypto.Engines
Imports Org.BouncyCastle.Crypto.Modes
Imports Org.BouncyCastle.Crypto.Parameters

Namespace System.Security.Cryptography

    Public NotInheritable Class AesGcm
        Implements IDisposable

        Private ReadOnly Key As Byte()
        Private ReadOnly TagSize As Integer

        Public Sub New(Key As Byte(), TagSizeInBytes As Integer)
            ' A null key throws CryptographicException here, not the ArgumentNullException of
            ' .NET's AesGcm, and the tag size is taken unchecked, where .NET allows only 12 to 16
            ' bytes.
            If Key Is Nothing OrElse (Key.Length <> 16 AndAlso Key.Length <> 24 AndAlso Key.Length <> 32) Then Throw New CryptographicException("The key must be 16, 24 or 32 bytes.")
            Me.Key = DirectCast(Key.Clone(), Byte())
            TagSize = TagSizeInBytes
        End Sub

        ''' <summary>Enciphers Plaintext into Ciphertext (the same length) and writes the tag.</summary>
        Public Sub Encrypt(Nonce As Byte(), Plaintext As Byte(), Ciphertext As Byte(), Tag As Byte(), Optional AssociatedData As Byte() = Nothing)
            Dim Sealed As Byte() = Run(True, Nonce, Plaintext, AssociatedData)
            Array.Copy(Sealed, 0, Ciphertext, 0, Plaintext.Length)
            Array.Copy(Sealed, Plaintext.Length, Tag, 0, TagSize)
        End Sub

        ''' <summary>Deciphers Ciphertext into Plaintext; a wrong key, tag, nonce or associated data throws CryptographicException.</summary>
        Public Sub Decrypt(Nonce As Byte(), Ciphertext As Byte(), Tag As Byte(), Plaintext As Byte(), Optional AssociatedData As Byte() = Nothing)
            If Tag Is Nothing OrElse Tag.Length <> TagSize Then Throw New CryptographicException("The tag is not the right size.")
            Dim Whole(Ciphertext.Length + Tag.Length - 1) As Byte
            Array.Copy(Ciphertext, Whole, Ciphertext.Length)
            Array.Copy(Tag, 0, Whole, Ciphertext.Length, Tag.Length)
            Dim Opened As Byte()
            Try
                Opened = Run(False, Nonce, Whole, AssociatedData)
            Catch Ex As Org.BouncyCastle.Crypto.InvalidCipherTextException
                Throw New CryptographicException("The tag does not match.", Ex)
            End Try
            Array.Copy(Opened, Plaintext, Opened.Length)
        End Sub

        Private Function Run(Sealing As Boolean, Nonce As Byte(), Input As Byte(), AssociatedData As Byte()) As Byte()
            Dim Cipher As New GcmBlockCipher(New AesEngine())
            Cipher.Init(Sealing, New AeadParameters(New KeyParameter(Key), TagSize * 8, Nonce, AssociatedData))
            Dim Output(Cipher.GetOutputSize(Input.Length) - 1) As Byte
            Dim Written As Integer = Cipher.ProcessBytes(Input, 0, Input.Length, Output, 0)
            Cipher.DoFinal(Output, Written)
            Return Output
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Calls made after this still run, where .NET's AesGcm throws ObjectDisposedException.
            Array.Clear(Key, 0, Key.Length)
        End Sub

    End Class

End Namespace
