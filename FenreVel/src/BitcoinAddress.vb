' Uses one regular expression to pick out text shaped like a bitcoin address, then confirms each
' candidate by its checksum. Looking gathers distinct matches, Found filters them through IsValid,
' and IsValid sends strings starting with bc1 in any case to the bech32 check and all others to
' the base 58 check. Errors end as an empty or partial list, or as False, never as an exception to
' the caller. BrandVerdict only holds points and a reason.
Imports System.Numerics
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions

''' <summary>
''' Finds bitcoin addresses in message text and checks whether they are
''' real ones, whatever their shape.
''' </summary>
Public NotInheritable Class BitcoinAddress

    ''' <summary>
    ''' The private constructor leaves the class usable only through its shared functions.
    ''' </summary>
    Private Sub New()
    End Sub

    Private Const Base58Letters As String = "123456789ABCDEFGHJKLMNPQRSTUVWXYZabcdefghijkmnopqrstuvwxyz"

    Private Const Bech32Letters As String = "qpzry9x8gf2tvdw0s3jn54khce6mua7l"

    ''' <summary>
    ''' The lookarounds stop a match inside a longer run of letters and digits, the bech32 branches
    ''' take all-lowercase or all-uppercase only, and the timeout bounds matching time on long text.
    ''' </summary>
    Private Shared ReadOnly Shaped As New Regex("(?<![A-Za-z0-9])(?:bc1[ac-hj-np-z02-9]{11,71}|BC1[AC-HJ-NP-Z02-9]{11,71}|[13][a-km-zA-HJ-NP-Z1-9]{25,34})(?![A-Za-z0-9])",
        RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(500))

    ''' <summary>
    ''' Polymod XORs in one of these five values for each set bit it shifts out of the top.
    ''' </summary>
    Private Shared ReadOnly Generator As UInteger() = {996825010UI, 642813549UI, 513874426UI, 1027748829UI, 705979059UI}

    ''' <summary>
    ''' Every thing that has the shape of a bitcoin address, checked
    ''' or not -- at most 200 of them, each once.
    ''' </summary>
    Public Shared Function Looking(Text As String) As List(Of String)
        Dim Found As New List(Of String)
        Try
            If String.IsNullOrEmpty(Text) Then Return Found
            For Each M As Match In Shaped.Matches(Text)
                ' List.Contains compares ordinally, so the same address in other letter case is
                ' kept twice.
                If Not Found.Contains(M.Value) Then Found.Add(M.Value)
                ' The count is checked after adding, so the loop ends right at the 200th distinct
                ' match.
                If Found.Count >= 200 Then Exit For
            Next
        Catch ex As Exception

        End Try
        Return Found
    End Function

    ''' <summary>
    ''' The things that really are a bitcoin address.
    ''' </summary>
    Public Shared Function Found(Text As String) As List(Of String)
        Return Looking(Text).Where(Function(S) IsValid(S)).ToList
    End Function

    ''' <summary>
    ''' Is a candidate really a bitcoin address: old-style base 58
    ''' addresses are checked by their checksum, bech32 addresses by theirs.
    ''' </summary>
    Public Shared Function IsValid(Candidate As String) As Boolean
        If String.IsNullOrWhiteSpace(Candidate) Then Return False
        Dim C As String = Candidate.Trim
        Try
            If C.StartsWith("bc1", StringComparison.OrdinalIgnoreCase) Then
                Return Bech32(C)
            Else
                Return Base58Check(C)
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Shared Function Base58Check(Said As String) As Boolean
        If Said.Length < 26 OrElse Said.Length > 35 Then Return False
        If Said(0) <> "1"c AndAlso Said(0) <> "3"c Then Return False
        Dim Total As BigInteger = BigInteger.Zero
        For Each C As Char In Said
            Dim Where As Integer = Base58Letters.IndexOf(C)
            If Where < 0 Then Return False
            Total = Total * 58 + Where
        Next
        ' ToByteArray is little-endian and can end in a zero sign byte, so reversing gives
        ' big-endian and SkipWhile drops that byte with any other leading zeros.
        Dim Bytes As Byte() = Total.ToByteArray().Reverse().SkipWhile(Function(B) B = 0).ToArray()
        Dim Zeros As Integer = 0
        ' Each leading "1" stands for a zero byte the number cannot hold, so they are counted and
        ' put back in front.
        Do While Zeros < Said.Length AndAlso Said(Zeros) = "1"c
            Zeros += 1
        Loop
        Dim All As Byte() = New Byte(Zeros + Bytes.Length - 1) {}
        Array.Copy(Bytes, 0, All, Zeros, Bytes.Length)
        ' 25 bytes are one version byte, 20 payload bytes and 4 checksum bytes.
        If All.Length <> 25 Then Return False
        If All(0) <> 0 AndAlso All(0) <> 5 Then Return False
        ' The last four bytes must equal the first four of Sha256Data applied twice to the first
        ' 21.
        Dim Sum As Byte() = Sha256Data(Sha256Data(All.Take(21).ToArray()))
        Return Sum(0) = All(21) AndAlso Sum(1) = All(22) AndAlso Sum(2) = All(23) AndAlso Sum(3) = All(24)
    End Function

    Private Shared Function Bech32(Said As String) As Boolean
        If Said.Length < 14 OrElse Said.Length > 90 Then Return False
        ' Mixed case is rejected, for example "bc1Q...".
        If Said <> Said.ToLowerInvariant AndAlso Said <> Said.ToUpperInvariant Then Return False
        Dim L As String = Said.ToLowerInvariant
        Dim Cut As Integer = L.LastIndexOf("1"c)
        ' The data alphabet has no "1", so the last "1" is the separator and must follow exactly
        ' "bc".
        If Cut <> 2 Then Return False
        If L.Substring(0, Cut) <> "bc" Then Return False
        Dim Data As New List(Of Integer)
        For Each C As Char In L.Substring(Cut + 1)
            Dim Where As Integer = Bech32Letters.IndexOf(C)
            If Where < 0 Then Return False
            Data.Add(Where)
        Next
        ' Data must hold at least the version value and six checksum values.
        If Data.Count < 7 Then Return False
        Dim Expanded As New List(Of Integer)
        ' The prefix expands to high bits, a zero, then low five bits: "bc" (98, 99) gives 3, 3,
        ' 0, 2, 3.
        For Each C As Char In "bc"
            Expanded.Add(AscW(C) >> 5)
        Next
        Expanded.Add(0)
        For Each C As Char In "bc"
            Expanded.Add(AscW(C) And 31)
        Next
        Expanded.AddRange(Data)
        Dim Checksum As UInteger = Polymod(Expanded)
        ' Version 0 must leave a checksum of 1, versions 1 to 16 the other constant.
        Select Case Data(0)
            Case 0
                Return Checksum = 1
            Case 1 To 16
                Return Checksum = &H2BC830A3UI
            Case Else
                Return False
        End Select
    End Function

    Private Shared Function Polymod(Values As List(Of Integer)) As UInteger
        Dim Checksum As UInteger = 1
        For Each V As Integer In Values
            Dim Top As UInteger = Checksum >> 25
            Checksum = ((Checksum And &H1FFFFFFUI) << 5) Xor CUInt(V)
            For I As Integer = 0 To 4
                If ((Top >> I) And 1UI) <> 0 Then Checksum = Checksum Xor Generator(I)
            Next
        Next
        Return Checksum
    End Function

End Class

''' <summary>What the brand check thinks about one candidate address.</summary>
Public Class BrandVerdict
    Public Property Points As Double = 0
    Public Property Reason As String = ""
End Class
