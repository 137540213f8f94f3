Imports System.Security.Cryptography
Imports Org.BouncyCastle.Asn1.Nist
Imports Org.BouncyCastle.Crypto.Digests
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Crypto.Signers
Imports Org.BouncyCastle.Utilities
Imports BigNumber = Org.BouncyCastle.Math.BigInteger

''' <summary>
''' A P-256 key that signs and verifies through BouncyCastle, for where
''' ECDsa.Create is not there to be had (Mono). Signatures are the fixed-field
''' 64 bytes, r then s, as UpdateSigning expects.
''' </summary>
Public NotInheritable Class P256Ecdsa
    Inherits ECDsa

    ''' <summary>
    ''' The P-256 domain is built once and shared by every instance.
    ''' </summary>
    Private Shared ReadOnly Curve As New ECDomainParameters(NistNamedCurves.GetByName("P-256"))
    Private Public_ As ECPublicKeyParameters
    Private Private_ As ECPrivateKeyParameters

    ''' <summary>A point that is off the curve throws, as ECDsa.Create does.</summary>
    Public Sub New(Parameters As ECParameters)
        ' The protected fields are set directly, fixing the size at 256 with no other size legal.
        KeySizeValue = 256
        LegalKeySizesValue = {New KeySizes(256, 256, 0)}
        ImportParameters(Parameters)
    End Sub

    Public Overrides Sub ImportParameters(Parameters As ECParameters)
        ' X, Y and D are read as unsigned big-endian, so a high first byte is not taken as
        ' negative. Parameters.Curve is not read; the key is always placed on P-256, and a missing
        ' D leaves a key that can only verify.
        Public_ = New ECPublicKeyParameters(Curve.Curve.CreatePoint(New BigNumber(1, Parameters.Q.X), New BigNumber(1, Parameters.Q.Y)), Curve)
        Private_ = If(Parameters.D Is Nothing, Nothing, New ECPrivateKeyParameters(New BigNumber(1, Parameters.D), Curve))
    End Sub

    Public Overrides Function ExportParameters(IncludePrivateParameters As Boolean) As ECParameters
        ' Normalize gives affine coordinates, and each is padded to 32 bytes, so a small value
        ' keeps its leading zeros.
        Dim Point = Public_.Q.Normalize()
        Dim Made As New ECParameters With {.Curve = ECCurve.NamedCurves.nistP256}
        Made.Q.X = BigIntegers.AsUnsignedByteArray(32, Point.AffineXCoord.ToBigInteger())
        Made.Q.Y = BigIntegers.AsUnsignedByteArray(32, Point.AffineYCoord.ToBigInteger())
        If IncludePrivateParameters Then Made.D = BigIntegers.AsUnsignedByteArray(32, Private_.D)
        Return Made
    End Function

    Public Overrides Function SignHash(Hash As Byte()) As Byte()
        ' The HMAC calculator derives k from the key and the hash, so signing the same hash twice
        ' gives the same bytes.
        Dim Signer As New ECDsaSigner(New HMacDsaKCalculator(New Sha256Digest()))
        Signer.Init(True, Private_)
        Dim RS As BigNumber() = Signer.GenerateSignature(Hash)
        ' r then s, each left-padded to 32 bytes, for 64 in all.
        Return BigIntegers.AsUnsignedByteArray(32, RS(0)).Concat(BigIntegers.AsUnsignedByteArray(32, RS(1))).ToArray()
    End Function

    Public Overrides Function VerifyHash(Hash As Byte(), Signature As Byte()) As Boolean
        ' A signature of any other length is answered False rather than thrown on.
        If Signature.Length <> 64 Then Return False
        ' Verifying needs no k, so the plain signer is enough.
        Dim Signer As New ECDsaSigner()
        Signer.Init(False, Public_)
        Return Signer.VerifySignature(Hash, New BigNumber(1, Signature, 0, 32), New BigNumber(1, Signature, 32, 32))
    End Function

    ''' <summary>
    ''' Algorithm is not consulted: only the Count bytes from Offset are hashed, always with
    ''' SHA-256.
    ''' </summary>
    Protected Overrides Function HashData(Data As Byte(), Offset As Integer, Count As Integer, Algorithm As HashAlgorithmName) As Byte()
        Using Sha As SHA256 = SHA256.Create()
            Return Sha.ComputeHash(Data, Offset, Count)
        End Using
    End Function

End Class
