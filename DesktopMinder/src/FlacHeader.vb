' Builds a minimal header for a new file in memory and reads back its rate, channel count, sample
' width and sample count. Empty lays out a marker, a 34-byte block and a zero-filled trailer, and
' MakeEmpty writes that to a new file. Read parses the same offsets that Empty writes, returning
' Nothing for anything it cannot match.
Imports System.IO

''' <summary>
''' Builds and reads the STREAMINFO header at the start of a FLAC file.
''' </summary>
Public NotInheritable Class FlacHeader
    Private Const PaddingBytes As Integer = 8192

    Private Sub New()
    End Sub

    Public Shared Function Empty(ByVal Rate As Integer, ByVal Channels As Integer, ByVal BitsPerSample As Integer) As Byte()
        Dim Ms As New MemoryStream()
        Ms.Write(New Byte() {&H66, &H4C, &H61, &H43}, 0, 4)
        Ms.Write(New Byte() {&H0, &H0, &H0, &H22}, 0, 4)
        Dim St(33) As Byte
        St(0) = &H10
        St(1) = &H0
        St(2) = &H10
        St(3) = &H0
        ' Packs rate into the top 20 bits, channels minus one into 3 bits and bits per sample
        ' minus one into 5, leaving the low 36-bit sample count zero; e.g. 44100 Hz, 2 channels,
        ' 16 bits stores 1 and 15 in the small fields.
        Dim Combined As ULong = (CULng(Rate) << 44) Or (CULng(Channels - 1) << 41) Or (CULng(BitsPerSample - 1) << 36)
        For I As Integer = 0 To 7
            St(10 + I) = CByte((Combined >> (56 - 8 * I)) And 255UL)
        Next
        Ms.Write(St, 0, St.Length)
        Ms.Write(New Byte() {&H81, &H0, &H20, &H0}, 0, 4)
        Ms.Write(New Byte(PaddingBytes - 1) {}, 0, PaddingBytes)
        Return Ms.ToArray()
    End Function

    Public Shared Sub MakeEmpty(ByVal FullPath As String, ByVal Rate As Integer, ByVal Channels As Integer, ByVal BitsPerSample As Integer)
        ' CreateNew throws if the file already exists rather than overwriting it.
        Using F As New FileStream(FullPath, FileMode.CreateNew, FileAccess.Write)
            Dim Buf() As Byte = Empty(Rate, Channels, BitsPerSample)
            F.Write(Buf, 0, Buf.Length)
        End Using
    End Sub

    Public Shared Function Read(ByVal FullPath As String) As Info
        Try
            Using F As New FileStream(FullPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                ' 42 bytes cover the 8-byte prefix plus the 34-byte block, and offset 18 is the
                ' block's byte 10, where Empty put the packed value.
                Dim Head(41) As Byte
                If F.Read(Head, 0, Head.Length) < Head.Length Then Return Nothing
                If Head(0) <> &H66 OrElse Head(1) <> &H4C OrElse Head(2) <> &H61 OrElse Head(3) <> &H43 Then Return Nothing
                If (Head(4) And &H7F) <> 0 Then Return Nothing
                Dim C As ULong = 0UL
                For I As Integer = 0 To 7
                    C = (C << 8) Or Head(18 + I)
                Next
                Dim R As New Info()
                R.Rate = CInt((C >> 44) And &HFFFFFUL)
                R.Channels = CInt((C >> 41) And 7UL) + 1
                R.BitsPerSample = CInt((C >> 36) And 31UL) + 1
                R.Samples = CLng(C And &HFFFFFFFFFUL)
                Return R
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public NotInheritable Class Info
        Public Rate As Integer
        Public Channels As Integer
        Public BitsPerSample As Integer
        Public Samples As Long
    End Class
End Class
