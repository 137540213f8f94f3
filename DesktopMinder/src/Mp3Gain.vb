Public NotInheritable Class Mp3Gain

    'One click of mp3gain's default -g 2 is 1.5 dB
    Public Const StepDb As Double = 1.5

    ''' <summary>
    ''' Indexed by the header's 4-bit bitrate field, in kbps. Bitrates1 is for MPEG-1 and Bitrates2
    ''' for MPEG-2 and 2.5. Index 15 never reaches these tables.
    ''' </summary>
    Private Shared ReadOnly Bitrates1() As Integer =
        {0, 32, 40, 48, 56, 64, 80, 96, 112, 128, 160, 192, 224, 256, 320}
    Private Shared ReadOnly Bitrates2() As Integer =
        {0, 8, 16, 24, 32, 40, 48, 56, 64, 80, 96, 112, 128, 144, 160}
    'Sample rates by MPEG version
    ' 1,  2,   2.5
    Private Shared ReadOnly Rates1() As Integer = {44100, 48000, 32000}
    Private Shared ReadOnly Rates2() As Integer = {22050, 24000, 16000}
    Private Shared ReadOnly Rates25() As Integer = {11025, 12000, 8000}

    ''' <summary>
    ''' At is the header's offset in the file bytes, and Length is the whole frame in bytes, header
    ''' included.
    ''' </summary>
    Private Structure Frame
        Dim At As Integer
        Dim Length As Integer
        Dim Mpeg1 As Boolean
        Dim Mono As Boolean
        Dim Crc As Boolean
        Dim Rate As Integer
    End Structure

    Private Sub New()

    End Sub

    Public Shared Function Survey(ByVal FullPath As String, ByRef Lowest As Integer,
        ByRef Highest As Integer, ByRef Frames As Integer) As Boolean
        'Read the per-frame gain of every real frame in the file into Lowest 
        'and Highest (0..255).  Return true if the file holds MPEG audio at all
        Lowest = 255
        ' Lowest starts above Highest, so if no nonzero gain is read they stay 255 and 0.
        Highest = 0
        Frames = 0

        Try
            Return Walk(IO.File.ReadAllBytes(FullPath), 0, Lowest, Highest, Frames, False)
        Catch ex As Exception
            'We cannot read the file.
            Return False
        End Try
    End Function
    Public Shared Function Shift(ByVal Source As String, ByVal Target As String,
        ByVal Steps As Integer) As Integer
        'Write into Target a copy of Source with every frame's gain 
        'moved by Steps and its crc repaired
        'Return the steps it managed, but the move is held inside byte 
        'values, so a file that already leans hard may come back smaller
        'or at 0 if no move at all will fit
        Try
            Dim Data() As Byte = IO.File.ReadAllBytes(Source)
            Dim Lowest As Integer = 255, Highest As Integer = 0, Frames As Integer = 0
            If Not Walk(Data, 0, Lowest, Highest, Frames, False) OrElse 0 = Frames Then
                Return 0
            End If

            Dim Take As Integer = Steps
            ' Example: Highest 250 with Steps 8 gives Take 5, and Lowest 3 with Steps -5 gives
            ' Take -2. The floor is 1 because a gain of 0 is skipped on every walk, so a frame
            ' pushed to 0 could never be moved back.
            While 0 < Take AndAlso Highest + Take > 255
                Take -= 1
            End While
            While 0 > Take AndAlso Lowest + Take < 1
                Take += 1
            End While
            If 0 = Take Then Return 0

            ' This walk changes only Data and Frames, not Lowest or Highest.
            Walk(Data, Take, Lowest, Highest, Frames, True)
            IO.File.WriteAllBytes(Target, Data)
            Return Take
        Catch ex As Exception
            'We cannot read the file or we cannot write its copy.
            Return 0
        End Try
    End Function
    Private Shared Function Walk(ByVal Data() As Byte, ByVal Steps As Integer,
        ByRef Lowest As Integer, ByRef Highest As Integer, ByRef Frames As Integer,
        ByVal Edit As Boolean) As Boolean
        'Go frame by frame through the song.  If Edit is true then move every
        'audio frame's gain byte by Steps and rewrite its crc but if Edit is 
        'false then just keep the lowest and highest gain seen
        'Return true if any MPEG audio frame was there
        Dim At As Integer = AfterId3v2(Data)
        Dim Found As Integer = 0
        Dim Any As Boolean = False

        Dim One As Frame
        While At + 4 <= Data.Length
            ' A header is taken only when what follows it checks out too. Otherwise the scan moves
            ' one byte on, so a false sync inside a tag or picture is stepped past.
            If Not Header(Data, At, One) OrElse Not Believed(Data, One) Then
                'No frame here, maybe a tag or a picture
                At += 1
                Continue While
            End If

            Any = True
            Found += 1

            ' Side info follows the 4-byte header, plus the 2-byte crc when there is one.
            ' Channels is the channel count and SideBytes the side info size in bytes.
            Dim Side As Integer = One.At + 4 + If(One.Crc, 2, 0)
            Dim Channels As Integer = If(One.Mono, 1, 2)
            Dim SideBytes As Integer = If(One.Mpeg1, If(One.Mono, 17, 32),
                If(One.Mono, 9, 17))
            'The encoder's information frame carries none of the music,
            'so its gain bits are left as they were written
            If Not Silent(Data, One, Side, SideBytes) Then
                Dim Granules As Integer = If(One.Mpeg1, 2, 1)
                ' Bit offset of the first granule and channel block. MPEG-1 has 9 bits of
                ' main_data_begin, 5 or 3 private bits and 4 scfsi bits per channel (stereo: 9+3+8
                ' = 20). MPEG-2 has 8 bits and 1 or 2 private bits.
                Dim Gains As Integer = If(One.Mpeg1, 9 + If(One.Mono, 5, 3) + 4 * Channels, 8 + If(One.Mono, 1, 2))
                ' A block is 59 bits in MPEG-1 and 63 in MPEG-2, whose scalefac_compress is 9 bits
                ' instead of 4.
                Dim [Each] As Integer = If(One.Mpeg1, 59, 63)
                For Granule As Integer = 0 To Granules - 1
                    For Channel As Integer = 0 To Channels - 1
                        'The global_gain is at bit 21 of a granule's channel's side info
                        Dim At2 As Integer = Gains + (Granule * Channels + Channel) * [Each] + 21
                        Dim Gain As Integer = ReadBits(Data, Side, At2, 8)
                        If 0 = Gain Then
                            'Mp3gain leaves such a frame or channel alone
                        ElseIf Edit Then
                            ' Kept in 1..255 so a moved gain never lands on the skipped 0.
                            WriteBits(Data, Side, At2, 8,
                                Math.Max(1, Math.Min(255, Gain + Steps)))
                        Else
                            If Gain < Lowest Then Lowest = Gain
                            If Gain > Highest Then Highest = Gain
                        End If
                    Next
                Next

                If Edit AndAlso One.Crc Then
                    'A frame with an error protection carries a crc of its side 
                    'info and a player won't believe a frame whose crc is wrong
                    Dim Check As UShort = Crc16(Data, One.At + 2, 2, Side, SideBytes)
                    Data(One.At + 4) = CByte(Check >> 8)
                    Data(One.At + 5) = CByte(Check And &HFF)
                End If
            End If

            ' Length is always above 4, so the walk always moves on.
            At += One.Length
        End While
        Frames = Found
        Return Any
    End Function
    Private Shared Function AfterId3v2(ByVal Data() As Byte) As Integer
        'Return the first byte past an id3v2 tag that leads a file 
        'or 0 if a file has no id3v2 tag
        If Data.Length <= 10 OrElse Data(0) <> &H49 OrElse Data(1) <> &H44 OrElse Data(2) <> &H33 Then
            Return 0
        End If

        ' The size is syncsafe, 7 bits per byte. Example: size bytes 00 00 02 01 give 2*128+1 =
        ' 257, so the audio starts at 10+257 = 267. Flag bit 4 adds a 10-byte footer.
        Dim Size As Integer = (Data(6) And &H7F) << 21 Or (Data(7) And &H7F) << 14 _
            Or (Data(8) And &H7F) << 7 Or (Data(9) And &H7F)
        Dim Footer As Integer = If(0 <> (Data(5) And &H10), 10, 0)
        ' Capped so that a bad size cannot point past the data.
        Return Math.Min(Data.Length, 10 + Size + Footer)
    End Function
    Private Shared Function Header(ByVal Data() As Byte, ByVal At As Integer, ByRef One As Frame) As Boolean
        'Read the four-byte header held at At and return true if that
        'holds an MPEG layer III frame header
        If &HFF <> Data(At) OrElse &HE0 <> (Data(At + 1) And &HE0) Then Return False
        Dim Version As Integer = (Data(At + 1) >> 3) And &H3
        Dim Layer As Integer = (Data(At + 1) >> 1) And &H3
        Dim Bitrate As Integer = (Data(At + 2) >> 4) And &HF
        Dim Rate As Integer = (Data(At + 2) >> 2) And &H3
        Dim Padding As Integer = (Data(At + 2) >> 1) And &H1
        ' Version 1 and rate index 3 are reserved, and Layer 1 means layer III. Bitrate 0 is free
        ' format, whose frame length this cannot work out.
        If Version = 1 OrElse Layer <> 1 OrElse
            0 = Bitrate OrElse 15 = Bitrate OrElse 3 = Rate Then Return False

        Dim Mpeg1 As Boolean = 3 = Version
        Dim Rates() As Integer = If(Mpeg1, Rates1,
            If(2 = Version, Rates2, Rates25))
        Dim Bitrates() As Integer = If(Mpeg1, Bitrates1, Bitrates2)
        One.At = At
        One.Mpeg1 = Mpeg1
        One.Mono = 3 = ((Data(At + 3) >> 6) And &H3)
        One.Crc = 0 = (Data(At + 1) And &H1)
        One.Rate = Rates(Rate)
        ' Example: MPEG-1 at 128 kbps and 44100 Hz gives 144*128*1000\44100 = 417, plus 1 when
        ' padded.
        One.Length = If(Mpeg1, 144, 72) * Bitrates(Bitrate) * 1000 \ One.Rate + Padding
        Return One.Length > 4
    End Function
    Private Shared Function Believed(ByVal Data() As Byte, ByVal One As Frame) As Boolean
        'Return true if the bytes after One start a real frame, a tag
        'or the end of the file
        Dim At As Integer = One.At + One.Length
        ' A frame running past the data is refused, but one leaving fewer than 4 bytes after it is
        ' taken.
        If At > Data.Length Then Return False
        If At + 4 > Data.Length Then Return True

        'An id3v1, ape or id3v2 tag follows the frame
        If Data(At) = &H54 AndAlso Data(At + 1) = &H41 AndAlso Data(At + 2) = &H47 Then Return True
        If Data(At) = &H41 AndAlso Data(At + 1) = &H50 AndAlso Data(At + 2) = &H45 Then Return True
        If Data(At) = &H49 AndAlso Data(At + 1) = &H44 AndAlso Data(At + 2) = &H33 Then Return True

        'See if the next frame is found at the 'at' byte
        Dim Following As Frame
        ' MPEG-2 and 2.5 both have Mpeg1 false, so only the sample rate tells them apart here.
        Return Header(Data, At, Following) AndAlso
            Following.Mpeg1 = One.Mpeg1 AndAlso Following.Rate = One.Rate
    End Function
    Private Shared Function Silent(ByVal Data() As Byte, ByVal One As Frame,
        ByVal SideAt As Integer, ByVal SideLength As Integer) As Boolean
        'Return true for the encoder's information frame, which carries no
        'audio: a Xing or Info tag past the side info or a VBRI tag
        Dim At As Integer = SideAt + SideLength
        If At + 4 > Data.Length Then Return False
        Dim Tag As String = System.Text.Encoding.ASCII.GetString(Data, At, 4)
        If "Xing" = Tag OrElse "Info" = Tag Then Return True

        ' VBRI sits a fixed 32 bytes after the header, whatever the side info size.
        Dim VbriAt As Integer = One.At + 36
        Return VbriAt + 4 <= Data.Length AndAlso
            System.Text.Encoding.ASCII.GetString(Data, VbriAt, 4) = "VBRI"
    End Function
    Private Shared Function ReadBits(ByVal Data() As Byte, ByVal From As Integer,
        ByVal Bit As Integer, ByVal Count As Integer) As Integer
        'Read Count many bits from Data starting at the bit Bit
        'past the byte from.  Bits are held big endian inside their data
        Dim Value As Integer = 0
        For I As Integer = 0 To Count - 1
            Dim WhichBit As Integer = Bit + I
            ' Bit 0 is the high bit of byte From, and bits run across byte edges in reading order.
            Dim Here As Integer = (Data(From + WhichBit \ 8) >> (7 - WhichBit Mod 8)) And 1
            Value = Value << 1 Or Here
        Next
        Return Value
    End Function
    Private Shared Sub WriteBits(ByVal Data() As Byte, ByVal From As Integer,
        ByVal Bit As Integer, ByVal Count As Integer, ByVal Value As Integer)
        'Write the bits of Value into Data starting at the bit Bit past 
        'the byte from.  Bits are held big endian inside their data.
        For I As Integer = 0 To Count - 1
            Dim WhichBit As Integer = Bit + I
            Dim WhichValue As Integer = 1 << (7 - WhichBit Mod 8)
            Dim WhichData As Integer = From + WhichBit \ 8
            If 1 = ((Value >> (Count - 1 - I)) And 1) Then
                Data(WhichData) = CByte(Data(WhichData) Or WhichValue)
            Else
                ' Only the one bit is cleared. The mask is cut to a byte so CByte does not
                ' overflow.
                Data(WhichData) = CByte(Data(WhichData) And (Not WhichValue And &HFF))
            End If
        Next
    End Sub
    Private Shared Function Crc16(ByVal Data() As Byte, ByVal FirstAt As Integer,
        ByVal FirstLength As Integer, ByVal SecondAt As Integer,
        ByVal SecondLength As Integer) As UShort
        'The frame's crc16, run over the last two header bytes
        'and the frame's side info
        Dim Value As Integer = &HFFFF
        For Each Piece In {(FirstAt, FirstLength), (SecondAt, SecondLength)}
            For I As Integer = Piece.Item1 To Piece.Item1 + Piece.Item2 - 1
                Value = Value Xor (CInt(Data(I)) << 8)
                For J As Integer = 0 To 7
                    If 0 <> (Value And &H8000) Then
                        Value = ((Value << 1) Xor &H8005) And &HFFFF
                    Else
                        Value = (Value << 1) And &HFFFF
                    End If
                Next
            Next
        Next
        Return CType(Value, UShort)
    End Function

End Class
