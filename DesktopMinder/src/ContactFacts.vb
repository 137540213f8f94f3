Imports FenreVel

''' <summary>
'''  The small facts of a contact card - File As, Categories, the main phone and mail,
'''  the Organization and whether it carries a photo - read off the card and held so a
'''  redraw never opens a vCard again. The facts of each card are kept by path and
'''  reused for as long as the file is unchanged. It also offers the optional folder
'''  columns keyed by these facts, and the card's photo cut to a square on demand.
'''  A card that is gone or cannot be read yields nothing and the columns sit blank.
''' </summary>
Public NotInheritable Class ContactFacts

    Private Sub New()
    End Sub

    Private Sub New(ByVal Card As Contact)
        _Name = Card.DisplayName
        _SortName = Card.SortName
        _Categories = Card.CategoryList
        _Phone = Card.MainPhone
        _Email = Card.MainEmail
        _Organization = Card.Organization.Trim
        ' An empty byte array counts as no photo.
        _HasPhoto = (Card.PhotoBytes IsNot Nothing) AndAlso (Card.PhotoBytes.Length > 0)
        _PhotoOnWeb = ContactList.PhotoIsWeb(Card)
    End Sub

    ' The blank facts given for a path with no card behind it.
    Private Shared ReadOnly Empty As New ContactFacts

    Public ReadOnly Property Name As String = ""
    Public ReadOnly Property SortName As String = ""
    Public ReadOnly Property Categories As String = ""
    Public ReadOnly Property Phone As String = ""
    Public ReadOnly Property Email As String = ""
    Public ReadOnly Property Organization As String = ""

    ' True when the contact is tagged with the named category, without regard to case.
    Public Function InCategory(ByVal Name As String) As Boolean
        If String.IsNullOrWhiteSpace(Name) Then Return False
        ' Both the tags and the name are trimmed, so spaces after commas do not matter.
        Return Categories.Split(","c).Any(Function(C) C.Trim.Equals(Name.Trim, StringComparison.CurrentCultureIgnoreCase))
    End Function

    ' Every category name held by at least one contact in the book, each once, in name
    ' order without regard to case.
    Public Shared Function CategoryNamesIn(ByVal BookPath As String) As List(Of String)
        Dim Names As New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
        Try
            For Each Path In ContactList.EveryCardFile(BookPath)
                For Each Name As String In Of_(Path).Categories.Split(","c)
                    Dim Tag = Name.Trim
                    ' When a name is spelt in more than one case, the first spelling met is the
                    ' one kept.
                    If Tag <> "" AndAlso Not Names.ContainsKey(Tag) Then Names(Tag) = Tag
                Next
            Next
        Catch ex As Exception

        End Try
        Return Names.Values.OrderBy(Function(N) N, StringComparer.CurrentCultureIgnoreCase).ToList
    End Function

    ' True where the card carries an embedded photo. False for a path with no card
    ' behind it.
    Public ReadOnly Property HasPhoto As Boolean = False
    ' True where the card gives its photo as a Web address.
    Public ReadOnly Property PhotoOnWeb As Boolean = False

    Private Structure Held
        Public Facts As ContactFacts
        Public Written As Date
        Public Length As Long
    End Structure

    ''' <summary>
    ''' Paths that differ only in case share one entry.
    ''' </summary>
    Private Shared ReadOnly Known As New Dictionary(Of String, Held)(StringComparer.OrdinalIgnoreCase)
    Public Const MostKept As Integer = 20000

    ' The facts of a card, keyed by its path. The same facts for as long as the file
    ' keeps the same Modified time and size, so a card is read only when the file is
    ' new or has been altered - else the last one read is returned as is. When the
    ' file can no longer be read, the facts held before are returned instead.
    Public Shared Function Of_(ByVal FullPath As String) As ContactFacts
        If String.IsNullOrWhiteSpace(FullPath) Then Return Empty
        Dim Written As Date
        Dim Length As Long
        Try
            Dim Card As New IO.FileInfo(FullPath)
            If Not Card.Exists Then Return Empty
            Written = Card.LastWriteTimeUtc
            Length = Card.Length
        Catch ex As Exception
            Return Empty
        End Try
        Dim Stale As ContactFacts = Nothing
        SyncLock Known
            Dim Was As Held
            If Known.TryGetValue(FullPath, Was) Then
                ' Both the write time and the size must match; a change to either causes a fresh
                ' read.
                If Was.Written = Written AndAlso Was.Length = Length Then Return Was.Facts
                Stale = Was.Facts
            End If
        End SyncLock
        ' The lock is not held while the card is read, so two callers may both read the same file;
        ' the later store simply overwrites the earlier one.
        Dim Opened = ContactFacts.Opened(FullPath)
        ' Nothing means the read failed, so the facts held before are returned; a readable file
        ' with no card in it gives Empty, which is stored and kept until the file changes.
        If Opened Is Nothing Then Return If(Stale, Empty)
        SyncLock Known
            ' Once the table holds MostKept (20000) cards it is emptied whole rather than trimmed,
            ' so every card is read again on its next request.
            If Known.Count >= MostKept Then Known.Clear()
            Known(FullPath) = New Held With {.Facts = Opened, .Written = Written, .Length = Length}
        End SyncLock
        Return Opened
    End Function

    ' A card that is gone is to be read again, not kept from before.
    Public Shared Sub Forget(ByVal FullPath As String)
        If String.IsNullOrWhiteSpace(FullPath) Then Exit Sub
        SyncLock Known
            Known.Remove(FullPath)
        End SyncLock
    End Sub

    ' The facts read off a card on the disk, or Nothing where a card cannot be read.
    Private Shared Function Opened(ByVal FullPath As String) As ContactFacts
        Try
            Dim Cards = VCard.ReadFile(FullPath)
            If Cards.Count = 0 Then Return Empty
            Return New ContactFacts(Cards(0))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ' The face a contact card puts on - its embedded bytes, or Nothing where it puts
    ' none on.
    Public Shared Function PhotoOf(ByVal FullPath As String) As Byte()
        Try
            Dim Cards = VCard.ReadFile(FullPath)
            If Cards.Count = 0 Then Return Nothing
            Dim Face = Cards(0).PhotoBytes
            ' An empty byte array is given as Nothing, matching HasPhoto.
            Return If(Face Is Nothing OrElse Face.Length = 0, Nothing, Face)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ' The face of a contact card cut to a square Side pixels on a side - or Nothing
    ' for a contact with no photo. Made only when asked for, so the photo of every
    ' contact in a book is never drawn up front.
    Public Shared Function Portrait(ByVal FullPath As String, ByVal Side As Integer) As Bitmap
        Try
            Dim Face = PhotoOf(FullPath)
            If Face Is Nothing OrElse Side < 1 Then Return Nothing
            ' The image reads from the stream, so both are kept open until Squared has copied it
            ' into a new bitmap.
            Using Raw As New IO.MemoryStream(Face), Whole As Image = Image.FromStream(Raw)
                Return Squared(Whole, Side)
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ' The image scaled so that its smaller side fills a square Side pixels on a side,
    ' centred across and set at the top; what reaches beyond the square is cut off.
    Private Shared Function Squared(ByVal Whole As Image, ByVal Side As Integer) As Bitmap
        ' A 300 by 200 image with Side 100 gives Scale 0.5, so it is drawn at 150 by 100 from x =
        ' -25; 25 pixels are cut from each side. A tall image is cut only at the bottom.
        Dim Scale As Double = Side / CDbl(Math.Min(Whole.Width, Whole.Height))
        ' Math.Max keeps rounding from leaving a drawn side shorter than the square.
        Dim Width = Math.Max(Side, CInt(Whole.Width * Scale))
        Dim Height = Math.Max(Side, CInt(Whole.Height * Scale))
        Dim Square As New Bitmap(Side, Side, Imaging.PixelFormat.Format32bppArgb)
        Using G = Graphics.FromImage(Square)
            G.Clear(Color.Transparent)
            G.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            G.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            Using Eases As New Imaging.ImageAttributes
                ' Mirrored wrapping gives the bicubic filter real pixels past the image edge to
                ' sample, so no faint border is blended in.
                Eases.SetWrapMode(Drawing2D.WrapMode.TileFlipXY)
                G.DrawImage(Whole, New Rectangle((Side - Width) \ 2, 0, Width, Height), 0, 0, Whole.Width, Whole.Height, GraphicsUnit.Pixel, Eases)
            End Using
        End Using
        Return Square
    End Function

    ' The optional columns a contact folder may show, keyed by these spellings.
    Public Const FileAsKey As String = "ContactFileAs"
    Public Const CategoriesKey As String = "ContactCategories"
    Public Const PhoneKey As String = "ContactPhone"
    Public Const EmailKey As String = "ContactEmail"
    Public Const OrganizationKey As String = "ContactOrganization"

    ''' <summary>
    ''' Every cell calls Of_, so redraws are served from the table rather than by reading cards
    ''' again.
    ''' </summary>
    Public Shared Function Columns() As IEnumerable(Of FolderColumn)
        Return New FolderColumn() {
            FolderColumn.Read(FileAsKey, "File As", 10, HorizontalAlignment.Left, 160, False, Function(P) Of_(P).SortName, FileKind.Contact),
            FolderColumn.Read(CategoriesKey, "Categories", 12, HorizontalAlignment.Left, 150, False, Function(P) Of_(P).Categories, FileKind.Contact),
            FolderColumn.Read(PhoneKey, "Phone", 14, HorizontalAlignment.Left, 120, False, Function(P) Of_(P).Phone, FileKind.Contact),
            FolderColumn.Read(EmailKey, "Email", 16, HorizontalAlignment.Left, 200, False, Function(P) Of_(P).Email, FileKind.Contact),
            FolderColumn.Read(OrganizationKey, "Organization", 20, HorizontalAlignment.Left, 160, False, Function(P) Of_(P).Organization, FileKind.Contact)
        }
    End Function

End Class
