' Stand-in for the MonoTorrent namespace of MonoTorrent (the package is not served here): what a
' .torrent file and a magnet link hold, read for real - the name, the files and their sizes, the
' pieces, the info hash, the trackers - and the bit fields that say which pieces are here.
Imports System.Security.Cryptography
Imports MonoTorrent.BEncoding

Namespace MonoTorrent

    ''' <summary>How much a file is wanted.</summary>
    Public Enum Priority
        ''' <summary>Not fetched, and its pieces are not asked for.</summary>
        DoNotDownload = 0
        ''' <summary>Left alone for now; not fetched while it stays so.</summary>
        Skip = 1
        ''' <summary>
        ''' This stub's Priority has only DoNotDownload, Skip and Normal. MonoTorrent's enum has no
        ''' Skip member and offers further levels instead, such as Lowest, Low, High and Highest, so
        ''' code that sets those levels has nothing to pick from here.
        ''' </summary>
        Normal = 4
    End Enum

    ''' <summary>One hash of a torrent: SHA-1 of its info for v1, SHA-256 for v2.</summary>
    Public NotInheritable Class InfoHash
        Implements IEquatable(Of InfoHash)

        Private ReadOnly Bytes As Byte()

        Public Sub New(Bytes As Byte())
            If Bytes Is Nothing OrElse (Bytes.Length <> 20 AndAlso Bytes.Length <> 32) Then Throw New ArgumentException("An info hash is 20 or 32 bytes long.")
            Me.Bytes = CType(Bytes.Clone(), Byte())
        End Sub

        Public Function ToHex() As String
            Return String.Concat(Bytes.Select(Function(B) B.ToString("X2")))
        End Function

        Public Overloads Function Equals(Other As InfoHash) As Boolean Implements IEquatable(Of InfoHash).Equals
            Return Other IsNot Nothing AndAlso Bytes.SequenceEqual(Other.Bytes)
        End Function

        Public Overrides Function Equals(Other As Object) As Boolean
            Return Equals(TryCast(Other, InfoHash))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return BitConverter.ToInt32(Bytes, 0)
        End Function

        Public Shared Operator =(A As InfoHash, B As InfoHash) As Boolean
            If A Is Nothing Then Return B Is Nothing
            Return A.Equals(B)
        End Operator

        Public Shared Operator <>(A As InfoHash, B As InfoHash) As Boolean
            Return Not A = B
        End Operator

        Public Overrides Function ToString() As String
            Return ToHex()
        End Function

    End Class

    ''' <summary>The v1 hash, the v2 hash, or both, of one torrent.</summary>
    Public NotInheritable Class InfoHashes

        Public ReadOnly Property V1 As InfoHash
        Public ReadOnly Property V2 As InfoHash

        Public Sub New(V1 As InfoHash, V2 As InfoHash)
            If V1 Is Nothing AndAlso V2 Is Nothing Then Throw New ArgumentException("A torrent has at least one hash.")
            Me.V1 = V1
            Me.V2 = V2
        End Sub

        Public ReadOnly Property V1OrV2 As InfoHash
            Get
                Return If(V1, V2)
            End Get
        End Property

        Public Overrides Function Equals(Other As Object) As Boolean
            Dim Them As InfoHashes = TryCast(Other, InfoHashes)
            Return Them IsNot Nothing AndAlso Them.V1 = V1 AndAlso Them.V2 = V2
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return V1OrV2.GetHashCode()
        End Function

    End Class

    ''' <summary>Which pieces are here, read only.</summary>
    Public Class ReadOnlyBitField

        Protected ReadOnly Bits As Boolean()

        Public Sub New(Length As Integer)
            Bits = New Boolean(Math.Max(0, Length) - 1) {}
        End Sub

        Public ReadOnly Property Length As Integer
            Get
                Return Bits.Length
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As Boolean
            Get
                Return Bits(Index)
            End Get
        End Property

        Public ReadOnly Property TrueCount As Integer
            Get
                Return Bits.Count(Function(B) B)
            End Get
        End Property

        ''' <summary>True when every piece is here; an empty field counts as whole.</summary>
        Public ReadOnly Property AllTrue As Boolean
            Get
                Return TrueCount = Bits.Length
            End Get
        End Property

        ''' <summary>How much is here, from 0 to 100.</summary>
        Public ReadOnly Property PercentComplete As Double
            Get
                Return If(Bits.Length = 0, 100.0, TrueCount * 100.0 / Bits.Length)
            End Get
        End Property

    End Class

    ''' <summary>Which pieces are here, as the engine keeps it.</summary>
    Public NotInheritable Class BitField
        Inherits ReadOnlyBitField

        Public Sub New(Length As Integer)
            MyBase.New(Length)
        End Sub

        Public Sub [Set](Index As Integer, Value As Boolean)
            Bits(Index) = Value
        End Sub

        ''' <summary>The bits, first piece in the high bit of the first byte.</summary>
        Friend Function ToBytes() As Byte()
            Dim Packed((Bits.Length + 7) \ 8 - 1) As Byte
            For I As Integer = 0 To Bits.Length - 1
                If Bits(I) Then Packed(I \ 8) = Packed(I \ 8) Or CByte(&H80 >> (I Mod 8))
            Next
            Return Packed
        End Function

        Friend Shared Function FromBytes(Packed As Byte(), Length As Integer) As BitField
            Dim Made As New BitField(Length)
            For I As Integer = 0 To Length - 1
                If I \ 8 < Packed.Length Then Made.Bits(I) = (Packed(I \ 8) And CByte(&H80 >> (I Mod 8))) <> 0
            Next
            Return Made
        End Function

    End Class

    ''' <summary>One file of a torrent.</summary>
    Public Interface ITorrentFile
        ''' <summary>Its path inside the torrent, parts joined by "/".</summary>
        ReadOnly Property Path As String
        ReadOnly Property Length As Long
        ReadOnly Property StartPieceIndex As Integer
        ReadOnly Property EndPieceIndex As Integer
    End Interface

    ''' <summary>One file of a torrent that the engine is fetching.</summary>
    Public Interface ITorrentManagerFile
        Inherits ITorrentFile
        ReadOnly Property BitField As ReadOnlyBitField
        ReadOnly Property DownloadCompleteFullPath As String
        ReadOnly Property DownloadIncompleteFullPath As String
        ReadOnly Property Priority As Priority
    End Interface

    Friend NotInheritable Class TorrentFile
        Implements ITorrentFile

        Public Sub New(Path As String, Length As Long, Offset As Long, PieceLength As Integer)
            Me.Path = Path
            Me.Length = Length
            Me.Offset = Offset
            StartPieceIndex = CInt(Offset \ PieceLength)
            ' An empty file sits at the piece where it starts.
            EndPieceIndex = If(Length = 0, StartPieceIndex, CInt((Offset + Length - 1) \ PieceLength))
        End Sub

        Public ReadOnly Property Path As String Implements ITorrentFile.Path
        Public ReadOnly Property Length As Long Implements ITorrentFile.Length
        Public ReadOnly Property StartPieceIndex As Integer Implements ITorrentFile.StartPieceIndex
        Public ReadOnly Property EndPieceIndex As Integer Implements ITorrentFile.EndPieceIndex
        ''' <summary>Where the file starts in the torrent's run of bytes.</summary>
        Public ReadOnly Property Offset As Long

    End Class

    ''' <summary>A torrent, read from a .torrent file or from its metadata.</summary>
    Public NotInheritable Class Torrent

        Public ReadOnly Property Name As String
        Public ReadOnly Property Files As IList(Of ITorrentFile)
        Public ReadOnly Property InfoHashes As InfoHashes
        Public ReadOnly Property PieceLength As Integer
        Public ReadOnly Property PieceCount As Integer
        Public ReadOnly Property IsPrivate As Boolean
        ''' <summary>The trackers, tier by tier.</summary>
        Friend ReadOnly Property AnnounceUrls As IList(Of IList(Of String))
        ''' <summary>The SHA-1 of every piece (v1), or Nothing for a torrent with none.</summary>
        Friend ReadOnly Property PieceHashes As Byte()

        Private Sub New(Name As String, Files As IList(Of ITorrentFile), Hashes As InfoHashes, PieceLength As Integer, PieceCount As Integer,
                        IsPrivate As Boolean, AnnounceUrls As IList(Of IList(Of String)), PieceHashes As Byte())
            Me.Name = Name
            Me.Files = Files
            InfoHashes = Hashes
            Me.PieceLength = PieceLength
            Me.PieceCount = PieceCount
            Me.IsPrivate = IsPrivate
            Me.AnnounceUrls = AnnounceUrls
            Me.PieceHashes = PieceHashes
        End Sub

        ''' <summary>Reads a .torrent file; False when it is not one.</summary>
        Public Shared Function TryLoad(Path As String, ByRef Loaded As Torrent) As Boolean
            Try
                Loaded = Load(IO.File.ReadAllBytes(Path))
                Return True
            Catch ex As Exception
                Loaded = Nothing
                Return False
            End Try
        End Function

        Public Shared Function Load(Data As Byte()) As Torrent
            Dim Whole As BEncodedDictionary = TryCast(BEncodedValue.Decode(Data), BEncodedDictionary)
            If Whole Is Nothing Then Throw New BEncodingException("A torrent is a dictionary.")
            Return Load(Whole)
        End Function

        ''' <summary>The torrent a dictionary holding "info" (and perhaps "announce") stands for.</summary>
        Public Shared Function Load(Whole As BEncodedDictionary) As Torrent
            Dim Info As BEncodedDictionary = Whole.Find(Of BEncodedDictionary)("info")
            If Info Is Nothing Then Throw New BEncodingException("A torrent has an info dictionary.")
            Dim InfoBytes As Byte() = Info.Bytes()

            Dim Name As String = If(Info.Find(Of BEncodedString)("name.utf-8"), Info.Find(Of BEncodedString)("name"))?.Text
            Dim PieceLength As Long = If(Info.Find(Of BEncodedNumber)("piece length")?.Number, 0L)
            If PieceLength <= 0 OrElse PieceLength > Integer.MaxValue Then Throw New BEncodingException("A torrent has a piece length.")
            Dim Pieces As BEncodedString = Info.Find(Of BEncodedString)("pieces")
            Dim MetaVersion As Long = If(Info.Find(Of BEncodedNumber)("meta version")?.Number, 1L)

            ' The files, in the order and with the offsets of the torrent's run of bytes.
            Dim Listed As New List(Of KeyValuePair(Of String, Long))()
            Dim Many As BEncodedList = Info.Find(Of BEncodedList)("files")
            Dim Single_ As BEncodedNumber = Info.Find(Of BEncodedNumber)("length")
            Dim Tree As BEncodedDictionary = Info.Find(Of BEncodedDictionary)("file tree")
            If Many IsNot Nothing Then
                For Each One As BEncodedDictionary In Many.Values.OfType(Of BEncodedDictionary)()
                    Dim Parts As BEncodedList = If(One.Find(Of BEncodedList)("path.utf-8"), One.Find(Of BEncodedList)("path"))
                    If Parts Is Nothing Then Throw New BEncodingException("A file of the torrent has no path.")
                    Dim Where As String = String.Join("/", Parts.Values.OfType(Of BEncodedString)().Select(Function(P) P.Text))
                    ' Padding files only fill out pieces; they are no files of the torrent.
                    Dim Attributes As String = If(One.Find(Of BEncodedString)("attr")?.Text, "")
                    Dim Size As Long = If(One.Find(Of BEncodedNumber)("length")?.Number, 0L)
                    Listed.Add(New KeyValuePair(Of String, Long)(If(Attributes.Contains("p"), Nothing, Where), Size))
                Next
            ElseIf Single_ IsNot Nothing Then
                Listed.Add(New KeyValuePair(Of String, Long)(Name, Single_.Number))
            ElseIf Tree IsNot Nothing Then
                WalkTree(Tree, "", Listed)
            Else
                Throw New BEncodingException("A torrent lists its files.")
            End If

            Dim Files As New List(Of ITorrentFile)()
            Dim Offset As Long = 0
            For Each One As KeyValuePair(Of String, Long) In Listed
                If One.Key IsNot Nothing Then Files.Add(New TorrentFile(One.Key, One.Value, Offset, CInt(PieceLength)))
                Offset += One.Value
                ' A v2 torrent starts every file on a piece of its own.
                If Many Is Nothing AndAlso Single_ Is Nothing AndAlso Offset Mod PieceLength <> 0 Then Offset += PieceLength - Offset Mod PieceLength
            Next
            Dim PieceCount As Integer = If(Pieces IsNot Nothing, Pieces.TextBytes.Length \ 20, CInt((Offset + PieceLength - 1) \ PieceLength))

            Dim V1 As InfoHash = Nothing, V2 As InfoHash = Nothing
            If Pieces IsNot Nothing Then
                Using Sha As SHA1 = SHA1.Create()
                    V1 = New InfoHash(Sha.ComputeHash(InfoBytes))
                End Using
            End If
            If MetaVersion = 2 Then
                Using Sha As SHA256 = SHA256.Create()
                    V2 = New InfoHash(Sha.ComputeHash(InfoBytes))
                End Using
            End If

            Dim Announces As New List(Of IList(Of String))()
            Dim Tiers As BEncodedList = Whole.Find(Of BEncodedList)("announce-list")
            If Tiers IsNot Nothing Then
                For Each Tier As BEncodedList In Tiers.Values.OfType(Of BEncodedList)()
                    Dim Urls As List(Of String) = Tier.Values.OfType(Of BEncodedString)().Select(Function(U) U.Text).Where(Function(U) U <> "").ToList()
                    If Urls.Count > 0 Then Announces.Add(Urls)
                Next
            End If
            Dim Announce As String = Whole.Find(Of BEncodedString)("announce")?.Text
            If Announces.Count = 0 AndAlso Not String.IsNullOrEmpty(Announce) Then Announces.Add(New List(Of String) From {Announce})

            Dim IsPrivate As Boolean = If(Info.Find(Of BEncodedNumber)("private")?.Number, 0L) = 1
            Return New Torrent(If(Name, ""), Files.AsReadOnly(), New InfoHashes(V1, V2), CInt(PieceLength), PieceCount,
                               IsPrivate, Announces, Pieces?.TextBytes)
        End Function

        ' A v2 file tree: every leaf is a dictionary keyed "" that holds the file's length.
        Private Shared Sub WalkTree(Node As BEncodedDictionary, Above As String, Listed As List(Of KeyValuePair(Of String, Long)))
            For Each Key As BEncodedString In Node.Keys.OrderBy(Function(K) K.Text, StringComparer.Ordinal)
                Dim Inner As BEncodedDictionary = TryCast(Node(Key), BEncodedDictionary)
                If Inner Is Nothing Then Continue For
                Dim Where As String = If(Above = "", Key.Text, Above & "/" & Key.Text)
                Dim Leaf As BEncodedDictionary = Inner.Find(Of BEncodedDictionary)("")
                If Leaf IsNot Nothing Then
                    Listed.Add(New KeyValuePair(Of String, Long)(Where, If(Leaf.Find(Of BEncodedNumber)("length")?.Number, 0L)))
                Else
                    WalkTree(Inner, Where, Listed)
                End If
            Next
        End Sub

    End Class

    ''' <summary>A magnet link, read for real: its hashes, name and trackers.</summary>
    Public NotInheritable Class MagnetLink

        Public ReadOnly Property InfoHashes As InfoHashes
        Public ReadOnly Property Name As String
        Public ReadOnly Property AnnounceUrls As IList(Of String)

        Private Sub New(Hashes As InfoHashes, Name As String, Trackers As IList(Of String))
            InfoHashes = Hashes
            Me.Name = Name
            AnnounceUrls = Trackers
        End Sub

        ''' <summary>Reads a magnet link; throws FormatException when it is not one.</summary>
        Public Shared Function Parse(Link As String) As MagnetLink
            If Link Is Nothing OrElse Not Link.StartsWith("magnet:?", StringComparison.OrdinalIgnoreCase) Then Throw New FormatException("A magnet link starts with magnet:?.")
            Dim V1 As InfoHash = Nothing, V2 As InfoHash = Nothing
            Dim Name As String = Nothing
            Dim Trackers As New List(Of String)()
            For Each Pair As String In Link.Substring(8).Split("&"c)
                Dim Equal As Integer = Pair.IndexOf("="c)
                If Equal <= 0 Then Continue For
                Dim Key As String = Pair.Substring(0, Equal).ToLowerInvariant()
                Dim Value As String = Uri.UnescapeDataString(Pair.Substring(Equal + 1).Replace("+"c, " "c))
                ' Keys may carry a number, as xt.1 and tr.2.
                If Key.Contains("."c) Then Key = Key.Substring(0, Key.IndexOf("."c))
                ' Only xt, dn and tr are read here, and every other key, such as xl and ws, is
                ' dropped. MonoTorrent's MagnetLink also takes the size from xl and the web seeds
                ' from ws.
                Select Case Key
                    Case "xt"
                        If Value.StartsWith("urn:btih:", StringComparison.OrdinalIgnoreCase) Then
                            Dim Text As String = Value.Substring(9)
                            V1 = New InfoHash(If(Text.Length = 32, FromBase32(Text), FromHex(Text)))
                        ElseIf Value.StartsWith("urn:btmh:1220", StringComparison.OrdinalIgnoreCase) Then
                            ' A multihash: 12 names SHA-256 and 20 its length of 32 bytes.
                            V2 = New InfoHash(FromHex(Value.Substring(13)))
                        End If
                    Case "dn"
                        Name = Value
                    Case "tr"
                        If Not Trackers.Contains(Value) Then Trackers.Add(Value)
                End Select
            Next
            If V1 Is Nothing AndAlso V2 Is Nothing Then Throw New FormatException("A magnet link names its torrent's hash (xt=urn:btih:...).")
            Return New MagnetLink(New InfoHashes(V1, V2), Name, Trackers.AsReadOnly())
        End Function

        Private Shared Function FromHex(Text As String) As Byte()
            If Text.Length Mod 2 <> 0 Then Throw New FormatException("A hash in hex has an even length.")
            Dim Bytes(Text.Length \ 2 - 1) As Byte
            For I As Integer = 0 To Bytes.Length - 1
                Bytes(I) = Convert.ToByte(Text.Substring(I * 2, 2), 16)
            Next
            Return Bytes
        End Function

        Private Shared Function FromBase32(Text As String) As Byte()
            Const Alphabet As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567"
            Dim Bytes As New List(Of Byte)()
            Dim Buffer As Integer = 0, Held As Integer = 0
            For Each C As Char In Text.ToUpperInvariant()
                Dim Value As Integer = Alphabet.IndexOf(C)
                If Value < 0 Then Throw New FormatException("A hash in base 32 uses A to Z and 2 to 7.")
                Buffer = (Buffer << 5) Or Value
                Held += 5
                If Held >= 8 Then
                    Held -= 8
                    Bytes.Add(CByte((Buffer >> Held) And &HFF))
                End If
            Next
            Return Bytes.ToArray()
        End Function

    End Class

    ''' <summary>Where a peer may be reached.</summary>
    Public NotInheritable Class PeerInfo

        Public ReadOnly Property ConnectionUri As Uri

        Public Sub New(ConnectionUri As Uri)
            Me.ConnectionUri = ConnectionUri
        End Sub

    End Class

End Namespace
