' Supplies the shell's icons for extensions, plain files and folders, and keeps them in a table
' saved to disk across sessions. ShellFace reads the table through ShellEntryOf, which asks the
' shell once per key and stores each picture as PNG bytes interned by hash; larger sizes come from
' the jumbo image list through ShellBigFace. ReconcileShell, run by the chore thread, compares the
' table with the extensions the registry lists, asks again only where the sources of an icon
' changed, and bumps Version when something shows differently. A hidden window registered for
' association-change notices schedules such a reconciliation.
Imports System.Runtime.InteropServices

Partial Public NotInheritable Class DocumentFaces

#Region "Native"

    ''' <summary>
    ''' Written first in ShellFaces.dat; LoadShell rejects a file that starts with anything else.
    ''' </summary>
    Private Const ShellMagic As Integer = 1179864388
    Private Const ShellVersion As Integer = 1
    ''' <summary>
    ''' A shellex subkey name. FactsOf marks an extension or class as drawing thumbnails when it has
    ''' a subkey of this name.
    ''' </summary>
    Private Const ThumbnailHandler As String = "{E357FCCD-A995-4576-B01F-234630154E96}"

    ''' <summary>
    ''' The image list asked of SHGetImageList in ShellBigPictureOf for the largest icons.
    ''' </summary>
    Private Const SHIL_JUMBO As Integer = 4
    Private Const ILD_TRANSPARENT As Integer = 1
    Private Const SHGFI_SYSICONINDEX As UInteger = 4UI
    Private Const SHGFI_ICON As UInteger = 256UI
    Private Const SHGFI_LARGEICON As UInteger = 0UI
    Private Const SHGFI_SMALLICON As UInteger = 1UI
    Private Const SHGFI_USEFILEATTRIBUTES As UInteger = 16UI
    Private Const FILE_ATTRIBUTE_DIRECTORY As UInteger = 16UI
    Private Const FILE_ATTRIBUTE_NORMAL As UInteger = 128UI
    ''' <summary>
    ''' The widths of large and small system icons, packed into Metrics to tell whether the saved
    ''' table fits the current icon sizes.
    ''' </summary>
    Private Const SM_CXICON As Integer = 11
    Private Const SM_CXSMICON As Integer = 49
    ''' <summary>
    ''' The notice arrives as message 1025 in the shell-level, new-delivery form, which Heard
    ''' unpacks through SHChangeNotification_Lock.
    ''' </summary>
    Private Const SHCNRF_ShellLevel As Integer = 2
    Private Const SHCNRF_NewDelivery As Integer = 32768
    Private Const SHCNE_ASSOCCHANGED As Integer = 134217728
    Private Const WM_SHELLNOTIFY As Integer = 1025

    <DllImport("shell32.dll", EntryPoint:="SHGetFileInfo", CharSet:=CharSet.Unicode)>
    Private Shared Function SHGetFileInfo(pszPath As String, dwFileAttributes As UInteger, ByRef psfi As SHFILEINFO,
                                          cbFileInfo As UInteger, uFlags As UInteger) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="DestroyIcon", SetLastError:=True)>
    Private Shared Function DestroyIcon(hIcon As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="GetSystemMetrics")>
    Private Shared Function GetSystemMetrics(Index As Integer) As Integer
    End Function

    <DllImport("shell32.dll", EntryPoint:="SHChangeNotifyRegister")>
    Private Shared Function SHChangeNotifyRegister(Window As IntPtr, Sources As Integer, Events As Integer, Message As UInteger,
                                                   Entries As Integer, ByRef Watching As SHChangeNotifyEntry) As UInteger
    End Function

    <DllImport("shell32.dll", EntryPoint:="SHChangeNotifyDeregister")>
    Private Shared Function SHChangeNotifyDeregister(Registration As UInteger) As Boolean
    End Function

    <DllImport("shell32.dll", EntryPoint:="SHChangeNotification_Lock")>
    Private Shared Function SHChangeNotification_Lock(Change As IntPtr, ProcessId As UInteger, ByRef Items As IntPtr,
                                                      ByRef Happened As Integer) As IntPtr
    End Function

    <DllImport("shell32.dll", EntryPoint:="SHChangeNotification_Unlock")>
    Private Shared Function SHChangeNotification_Unlock(Locked As IntPtr) As Boolean
    End Function

    <DllImport("shell32.dll", EntryPoint:="SHGetSpecialFolderLocation")>
    Private Shared Function SHGetSpecialFolderLocation(Window As IntPtr, Folder As Integer, ByRef Item As IntPtr) As Integer
    End Function

    <DllImport("ole32.dll", EntryPoint:="CoTaskMemFree")>
    Private Shared Sub CoTaskMemFree(Block As IntPtr)
    End Sub

    <DllImport("shell32.dll", EntryPoint:="SHGetImageList")>
    Private Shared Function SHGetImageList(ImageList As Integer, ByRef Id As Guid, ByRef List As IntPtr) As Integer
    End Function

    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Private Delegate Function ImageListIcon(Self As IntPtr, Index As Integer, Flags As Integer, ByRef Made As IntPtr) As Integer

    ''' <summary>
    ''' The Boolean is marshalled as a 4-byte BOOL to match the native structure.
    ''' </summary>
    Private Structure SHChangeNotifyEntry
        Public Item As IntPtr
        <MarshalAs(UnmanagedType.Bool)>
        Public Recursively As Boolean
    End Structure

    ''' <summary>
    ''' The fixed 260- and 80-character strings make Marshal.SizeOf give the size SHGetFileInfo
    ''' expects.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure SHFILEINFO
        Public hIcon As IntPtr
        Public iIcon As Integer
        Public dwAttributes As UInteger
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
        Public szDisplayName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)>
        Public szTypeName As String
    End Structure

    ''' <summary>
    ''' The interface id handed to SHGetImageList; the list comes back as a pointer to that
    ''' interface and is used through its vtable.
    ''' </summary>
    Private Shared ReadOnly ImageListId As New Guid("46EB5926-582E-4017-9FDF-E8998DAA0950")

#End Region

#Region "Shell Images"

    ''' <summary>
    ''' Guards ShellTable, ShellPics, ShellLoadedGen, ShellDirty and Fallen.
    ''' </summary>
    Private Shared ReadOnly ShellGate As New Object
    ''' <summary>
    ''' Keys are ":folder", ":file" or a dotted extension, matched case-insensitively.
    ''' </summary>
    Private Shared ReadOnly ShellTable As New Dictionary(Of String, ShellEntry)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Pictures by hash, so extensions sharing an icon share one ShellPic.
    ''' </summary>
    Private Shared ReadOnly ShellPics As New Dictionary(Of String, ShellPic)
    Private Shared ShellLoadedGen As Integer = -1
    Private Shared ShellDirty As Boolean = False
    ''' <summary>
    ''' The last resort, drawn once from the application icon and shared.
    ''' </summary>
    Private Shared Fallen As System.Drawing.Bitmap = Nothing

    ' Extensions whose files always show their own icon.
    Private Shared ReadOnly SelfFloor As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            ".exe", ".ico", ".cur", ".ani", ".lnk", ".scr", ".dmref", ".appref-ms"}

    ' What the shell is asked about for a key: ":folder" is any folder, ":file" any file without
    ' an extension, and an extension a file of that kind, none of which need be there.
    Private Shared Sub ShellAsked(Key As String, ByRef Named As String, ByRef Attributes As UInteger)
        Select Case Key
            Case ":folder" : Named = "folder" : Attributes = FILE_ATTRIBUTE_DIRECTORY
            Case ":file" : Named = "file" : Attributes = FILE_ATTRIBUTE_NORMAL
            ' ".pdf" becomes "file.pdf". With SHGFI_USEFILEATTRIBUTES the shell goes by the name
            ' and attributes only.
            Case Else : Named = "file" & Key : Attributes = FILE_ATTRIBUTE_NORMAL
        End Select
    End Sub

    ' The shell's small or large icon of a key, or Nothing when the shell gives none.
    Private Shared Function ShellPictureOf(Key As String, Large As Boolean) As System.Drawing.Image
        Dim Named As String = "", Attributes As UInteger
        ShellAsked(Key, Named, Attributes)
        Dim Info As New SHFILEINFO()
        ' A zero return or a zero handle both mean no icon.
        If SHGetFileInfo(Named, Attributes, Info, CUInt(Marshal.SizeOf(GetType(SHFILEINFO))),
                         SHGFI_ICON Or SHGFI_USEFILEATTRIBUTES Or If(Large, SHGFI_LARGEICON, SHGFI_SMALLICON)) = IntPtr.Zero _
           OrElse Info.hIcon = IntPtr.Zero Then Return Nothing
        Try
            ' Icon.FromHandle does not take ownership of the handle. ToBitmap copies the picture,
            ' and DestroyIcon in Finally frees the handle on every path.
            Using One As System.Drawing.Icon = System.Drawing.Icon.FromHandle(Info.hIcon)
                Return One.ToBitmap()
            End Using
        Finally
            DestroyIcon(Info.hIcon)
        End Try
    End Function

    ' The shell's jumbo icon of a key, from its system image list, or Nothing.
    Private Shared Function ShellBigPictureOf(Key As String) As System.Drawing.Image
        Dim Named As String = "", Attributes As UInteger
        ShellAsked(Key, Named, Attributes)
        Dim Info As New SHFILEINFO()
        ' SHGFI_SYSICONINDEX fills iIcon with the icon's index in the system image lists, and the
        ' same index is used in the jumbo list.
        If SHGetFileInfo(Named, Attributes, Info, CUInt(Marshal.SizeOf(GetType(SHFILEINFO))),
                         SHGFI_SYSICONINDEX Or SHGFI_USEFILEATTRIBUTES) = IntPtr.Zero Then Return Nothing
        Dim List As IntPtr = IntPtr.Zero
        Dim Id As Guid = ImageListId
        ' A failing HRESULT or no list gives Nothing, and ShellFace then uses the large or small
        ' picture.
        If SHGetImageList(SHIL_JUMBO, Id, List) <> 0 OrElse List = IntPtr.Zero Then Return Nothing
        Try
            ' GetIcon is the eighth method of IImageList, after the three of IUnknown.
            Dim GetIcon = CType(Marshal.GetDelegateForFunctionPointer(Marshal.ReadIntPtr(Marshal.ReadIntPtr(List), 10 * IntPtr.Size), GetType(ImageListIcon)), ImageListIcon)
            Dim Handle As IntPtr = IntPtr.Zero
            If GetIcon(List, Info.iIcon, ILD_TRANSPARENT, Handle) <> 0 OrElse Handle = IntPtr.Zero Then Return Nothing
            Try
                Using One As System.Drawing.Icon = System.Drawing.Icon.FromHandle(Handle)
                    Return One.ToBitmap()
                End Using
            Finally
                DestroyIcon(Handle)
            End Try
        Finally
            ' SHGetImageList returns a referenced interface pointer, which is released here on
            ' every path.
            Marshal.Release(List)
        End Try
    End Function

    ' The shell's icon of an extension, small or large.
    Public Shared ShellFetcher As Func(Of String, Boolean, System.Drawing.Image) = AddressOf ShellPictureOf

    ' The extensions the system knows, with what decides their icons.
    Public Shared ShellExtensions As Func(Of IEnumerable(Of ShellExtension)) = AddressOf RegistryExtensions

    ''' <summary>
    ''' Counts every AskShell call; read through ShellCalls and zeroed by Reset.
    ''' </summary>
    Private Shared _ShellCalls As Integer = 0

    Private Shared Sub ClearShell()

        SyncLock ShellGate
            ' Memory only. ShellFaces.dat stays and is loaded again by the next chore, because
            ' ShellLoadedGen goes back to -1.
            ShellTable.Clear()
            ShellPics.Clear()
            ShellLoadedGen = -1
            ShellDirty = False
        End SyncLock

        ForgetBig()
        System.Threading.Interlocked.Exchange(_ShellBigCalls, 0)

        Try
            ' Pending saves and reconciliations are cancelled so they cannot act on the cleared
            ' table.
            ShellSaver.Change(-1, -1)
            AssociationTimer.Change(-1, -1)
        Catch
            ' Keep faith with the outside world.
        End Try

    End Sub

    Public Shared ReadOnly Property ShellCount() As Integer
        Get
            SyncLock ShellGate
                Return ShellTable.Count
            End SyncLock
        End Get
    End Property

    Public Shared ReadOnly Property ShellPictureCount() As Integer
        Get
            SyncLock ShellGate
                Return ShellPics.Count
            End SyncLock
        End Get
    End Property

    Public Shared ReadOnly Property ShellCalls() As Integer
        Get
            Return System.Threading.Volatile.Read(_ShellCalls)
        End Get
    End Property

    Private Shared Function AskShell(Ext As String, Large As Boolean) As System.Drawing.Image

        ' Counted before the call, so failing calls are counted too.
        System.Threading.Interlocked.Increment(_ShellCalls)

        Try
            ' Any exception from the fetcher counts as no picture, which lets FetchEntry mark the
            ' entry Failed.
            Return ShellFetcher.Invoke(Ext, Large)
        Catch
            Return Nothing
        End Try

    End Function

#End Region

#Region "Big Shell Icons"

    ''' <summary>
    ''' When BigSources reaches 128 keys, both big caches are emptied before the next key is added.
    ''' </summary>
    Private Const MostBig As Integer = 128

    ' The shell's biggest icon of an extension.
    Public Shared ShellBigFetcher As Func(Of String, System.Drawing.Image) = AddressOf ShellBigPictureOf

    Private Shared ReadOnly BigGate As New Object
    ''' <summary>
    ''' BigSources holds the fetched jumbo picture per key, Nothing where the shell had none;
    ''' BigSizes holds its shaped copies per "key|side".
    ''' </summary>
    Private Shared ReadOnly BigSources As New Dictionary(Of String, System.Drawing.Bitmap)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly BigSizes As New Dictionary(Of String, System.Drawing.Bitmap)(StringComparer.OrdinalIgnoreCase)
    Private Shared _ShellBigCalls As Integer = 0

    Public Shared ReadOnly Property ShellBigCalls() As Integer
        Get
            Return System.Threading.Volatile.Read(_ShellBigCalls)
        End Get
    End Property

    Private Shared Sub ForgetBig()

        SyncLock BigGate
            BigSources.Clear()
            BigSizes.Clear()
        End SyncLock

    End Sub

    Private Shared Function ShellBigFace(Key As String, Side As Integer) As System.Drawing.Image

        ' For example ".pdf|64".
        Dim Sized As String = Key & "|" & Side.ToString()
        Dim Source As System.Drawing.Bitmap = Nothing
        Dim Known As Boolean = False

        SyncLock BigGate
            Dim Ready As System.Drawing.Bitmap = Nothing
            If BigSizes.TryGetValue(Sized, Ready) Then Return Ready

            ' Known is True even for a stored Nothing, so a key the shell gave no jumbo icon for
            ' is not asked again until the caches are cleared.
            Known = BigSources.TryGetValue(Key, Source)
        End SyncLock

        If Not Known Then
            Dim Fetched As System.Drawing.Bitmap = Nothing

            Try
                System.Threading.Interlocked.Increment(_ShellBigCalls)
                ' Fetched outside the lock; the shell's image is disposed once Pixels.Own has
                ' taken it.
                Dim Drawn As System.Drawing.Image = ShellBigFetcher.Invoke(Key)
                If Drawn IsNot Nothing Then
                    Using Drawn
                        Fetched = Pixels.Own(Drawn)
                    End Using
                End If
            Catch
                Fetched = Nothing
            End Try

            SyncLock BigGate
                ' A source stored by another thread meanwhile is used instead of this one.
                ' Clearing at the limit drops the shaped sizes too, since they are made from the
                ' sources.
                If Not BigSources.TryGetValue(Key, Source) Then
                    If BigSources.Count >= MostBig Then
                        BigSources.Clear()
                        BigSizes.Clear()
                    End If

                    BigSources(Key) = Fetched
                    Source = Fetched
                End If
            End SyncLock
        End If

        ' No jumbo icon gives Nothing, and the caller falls back to the table's pictures.
        If Source Is Nothing Then Return Nothing

        ' A source already at the requested size is shared as is; otherwise it is resized into the
        ' square.
        Dim Shaped As System.Drawing.Bitmap = If(Source.Width = Side AndAlso Source.Height = Side, Source, Squared(Source, Side))

        SyncLock BigGate
            Dim Ready As System.Drawing.Bitmap = Nothing
            ' A copy stored by another thread meanwhile wins.
            If BigSizes.TryGetValue(Sized, Ready) Then Return Ready

            BigSizes(Sized) = Shaped
        End SyncLock

        Return Shaped

    End Function

    ' A picture stretched over a square.
    Private Shared Function Squared(Source As System.Drawing.Image, Side As Integer) As System.Drawing.Bitmap

        ' Fills the whole square, so a source that is not square is stretched.
        Dim Made As New System.Drawing.Bitmap(Side, Side, System.Drawing.Imaging.PixelFormat.Format32bppArgb)

        Using Pen As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(Made)
            Pen.Clear(System.Drawing.Color.Transparent)
            Pen.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
            Pen.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality
            Pen.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality
            Pen.DrawImage(Source, New System.Drawing.Rectangle(0, 0, Side, Side))
        End Using

        Return Made

    End Function

#End Region

#Region "Shell Faces"

    ' The shell's face of an extension, or of ":file" and ":folder".
    Private Shared Function ShellFace(Ext As String, Side As Integer) As System.Drawing.Image

        ' Nothing or "" both mean ":file".
        Dim Key As String = If(String.IsNullOrEmpty(Ext), ":file", Ext)
        Dim Entry As ShellEntry = ShellEntryOf(Key)

        If Side > 32 Then
            ' Above 32, the jumbo icon is tried first: the key's own when it has an entry that is
            ' not self-icon, otherwise the one for ":file".
            Dim Big As System.Drawing.Image = ShellBigFace(If(Entry IsNot Nothing AndAlso Not Entry.SelfIcon, Key, ":file"), Side)
            If Big IsNot Nothing Then Return Big
        End If

        If Entry IsNot Nothing AndAlso Not Entry.SelfIcon Then
            ' Sizes from 17 to 32 take the large picture, 16 the small one. Either is returned at
            ' its own size, not resized to Side.
            Dim Pic As ShellPic = If(Side > 16, Entry.Large, Entry.Small)
            If Pic IsNot Nothing Then
                Dim Drawn As System.Drawing.Bitmap = Pic.Picture()
                If Drawn IsNot Nothing Then Return Drawn
            End If
        End If

        ' A key with no usable picture, or a self-icon key, falls back to ":file". The recursion
        ' ends there, because ":file" never recurses.
        If Key <> ":file" Then Return ShellFace(":file", Side)

        SyncLock ShellGate
            ' Built once under the lock and shared by every caller.
            If Fallen Is Nothing Then
                Try
                    Fallen = System.Drawing.SystemIcons.Application.ToBitmap()
                Catch
                    Fallen = Nothing
                End Try
            End If

            Return Fallen
        End SyncLock

    End Function

    Private Shared Function ShellEntryOf(Key As String) As ShellEntry

        SyncLock ShellGate
            Dim Known As ShellEntry = Nothing
            If ShellTable.TryGetValue(Key, Known) Then Return Known
        End SyncLock

        Dim Fresh As ShellEntry
        ' Extensions in SelfFloor get a self-icon entry without asking the shell.
        If SelfFloor.Contains(Key) Then
            Fresh = New ShellEntry() With {.SelfIcon = True}
        Else
            ' The shell is asked outside the lock; if another thread installed the key meanwhile,
            ' its entry wins.
            Fresh = FetchEntry(Key)
        End If

        SyncLock ShellGate
            Dim Raced As ShellEntry = Nothing
            If ShellTable.TryGetValue(Key, Raced) Then Return Raced

            ' A new key makes the table dirty, and a save is scheduled below.
            Install(Key, Fresh)
            ShellDirty = True
        End SyncLock

        ShellSaveSoon()
        Return Fresh

    End Function

    Private Shared Function IsSelfIcon(Ext As String) As Boolean

        If String.IsNullOrEmpty(Ext) Then Return False
        ' SelfFloor extensions always count as self-icon. Others only when the table already holds
        ' an entry saying so; an unknown extension counts as False here, with no shell call.
        If SelfFloor.Contains(Ext) Then Return True

        SyncLock ShellGate
            Dim Entry As ShellEntry = Nothing
            Return ShellTable.TryGetValue(Ext, Entry) AndAlso Entry.SelfIcon
        End SyncLock

    End Function

    Private Shared Function ShellThumbs(Ext As String) As Boolean

        If String.IsNullOrEmpty(Ext) Then Return False

        SyncLock ShellGate
            Dim Entry As ShellEntry = Nothing
            ' Thumbs is set only by reconciliation or the saved table; entries made by
            ' ShellEntryOf have it False.
            Return ShellTable.TryGetValue(Ext, Entry) AndAlso Entry.Thumbs
        End SyncLock

    End Function

    Private Shared Function FetchEntry(Key As String) As ShellEntry

        Dim Entry As New ShellEntry()
        Entry.Small = Picked(AskShell(Key, False))
        Entry.Large = Picked(AskShell(Key, True))
        ' Failed entries stay in memory but are not saved, and reconciliation asks for them again.
        Entry.Failed = Entry.Small Is Nothing AndAlso Entry.Large Is Nothing

        Return Entry

    End Function

    Private Shared Function Picked(Drawn As System.Drawing.Image) As ShellPic

        If Drawn Is Nothing Then Return Nothing

        Try
            Using Own As System.Drawing.Bitmap = Pixels.Own(Drawn)
                Using Buffer As New IO.MemoryStream()
                    ' Kept as PNG bytes with their SHA-1 hash in hex. Identical pictures from
                    ' different extensions get the same hash and are interned to one.
                    Own.Save(Buffer, System.Drawing.Imaging.ImageFormat.Png)

                    Dim Bytes As Byte() = Buffer.ToArray()
                    Return New ShellPic(FenreVel.Net48.ToHexString(System.Security.Cryptography.SHA1.Create().ComputeHash(Bytes)), Bytes)
                End Using
            End Using
        Catch
            Return Nothing
        Finally
            ' Drawn is disposed on every path, so callers hand their picture over.
            Drawn.Dispose()
        End Try

    End Function

    ' Puts an entry into the table, True when it shows differently from the
    ' one before.  Called under ShellGate.
    Private Shared Function Install(Key As String, Fresh As ShellEntry) As Boolean

        ' Interning first means the comparison below and the saved file both see one object per
        ' distinct picture.
        Fresh.Small = Interned(Fresh.Small)
        Fresh.Large = Interned(Fresh.Large)

        Dim Former As ShellEntry = Nothing
        Dim Differs As Boolean = False

        If ShellTable.TryGetValue(Key, Former) Then
            ' Differs only when the key was already present and its self-icon flag or either
            ' picture's hash changed; a new key reports False.
            Differs = Former.SelfIcon <> Fresh.SelfIcon OrElse
                      HashOf(Former.Small) <> HashOf(Fresh.Small) OrElse
                      HashOf(Former.Large) <> HashOf(Fresh.Large)
        End If

        ShellTable(Key) = Fresh
        Return Differs

    End Function

    Private Shared Function HashOf(Pic As ShellPic) As String

        If Pic IsNot Nothing Then Return Pic.Hash
        ' No picture hashes as "", so a picture that disappears counts as a change.
        Return ""

    End Function

    ' The same picture is kept only once.
    Private Shared Function Interned(Pic As ShellPic) As ShellPic

        If Pic Is Nothing Then Return Nothing

        Dim Known As ShellPic = Nothing
        ' The first picture with a hash stays; later equal ones are replaced by it.
        If ShellPics.TryGetValue(Pic.Hash, Known) Then Return Known

        ShellPics(Pic.Hash) = Pic
        Return Pic

    End Function

#End Region

#Region "Shell Table"

    ''' <summary>
    ''' One-shot timer armed by ShellSaveSoon; it saves for whatever generation is current when it
    ''' fires.
    ''' </summary>
    Private Shared ReadOnly ShellSaver As New System.Threading.Timer(
            Sub(State As Object) SaveShell(System.Threading.Volatile.Read(Generation)), Nothing, -1, -1)

    Private Shared Function ShellFile() As String

        Return IO.Path.Combine(Home, "ShellFaces.dat")

    End Function

    ' The system's icon sizes; a table made at other sizes is not used.
    Private Shared Function Metrics() As Integer

        Try
            ' Packs the small icon width into the high 16 bits and the large into the low 16: 16
            ' and 32 give 16 × 65536 + 32 = 1048608. A failure gives 0.
            Return (GetSystemMetrics(SM_CXSMICON) << 16) Or (GetSystemMetrics(SM_CXICON) And 65535)
        Catch
            Return 0
        End Try

    End Function

    Private Shared Function ShellLoaded(Gen As Integer) As Boolean

        Return System.Threading.Volatile.Read(ShellLoadedGen) = Gen

    End Function

    Private Shared Sub LoadShell(Gen As Integer)

        Dim Pics As New List(Of ShellPic)
        Dim Entries As New List(Of KeyValuePair(Of String, ShellEntry))

        Try
            If IO.File.Exists(ShellFile()) Then
                Using Stream As New IO.FileStream(ShellFile(), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                    Using Reader As New IO.BinaryReader(Stream)
                        If Reader.ReadInt32() <> ShellMagic Then Throw New IO.InvalidDataException("not a shell table")
                        If Reader.ReadInt32() <> ShellVersion Then Throw New IO.InvalidDataException("another version")
                        ' A table saved at other system icon sizes is discarded, so pictures are
                        ' asked again at the current sizes.
                        If Reader.ReadInt32() <> Metrics() Then Throw New IO.InvalidDataException("other icon sizes")

                        Dim PicCount As Integer = Reader.ReadInt32()
                        If PicCount < 0 OrElse PicCount > 200000 Then Throw New IO.InvalidDataException("bad count")

                        For I As Integer = 1 To PicCount
                            Dim Length As Integer = Reader.ReadInt32()
                            ' Pictures are bounded at 1,000,000 bytes, so a damaged length fails
                            ' quickly.
                            If Length <= 0 OrElse Length > 1000000 Then Throw New IO.InvalidDataException("bad picture")

                            Dim Bytes As Byte() = Reader.ReadBytes(Length)
                            If Bytes.Length <> Length Then Throw New IO.InvalidDataException("short picture")

                            ' The hash is recomputed from the bytes, so loaded pictures intern
                            ' with ones fetched this session.
                            Pics.Add(New ShellPic(FenreVel.Net48.ToHexString(System.Security.Cryptography.SHA1.Create().ComputeHash(Bytes)), Bytes))
                        Next

                        Dim EntryCount As Integer = Reader.ReadInt32()
                        If EntryCount < 0 OrElse EntryCount > 200000 Then Throw New IO.InvalidDataException("bad count")

                        For I As Integer = 1 To EntryCount
                            Dim Key As String = Reader.ReadString()
                            ' Bit 0 is Thumbs and bit 1 SelfIcon; a picture index of -1 means
                            ' none.
                            Dim Flags As Integer = Reader.ReadByte()
                            Dim SmallAt As Integer = Reader.ReadInt32()
                            Dim LargeAt As Integer = Reader.ReadInt32()
                            Dim Signature As String = Reader.ReadString()

                            ' An index beyond the pictures read means a damaged file and discards
                            ' it all.
                            If SmallAt >= Pics.Count OrElse LargeAt >= Pics.Count Then Throw New IO.InvalidDataException("bad reference")

                            Entries.Add(New KeyValuePair(Of String, ShellEntry)(Key, New ShellEntry() With {
                                    .Thumbs = (Flags And 1) <> 0,
                                    .SelfIcon = (Flags And 2) <> 0,
                                    .Small = If(SmallAt >= 0, Pics(SmallAt), Nothing),
                                    .Large = If(LargeAt >= 0, Pics(LargeAt), Nothing),
                                    .Signature = Signature}))
                        Next
                    End Using
                End Using
            End If
        Catch
            ' Any error discards the whole file, and the table is rebuilt by asking the shell.
            Entries.Clear()
            Pics.Clear()
        End Try

        If Gen <> Generation Then Return

        SyncLock ShellGate
            If Gen <> Generation Then Return

            ' What was asked since the start wins over what was kept.
            For Each Pair As KeyValuePair(Of String, ShellEntry) In Entries
                ' Keys asked since the start win over what was kept.
                If Not ShellTable.ContainsKey(Pair.Key) Then Install(Pair.Key, Pair.Value)
            Next

            ' Marking the generation loaded lets SaveShell write from now on.
            ShellLoadedGen = Gen
        End SyncLock

    End Sub

    Private Shared Sub SaveShell(Gen As Integer)

        Dim Pics As New List(Of ShellPic)
        Dim Index As New Dictionary(Of ShellPic, Integer)
        Dim Entries As List(Of KeyValuePair(Of String, ShellEntry))

        SyncLock ShellGate
            ' Nothing is saved for a stale generation, before this generation's table was loaded,
            ' or when nothing changed.
            If Gen <> Generation OrElse ShellLoadedGen <> Gen Then Return
            If Not ShellDirty Then Return

            ' Failed entries are left out so a later session asks again. Sorting by key keeps the
            ' file in a stable order.
            Entries = ShellTable.Where(Function(P) Not P.Value.Failed).
                                 OrderBy(Function(P) P.Key, StringComparer.Ordinal).ToList()

            For Each Pair As KeyValuePair(Of String, ShellEntry) In Entries
                For Each Pic As ShellPic In {Pair.Value.Small, Pair.Value.Large}
                    ' Indexed by reference, so each interned picture is written once and entries
                    ' refer to its position.
                    If Pic IsNot Nothing AndAlso Not Index.ContainsKey(Pic) Then
                        Index(Pic) = Pics.Count
                        Pics.Add(Pic)
                    End If
                Next
            Next

            ' Cleared with the snapshot; a failed write below sets it again.
            ShellDirty = False
        End SyncLock

        Try
            IO.Directory.CreateDirectory(Home)

            Dim TableFile As String = ShellFile()
            Dim Writing As String = TableFile & ".writing"

            Using Stream As New IO.FileStream(Writing, IO.FileMode.Create, IO.FileAccess.Write)
                Using Writer As New IO.BinaryWriter(Stream)
                    Writer.Write(ShellMagic)
                    Writer.Write(ShellVersion)
                    Writer.Write(Metrics())

                    Writer.Write(Pics.Count)
                    For Each Pic As ShellPic In Pics
                        Writer.Write(Pic.Bytes.Length)
                        Writer.Write(Pic.Bytes)
                    Next

                    Writer.Write(Entries.Count)
                    For Each Pair As KeyValuePair(Of String, ShellEntry) In Entries
                        Writer.Write(Pair.Key)
                        Writer.Write(CByte(If(Pair.Value.Thumbs, 1, 0) Or If(Pair.Value.SelfIcon, 2, 0)))
                        Writer.Write(If(Pair.Value.Small Is Nothing, -1, Index(Pair.Value.Small)))
                        Writer.Write(If(Pair.Value.Large Is Nothing, -1, Index(Pair.Value.Large)))
                        Writer.Write(If(Pair.Value.Signature, ""))
                    Next
                End Using
            End Using

            ' Written to ".writing" first and then moved over the table, so the table is replaced
            ' only once the new file is complete.
            FenreVel.Net48.MoveFile(Writing, TableFile, True)
        Catch
            SyncLock ShellGate
                ShellDirty = True
            End SyncLock
        End Try

    End Sub

    Private Shared Sub ShellSaveSoon()

        Try
            ' Each call re-arms the timer for 2.5 seconds, so many new keys end in one save.
            ShellSaver.Change(2500, -1)
        Catch
            ' Keep faith with the outside world.
        End Try

    End Sub

    ' Brings the table in line with the extensions the system knows.  A full
    ' run asks the shell again for every one of them.
    Private Shared Sub ReconcileShell(Full As Boolean, Gen As Integer)

        Dim Listed As List(Of ShellExtension)

        Try
            ' If listing throws, nothing changes; an empty list is also ignored below, so a failed
            ' registry read does not empty the table.
            Listed = ShellExtensions.Invoke().ToList()
        Catch
            Return
        End Try

        If Listed.Count = 0 OrElse Gen <> Generation Then Return

        Dim Moved As Boolean = False
        Dim Done As Integer = 0
        Dim Present As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ' A full run also drops the big icons, so they are fetched again.
        If Full Then ForgetBig()

        For Each Listing As ShellExtension In Listed
            If Gen <> Generation Then Return

            If Not String.IsNullOrEmpty(Listing.Name) Then
                Present.Add(Listing.Name)

                Dim Known As ShellEntry = Nothing
                SyncLock ShellGate
                    ShellTable.TryGetValue(Listing.Name, Known)
                End SyncLock

                ' A non-full run asks again only for keys that are new, failed before, or whose
                ' signature, self-icon or thumbnail flag differs from the registry's.
                If Full OrElse Known Is Nothing OrElse Known.Failed OrElse Known.Signature <> Listing.Signature OrElse
                        Known.SelfIcon <> Listing.SelfIcon OrElse Known.Thumbs <> Listing.Thumbs Then

                    ' Self-icon extensions are not asked; their faces come from each file.
                    Dim Fresh As ShellEntry = If(Listing.SelfIcon, New ShellEntry(), FetchEntry(Listing.Name))
                    Fresh.SelfIcon = Listing.SelfIcon
                    Fresh.Thumbs = Listing.Thumbs
                    Fresh.Signature = Listing.Signature

                    If Gen <> Generation Then Return

                    SyncLock ShellGate
                        If Gen <> Generation Then Return
                        If Install(Listing.Name, Fresh) Then Moved = True
                        ShellDirty = True
                    End SyncLock

                    Done += 1
                    ' Saved every 200 refreshed keys, so a long first run is not lost if the
                    ' process ends.
                    If Done Mod 200 = 0 Then SaveShell(Gen)
                End If
            End If
        Next

        ' Extensions the system no longer knows.
        SyncLock ShellGate
            ' Entries whose signature came from the registry and whose extension is no longer
            ' listed are removed. ":" keys and entries made by ShellEntryOf (empty signature)
            ' stay.
            Dim Gone As List(Of String) = ShellTable.Where(Function(P) P.Value.Signature <> "" AndAlso
                                                                      Not P.Key.StartsWith(":") AndAlso
                                                                      Not Present.Contains(P.Key)).
                                                    Select(Function(P) P.Key).ToList()

            For Each Name As String In Gone
                ShellTable.Remove(Name)
                ShellDirty = True
                Moved = True
            Next
        End SyncLock

        ' ":folder" and ":file" are not registry extensions, so they are fetched here on a full
        ' run or when missing.
        For Each Key As String In {":folder", ":file"}
            If Gen <> Generation Then Return

            Dim Missing As Boolean
            SyncLock ShellGate
                Missing = Not ShellTable.ContainsKey(Key)
            End SyncLock

            If Full OrElse Missing Then
                Dim Fresh As ShellEntry = FetchEntry(Key)

                SyncLock ShellGate
                    If Gen <> Generation Then Return
                    If Install(Key, Fresh) Then Moved = True
                    ShellDirty = True
                End SyncLock
            End If
        Next

        SaveShell(Gen)

        ' Version is bumped only when a picture or self-icon flag changed or an extension went
        ' away, so a reconcile that finds nothing new does not make every view redraw.
        If Moved AndAlso Gen = Generation Then Bump()

    End Sub

    ''' <summary>Writes what is kept to disk now.</summary>
    Public Shared Sub Flush()

        ' Both saves still need this generation's tables to have been loaded; before the first
        ' chore loads them, nothing is written.
        Dim Gen As Integer = System.Threading.Volatile.Read(Generation)
        SaveShell(Gen)
        SaveCovers(Gen)

    End Sub

#End Region

#Region "Current Extensions"

    ' What the registry says about one key: whether it has an icon handler or
    ' a thumbnail handler, and its default icon.
    Private Structure KeyFacts

        ''' <summary>
        ''' Handler and Thumbs record shellex subkeys; Said is the DefaultIcon value.
        ''' </summary>
        Public Handler As Boolean
        Public Thumbs As Boolean
        Public Said As String

    End Structure

    ''' <summary>
    ''' What Resolve returns: the first taught face with a maker, and whether any candidate up to it
    ''' asked for per-file reading.
    ''' </summary>
    Private Structure Looked

        Public Face As DmFace
        Public PerFile As Boolean

    End Structure

    Private Shared Function FactsOf(Root As Microsoft.Win32.RegistryKey,
                                    Name As String, ByRef Default_ As String) As KeyFacts

        Dim Facts As New KeyFacts() With {.Said = ""}
        Default_ = ""

        ' A missing key gives empty facts and a default of "".
        Using Key As Microsoft.Win32.RegistryKey = Root.OpenSubKey(Name)
            If Key Is Nothing Then Return Facts

            ' For an extension key the default value names its class, and the caller uses it as
            ' such.
            Default_ = If(TryCast(Key.GetValue(""), String), "")

            Using ShellEx As Microsoft.Win32.RegistryKey = Key.OpenSubKey("shellex")
                If ShellEx IsNot Nothing Then
                    For Each Spoken As String In ShellEx.GetSubKeyNames()

                        ' Only subkey names are checked, not their contents.
                        If Spoken.Equals("IconHandler", StringComparison.OrdinalIgnoreCase) _
                                Then Facts.Handler = True
                        If Spoken.Equals(ThumbnailHandler, StringComparison.OrdinalIgnoreCase) _
                                Then Facts.Thumbs = True

                    Next
                End If
            End Using

            Using Own As Microsoft.Win32.RegistryKey = Key.OpenSubKey("DefaultIcon")

                If Own IsNot Nothing Then Facts.Said = If(TryCast(Own.GetValue(""), String), "")

            End Using
        End Using

        Return Facts

    End Function

    ' Every extension the registry knows, with a signature of what decides its
    ' icon.
    Private Shared Function RegistryExtensions() As IEnumerable(Of ShellExtension)

        ' Extensions are listed in the order the registry gives them.
        Dim Found As New List(Of ShellExtension)
        Dim Seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim Classes As New Dictionary(Of String, KeyFacts)(StringComparer.OrdinalIgnoreCase)
        Dim Root As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot

        For Each Name As String In Root.GetSubKeyNames()
            ' Only names of 2 to 40 characters that start with a dot and contain no space, slash,
            ' backslash or star. Seen drops names that differ only by case.
            If Name.Length >= 2 AndAlso Name.Length <= 40 AndAlso Name(0) = "."c AndAlso
                    Name.IndexOfAny({" "c, "/"c, "\"c, "*"c}) < 0 AndAlso Seen.Add(Name) Then
                Try
                    Dim Default_ As String = ""
                    Dim Own As KeyFacts = FactsOf(Root, Name, Default_)
                    Dim Chosen As String = UserChoiceOf(Name)
                    ' The user's own choice wins over the extension's default class.
                    Dim ProgId As String = If(Chosen <> "", Chosen, Default_)

                    Dim Handler As Boolean = Own.Handler
                    Dim Thumbs As Boolean = Own.Thumbs
                    Dim Said As String = Own.Said

                    If ProgId <> "" Then
                        Dim Kin As KeyFacts = Nothing
                        ' Class facts are cached, since many extensions share a class.
                        If Not Classes.TryGetValue(ProgId, Kin) Then
                            Dim Ignored As String = ""
                            Kin = FactsOf(Root, ProgId, Ignored)
                            Classes(ProgId) = Kin
                        End If

                        Handler = Handler OrElse Kin.Handler
                        Thumbs = Thumbs OrElse Kin.Thumbs
                        ' The class's DefaultIcon replaces the extension's own.
                        If Kin.Said <> "" Then Said = Kin.Said
                    End If

                    ' Quotes and spaces are stripped, so "\"%1\"" counts as "%1".
                    Dim Bare As String = Said.Trim().Trim(""""c)

                    ' With default "foofile", no user choice and DefaultIcon "%1", the signature
                    ' is "foofile||%1" and SelfIcon is True. A change to any of the three parts
                    ' makes reconciliation ask again.
                    Found.Add(New ShellExtension() With {
                            .Name = Name.ToLowerInvariant(),
                            .Signature = Default_ & "|" & Chosen & "|" & Said,
                            .SelfIcon = Handler OrElse Bare.Equals("%1", StringComparison.Ordinal) OrElse Bare.Equals("%1,0", StringComparison.Ordinal),
                            .Thumbs = Thumbs})
                Catch
                    ' Keep faith with the outside world.
                End Try
            End If
        Next

        Return Found

    End Function

    Private Shared Function UserChoiceOf(Ext As String) As String

        Try
            ' The per-user choice Explorer records for the extension; absent or unreadable gives
            ' "".
            Using Choice As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(
                    "Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\" & Ext & "\UserChoice")
                If Choice Is Nothing Then Return ""

                Return If(TryCast(Choice.GetValue("ProgId"), String), "")
            End Using
        Catch
            Return ""
        End Try

    End Function

#End Region

#Region "Associations"

    ''' <summary>
    ''' Milliseconds. Each notice re-arms the timer, so a burst of changes reconciles once, that
    ''' long after the last.
    ''' </summary>
    Public Shared AssociationDelay As Integer = 1500

    ''' <summary>
    ''' Runs a full chore, which asks the shell again for every extension.
    ''' </summary>
    Private Shared ReadOnly AssociationTimer As New System.Threading.Timer(Sub(State As Object) Chore(True), Nothing, -1, -1)

    ''' <summary>File associations changed: reconcile a little later.</summary>
    Public Shared Sub AssociationsChanged()

        Try
            ' A negative delay is treated as 0.
            AssociationTimer.Change(Math.Max(0, AssociationDelay), -1)
        Catch
            ' Keep faith with the outside world.
        End Try

    End Sub

#End Region

#Region "Listening"

    Private Shared ReadOnly ListenGate As New Object
    ''' <summary>
    ''' Set once a listening attempt was made, even if making the window failed, so it is not
    ''' retried until StopListening.
    ''' </summary>
    Private Shared Listening As Boolean = False
    Private Shared Ears As Hearing = Nothing
    ''' <summary>
    ''' Whether the Idle handler has been hooked, so it is added only once.
    ''' </summary>
    Private Shared Hooked As Boolean = False

    Public Shared ReadOnly Property IsListening() As Boolean
        Get
            ' Read once into a local, so a concurrent StopListening cannot clear it between the
            ' checks.
            Dim Current As Hearing = Ears
            Return Listening AndAlso Current IsNot Nothing AndAlso Current.Registered
        End Get
    End Property

    Private Shared Sub Listen()

        ' The hidden window is made only on the drawing thread, since its messages come through
        ' the message loop of the thread that created it; calls from other threads do nothing
        ' here.
        If Not Listening AndAlso OnTheDrawingThread() Then
            SyncLock ListenGate
                If Listening Then Return
                Listening = True

                Try
                    Ears = New Hearing()
                Catch
                    Ears = Nothing
                End Try
            End SyncLock
        End If

    End Sub

    Private Shared Sub ListenSoon()

        ' Defers making the window to the first idle moment of the drawing thread's message loop.
        If Not Listening AndAlso OnTheDrawingThread() Then
            SyncLock ListenGate
                If Hooked Then Return
                Hooked = True
            End SyncLock

            Try
                AddHandler System.Windows.Forms.Application.Idle, AddressOf HeardIdle
            Catch
                ' Keep faith with the outside world.
            End Try
        End If

    End Sub

    Private Shared Sub HeardIdle(Sender As Object, Args As EventArgs)

        Try
            ' Unhooks itself, so Listen runs once per hook.
            RemoveHandler System.Windows.Forms.Application.Idle, AddressOf HeardIdle
        Catch
            ' Keep faith with the outside world.
        End Try

        Listen()

    End Sub

    Private Shared Sub StopListening()

        SyncLock ListenGate
            Try
                RemoveHandler System.Windows.Forms.Application.Idle, AddressOf HeardIdle
            Catch
                ' Keep faith with the outside world.
            End Try

            Try
                ' Hearing's DestroyHandle deregisters from the shell before the window goes.
                If Ears IsNot Nothing Then Ears.DestroyHandle()
            Catch
                ' Keep faith with the outside world.
            End Try

            Ears = Nothing
            Listening = False
            Hooked = False
        End SyncLock

    End Sub

    Private Shared Function OnTheDrawingThread() As Boolean

        Dim Painter As System.Threading.Thread = Document_Base.Drawing
        Dim Here As System.Threading.Thread = System.Threading.Thread.CurrentThread

        ' If the app has named its drawing thread, only that thread counts. Otherwise any
        ' foreground STA thread outside the pool is taken for it.
        If Painter IsNot Nothing Then Return Here Is Painter

        Return Here.GetApartmentState() = System.Threading.ApartmentState.STA AndAlso
               Not Here.IsBackground AndAlso Not Here.IsThreadPoolThread

    End Function

#End Region

#Region "Shell Types"

    ' One extension the system knows, with what decides its icon.
    Public NotInheritable Class ShellExtension

        ''' <summary>
        ''' Public, so ShellExtensions can be pointed at another source of extensions.
        ''' </summary>
        Public Property Name As String = ""
        Public Property Signature As String = ""
        Public Property SelfIcon As Boolean = False
        Public Property Thumbs As Boolean = False

    End Class

    ' One picture of the shell, kept as PNG bytes and decoded on demand.
    Private NotInheritable Class ShellPic

        ''' <summary>
        ''' The SHA-1 hex of Bytes; Interned and SaveShell rely on equal pictures having equal
        ''' hashes.
        ''' </summary>
        Public ReadOnly Hash As String
        Public ReadOnly Bytes As Byte()
        Private Decoded_ As System.Drawing.Bitmap = Nothing

        Public Sub New(NewHash As String, NewBytes As Byte())

            Hash = NewHash
            Bytes = NewBytes

        End Sub

        Public Function Picture() As System.Drawing.Bitmap

            SyncLock Me
                If Decoded_ IsNot Nothing Then Return Decoded_
            End SyncLock

            ' Decoded outside the lock. The first picture stored wins, and the same bitmap is
            ' returned to every caller.
            Dim Made As System.Drawing.Bitmap = Nothing
            Try
                Using Stream As New IO.MemoryStream(Bytes)
                    Using Decoded As System.Drawing.Image = System.Drawing.Image.FromStream(Stream)

                        Made = Pixels.Freed(CType(Decoded, System.Drawing.Bitmap))

                    End Using
                End Using
            Catch
                Made = Nothing
            End Try

            SyncLock Me
                If Decoded_ Is Nothing Then Decoded_ = Made
                Return Decoded_
            End SyncLock

        End Function

    End Class

    ' The shell's faces of one extension.
    Private NotInheritable Class ShellEntry

        ''' <summary>
        ''' Small serves 16-pixel requests, Large sizes from 17 to 32; either may be Nothing.
        ''' </summary>
        Public Small As ShellPic
        Public Large As ShellPic
        Public Thumbs As Boolean
        Public SelfIcon As Boolean

        ' What the registry said about the extension when it was asked.
        Public Signature As String = ""

        ' The shell gave no picture at all; such entries are not saved.
        Public Failed As Boolean

    End Class

    ' A hidden window that hears the shell's change notifications.
    Partial Private NotInheritable Class Hearing
        Inherits System.Windows.Forms.NativeWindow

        ''' <summary>
        ''' The handle SHChangeNotifyRegister returned; 0 means not registered.
        ''' </summary>
        Private Registration As UInteger = 0UI

        Public ReadOnly Property Registered() As Boolean
            Get
                Return Registration <> 0UI
            End Get
        End Property

        Public Sub New()

            ' Style 0 and no parent, so the window is never shown and only receives messages.
            CreateHandle(New System.Windows.Forms.CreateParams() With {
                .Caption = "Desktop Minder document faces",
                .Style = 0,
                .ExStyle = 0,
                .Parent = System.IntPtr.Zero})

            Register()

        End Sub

        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
            ' Shell notices are handled here and not passed to the default handling.
            If m.Msg = WM_SHELLNOTIFY Then
                Heard(m)
                Return
            End If

            MyBase.WndProc(m)
        End Sub

        ' Asks the shell to tell this window when file associations change, for the whole
        ' desktop down. Where there is no shell, nothing is registered.
        Private Sub Register()
            Dim Top As IntPtr = IntPtr.Zero
            Try
                ' If the desktop's item id cannot be had, nothing is registered and IsListening
                ' stays False.
                If SHGetSpecialFolderLocation(IntPtr.Zero, 0, Top) <> 0 OrElse Top = IntPtr.Zero Then Return
                Dim Watching As New SHChangeNotifyEntry With {.Item = Top, .Recursively = True}
                ' Registers for association changes only, from the desktop down, delivered as
                ' WM_SHELLNOTIFY to this window.
                Registration = SHChangeNotifyRegister(Handle, SHCNRF_ShellLevel Or SHCNRF_NewDelivery, SHCNE_ASSOCCHANGED, CUInt(WM_SHELLNOTIFY), 1, Watching)
            Catch
                Registration = 0UI
            Finally
                If Top <> IntPtr.Zero Then
                    ' The item id list is freed whether or not registration succeeded.
                    Try : CoTaskMemFree(Top) : Catch : End Try
                End If
            End Try
        End Sub

        ' A notice from the shell: when associations changed, the faces are reconciled soon.
        Private Sub Heard(ByRef m As System.Windows.Forms.Message)
            Try
                Dim Items As IntPtr = IntPtr.Zero, Happened As Integer = 0
                ' WParam and LParam carry the lock handle and the process id. The lock yields the
                ' event mask in Happened and is released at once, since the items are not needed.
                Dim Locked As IntPtr = SHChangeNotification_Lock(m.WParam, CUInt(m.LParam.ToInt64()), Items, Happened)
                If Locked = IntPtr.Zero Then Return
                SHChangeNotification_Unlock(Locked)
                If (Happened And SHCNE_ASSOCCHANGED) <> 0 Then AssociationsChanged()
            Catch
                ' Keep faith with the outside world.
            End Try
        End Sub

        Public Overrides Sub DestroyHandle()
            Try
                ' Deregistered before the window is destroyed, so no notice is sent to a handle
                ' that no longer exists.
                If Registration <> 0UI Then
                    SHChangeNotifyDeregister(Registration)
                    Registration = 0UI
                End If
            Catch
                ' Keep faith with the outside world.
            End Try
            MyBase.DestroyHandle()
        End Sub

    End Class

#End Region

End Class
