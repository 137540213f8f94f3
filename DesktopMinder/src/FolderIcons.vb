Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text
Imports FenreVel
Imports SharpCompress.Archives
Imports System.Runtime.InteropServices

''' <summary>
''' Gives the Mail folders and basket shortcuts real icons, from the same set as the theme's
''' icons, coloured to match the theme's text colour (so a Contrasted theme gets a contrasted
''' folder). Mailbox icons are single-coloured images; the set also has a coloured icon for each
''' basket.
''' </summary>
Partial Public NotInheritable Class FolderIcons

    ''' <summary>
    ''' These names are looked up both in the icon library and in the theme, so a theme's icon must
    ''' use the same name.
    ''' </summary>
    Public Const MailboxIcon As String = "Emailbox"    'a mailbox for the mail itself
    Public Const PlannerIcon As String = "Planner"     'a Planner page - the Tasks and Calendar folders
    Public Const MailFolderIcon As String = "Mail"     'a folder that holds mail
    Public Const ContactsIcon As String = "Contacts"   'the Contacts folder
    Public Const CalendarsIcon As String = "Calendars" 'the Calendars folder - it holds the calendars

    <DllImport("shell32.dll", EntryPoint:="ExtractIconEx", CharSet:=CharSet.Unicode)>
    Private Shared Function ExtractIconEx(FullPath As String, Which As Integer, ByRef Big As IntPtr, ByRef Little As IntPtr, HowMany As UInteger) As UInteger
    End Function

    <DllImport("user32.dll", EntryPoint:="DestroyIcon")>
    Private Shared Function DestroyIcon(Handle As IntPtr) As Boolean
    End Function

    <DllImport("shell32.dll", EntryPoint:="SHDefExtractIcon", CharSet:=CharSet.Unicode)>
    Private Shared Function SHDefExtractIcon(pszIconFile As String, iIndex As Integer, uFlags As UInteger, ByRef phiconLarge As IntPtr, ByRef phiconSmall As IntPtr, nIconSize As UInteger) As Integer
    End Function

    ''' <summary>
    ''' Everything here is shared, so nothing makes an instance.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Every folder's icon: its own if its desktop.ini names an icon, or it has a Folder.ico or
    ''' Cover.ico, else the theme's icon that stands for a folder - a mailbox for the mail itself, a
    ''' Planner page for the Tasks and Calendar of a mailbox, a folder for a folder that holds mail,
    ''' a contact card for a contacts folder or a contacts book, a calendars icon for the Calendars
    ''' folder, and a basket for a folder the PC puts mail into - else nothing.
    ''' </summary>
    Public Shared Function CustomFor(FolderPath As String, Small As Boolean) As Image
        ' A small icon is 16 pixels a side, any other 32.
        Return CustomFor(FolderPath, If(Small, 16, 32))
    End Function

    Public Shared Function CustomFor(FolderPath As String, Side As Integer) As Image
        Try
            ' A blank path or a folder that isn't there gives no icon rather than an error.
            If String.IsNullOrWhiteSpace(FolderPath) Then Return Nothing
            If Not Directory.Exists(FolderPath) Then Return Nothing
            Dim named As String = ""
            Dim index As Integer = 0
            ' With no desktop.ini, or one that names no icon to be found, the folder takes the
            ' theme's icon for its kind.
            If Not Asked(FolderPath, named, index) Then Return Standard(FolderPath, Side)
            ' The index is the one desktop.ini gave, or 0 when it gave none or not a number.
            Return Drawn(named, index, Side)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The icon for an ordinary folder, when it names no icon, in step with the theme: a mailbox, a
    ''' Planner page, a basket, a folder that holds mail, a contacts folder or book, or a calendars
    ''' folder - else nothing, and the folder stays plain.
    ''' </summary>
    Private Shared Function Standard(FolderPath As String, Side As Integer) As Image
        Try
            Dim named As String = ""
            ' The first test that matches wins, so a folder that is both a mailbox and a mail
            ' folder shows a mailbox; baskets are only looked for when none of these match.
            If Mailboxes.IsMailbox(FolderPath) Then
                named = MailboxIcon
            ElseIf Mailboxes.IsPimFolder(FolderPath) Then
                named = PlannerIcon
            ElseIf Mailboxes.IsMailFolder(FolderPath) Then
                named = MailFolderIcon
            ElseIf Mailboxes.IsContactsFolder(FolderPath) OrElse ContactList.IsBookFolder(FolderPath) Then
                named = ContactsIcon
            ElseIf Mailboxes.IsCalendarsFolder(FolderPath) Then
                named = CalendarsIcon
            Else
                Dim basket As MailBasket? = Mailboxes.BasketOf(FolderPath)
                ' Nothing from BasketOf, or a basket BasketIcon has no name for, leaves the name
                ' empty and the folder plain.
                If basket IsNot Nothing Then named = BasketIcon(basket.Value)
            End If
            If named = "" Then Return Nothing
            Dim ours As String = IconLibrary.Named(named)
            'the theme's icon of that name, when it has one
            Dim themed As Image = ThemedPicture(named, ours, Side)
            If themed IsNot Nothing Then Return themed
            If ours = "" Then Return Nothing    'not an icon we know
            Return Chosen(ours, Side)           'else the icon file itself
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The theme's own icon for a folder of the named kind, or Nothing: when no kind is named, or
    ''' its icon is one that wasn't shipped with the program - not for a theme to colour.
    ''' </summary>
    Public Shared Function ThemedPicture(Named As String, Ours As String, Side As Integer) As Image
        If Named = "" Then Return Nothing
        ' An icon that wasn't shipped keeps its own colours, so the theme isn't asked to recolour
        ' it.
        If Ours <> "" AndAlso Not IconLibrary.IsShipped(Ours) Then Return Nothing
        Return AppTheme.IconPicture(Named, Side)
    End Function

    ''' <summary>The icon name that stands for a basket.</summary>
    Public Shared Function BasketIcon(Which As MailBasket) As String
        Select Case Which
            Case MailBasket.Inbox : Return "Inbox"
            Case MailBasket.Unknown : Return "Unknown"
            Case MailBasket.Sent : Return "Sent"
            Case MailBasket.Outbox : Return "Outbox"
            Case MailBasket.Spam : Return "Spam"
            Case MailBasket.Drafts : Return "Drafts"
            Case MailBasket.Newsletters : Return "Newsletters"
            ' A basket added later with no case here gets no icon.
            Case Else : Return ""
        End Select
    End Function

    'What a folder's desktop.ini asks of a folder: the icon it gives - and the number the file
    'gives it, if any. Nothing of its own: False.
    Private Shared Function Asked(FolderPath As String, ByRef Named As String, ByRef Which As Integer) As Boolean
        Dim Config As String = Path.Combine(FolderPath, "desktop.ini")
        If Not File.Exists(Config) Then Return False
        Dim Resource As String = ""
        Dim IconFile As String = ""
        Dim IconIndex As String = ""
        ' A file with a byte-order mark is read by the mark; one without is read as UTF-8, which
        ' is Encoding.Default in .NET.
        For Each Line In File.ReadAllLines(Config, Encoding.Default)
            Dim Trimmed As String = Line.Trim
            Dim Split As Integer = Trimmed.IndexOf("="c)
            ' A line with no "=" or nothing before it, such as a section header, is passed over.
            ' Keys count from any section, and a later line overrides an earlier one.
            If Split > 0 Then
                Dim Key As String = Trimmed.Substring(0, Split).Trim
                Dim Value As String = Trimmed.Substring(Split + 1).Trim
                If Key.Equals("IconResource", StringComparison.OrdinalIgnoreCase) Then Resource = Value
                If Key.Equals("IconFile", StringComparison.OrdinalIgnoreCase) Then IconFile = Value
                If Key.Equals("IconIndex", StringComparison.OrdinalIgnoreCase) Then IconIndex = Value
            End If
        Next
        ' IconResource wins over IconFile and IconIndex when both are given.
        If Resource <> "" Then
            ' The last comma splits the file from the number, so a path that holds commas keeps
            ' them: "C:\a,b\x.ico,-3" gives "C:\a,b\x.ico" and -3.
            Dim comma As Integer = Resource.LastIndexOf(","c)
            If comma > 0 Then
                Named = Resource.Substring(0, comma).Trim
                ' A number that won't parse leaves Which at 0.
                Integer.TryParse(Resource.Substring(comma + 1).Trim, Which)
            Else
                Named = Resource
            End If
        ElseIf IconFile <> "" Then
            Named = IconFile
            Integer.TryParse(IconIndex, Which)
        End If
        ' A key present with an empty value counts as no icon asked for.
        If Named = "" Then Return False
        Named = Settled(FolderPath, Named)
        Return Named <> ""
    End Function

    'Where the icon the folder's desktop.ini asked for really is. Give it a path, look for it
    'beside the folder, then the usual names a folder icon goes by. Nothing if there isn't one.
    Private Shared Function Settled(FolderPath As String, Named As String) As String
        ' Quotes round the name are dropped and %VARIABLES% expanded before the file is looked
        ' for.
        Dim Value As String = Environment.ExpandEnvironmentVariables(Named.Trim(""""c))
        ' A relative name is taken from the folder itself: "icons\x.ico" becomes
        ' FolderPath\icons\x.ico.
        If Not Path.IsPathRooted(Value) Then Value = Path.Combine(FolderPath, Value)
        If File.Exists(Value) Then Return Value
        'From here on, a folder's *own* icon only - nothing is looked for in a parent folder, or
        'every sub-folder would wear its parent's icon.
        Dim Candidates As New List(Of String)
        'the icon the folder's desktop.ini names by hand...
        Try
            ' Only the file's bare name is kept, so "..\icons\x.ico" is looked for as x.ico in
            ' this folder.
            Dim name As String = Path.GetFileName(Value)
            If name <> "" Then Candidates.Add(name)
        Catch
        End Try
        'then the ones a folder's own icon most commonly goes by: Folder.ico, then Cover.ico
        If Not Candidates.Contains("Folder.ico", StringComparer.OrdinalIgnoreCase) Then Candidates.Add("Folder.ico")
        If Not Candidates.Contains("Cover.ico", StringComparer.OrdinalIgnoreCase) Then Candidates.Add("Cover.ico")
        For Each Candidate In Candidates
            ' The local Path hides System.IO.Path, so the call needs its full name.
            Dim Path As String = System.IO.Path.Combine(FolderPath, Candidate)
            If File.Exists(Path) Then Return Path
        Next
        Return ""   'this folder has no icon of its own
    End Function

    'Reads an icon file at the size wanted: picks the entry that fits best, rebuilds a file that
    'holds only it, reads that and fits the picture to the side asked for.
    Private Shared Function Chosen(Where As String, Side As Integer) As Image
        Try
            Dim Raw As Byte() = File.ReadAllBytes(Where)
            Dim Picked As Entry_ = Pick(Raw, Side)
            ' Length 0 means Pick found no valid entry, or the file isn't an icon file; an Icon
            ' that can't be read throws, and that ends in Nothing.
            If Picked.Length <= 0 Then
                'no usable entry found - let the icon reader pick the size itself
                Using Got As New Icon(Where, Side, Side)
                    Return Got.ToBitmap
                End Using
            End If
            Dim Read As Image = Alone(Raw, Picked)
            If Read Is Nothing Then Return Nothing
            Return Fitted(Read, Side)
        Catch
            Return Nothing
        End Try
    End Function

    'How much picture an icon of this side carries - the standard Windows steps: small, large,
    'extra-large and jumbo.
    Private Shared Function Tier(Side As Integer) As Integer
        ' For example, a side of 20 wants the 32 tier and a side of 64 the 256 tier.
        If Side <= 16 Then Return 16
        If Side <= 32 Then Return 32
        If Side <= 48 Then Return 48
        Return 256
    End Function

    'Finds the entry for the size wanted: the smallest that's at least the wanted tier, else the
    'biggest there is. A 0 in the file stands for 256 pixels.
    Private Shared Function Pick(Raw As Byte(), Wanted As Integer) As Entry_
        Dim Need As Integer = Tier(Wanted)
        Dim Best As New Entry_
        ' The file starts with a 6-byte header: a reserved word, the type, then the entry count.
        If Raw.Length < 6 Then Return Best
        ' A type other than 1, such as a cursor file's 2, gives no entry.
        If BitConverter.ToUInt16(Raw, 2) <> 1 Then Return Best
        Dim Count As Integer = BitConverter.ToUInt16(Raw, 4)
        For N = 0 To Count - 1
            ' Each entry is 16 bytes after the header, so the third entry starts at byte 38.
            Dim At As Integer = 6 + N * 16
            If At + 16 > Raw.Length Then Exit For
            ' Only the width byte decides the size; the height byte is never read.
            Dim Side As Integer = If(Raw(At) = 0, 256, Raw(At))
            Dim Found As New Entry_
            Found.Side = Side
            ' Within an entry, byte 2 is the colour count, 4 the planes, 6 the bits, 8 the data
            ' length and 12 the data offset.
            Found.Length = BitConverter.ToInt32(Raw, At + 8)
            Found.At = BitConverter.ToInt32(Raw, At + 12)
            Found.Colors = Raw(At + 2)
            Found.Planes = BitConverter.ToInt16(Raw, At + 4)
            Found.Bits = BitConverter.ToInt16(Raw, At + 6)
            ' An entry whose data would run past the end of the file is skipped, so a count larger
            ' than the file can't read outside it.
            If Found.Length <= 0 OrElse Found.At <= 0 OrElse Found.At + Found.Length > Raw.Length Then Continue For
            If Best.Length <= 0 Then
                Best = Found
                Continue For
            End If
            ' With 32 wanted, entries of 16, 48 and 256 give 48; with 256 wanted, entries of 16
            ' and 48 give 48.
            Dim BestBig As Boolean = Best.Side >= Need
            Dim FoundBig As Boolean = Found.Side >= Need
            If FoundBig AndAlso Not BestBig Then
                Best = Found
            ElseIf FoundBig AndAlso BestBig Then
                ' An entry the same size as the best one never replaces it, so the first one
                ' listed at that size is kept.
                If Found.Side < Best.Side Then Best = Found
            ElseIf Not FoundBig AndAlso Not BestBig Then
                If Found.Side > Best.Side Then Best = Found
            End If
        Next
        Return Best
    End Function

    'Rebuilds a little icon file around the one entry picked, with its own header - a 256-pixel
    'side is written as 0, the way Windows means it - and reads the picture from it.
    Private Shared Function Alone(Raw As Byte(), Only As Entry_) As Image
        Using Little As New MemoryStream
            Using Writer As New BinaryWriter(Little)
                ' The header is reserved 0, type 1 and a count of 1, followed by one 16-byte
                ' entry.
                Writer.Write(CShort(0))
                Writer.Write(CShort(1))
                Writer.Write(CShort(1))
                Writer.Write(CByte(If(Only.Side >= 256, 0, Only.Side)))
                Writer.Write(CByte(If(Only.Side >= 256, 0, Only.Side)))
                Writer.Write(Only.Colors)
                Writer.Write(CByte(0))
                ' Zero planes or bits are written as 1 and 32, so the one entry never claims none.
                Writer.Write(If(Only.Planes = 0, CShort(1), Only.Planes))
                Writer.Write(If(Only.Bits = 0, CShort(32), Only.Bits))
                Writer.Write(Only.Length)
                ' The data starts at byte 22, straight after the 6-byte header and the one 16-byte
                ' entry.
                Writer.Write(22)
                Writer.Write(Raw, Only.At, Only.Length)
                Writer.Flush()
                ' FenreVel reads the one entry: a picture kept as PNG as it is (Mono's Icon reads
                ' none), any other through an icon, as a picture that outlives the stream.
                Return FenreVel.Favicons.Largest(Little.ToArray())
            End Using
        End Using
    End Function

    'Shrinks a picture read from an icon file onto a square of the side asked for; one that's
    'no bigger is left as it is.
    Private Shared Function Fitted(Picture As Image, Side As Integer) As Image
        ' Only the width is compared, and a smaller picture is never enlarged.
        If Picture.Width <= Side Then Return Picture
        Try
            Dim Squared As New Bitmap(Side, Side)
            Using G As Graphics = Graphics.FromImage(Squared)
                G.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                G.DrawImage(Picture, 0, 0, Side, Side)
            End Using
            ' A picture passed in becomes Fitted's to keep: it is disposed once the copy is made,
            ' or returned as it is when drawing fails.
            Picture.Dispose()
            Return Squared
        Catch
            Return Picture
        End Try
    End Function

    'An icon in an icon file - just the fields needed to rebuild a file around it
    Private Structure Entry_
        Public Side As Integer
        ''' <summary>
        ''' Length 0 or less marks "no entry"; Pick and Chosen rely on it.
        ''' </summary>
        Public Length As Integer
        Public At As Integer
        Public Colors As Byte
        Public Planes As Short
        Public Bits As Short
    End Structure

    ''' <summary>
    ''' The picture an icon location names - "file,index" or a bare file - at about Side pixels:
    ''' see Drawn. Nothing when there is none to be had.
    ''' </summary>
    Public Shared Function Pictured(Spec As String, Side As Integer) As Image
        If String.IsNullOrWhiteSpace(Spec) Then Return Nothing
        Dim Named As String = Spec.Trim()
        Dim Index As Integer = 0
        Dim Comma As Integer = Named.LastIndexOf(","c)
        If Comma > 0 AndAlso Integer.TryParse(Named.Substring(Comma + 1).Trim(), Index) Then Named = Named.Substring(0, Comma)
        Return Drawn(Environment.ExpandEnvironmentVariables(Named.Trim().Trim(""""c)), Index, Side)
    End Function

    ''' <summary>
    ''' The icon a file holds at about Side pixels: an icon file's own picture nearest the side, a
    ''' picture file shrunk to it, else the Which-th icon of a program or library (a negative Which
    ''' names the icon's resource), drawn by the shell. Nothing when the file is missing or gives
    ''' no icon (as where the shell is not there).
    ''' </summary>
    Private Shared Function Drawn(Named As String, Which As Integer, Side As Integer) As Image
        Try
            If String.IsNullOrEmpty(Named) OrElse Not File.Exists(Named) Then Return Nothing
            Select Case Path.GetExtension(Named).ToLowerInvariant()
                Case ".ico"
                    Return Chosen(Named, Side)
                Case ".png", ".bmp", ".gif", ".jpg", ".jpeg"
                    Using Read As Image = Image.FromFile(Named)
                        Return Fitted(New Bitmap(Read), Side)
                    End Using
            End Select
            Dim FromCode As Image = ProgramIcons.Pictured(Named, Which, Side)
            If FromCode IsNot Nothing Then Return FromCode
            Dim Big As IntPtr = IntPtr.Zero, Little As IntPtr = IntPtr.Zero
            ' The large size asked for in the low word, the small in the high word.
            If SHDefExtractIcon(Named, Which, 0UI, Big, Little, CUInt(Side) Or (16UI << 16)) <> 0 OrElse Big = IntPtr.Zero Then
                ExtractIconEx(Named, Which, Big, Little, 1UI)
            End If
            Dim Wanted As IntPtr = If(Side <= 16 AndAlso Little <> IntPtr.Zero, Little, Big)
            Try
                If Wanted = IntPtr.Zero Then Return Nothing
                Using Got As Icon = Icon.FromHandle(Wanted)
                    Using Shown As Bitmap = Got.ToBitmap()
                        Return Fitted(New Bitmap(Shown), Side)
                    End Using
                End Using
            Finally
                If Big <> IntPtr.Zero Then DestroyIcon(Big)
                If Little <> IntPtr.Zero Then DestroyIcon(Little)
            End Try
        Catch
            Return Nothing
        End Try
    End Function

End Class
