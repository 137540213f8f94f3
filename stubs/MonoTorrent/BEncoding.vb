' Stand-in for MonoTorrent.BEncoding (the MonoTorrent package is not served here): the bencoded
' values a .torrent file, a fast-resume file and a torrent's metadata are written in, read and
' written for real.
Imports System.IO
Imports System.Text

Namespace MonoTorrent.BEncoding

    ''' <summary>A string, a number, a list or a dictionary, as bencoding holds them.</summary>
    Public MustInherit Class BEncodedValue

        ''' <summary>The value the bytes hold; they must hold exactly one value.</summary>
        Public Shared Function Decode(Data As Byte()) As BEncodedValue
            ' Only the byte-array form is here; MonoTorrent also has a typed Decode(Of T) and
            ' decoding from a stream.
            If Data Is Nothing Then Throw New ArgumentNullException(NameOf(Data))
            Dim At As Integer = 0
            Dim Value As BEncodedValue = Read(Data, At)
            If At <> Data.Length Then Throw New BEncodingException("There are bytes after the value.")
            Return Value
        End Function

        ''' <summary>The value as bencoded bytes.</summary>
        Public Function Encode() As Byte()
            Using Out As New MemoryStream()
                WriteTo(Out)
                Return Out.ToArray()
            End Using
        End Function

        Friend MustOverride Sub WriteTo(Out As Stream)

        Friend Shared Function Read(Data As Byte(), ByRef At As Integer) As BEncodedValue
            If At >= Data.Length Then Throw New BEncodingException("The bytes end before the value does.")
            Select Case ChrW(Data(At))
                Case "d"c
                    Dim Start As Integer = At
                    Dim Made As New BEncodedDictionary()
                    At += 1
                    Do
                        If At >= Data.Length Then Throw New BEncodingException("A dictionary is not closed.")
                        If Data(At) = AscW("e"c) Then Exit Do
                        Dim Key As BEncodedString = TryCast(Read(Data, At), BEncodedString)
                        If Key Is Nothing Then Throw New BEncodingException("A dictionary key is not a string.")
                        Made(Key) = Read(Data, At)
                    Loop
                    At += 1
                    ' The bytes as they stood, so a hash of them (the info hash) is taken of what
                    ' the file holds, not of a copy written again.
                    Made.Raw = New Byte(At - Start - 1) {}
                    Array.Copy(Data, Start, Made.Raw, 0, Made.Raw.Length)
                    Return Made
                Case "l"c
                    Dim Made As New BEncodedList()
                    At += 1
                    Do
                        If At >= Data.Length Then Throw New BEncodingException("A list is not closed.")
                        If Data(At) = AscW("e"c) Then Exit Do
                        Made.Add(Read(Data, At))
                    Loop
                    At += 1
                    Return Made
                Case "i"c
                    Dim Ends As Integer = Array.IndexOf(Data, CByte(AscW("e"c)), At)
                    If Ends < 0 Then Throw New BEncodingException("A number is not closed.")
                    Dim Number As Long
                    If Not Long.TryParse(Encoding.ASCII.GetString(Data, At + 1, Ends - At - 1),
                                         Globalization.NumberStyles.AllowLeadingSign, Globalization.CultureInfo.InvariantCulture, Number) Then
                        Throw New BEncodingException("A number cannot be read.")
                    End If
                    At = Ends + 1
                    Return New BEncodedNumber(Number)
                Case "0"c To "9"c
                    Dim Colon As Integer = Array.IndexOf(Data, CByte(AscW(":"c)), At)
                    If Colon < 0 Then Throw New BEncodingException("A string has no length.")
                    Dim Length As Integer
                    If Not Integer.TryParse(Encoding.ASCII.GetString(Data, At, Colon - At),
                                            Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, Length) _
                            OrElse Colon + 1 + CLng(Length) > Data.Length Then
                        Throw New BEncodingException("A string is longer than the bytes.")
                    End If
                    Dim Bytes(Length - 1) As Byte
                    Array.Copy(Data, Colon + 1, Bytes, 0, Length)
                    At = Colon + 1 + Length
                    Return New BEncodedString(Bytes)
                Case Else
                    Throw New BEncodingException("The bytes are not bencoded.")
            End Select
        End Function

    End Class

    Public Class BEncodingException
        Inherits Exception

        Public Sub New(Message As String)
            MyBase.New(Message)
        End Sub

    End Class

    Public NotInheritable Class BEncodedString
        Inherits BEncodedValue
        Implements IEquatable(Of BEncodedString)

        Public ReadOnly Property TextBytes As Byte()

        Public Sub New(Bytes As Byte())
            TextBytes = If(Bytes, Array.Empty(Of Byte)())
        End Sub

        Public Sub New(Text As String)
            Me.New(Encoding.UTF8.GetBytes(If(Text, "")))
        End Sub

        Public ReadOnly Property Text As String
            Get
                Return Encoding.UTF8.GetString(TextBytes)
            End Get
        End Property

        Public Shared Widening Operator CType(Text As String) As BEncodedString
            Return New BEncodedString(Text)
        End Operator

        Friend Overrides Sub WriteTo(Out As Stream)
            Dim Head As Byte() = Encoding.ASCII.GetBytes(TextBytes.Length.ToString(Globalization.CultureInfo.InvariantCulture) & ":")
            Out.Write(Head, 0, Head.Length)
            Out.Write(TextBytes, 0, TextBytes.Length)
        End Sub

        Public Overloads Function Equals(Other As BEncodedString) As Boolean Implements IEquatable(Of BEncodedString).Equals
            If Other Is Nothing OrElse Other.TextBytes.Length <> TextBytes.Length Then Return False
            For I As Integer = 0 To TextBytes.Length - 1
                If TextBytes(I) <> Other.TextBytes(I) Then Return False
            Next
            Return True
        End Function

        Public Overrides Function Equals(Other As Object) As Boolean
            Return Equals(TryCast(Other, BEncodedString))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Dim Hash As Integer = 17
            For Each One As Byte In TextBytes
                ' Shifts, which never overflow, rather than a product that would.
                Hash = (Hash << 5) Xor (Hash >> 27) Xor One
            Next
            Return Hash
        End Function

        Public Overrides Function ToString() As String
            Return Text
        End Function

        ''' <summary>Keys are written in the order of their raw bytes, as bencoding asks.</summary>
        Friend Shared Function Compare(A As BEncodedString, B As BEncodedString) As Integer
            For I As Integer = 0 To Math.Min(A.TextBytes.Length, B.TextBytes.Length) - 1
                If A.TextBytes(I) <> B.TextBytes(I) Then Return A.TextBytes(I).CompareTo(B.TextBytes(I))
            Next
            Return A.TextBytes.Length.CompareTo(B.TextBytes.Length)
        End Function

    End Class

    Public NotInheritable Class BEncodedNumber
        Inherits BEncodedValue

        Public ReadOnly Property Number As Long

        ''' <summary>
        ''' MonoTorrent also converts a Long to a BEncodedNumber implicitly; here each one must be
        ''' made with New.
        ''' </summary>
        Public Sub New(Number As Long)
            Me.Number = Number
        End Sub

        Friend Overrides Sub WriteTo(Out As Stream)
            Dim Bytes As Byte() = Encoding.ASCII.GetBytes("i" & Number.ToString(Globalization.CultureInfo.InvariantCulture) & "e")
            Out.Write(Bytes, 0, Bytes.Length)
        End Sub

    End Class

    ''' <summary>
    ''' MonoTorrent's BEncodedList is itself an IList of values; here the items are reached only
    ''' through Add and Values.
    ''' </summary>
    Public NotInheritable Class BEncodedList
        Inherits BEncodedValue

        Private ReadOnly Items As New List(Of BEncodedValue)()

        Public Sub Add(Item As BEncodedValue)
            Items.Add(Item)
        End Sub

        Public ReadOnly Property Values As IList(Of BEncodedValue)
            Get
                Return Items
            End Get
        End Property

        Friend Overrides Sub WriteTo(Out As Stream)
            Out.WriteByte(CByte(AscW("l"c)))
            For Each Item As BEncodedValue In Items
                Item.WriteTo(Out)
            Next
            Out.WriteByte(CByte(AscW("e"c)))
        End Sub

    End Class

    ''' <summary>
    ''' MonoTorrent's BEncodedDictionary implements IDictionary; this one offers only ContainsKey,
    ''' Add, the indexer, TryGetValue and the Friend members, with no Remove, Count or enumeration
    ''' of pairs.
    ''' </summary>
    Public NotInheritable Class BEncodedDictionary
        Inherits BEncodedValue

        Private ReadOnly Items As New Dictionary(Of BEncodedString, BEncodedValue)()

        ''' <summary>The bytes this dictionary was read from, or Nothing when it was made here.</summary>
        Friend Raw As Byte()

        Public Function ContainsKey(Key As BEncodedString) As Boolean
            Return Items.ContainsKey(Key)
        End Function

        Public Sub Add(Key As BEncodedString, Value As BEncodedValue)
            Items.Add(Key, Value)
            Raw = Nothing
        End Sub

        Default Public Property Item(Key As BEncodedString) As BEncodedValue
            Get
                Return Items(Key)
            End Get
            Set(value As BEncodedValue)
                Items(Key) = value
                Raw = Nothing
            End Set
        End Property

        Public Function TryGetValue(Key As BEncodedString, ByRef Value As BEncodedValue) As Boolean
            Return Items.TryGetValue(Key, Value)
        End Function

        ''' <summary>The value of a key, or Nothing when the key is missing or of another kind.</summary>
        Friend Function Find(Of T As BEncodedValue)(Key As String) As T
            Dim Found As BEncodedValue = Nothing
            If Items.TryGetValue(New BEncodedString(Key), Found) Then Return TryCast(Found, T)
            Return Nothing
        End Function

        Friend ReadOnly Property Keys As IEnumerable(Of BEncodedString)
            Get
                Return Items.Keys
            End Get
        End Property

        ''' <summary>The bytes as read when there are any, else written now.</summary>
        Friend Function Bytes() As Byte()
            Return If(Raw, Encode())
        End Function

        Friend Overrides Sub WriteTo(Out As Stream)
            Out.WriteByte(CByte(AscW("d"c)))
            Dim Sorted As List(Of BEncodedString) = Items.Keys.ToList()
            Sorted.Sort(AddressOf BEncodedString.Compare)
            For Each Key As BEncodedString In Sorted
                Key.WriteTo(Out)
                Items(Key).WriteTo(Out)
            Next
            Out.WriteByte(CByte(AscW("e"c)))
        End Sub

    End Class

End Namespace
