Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' The password book: every password held for the minder, in one file.
'''
''' The records are kept in one file, enciphered with AES-256 in GCM mode.
''' GCM puts a tag that proves the cipher has not been tampered with onto
''' every piece of cipher, so a damaged field shows as damaged instead of
''' handing back meaningless words.  The passphrase is stretched with
''' PBKDF2-SHA256, six hundred thousand turns, so the proving of a
''' passphrase is slow.
'''
''' The file holds one or more KEY records that carry the key for the
''' records, each one a way of getting back in: a passphrase, a Hello key,
''' a Windows key.  Only the passphrase key belongs to every machine; the
''' others name the one machine they were made on.
'''
''' To save, the file on the disk is read again; when it is not the one
''' read the last time, the changes found there are put with the records
''' here before the new file is written, so a change made on another
''' machine is not lost.
''' </summary>
Public NotInheritable Class PasswordBook
    Implements IDisposable

    Public Const Extension As String = ".dmpass"
    Public Const FileName As String = "Passwords.dmpass"
    ''' <summary>The fewest letters a passphrase may have to be taken.</summary>
    Public Const LeastPassphrase As Integer = 10

    Private Const FormatNumber As Integer = 1
    Private Const KeySize As Integer = 32
    Private Const NonceSize As Integer = 12
    Private Const TagSize As Integer = 16
    Private Const SaltSize As Integer = 16
    Private Const Rounds As Integer = 600000

    Public Const KindPassphrase As String = "Passphrase"
    Public Const KindHello As String = "Hello"
    Public Const KindWindows As String = "Windows"

    ''' <summary>One piece of cipher, with the nonce and the tag that go with it.</summary>
    Private NotInheritable Class Blob
        Public Nonce() As Byte
        Public Cipher() As Byte
        Public Tag() As Byte
    End Class

    ''' <summary>One road to the records; <see cref="Wrapped"/> is the file key shut away under the key that belongs to this road.</summary>
    Private NotInheritable Class Slot
        Public Kind As String = ""
        ''' <summary>Empty for the passphrase road; the name of a machine for one held on that machine alone.</summary>
        Public Machine As String = ""
        ''' <summary>The salt for a passphrase road; Nothing for a machine's road.</summary>
        Public Salt() As Byte = Nothing
        ''' <summary>The number of turns the passphrase is stretched for; zero for a machine's road.</summary>
        Public Turns As Integer = 0
        Public Wrapped As New Blob
        ''' <summary>When the road was last written, so the roads in two files can be put together.</summary>
        Public Changed As Date = Date.UtcNow

        ''' <summary>
        ''' Kind must match exactly, while the machine name ignores case.
        ''' </summary>
        Public Function Same(Other As Slot) As Boolean
            Return Kind = Other.Kind AndAlso
                   String.Equals(Machine, Other.Machine, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    ''' <summary>The sealed fields of one entry, the password and the notes, as they lie in the file.</summary>
    Private NotInheritable Class Closed
        Public Password As Blob = Nothing
        Public Notes As Blob = Nothing
    End Class

    Private _Path As String
    Private _Keys As New List(Of Slot)
    Private _Entries As New List(Of PasswordEntry)
    Private _Closed As New Dictionary(Of String, Closed)(StringComparer.Ordinal)
    Private _Gone As New Dictionary(Of String, Date)(StringComparer.Ordinal)
    ''' <summary>The machine roads taken away here, each with the time it was taken, so a merge does not bring them back.</summary>
    Private _KeysGone As New List(Of Slot)
    Private _FileKey() As Byte = Nothing
    Private _Unlocked As Boolean = False
    Private _Dirty As Boolean = False

    Private _Read As Boolean = False
    Private _ReadWhy As String = ""
    ''' <summary>
    ''' The hex SHA-256 of the file as last read or written; empty when there was no file.
    ''' </summary>
    Private _Seen As String = ""

    Private Sub New(FullPath As String)
        _Path = FullPath
    End Sub

    ''' <summary>The book at its place, locked; use <see cref="UnlockWith"/> to open it up.</summary>
    Public Shared Function Open(FullPath As String) As PasswordBook
        Dim Book As New PasswordBook(FullPath)
        Book.ReadDisk()
        Return Book
    End Function

    ''' <summary>Reads the file at its place into the book, still locked; a file that will not read leaves its reason to be shown and no records.</summary>
    Private Sub ReadDisk()
        ' Everything is cleared first so a second read leaves nothing behind from the one before.
        _Keys.Clear() : _Entries.Clear() : _Closed.Clear() : _Gone.Clear()
        _Read = False : _ReadWhy = "" : _Seen = ""
        Try
            If Not File.Exists(_Path) Then Return
            Dim Bytes() As Byte = File.ReadAllBytes(_Path)
            ' The hash is taken before the empty check and the parse, so even an empty or
            ' unreadable file is what a save compares against.
            _Seen = Fingerprint(Bytes)
            ' An empty file counts as no book: _Read stays False and there is no reason shown.
            If Bytes.Length = 0 Then Return
            If Not Parse(Bytes, _Keys, _Entries, _Closed, _Gone, _ReadWhy) Then
                ' A failed parse clears anything part-read, so the book shows no records instead
                ' of some of them.
                _Keys.Clear() : _Entries.Clear() : _Closed.Clear() : _Gone.Clear()
                Return
            End If
            _Read = True
        Catch Ex As Exception
            _ReadWhy = "The password file could not be read: " & Ex.Message
        End Try
    End Sub

    ''' <summary>A hash of the file as it is, so a save can spot when the file on the disk is not the one the book was read from.</summary>
    Private Shared Function Fingerprint(Bytes() As Byte) As String
        Return ToHexString(Sha256Data(Bytes))
    End Function

    ''' <summary>The keys and the records in one read of the shared file; what could not be read leaves a reason to be shown.</summary>
    Private Shared Function Parse(Bytes() As Byte, Keys As List(Of Slot),
                                  Entries As List(Of PasswordEntry),
                                  Shut As Dictionary(Of String, Closed),
                                  Gone As Dictionary(Of String, Date),
                                  ByRef Why As String) As Boolean
        Try
            Dim Doc As XDocument = XDocument.Parse(Encoding.UTF8.GetString(Bytes))
            Dim Root As XElement = Doc.Root
            If Root Is Nothing OrElse Root.Name.LocalName <> "PasswordBook" Then
                Why = "This is not a Desktop Minder password file." : Return False
            End If
            Dim Format As Integer = 0
            ' A missing or non-numeric Version becomes zero, and is refused like any other version
            ' that isn't this format.
            Integer.TryParse(If(CStr(Root.Attribute("Version")), ""), Format)
            If Format <> FormatNumber Then
                Why = "This password file was made by a newer Desktop Minder (format " & Format & ")." : Return False
            End If

            For Each KeyElement As XElement In Root.Elements("Keys").Elements("Key")
                Dim One As New Slot
                One.Kind = If(CStr(KeyElement.Attribute("Kind")), "")
                One.Machine = If(CStr(KeyElement.Attribute("Machine")), "")
                One.Salt = BytesOf(KeyElement.Attribute("Salt"))
                Integer.TryParse(If(CStr(KeyElement.Attribute("Rounds")), ""), One.Turns)
                One.Wrapped = BlobOf(KeyElement)
                One.Changed = DateOf(KeyElement.Attribute("Changed"))
                ' A key record with no Kind or no whole blob is dropped.
                If One.Kind <> "" AndAlso One.Wrapped IsNot Nothing Then Keys.Add(One)
            Next

            For Each EntryElement As XElement In Root.Elements("Entries").Elements("Entry")
                Dim Id As String = If(CStr(EntryElement.Attribute("Id")), "") : If Id = "" Then Continue For
                ' The first entry with a given id wins. Later ones with the same id are dropped,
                ' along with their sealed fields.
                If Entries.Any(Function(E) E.Id = Id) Then Continue For
                Entries.Add(New PasswordEntry With {
                    .Id = Id, .Site = If(CStr(EntryElement.Attribute("Site")), ""),
                    .Address = If(CStr(EntryElement.Attribute("Address")), ""),
                    .UserName = If(CStr(EntryElement.Attribute("UserName")), ""),
                    .Changed = DateOf(EntryElement.Attribute("Changed"))})
                Shut(Id) = New Closed With {
                    .Password = BlobOf(EntryElement.Element("Password")),
                    .Notes = BlobOf(EntryElement.Element("Notes"))}
            Next

            For Each GoneElement As XElement In Root.Elements("Removed").Elements("Gone")
                Dim Id As String = If(CStr(GoneElement.Attribute("Id")), "") : If Id = "" Then Continue For
                Gone(Id) = DateOf(GoneElement.Attribute("When"))
            Next

            Return True
        Catch
            Why = "The password file is damaged and could not be read." : Return False
        End Try
    End Function

    Private Shared Function BytesOf(Value As XAttribute) As Byte()
        Try
            Return If(Value Is Nothing, Nothing, Convert.FromBase64String(Value.Value))
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Function BlobOf(Holder As XElement) As Blob
        If Holder Is Nothing Then Return Nothing
        Dim Nonce() As Byte = BytesOf(Holder.Attribute("Nonce"))
        Dim Cipher() As Byte = BytesOf(Holder.Attribute("Cipher"))
        Dim Tag() As Byte = BytesOf(Holder.Attribute("Tag"))
        If Nonce Is Nothing OrElse Cipher Is Nothing OrElse Tag Is Nothing Then Return Nothing
        ' The nonce must be 12 bytes and the tag 16, the sizes Seal writes; anything else counts
        ' as missing. The cipher may be any length, even zero.
        If Nonce.Length <> NonceSize OrElse Tag.Length <> TagSize Then Return Nothing
        Return New Blob With {.Nonce = Nonce, .Cipher = Cipher, .Tag = Tag}
    End Function

    Private Shared Function DateOf(Value As XAttribute) As Date
        ' A missing or unreadable date gives Date's default, the first of January in year 1, which
        ' is older than every real time in a merge.
        Dim Result As Date = Nothing
        ' A stamp with no zone is taken as UTC, and one with a zone is moved to UTC.
        If Value IsNot Nothing AndAlso
           Date.TryParse(Value.Value, Globalization.CultureInfo.InvariantCulture,
                         Globalization.DateTimeStyles.AssumeUniversal Or
                         Globalization.DateTimeStyles.AdjustToUniversal, Result) Then Return Result
        Return Nothing
    End Function

    ''' <summary>The file this book answers to.</summary>
    Public ReadOnly Property FullPath As String
        Get
            Return _Path
        End Get
    End Property

    ''' <summary>Whether a book stands at this place.</summary>
    Public ReadOnly Property Exists As Boolean
        Get
            ' True only after a file has parsed or a save has written one; an absent or empty file
            ' gives False.
            Return _Read
        End Get
    End Property

    ''' <summary>Whether the book is a book that will not open, as opposed to the book not standing at all.
    ''' <see cref="WhyNot"/> gives the reason to be shown.</summary>
    Public ReadOnly Property ReadFailed As Boolean
        Get
            Return _ReadWhy <> ""
        End Get
    End Property

    ''' <summary>Why the book on the disk will not open; empty if it opened or stands at nothing.</summary>
    Public ReadOnly Property WhyNot As String
        Get
            Return _ReadWhy
        End Get
    End Property

    Public ReadOnly Property HasKeys As Boolean
        Get
            Return _Keys.Count > 0
        End Get
    End Property
    Public ReadOnly Property IsUnlocked As Boolean
        Get
            Return _Unlocked
        End Get
    End Property
    Public ReadOnly Property IsDirty As Boolean
        Get
            Return _Dirty
        End Get
    End Property

    ''' <summary>The entries in order of site, then user name; empty while the book stays locked.</summary>
    Public ReadOnly Property Entries As IReadOnlyList(Of PasswordEntry)
        Get
            ' A new list every call, but holding the book's own entry objects, not copies as Find
            ' gives.
            If Not _Unlocked Then Return Array.Empty(Of PasswordEntry)()
            Return _Entries.OrderBy(Function(E) E.Site, StringComparer.CurrentCultureIgnoreCase) _
                           .ThenBy(Function(E) E.UserName, StringComparer.CurrentCultureIgnoreCase).ToList()
        End Get
    End Property

    ''' <summary>The number of entries with a field that would not open.</summary>
    Public ReadOnly Property DamagedCount As Integer
        Get
            Return _Entries.Where(Function(E) E.Damaged).Count()
        End Get
    End Property

    ''' <summary>Whether the road for this kind of use, through this machine, stands in the book.</summary>
    Public Function HasMachineKey(Kind As String, Optional Machine As String = Nothing) As Boolean
        Return _Keys.Any(Function(K) K.Kind = Kind AndAlso
                         String.Equals(K.Machine, If(Machine, Environment.MachineName), StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>The book is made, with this passphrase as the way into it, and left open; it is written when it is saved.</summary>
    Public Function Start(Passphrase As String, ByRef Why As String) As Boolean
        Why = ""
        ' A book that already has any road is refused; ChangePassphrase changes it instead.
        If _Keys.Count > 0 Then
            Why = "This password file has a passphrase already." : Return False
        End If
        ' Refused so a new key is not made over a file that is there but would not read.
        If ReadFailed Then Why = _ReadWhy : Return False
        If Not GoodPassphrase(Passphrase, Why) Then Return False
        ' A fresh random 32-byte key for the records; only the roads hold it, each sealed under
        ' its own key.
        Dim FileKey() As Byte = RandomBytes(KeySize)
        _FileKey = FileKey
        _Keys.Add(PassphraseSlot(Passphrase, FileKey))
        _Unlocked = True
        _Dirty = True
        Return True
    End Function

    ''' <summary>Whether a passphrase is long enough to take.</summary>
    Public Shared Function GoodPassphrase(Passphrase As String, ByRef Why As String) As Boolean
        Why = ""
        ' The length is counted after trimming: "  abcdefgh  " counts as 8 and is refused.
        If String.IsNullOrWhiteSpace(Passphrase) OrElse Passphrase.Trim().Length < LeastPassphrase Then
            Why = "A passphrase needs at least " & LeastPassphrase &
                  " characters: a few words together are easiest to remember." : Return False
        End If
        Return True
    End Function

    Private Shared Function PassphraseSlot(Passphrase As String, FileKey() As Byte) As Slot
        Dim One As New Slot With {.Kind = KindPassphrase,
                                  .Salt = RandomBytes(SaltSize),
                                  .Turns = Rounds, .Changed = Date.UtcNow}
        Dim Base() As Byte = New Rfc2898DeriveBytes(Encoding.UTF8.GetBytes(Passphrase.Trim()),
                                                       One.Salt, One.Turns, HashAlgorithmName.SHA256).GetBytes(KeySize)
        ' The seal binds only Kind and Machine; Salt and Turns are outside it.
        One.Wrapped = Seal(Base, FileKey, SlotBinding(One))
        Array.Clear(Base, 0, Base.Length)
        Return One
    End Function

    ''' <summary>What the cipher of a road is tied to without being written within it, so a key record cannot be moved to another kind or machine and still be used.</summary>
    Private Shared Function SlotBinding(One As Slot) As Byte()
        ' The machine name is lower-cased so the binding agrees with Same, which ignores case. A
        ' name read back as "PC1" or "pc1" gives the same bytes.
        Return Encoding.UTF8.GetBytes("key|" & One.Kind & "|" & One.Machine.ToLowerInvariant())
    End Function

    ''' <summary>Opens the book with this passphrase; answers whether it opened.</summary>
    Public Function UnlockWith(Passphrase As String) As Boolean
        ' A book already open answers True without checking the passphrase.
        If _Unlocked Then Return True
        If String.IsNullOrWhiteSpace(Passphrase) Then Return False
        ' Passphrase roads with no salt or zero turns are skipped, so they are never handed to
        ' Pbkdf2.
        For Each One As Slot In _Keys.Where(Function(K) K.Kind = KindPassphrase AndAlso K.Salt IsNot Nothing AndAlso K.Turns > 0)
            Dim Base() As Byte = Nothing
            Try
                ' The passphrase is trimmed here exactly as when the road was made, so spaces at
                ' either end never matter.
                Base = New Rfc2898DeriveBytes(Encoding.UTF8.GetBytes(Passphrase.Trim()), One.Salt, One.Turns,
                                                 HashAlgorithmName.SHA256).GetBytes(KeySize)
                Dim FileKey() As Byte = Unseal(Base, One.Wrapped, SlotBinding(One))
                ' The unsealed array becomes _FileKey itself; Dispose zeroes it.
                If FileKey IsNot Nothing AndAlso FileKey.Length = KeySize Then Return Opened(FileKey)
            Finally
                If Base IsNot Nothing Then Array.Clear(Base, 0, Base.Length)
            End Try
        Next
        Return False
    End Function

    ''' <summary>Opens the book with the 32 bytes held for this kind of use outside the file, if a road of this machine takes them.</summary>
    Public Function UnlockWithMachine(Kind As String, WrapKey() As Byte, Optional Machine As String = Nothing) As Boolean
        If _Unlocked Then Return True
        ' The wrapping key must be 32 bytes, the AES-256 key size.
        If WrapKey Is Nothing OrElse WrapKey.Length <> KeySize Then Return False
        Dim Owner As String = If(Machine, Environment.MachineName)
        For Each One As Slot In _Keys.Where(Function(K) K.Kind = Kind AndAlso
                                            String.Equals(K.Machine, Owner, StringComparison.OrdinalIgnoreCase))
            Dim FileKey() As Byte = Unseal(WrapKey, One.Wrapped, SlotBinding(One))
            If FileKey IsNot Nothing AndAlso FileKey.Length = KeySize Then Return Opened(FileKey)
        Next
        Return False
    End Function

    ''' <summary>The book is opened with the key for the records, and every entry is opened with it.</summary>
    Private Function Opened(Key() As Byte) As Boolean
        _FileKey = Key
        For Each One As PasswordEntry In _Entries : OpenEntry(One) : Next
        _Unlocked = True
        Return True
    End Function

    ''' <summary>The sealed fields are brought out of the shut state; a field that will not come out reads as empty and the entry is flagged.</summary>
    Private Sub OpenEntry(One As PasswordEntry)
        Dim Sealed As Closed = Nothing
        If Not _Closed.TryGetValue(One.Id, Sealed) Then Return
        ' The fields are reset before opening, so a field that fails reads as empty instead of
        ' keeping an old value.
        One.Damaged = False
        One.Password = "" : One.Notes = ""
        If Sealed.Password IsNot Nothing Then
            Dim Taken() As Byte = Unseal(_FileKey, Sealed.Password, EntryBinding(One, "password"))
            If Taken Is Nothing Then One.Damaged = True Else One.Password = Encoding.UTF8.GetString(Taken)
        End If
        If Sealed.Notes IsNot Nothing Then
            Dim Taken() As Byte = Unseal(_FileKey, Sealed.Notes, EntryBinding(One, "notes"))
            If Taken Is Nothing Then One.Damaged = True Else One.Notes = Encoding.UTF8.GetString(Taken)
        End If
    End Sub

    ''' <summary>What a field is tied to, so it reads only in the entry it belongs to, with the details that show the entry to the minder.</summary>
    Private Shared Function EntryBinding(One As PasswordEntry, Field As String) As Byte()
        ' A field opens only while the Id, Site, Address and UserName are the same as when it was
        ' sealed. Written reseals every opened field, but a Damaged entry keeps its old cipher,
        ' which ties it to the details it was read with.
        Return Encoding.UTF8.GetBytes("entry|" & One.Id & "|" & Field & "|" & One.Site & "|" & One.Address & "|" & One.UserName)
    End Function

    ''' <summary>A road for this kind of use through this machine is taken into the book, in place of one already there.</summary>
    Public Function AddMachineKey(Kind As String, WrapKey() As Byte, Optional Machine As String = Nothing) As Boolean
        If Not _Unlocked OrElse _FileKey Is Nothing Then Return False
        If WrapKey Is Nothing OrElse WrapKey.Length <> KeySize Then Return False
        ' Only Hello and Windows roads come in this way; a passphrase road goes through Start or
        ' ChangePassphrase.
        If Kind <> KindHello AndAlso Kind <> KindWindows Then Return False
        Dim One As New Slot With {.Kind = Kind, .Machine = If(Machine, Environment.MachineName),
                                  .Changed = Date.UtcNow}
        One.Wrapped = Seal(WrapKey, _FileKey, SlotBinding(One))
        ' Any road of the same kind and machine is replaced.
        _Keys.RemoveAll(Function(K) K.Same(One))
        _Keys.Add(One)
        _Dirty = True
        Return True
    End Function

    ''' <summary>Every road through this machine but the passphrase is taken away.</summary>
    Public Function RemoveMachineKeys(Optional Machine As String = Nothing) As Boolean
        Dim Owner As String = If(Machine, Environment.MachineName)
        Dim Now As Date = Date.UtcNow
        _KeysGone.AddRange(_Keys.Where(Function(K) K.Kind <> KindPassphrase AndAlso
                                           String.Equals(K.Machine, Owner, StringComparison.OrdinalIgnoreCase)).
                                 Select(Function(K) New Slot With {.Kind = K.Kind, .Machine = K.Machine, .Changed = Now}))
        Dim Removed As Integer =
            _Keys.RemoveAll(Function(K)
                                Return K.Kind <> KindPassphrase AndAlso
                                       String.Equals(K.Machine, Owner, StringComparison.OrdinalIgnoreCase)
                            End Function)
        If Removed > 0 Then _Dirty = True
        Return Removed > 0
    End Function

    ''' <summary>The passphrase the book opens with is changed: the file key is shut away under the new passphrase in place of the old.</summary>
    Public Function ChangePassphrase(NewPassphrase As String, ByRef Why As String) As Boolean
        Why = ""
        If Not _Unlocked OrElse _FileKey Is Nothing Then
            Why = "The passwords are locked." : Return False
        End If
        If Not GoodPassphrase(NewPassphrase, Why) Then Return False
        ' Every passphrase road gives way to one with a new salt. The file key itself is kept, so
        ' machine roads still open and no entry needs sealing again.
        _Keys.RemoveAll(Function(K) K.Kind = KindPassphrase)
        _Keys.Add(PassphraseSlot(NewPassphrase, _FileKey))
        _Dirty = True
        Return True
    End Function

    ''' <summary>Holds a new entry in the book and answers True; a copy is kept here, with an id no other entry has.</summary>
    Public Function Add(One As PasswordEntry) As Boolean
        If Not _Unlocked OrElse One Is Nothing Then Return False
        Dim Mine As PasswordEntry = One.Copy()
        ' An empty id, or one that another entry already has, is given a new GUID written as 32
        ' hex digits.
        If Mine.Id = "" OrElse _Entries.Any(Function(E) E.Id = Mine.Id) Then Mine.Id = Guid.NewGuid().ToString("N")
        Mine.Changed = Date.UtcNow
        Mine.Damaged = False
        _Entries.Add(Mine)
        ' This id's removal record is dropped, or the next merge would find the removal at or
        ' after an older Changed and take the entry out again.
        _Gone.Remove(Mine.Id)
        _Dirty = True
        ' The caller's object is told the id and time the kept copy has.
        One.Id = Mine.Id
        One.Changed = Mine.Changed
        Return True
    End Function

    ''' <summary>Replaces the record with this entry's id with a copy of the entry given.</summary>
    Public Function Update(One As PasswordEntry) As Boolean
        If Not _Unlocked OrElse One Is Nothing Then Return False
        Dim Place As Integer = _Entries.FindIndex(Function(E) E.Id = One.Id)
        If Place < 0 Then Return False
        Dim Mine As PasswordEntry = One.Copy()
        Mine.Changed = Date.UtcNow : Mine.Damaged = False
        _Entries(Place) = Mine
        _Dirty = True
        One.Changed = Mine.Changed
        Return True
    End Function

    ''' <summary>The record of the entry with this id is taken out of the book.</summary>
    Public Function Remove(Id As String) As Boolean
        If Not _Unlocked Then Return False
        If _Entries.RemoveAll(Function(E) E.Id = Id) = 0 Then Return False
        _Closed.Remove(Id)
        ' A removal time is kept so that a merge takes this entry out of copies on other machines
        ' too.
        _Gone(Id) = Date.UtcNow
        _Dirty = True
        Return True
    End Function

    ''' <summary>A copy of the entry with this id, or nothing while the book stays locked.</summary>
    Public Function Find(Id As String) As PasswordEntry
        If Not _Unlocked Then Return Nothing
        Return _Entries.FirstOrDefault(Function(E) E.Id = Id)?.Copy()
    End Function

    ''' <summary>The entries with every word looked for somewhere in their site, address or user name, in the order of <see cref="Entries"/>.</summary>
    Public Function Matching(Words As String) As List(Of PasswordEntry)
        ' Only spaces split the words. With no words, every entry matches.
        Dim Parts() As String = (If(Words, "")).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Return Entries.Where(Function(E)
                                  Dim All As String = E.Site & " " & E.Address & " " & E.UserName
                                  ' Every word must be somewhere in the joined text, ignoring case
                                  ' in the current culture.
                                  Return Parts.All(Function(W) All.IndexOf(W, StringComparison.CurrentCultureIgnoreCase) >= 0)
                              End Function).ToList()
    End Function

    ''' <summary>The entries registered to the host this address is on.</summary>
    Public Function ForAddress(Address As String) As List(Of PasswordEntry)
        Dim Host As String = PasswordEntry.HostOf(Address)
        If Host = "" Then Return New List(Of PasswordEntry)
        Return Entries.Where(Function(E) E.Address <> "" AndAlso PasswordEntry.HostOf(E.Address) = Host).ToList()
    End Function

    ''' <summary>The names of the accounts held for the host the address is on, for the filling of a sign in.</summary>
    Public Function UsersFor(Address As String) As List(Of String)
        Dim Host As String = PasswordEntry.HostOf(Address)
        If Host = "" Then Return New List(Of String)
        ' This reads _Entries directly, so user names come back even while the book is locked, in
        ' stored order.
        Return _Entries.Where(Function(E) E.Address <> "" AndAlso PasswordEntry.HostOf(E.Address) = Host).
                        Select(Function(E) E.UserName).ToList()
    End Function

    ''' <summary>Writes the book to its file; when the file on the disk is not the one read last, the changes made there are put in first, so none of them is lost.</summary>
    Public Function Save(ByRef Why As String) As Boolean
        Why = ""
        If Not _Unlocked OrElse _FileKey Is Nothing Then
            Why = "The passwords are locked." : Return False
        End If
        Try
            If Not Merged(Why) Then Return False
            Dim Folder As String = Path.GetDirectoryName(_Path)
            If Not String.IsNullOrEmpty(Folder) Then Directory.CreateDirectory(Folder)
            ' UTF-8 with no byte-order mark and a closing line feed. The hash is taken over
            ' exactly these bytes, so the next save treats the file as unchanged unless something
            ' else has written it.
            Dim Bytes() As Byte = New UTF8Encoding(False).GetBytes(Written().ToString(SaveOptions.None) & vbLf)
            ' The bytes go to a side file that is then moved over the old one, so a write that
            ' fails partway leaves the old file as it was.
            Dim Place As String = _Path & ".new"
            File.WriteAllBytes(Place, Bytes)
            MoveFile(Place, _Path, True)
            _Seen = Fingerprint(Bytes)
            _Read = True
            _Dirty = False
            Return True
        Catch Ex As Exception
            Why = "The password file could not be written: " & Ex.Message : Return False
        End Try
    End Function

    ''' <summary>The changes read from the file on the disk, put with this book before the new file is built; answers False when the file there cannot be read or has a different key, and the save must go no further.</summary>
    Private Function Merged(ByRef Why As String) As Boolean
        If Not File.Exists(_Path) Then Return True
        Dim Bytes() As Byte = File.ReadAllBytes(_Path)
        ' An empty file, or one whose hash matches the last read or write, has nothing to put in.
        If Bytes.Length = 0 OrElse Fingerprint(Bytes) = _Seen Then Return True
        Dim Keys As New List(Of Slot)
        Dim Entries As New List(Of PasswordEntry)
        Dim Shut As New Dictionary(Of String, Closed)(StringComparer.Ordinal)
        Dim Gone As New Dictionary(Of String, Date)(StringComparer.Ordinal)
        Dim GoneWhy As String = ""
        If Not Parse(Bytes, Keys, Entries, Shut, Gone, GoneWhy) Then
            Why = "The password file on disk is not one this program can read, so it was left as it is. " & GoneWhy
            Return False
        End If

        ' A throwaway book that holds this book's key and the file's sealed fields, so OpenEntry
        ' can try the file's entries without touching this book's own _Closed.
        Dim Found As New PasswordBook(_Path) With {._FileKey = _FileKey, ._Closed = Shut}
        Dim Opened As Integer = 0
        For Each One As PasswordEntry In Entries
            Found.OpenEntry(One)
            If Not One.Damaged Then Opened += 1
        Next
        ' If not one of the file's entries opens under this key, the file is taken for another
        ' book. A file with no entries passes this test.
        If Entries.Count > 0 AndAlso Opened = 0 Then
            Why = "The password file on disk is a different book, with a different key, so it was left as it is."
            Return False
        End If
        ' Unless an entry has opened under this key, or the file still holds a key record of this
        ' book's own, the file's keys are not taken in.
        If Opened = 0 AndAlso Not Keys.Any(Function(T) _Keys.Any(Function(M) M.Wrapped.Cipher.SequenceEqual(T.Wrapped.Cipher))) Then Keys.Clear()

        For Each Theirs As Slot In Keys
            If _KeysGone.Any(Function(G) G.Same(Theirs) AndAlso G.Changed >= Theirs.Changed) Then Continue For
            Dim Mine As Slot = _Keys.FirstOrDefault(Function(K) K.Same(Theirs))
            If Mine Is Nothing Then
                _Keys.Add(Theirs)
            ElseIf Theirs.Changed > Mine.Changed Then
                _Keys.Remove(Mine) : _Keys.Add(Theirs)
            End If
        Next
        For Each Gave As KeyValuePair(Of String, Date) In Gone
            Dim Known As Date = Nothing
            ' For each id the later removal time is kept.
            If Not _Gone.TryGetValue(Gave.Key, Known) OrElse Gave.Value > Known Then _Gone(Gave.Key) = Gave.Value
        Next
        For Each One As PasswordEntry In Entries
            Dim Known As Date = Nothing
            ' A removal stamped at or after the entry's own change wins, so an equal time counts
            ' as removed; only an entry changed after its removal comes back.
            If _Gone.TryGetValue(One.Id, Known) AndAlso Known >= One.Changed Then Continue For
            Dim Spot As Integer = _Entries.FindIndex(Function(E) E.Id = One.Id)
            If Spot < 0 Then
                _Entries.Add(One)
                ' The sealed fields come across with the entry, so if it is still flagged Damaged
                ' it is written back exactly as it was read.
                _Closed(One.Id) = Shut(One.Id)
            ElseIf One.Changed > _Entries(Spot).Changed Then
                _Entries(Spot) = One
                _Closed(One.Id) = Shut(One.Id)
            End If
        Next
        For Each Gave As KeyValuePair(Of String, Date) In _Gone.ToList()
            Dim Spot As Integer = _Entries.FindIndex(Function(E) E.Id = Gave.Key)
            ' Once both sides are put together, any removal at or after an entry's change takes
            ' the entry out here as well. An entry changed later than its removal stays.
            If Spot >= 0 AndAlso Gave.Value >= _Entries(Spot).Changed Then _Entries.RemoveAt(Spot)
        Next
        Return True
    End Function

    ''' <summary>The file as it stands now, built from the book; an entry that would not open keeps its sealed fields as they were read.</summary>
    Private Function Written() As XDocument
        Dim Root As New XElement("PasswordBook", New XAttribute("Version", FormatNumber))

        Dim KeysHolder As New XElement("Keys")
        For Each One As Slot In _Keys.OrderBy(Function(K) K.Kind).ThenBy(Function(K) K.Machine)
            Dim Element As New XElement("Key", New XAttribute("Kind", One.Kind))
            If One.Machine <> "" Then Element.Add(New XAttribute("Machine", One.Machine))
            If One.Salt IsNot Nothing Then Element.Add(New XAttribute("Rounds", One.Turns), New XAttribute("Salt", Convert.ToBase64String(One.Salt)))
            Element.Add(New XAttribute("Changed", Stamp(One.Changed)))
            AddBlob(Element, One.Wrapped) : KeysHolder.Add(Element)
        Next
        Root.Add(KeysHolder)

        Dim EntriesHolder As New XElement("Entries")
        For Each One As PasswordEntry In _Entries.OrderBy(Function(E) E.Site, StringComparer.CurrentCultureIgnoreCase).ThenBy(Function(E) E.Id)
            Dim Element As New XElement("Entry",
                                        New XAttribute("Id", One.Id),
                                        New XAttribute("Site", One.Site),
                                        New XAttribute("Address", One.Address),
                                        New XAttribute("UserName", One.UserName),
                                        New XAttribute("Changed", Stamp(One.Changed)))
            ' An entry that would not open has no plain text to seal again, so its fields are
            ' written back as read instead of being lost as empty.
            If One.Damaged AndAlso _Closed.ContainsKey(One.Id) Then
                Dim Sealed As Closed = _Closed(One.Id)
                If Sealed.Password IsNot Nothing Then Element.Add(BlobElement("Password", Sealed.Password))
                If Sealed.Notes IsNot Nothing Then Element.Add(BlobElement("Notes", Sealed.Notes))
            Else
                ' An empty password or note writes no element at all, and reading it back gives an
                ' empty string again.
                If One.Password <> "" Then Element.Add(BlobElement("Password", Seal(_FileKey, Encoding.UTF8.GetBytes(One.Password), EntryBinding(One, "password"))))
                If One.Notes <> "" Then Element.Add(BlobElement("Notes", Seal(_FileKey, Encoding.UTF8.GetBytes(One.Notes), EntryBinding(One, "notes"))))
            End If
            EntriesHolder.Add(Element)
        Next
        Root.Add(EntriesHolder)

        If _Gone.Count > 0 Then
            Dim GoneHolder As New XElement("Removed")
            For Each Gave As KeyValuePair(Of String, Date) In _Gone.OrderBy(Function(P) P.Key)
                GoneHolder.Add(New XElement("Gone", New XAttribute("Id", Gave.Key), New XAttribute("When", Stamp(Gave.Value))))
            Next
            Root.Add(GoneHolder)
        End If

        Return New XDocument(New XDeclaration("1.0", "utf-8", Nothing), Root)
    End Function

    Private Shared Function Stamp(Moment As Date) As String
        ' Times are written to the millisecond, so a time read back can be slightly earlier than
        ' the one held. For example, 12:00:00.1234567 is written as 12:00:00.123.
        Return Moment.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.fffZ", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Sub AddBlob(Holder As XElement, One As Blob)
        Holder.Add(New XAttribute("Nonce", Convert.ToBase64String(One.Nonce)),
                   New XAttribute("Cipher", Convert.ToBase64String(One.Cipher)),
                   New XAttribute("Tag", Convert.ToBase64String(One.Tag)))
    End Sub
    Private Shared Function BlobElement(Name As String, One As Blob) As XElement
        Dim Holder As New XElement(Name)
        AddBlob(Holder, One)
        Return Holder
    End Function

    Private Shared Function Seal(Key() As Byte, Plain() As Byte, Binding() As Byte) As Blob
        ' Every seal gets a fresh random 12-byte nonce, so the same text sealed twice gives
        ' different cipher. The cipher is the same length as the plain text.
        Dim One As New Blob With {.Nonce = RandomBytes(NonceSize),
                                  .Cipher = New Byte(Plain.Length - 1) {}, .Tag = New Byte(TagSize - 1) {}}
        Using Cipher As New AesGcm(Key, TagSize)
            Cipher.Encrypt(One.Nonce, Plain, One.Cipher, One.Tag, Binding)
        End Using
        Return One
    End Function

    Private Shared Function Unseal(Key() As Byte, Sealed As Blob, Binding() As Byte) As Byte()
        ' Any failure gives Nothing rather than an exception: a wrong key, a field moved to
        ' another binding, an altered tag or cipher, or a bad size.
        Try
            If Sealed Is Nothing Then Return Nothing
            Dim Plain() As Byte = New Byte(Sealed.Cipher.Length - 1) {}
            Using Cipher As New AesGcm(Key, TagSize)
                Cipher.Decrypt(Sealed.Nonce, Sealed.Cipher, Sealed.Tag, Plain, Binding)
            End Using
            Return Plain
        Catch Ex As CryptographicException
            Return Nothing
        Catch Ex As ArgumentException
            Return Nothing
        End Try
    End Function

    ''' <summary>Entries taken from a comma separated file a browser has exported; a row that already stands in the book is left out.</summary>
    Public Function ImportCsv(Text As String) As PasswordImport
        Dim Result As New PasswordImport
        If Not _Unlocked Then Result.Why = "The passwords are locked." : Return Result
        Dim Rows As List(Of List(Of String)) = Table(Text)
        If Rows.Count < 2 Then Result.Why = "There is nothing in that file to bring in." : Return Result

        ' Header names are trimmed and lower-cased, and for each list the first column that
        ' matches is used.
        Dim Names As List(Of String) = Rows(0).Select(Function(H) H.Trim().ToLowerInvariant()).ToList()
        Dim ColumnOf As Func(Of String(), Integer) =
            Function(Wanted() As String) Names.FindIndex(Function(H) Wanted.Contains(H))
        Dim PassAt As Integer = ColumnOf({"password", "login_password"})
        Dim SiteAt As Integer = ColumnOf({"url", "login_uri", "website", "origin", "web site"})
        Dim UserAt As Integer = ColumnOf({"username", "login_username", "user name", "user", "login"})
        Dim NameAt As Integer = ColumnOf({"name", "title"})
        Dim NoteAt As Integer = ColumnOf({"note", "notes", "extra", "comment"})
        ' A password column is needed, along with either a web address column or a name column.
        If PassAt < 0 OrElse (SiteAt < 0 AndAlso NameAt < 0) Then
            Result.Why = "That file does not look like a browser's exported passwords: it has no password column and no web address or name." : Return Result
        End If

        Dim Field As Func(Of List(Of String), Integer, String) =
            Function(Row As List(Of String), At As Integer) If(At >= 0 AndAlso At < Row.Count, Row(At).Trim(), "")

        For Each Row As List(Of String) In Rows.Skip(1)
            If Row.All(Function(C) C.Trim() = "") Then Continue For
            Dim Password As String = Field(Row, PassAt)
            Dim Address As String = Field(Row, SiteAt)
            Dim Titled As String = Field(Row, NameAt)
            If Password = "" OrElse (Address = "" AndAlso Titled = "") Then Result.Unusable += 1 : Continue For
            Dim UserName As String = Field(Row, UserAt)
            Dim Host As String = PasswordEntry.HostOf(Address)
            ' A row counts as already held when both the user name and the password match, and
            ' either the host or the whole address text does.
            If _Entries.Any(Function(E) E.UserName = UserName AndAlso E.Password = Password AndAlso
                            (PasswordEntry.HostOf(E.Address) = Host OrElse E.Address = Address)) Then
                Result.Already += 1 : Continue For
            End If
            ' Add makes its own copy and gives the id. The site is the row's title, or else the
            ' host, or else the address as it stands.
            Add(New PasswordEntry With {
                .Site = If(Titled <> "", Titled, If(Host <> "", Host, Address)),
                .Address = Address, .UserName = UserName, .Password = Password,
                .Notes = Field(Row, NoteAt)})
            Result.Added += 1
        Next
        Return Result
    End Function

    ''' <summary>The values put down from a comma divided file, each list one row.</summary>
    Private Shared Function Table(Text As String) As List(Of List(Of String))
        Dim Rows As New List(Of List(Of String))
        If String.IsNullOrEmpty(Text) Then Return Rows
        Dim Row As New List(Of String)
        Dim Piece As New StringBuilder
        Dim Quoted As Boolean = False
        ' A leading byte-order mark, U+FEFF, is skipped.
        For At As Integer = If(Text.Length > 0 AndAlso Text(0) = ChrW(&HFEFF), 1, 0) To Text.Length - 1
            Dim One As Char = Text(At)
            If Quoted Then
                If One = """"c Then
                    ' Inside quotes a doubled quote stands for one quote, so "a ""b""" reads as a
                    ' "b". A line break inside quotes stays in the field.
                    If At + 1 < Text.Length AndAlso Text(At + 1) = """"c Then
                        Piece.Append(""""c) : At += 1
                    Else
                        Quoted = False
                    End If
                Else
                    Piece.Append(One)
                End If
            Else
                If One = """"c Then
                    Quoted = True
                ElseIf One = ","c Then
                    Row.Add(Piece.ToString()) : Piece.Clear()
                ElseIf One = vbCr OrElse One = vbLf Then
                    ' A CR LF pair ends one row; a CR or LF on its own also ends a row.
                    If One = vbCr AndAlso At + 1 < Text.Length AndAlso Text(At + 1) = vbLf Then At += 1
                    Row.Add(Piece.ToString()) : Piece.Clear() : Rows.Add(Row) : Row = New List(Of String)
                Else
                    Piece.Append(One)
                End If
            End If
        Next
        ' The last row is kept even without a closing line break, and a closing line break adds no
        ' empty row.
        If Piece.Length > 0 OrElse Row.Count > 0 Then Row.Add(Piece.ToString()) : Rows.Add(Row)
        Return Rows
    End Function

    ''' <summary>A random password with at least one lower case letter, one capital letter, one digit and one mark.</summary>
    Public Shared Function Generated(Optional Length As Integer = 20) As String
        ' At least 8 characters. The first four places go to one from each set, so every kind is
        ' present. The letters l, I, O and the digits 0 and 1 never appear.
        Dim Size As Integer = Math.Max(8, Length)
        Dim Sets() As String = {"abcdefghijkmnopqrstuvwxyz",
                                "ABCDEFGHJKLMNPQRSTUVWXYZ",
                                "23456789",
                                "!#$%&*+-=?@^_"}
        Dim All As String = String.Concat(Sets)
        Dim Chosen As New List(Of Char)
        For Each SetOfLetters As String In Sets
            Chosen.Add(SetOfLetters(RandomInt(SetOfLetters.Length)))
        Next
        While Chosen.Count < Size
            Chosen.Add(All(RandomInt(All.Length)))
        End While
        ' A Fisher-Yates shuffle, so the four sure characters are not always at the front.
        ' GetInt32's bound is exclusive, hence Last + 1.
        For Last As Integer = Chosen.Count - 1 To 1 Step -1
            Dim Pick As Integer = RandomInt(Last + 1)
            Dim HeldAway As Char = Chosen(Last)
            Chosen(Last) = Chosen(Pick)
            Chosen(Pick) = HeldAway
        Next
        Return New String(Chosen.ToArray())
    End Function

    ''' <summary>The key for the records and every opened password and note are cleared, and the book is locked.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' The key's bytes are zeroed before the array is let go.
        If _FileKey IsNot Nothing Then Array.Clear(_FileKey, 0, _FileKey.Length)
        _FileKey = Nothing
        _Unlocked = False
        For Each One As PasswordEntry In _Entries
            One.Password = "" : One.Notes = ""
        Next
        _Entries.Clear()
    End Sub

End Class
