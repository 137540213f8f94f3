Imports System.IO

''' <summary>Reads and changes the output gain inside an Opus track.</summary>
''' <remarks>
''' The output gain sits in the Opus head packet ("OpusHead") on the
''' first Ogg page of the file. That page carries its own checksum,
''' so after a change the checksum is written anew.
''' </remarks>
Public NotInheritable Class OpusGain
    ''' <summary>
    ''' Only shared members are used, so the private constructor keeps the class from being made.
    ''' </summary>
    Private Sub New()
    End Sub

    'The Ogg page checksum is CRC-32 with the polynomial 0x04C11DB7,
    'a start value of 0 and no final XOR, run high bit first.
    Private Shared ReadOnly Table As UInteger() = MakeTable()

    Private Shared Function MakeTable() As UInteger()
        Dim Map(255) As UInteger
        For Index As Integer = 0 To 255
            ' Each entry is the checksum of one byte placed in the top eight bits, because the
            ' checksum runs high bit first.
            Dim Work As UInteger = CUInt(Index) << 24
            For Step_ As Integer = 0 To 7
                If (Work And &H80000000UI) <> 0 Then
                    Work = (Work << 1) Xor &H4C11DB7UI
                Else
                    Work <<= 1
                End If
            Next
            Map(Index) = Work
        Next
        Return Map
    End Function

    'The Ogg page checksum over the given bytes, one table step per byte.
    Private Shared Function Checksum(Data As Byte(), From As Integer, Length As Integer) As UInteger
        Dim Work As UInteger = 0
        For Index As Integer = From To From + Length - 1
            ' The top byte of the running value, mixed with the next data byte, picks the table
            ' entry; a Length of 0 returns the start value 0.
            Work = (Work << 8) Xor Table(CInt(((Work >> 24) Xor Data(Index)) And &HFFUI))
        Next
        Return Work
    End Function

    'Does the file start an Ogg container with an Opus track inside?
    Public Shared Function Is_(FullPath As String) As Boolean
        Try
            Dim PacketAt As Integer = 0, PageLength As Integer = 0
            ' Only the first 300 bytes are read, so the heading, the segment sizes and 19 bytes of
            ' the OpusHead must all fit inside them.
            Dim Head(299) As Byte
            Dim Got As Integer
            Using Stream As FileStream = File.OpenRead(FullPath)
                Got = Stream.Read(Head, 0, Head.Length)
            End Using
            Return Locate(Head, Got, PacketAt, PageLength)
        Catch Ex As Exception
            ' A missing, locked or short file answers False instead of throwing.
            Return False
        End Try
    End Function

    Private Shared Function Locate(Data As Byte(), Got As Integer,
                                   ByRef PacketAt As Integer, ByRef PageLength As Integer) As Boolean
        'The file must start with an Ogg page ("OggS") at byte 0.
        If Got < 27 Then Return False
        If Data(0) <> 79 OrElse Data(1) <> 103 OrElse Data(2) <> 103 OrElse Data(3) <> 83 Then Return False

        'A page is 27 bytes of heading, a row of segment sizes, then the data.
        'The first packet of the track is the Opus heading, OpusHead.
        Dim Segments As Integer = Data(26)
        ' The row of segment sizes must lie inside the bytes read.
        If Got < 27 + Segments Then Return False
        Dim DataLength As Integer = 0
        For Index = 0 To Segments - 1
            ' Each size is one byte, so three segments of 255, 255 and 19 give 529 bytes of page
            ' data.
            DataLength += Data(27 + Index)
        Next
        PacketAt = 27 + Segments
        ' One segment of 19 bytes gives PacketAt 28 and PageLength 47.
        PageLength = PacketAt + DataLength
        ' The 19 bytes reach past the gain at bytes 16 and 17.
        If Got < PacketAt + 19 Then Return False
        Return System.Text.Encoding.ASCII.GetString(Data, PacketAt, 8) = "OpusHead"
    End Function

    ''' <summary>What gain the Opus head gives the track, in dB.</summary>
    Public Shared Function Current(FullPath As String) As Double
        Try
            Dim Head(299) As Byte
            Dim Got As Integer
            Using Stream As FileStream = File.OpenRead(FullPath)
                Got = Stream.Read(Head, 0, Head.Length)
            End Using
            Dim PacketAt As Integer = 0, PageLength As Integer = 0
            ' A file that is not Opus, or can't be read, answers 0 dB, the same as a track with no
            ' gain.
            If Not Locate(Head, Got, PacketAt, PageLength) Then Return 0
            'Inside the OpusHead, bytes 16 and 17 carry the gain, in Q7.8 of a decibel.
            Return BitConverter.ToInt16(Head, PacketAt + 16) / 256.0
        Catch Ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>Changes the track's gain by Db and saves the result in the Target file.</summary>
    ''' <returns>The change the gain really got, in dB; less when the gain reached its limit.</returns>
    ''' <remarks>
    ''' Changes the gain in the Opus head and writes the checksum of the
    ''' first page anew; the rest of the file is copied as it is.
    ''' </remarks>
    Public Shared Function Shift(Source As String, Target As String, Db As Double) As Double
        Try
            'The whole file is read at once, so no handle stays open while the target is written.
            Dim Data As Byte() = File.ReadAllBytes(Source)
            Dim PacketAt As Integer = 0, PageLength As Integer = 0
            ' The checksum covers the whole first page, so all of that page must be inside the
            ' file.
            If Not Locate(Data, Data.Length, PacketAt, PageLength) OrElse PageLength > Data.Length Then Return 0

            Dim Old As Integer = BitConverter.ToInt16(Data, PacketAt + 16)
            'The gain is a signed 16-bit value, so it stops at the ends of that range.
            Dim Now As Integer = Math.Max(-32768, Math.Min(32767, Old + CInt(Db * 256)))
            ' When nothing moves, the Target file is not written at all.
            If Now = Old Then Return 0

            Dim Bytes As Byte() = BitConverter.GetBytes(CShort(Now))
            Data(PacketAt + 16) = Bytes(0)
            Data(PacketAt + 17) = Bytes(1)
            'The checksum field is zeroed first, then the new checksum is written in.
            Data(22) = 0 : Data(23) = 0 : Data(24) = 0 : Data(25) = 0
            ' The checksum is taken with its own field at zero, over the heading, the segment
            ' sizes and the data of the first page only.
            Dim Check As UInteger = Checksum(Data, 0, PageLength)
            ' The checksum is stored low byte first.
            Data(22) = CByte(Check And &HFFUI)
            Data(23) = CByte((Check >> 8) And &HFFUI)
            Data(24) = CByte((Check >> 16) And &HFFUI)
            Data(25) = CByte((Check >> 24) And &HFFUI)
            ' The whole file is in memory here, so Target may be the same path as Source.
            File.WriteAllBytes(Target, Data)
            Return (Now - Old) / 256.0
        Catch Ex As Exception
            Return 0
        End Try
    End Function
End Class
