' Turns a folder of .ico files into a resource-only Windows DLL and reads such libraries back.
' Convert checks the folder with Eligible, reads each icon with Read, numbers the icons so names
' in an existing library keep their old numbers, and passes them to Build. Build produces the
' icon, group-icon, string and theme resources, Section lays them out as a resource directory, and
' Wrap puts that into a one-section PE image. Names, NextNumber, ThemeText, Reference and Load
' open a finished library with LoadLibraryExW and find icons through the name table in its string
' resources, with string 0 as a marker header.
Imports System.Runtime.InteropServices
Imports nint = System.IntPtr

''' <summary>
''' Only shared members; the private constructor below stops instances.
''' </summary>
Public NotInheritable Class IconDll

    ''' <summary>
    ''' String 0 of every library written here starts with this text, and the readers refuse any DLL
    ''' whose string 0 does not, so changing it orphans existing libraries.
    ''' </summary>
    Public Const Marker As String = "Desktop Minder icons 1"
    Public Const Suffix As String = ".dll"
    Public Const ThemeFile As String = "Theme.dmini"

    Private Const RT_ICON As Integer = 3
    Private Const RT_STRING As Integer = 6
    Private Const RT_RCDATA As Integer = 10
    Private Const RT_GROUP_ICON As Integer = 14
    ''' <summary>
    ''' Flags for LoadLibraryExW so the file is mapped only for reading its resources.
    ''' </summary>
    Private Const AsDataFile As UInteger = &H22UI

    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function LoadLibraryExW(FullPath As String, Reserved As nint, Flags As UInteger) As nint
    End Function

    <DllImport("kernel32.dll")>
    Private Shared Function FreeLibrary(Module_ As nint) As Boolean
    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function FindResourceW(Module_ As nint, Name As nint, Type As nint) As nint
    End Function

    <DllImport("kernel32.dll")>
    Private Shared Function LoadResource(Module_ As nint, Found As nint) As nint
    End Function

    <DllImport("kernel32.dll")>
    Private Shared Function LockResource(Loaded As nint) As nint
    End Function

    <DllImport("kernel32.dll")>
    Private Shared Function SizeofResource(Module_ As nint, Found As nint) As UInteger
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function LoadStringW(Module_ As nint, Id As UInteger, ByRef Buffer As nint, Max As Integer) As Integer
    End Function

    <DllImport("user32.dll")>
    Private Shared Function LookupIconIdFromDirectoryEx(Directory As nint, IsIcon As Boolean, Width As Integer, Height As Integer, Flags As UInteger) As Integer
    End Function

    <DllImport("user32.dll")>
    Private Shared Function CreateIconFromResourceEx(Bits As nint, Size As UInteger, IsIcon As Boolean, Version As UInteger, Width As Integer, Height As Integer, Flags As UInteger) As nint
    End Function

    <DllImport("user32.dll")>
    Private Shared Function DestroyIcon(Handle As nint) As Boolean
    End Function

    Private Sub New()
    End Sub

    ''' <summary>
    ''' True only when the folder holds at least one visible .ico file and nothing else visible
    ''' except the theme file. Hidden or system entries are ignored, a visible subfolder or any
    ''' other file gives False, and any exception (missing rights, a vanishing entry) also gives
    ''' False.
    ''' </summary>
    Public Shared Function Eligible(Folder As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(Folder) OrElse Not IO.Directory.Exists(Folder) Then Return False
            Dim Icons As Integer = 0
            ' Entries are checked in whatever order the file system returns them, and the first
            ' disqualifying one ends the scan.
            For Each Entry As String In IO.Directory.EnumerateFileSystemEntries(Folder)
                Dim Where As IO.FileAttributes = IO.File.GetAttributes(Entry)
                If (Where And (IO.FileAttributes.Hidden Or IO.FileAttributes.System)) <> 0 Then Continue For
                If (Where And IO.FileAttributes.Directory) <> 0 Then Return False
                ' The theme file is allowed and does not count as an icon.
                If IO.Path.GetFileName(Entry).Equals(ThemeFile, StringComparison.OrdinalIgnoreCase) Then Continue For
                If Not IO.Path.GetExtension(Entry).Equals(".ico", StringComparison.OrdinalIgnoreCase) Then Return False
                Icons += 1
            Next
            Return Icons > 0
        Catch Ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The library sits beside the folder, not inside it, e.g. "C:\Art\Icons\" becomes
    ''' "C:\Art\Icons.dll"; trailing separators are trimmed so the suffix attaches to the folder
    ''' name.
    ''' </summary>
    Public Shared Function Target(Folder As String) As String
        Return Folder.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & Suffix
    End Function

    ''' <summary>
    ''' Gives the name an icon is stored under: the file stem with a leading "&lt;folder&gt;-"
    ''' removed, compared case-insensitively. In folder "Icons", "Icons-Home.ico" is called "Home"
    ''' and "Home.ico" is also "Home".
    ''' </summary>
    Public Shared Function Called(Folder As String, IconFile As String) As String
        Dim Stem As String = IO.Path.GetFileNameWithoutExtension(IconFile)
        Dim Prefix As String = IO.Path.GetFileName(Folder.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)) & "-"
        ' The length test keeps a stem that is only the prefix, so "Icons-.ico" stays "Icons-"
        ' instead of becoming empty.
        If Stem.Length > Prefix.Length AndAlso Stem.StartsWith(Prefix, StringComparison.OrdinalIgnoreCase) Then
            Return Stem.Substring(Prefix.Length).Trim()
        End If
        Return Stem.Trim()
    End Function

    ''' <summary>
    ''' Result of Convert; Trouble stays empty on success and holds the message shown to the user
    ''' otherwise.
    ''' </summary>
    Public NotInheritable Class Report
        Public Path As String = ""
        Public Count As Integer
        Public Added As Integer
        Public Dropped As Integer
        Public Trouble As String = ""

        ''' <summary>
        ''' Success is judged only by Trouble being empty, so every failure path must set it.
        ''' </summary>
        Public ReadOnly Property Worked As Boolean
            Get
                Return Trouble = ""
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Builds or rebuilds the library for a folder. Failures come back in Report.Trouble rather
    ''' than as exceptions, and nothing is written to the target until all icons have been read.
    ''' </summary>
    Public Shared Function Convert(Folder As String) As Report
        Dim Made As New Report
        Try
            If Not Eligible(Folder) Then
                Made.Trouble = "That folder holds more than icons, or no icons at all."
                Return Made
            End If

            Dim Dll As String = Target(Folder)
            Made.Path = Dll

            ' Stays Nothing when no library exists yet, which the numbering and Dropped count
            ' below rely on.
            Dim Held As SortedDictionary(Of String, Integer) = Nothing ' The old numbers
            Dim Next_ As Integer = 1
            ' An existing file is overwritten only if Names recognises it by its marker; otherwise
            ' the run stops without touching it.
            If IO.File.Exists(Dll) Then
                Held = Names(Dll)
                If Held Is Nothing Then
                    Made.Trouble = IO.Path.GetFileName(Dll) & " is already there, and is not an icon library of ours. Nothing was changed."
                    Return Made
                End If
                ' The next number is the larger of the header's stored value and one past the
                ' highest name still in use, so a new icon never reuses a number held by a name in
                ' the library.
                Next_ = NextNumber(Dll)
                If Held.Count > 0 Then Next_ = Math.Max(Next_, Held.Values.Max() + 1)
            End If

            ' Keyed case-insensitively, so "Home.ico" and "HOME.ico" count as a clash.
            Dim Pictures As New Dictionary(Of String, Picture)(StringComparer.OrdinalIgnoreCase)
            For Each IconFile As String In IO.Directory.EnumerateFiles(Folder, "*.ico").OrderBy(Function(F) F, StringComparer.OrdinalIgnoreCase)
                If (IO.File.GetAttributes(IconFile) And (IO.FileAttributes.Hidden Or IO.FileAttributes.System)) <> 0 Then Continue For
                Dim Called_ As String = Called(Folder, IconFile)
                ' A file named just ".ico" has an empty stem and is skipped.
                If Called_ = "" Then Continue For
                If Pictures.ContainsKey(Called_) Then
                    Made.Trouble = "Two icons would both be called """ & Called_ & """ (" & IO.Path.GetFileName(IconFile) & " and " & IO.Path.GetFileName(Pictures(Called_).Source) & "). Rename one and try again."
                    Return Made
                End If
                Dim Picture As Picture = Read(IconFile, Called_)
                If Picture Is Nothing Then
                    Made.Trouble = IO.Path.GetFileName(IconFile) & " is not an icon file Desktop Minder can read."
                    Return Made
                End If
                Picture.Name = Called_
                Picture.Source = IconFile
                Pictures.Add(Called_, Picture)
            Next

            ' Numbers are handed out in name order. Example: old library has Home=1, Work=3 and
            ' next=4; new icons Home, Mail, Work get 1, 4, 3, Added is 1 and Next_ ends at 5.
            For Each Picture As Picture In Pictures.Values.OrderBy(Function(P) P.Name, StringComparer.OrdinalIgnoreCase)
                Dim Old As Integer
                If Held IsNot Nothing AndAlso Held.TryGetValue(Picture.Name, Old) Then
                    Picture.Id = Old
                Else
                    Picture.Id = Next_
                    Next_ += 1
                    Made.Added += 1
                End If
            Next

            If Held IsNot Nothing Then
                ' Names that were in the old library but have no icon now; their numbers are not
                ' reused because Next_ only grows.
                Made.Dropped = Held.Keys.Where(Function(K) Not Pictures.ContainsKey(K)).Count()
            End If
            Made.Count = Pictures.Count

            Dim TheThemePath As String = IO.Path.Combine(Folder, ThemeFile)
            ' The theme file is copied in as raw bytes without any check of its content.
            Dim Theme As Byte() = If(IO.File.Exists(TheThemePath), IO.File.ReadAllBytes(TheThemePath), Nothing)
            Dim TheDll As Byte() = Build(Pictures.Values.OrderBy(Function(P) P.Id).ToList(), Next_, Theme)
            ' The bytes go to a temporary file first, so a failed write leaves any existing
            ' library as it was.
            Dim Tmp As String = Dll & ".tmp"
            IO.File.WriteAllBytes(Tmp, TheDll)
            ' If putting the temporary file in place fails, it is deleted (ignoring errors there)
            ' and the exception is rethrown to the handlers below.
            Try
                FenreVel.Net48.MoveFile(Tmp, Dll, True)
            Catch Ex As Exception
                Try
                    IO.File.Delete(Tmp)
                Catch
                End Try
                Throw
            End Try

        Catch Ex As IO.IOException
            Made.Trouble = "The library could not be written. Is something using it? (" & Ex.Message & ")"
        Catch Ex As UnauthorizedAccessException
            Made.Trouble = "The library could not be written here: " & Ex.Message
        Catch Ex As Exception
            Made.Trouble = Ex.Message
        End Try
        Return Made
    End Function

    ''' <summary>
    ''' One image taken from an .ico file, with the fields of its icon directory entry and its raw
    ''' image bytes.
    ''' </summary>
    Private NotInheritable Class Frame
        Public Width As Byte
        Public Height As Byte
        Public Colors As Byte
        Public Planes As UShort
        Public Bits As UShort
        Public Data As Byte()
        ''' <summary>
        ''' RT_ICON resource number, assigned afresh by Build on every conversion.
        ''' </summary>
        Public Id As Integer
    End Class

    ''' <summary>
    ''' One named icon made of all the frames of one .ico file.
    ''' </summary>
    Private NotInheritable Class Picture
        Public Name As String = ""
        Public Source As String = ""
        ''' <summary>
        ''' Number of the group-icon resource and of the string slot holding Name; this is the
        ''' number kept stable across rebuilds.
        ''' </summary>
        Public Id As Integer
        Public Frames As New List(Of Frame)
    End Class

    ''' <summary>
    ''' Parses the .ico layout: a 6-byte header (reserved 0, type 1, image count) then 16-byte
    ''' entries giving size and offset of each image. Returns Nothing for anything that does not
    ''' fit, so the caller can report the file.
    ''' </summary>
    Private Shared Function Read(IconFile As String, Name As String) As Picture
        Dim Bytes() As Byte = IO.File.ReadAllBytes(IconFile)
        ' Type 1 marks an icon; cursor files use another value and are rejected here.
        If Bytes.Length < 6 OrElse BitConverter.ToUInt16(Bytes, 0) <> 0 OrElse BitConverter.ToUInt16(Bytes, 2) <> 1 Then Return Nothing
        Dim Count As Integer = BitConverter.ToUInt16(Bytes, 4)
        ' The file must be long enough for every directory entry before any entry is read.
        If Count = 0 OrElse Bytes.Length < 6 + (16 * Count) Then Return Nothing
        Dim Picture As New Picture With {.Name = Name}
        For I As Integer = 0 To Count - 1
            Dim At As Integer = 6 + (16 * I)
            ' Size and offset are read as unsigned 32-bit values into Long, so their sum cannot
            ' overflow before the bounds check.
            Dim Len As Long = BitConverter.ToUInt32(Bytes, At + 8)
            Dim Offset As Long = BitConverter.ToUInt32(Bytes, At + 12)
            ' A zero-length image or one running past the end of the file rejects the whole icon.
            If Len <= 0 OrElse Offset + Len > Bytes.Length Then Return Nothing
            Dim Frame As New Frame With {
                .Width = Bytes(At),
                .Height = Bytes(At + 1),
                .Colors = Bytes(At + 2),
                .Planes = BitConverter.ToUInt16(Bytes, At + 4),
                .Bits = BitConverter.ToUInt16(Bytes, At + 6),
                .Data = New Byte(CInt(Len) - 1) {}
            }
            Array.Copy(Bytes, CInt(Offset), Frame.Data, 0, CInt(Len))
            ' Zero planes or bit count are allowed in .ico entries; filling in 1 and 32 gives the
            ' group directory written by Build nonzero values.
            If Frame.Planes = 0 Then Frame.Planes = 1
            If Frame.Bits = 0 Then Frame.Bits = 32
            Picture.Frames.Add(Frame)
        Next
        Return Picture
    End Function

    ''' <summary>
    ''' One resource to be placed in the section: type constant, numeric id and bytes.
    ''' </summary>
    Private Structure Res
        Public Type As Integer
        Public Id As Integer
        Public Data As Byte()
    End Structure

    ''' <summary>
    ''' Collects every resource for the library and returns the finished DLL image; Pictures must
    ''' arrive sorted by Id and Next_ is stored so a later rebuild can continue numbering.
    ''' </summary>
    Private Shared Function Build(Pictures As List(Of Picture), Next_ As Integer, ThemeBytes As Byte()) As Byte()
        Dim Items As New List(Of Res)
        ' The theme is stored as RCDATA number 1, which ThemeText reads back.
        If ThemeBytes IsNot Nothing AndAlso ThemeBytes.Length > 0 Then
            Items.Add(New Res With {.Type = RT_RCDATA, .Id = 1, .Data = ThemeBytes})
        End If

        ' Icon frames are numbered 1, 2, 3... across all pictures in order; two pictures with 3
        ' and 2 frames use RT_ICON ids 1-5.
        Dim Id As Integer = 1
        For Each Picture As Picture In Pictures
            For Each Frame As Frame In Picture.Frames
                Frame.Id = Id
                Id += 1
                Items.Add(New Res With {.Type = RT_ICON, .Id = Frame.Id, .Data = Frame.Data})
            Next
            ' Group-icon directory: same 6-byte header as an .ico file, but each entry is 14 bytes
            ' and ends with the RT_ICON id instead of a file offset.
            Using M As New IO.MemoryStream()
                Using W As New IO.BinaryWriter(M)
                    W.Write(CUShort(0))
                    W.Write(CUShort(1))
                    W.Write(CUShort(Picture.Frames.Count))
                    For Each Frame As Frame In Picture.Frames
                        W.Write(Frame.Width)
                        W.Write(Frame.Height)
                        W.Write(Frame.Colors)
                        ' Reserved byte of the entry.
                        W.Write(CByte(0))
                        W.Write(Frame.Planes)
                        W.Write(Frame.Bits)
                        W.Write(CUInt(Frame.Data.Length))
                        W.Write(CUShort(Frame.Id))
                    Next
                End Using
                Items.Add(New Res With {.Type = RT_GROUP_ICON, .Id = Picture.Id, .Data = M.ToArray()})
            End Using
        Next

        ' String 0 holds the marker and the next free number, e.g. "Desktop Minder icons
        ' 1;next=5"; each picture's name goes in the slot equal to its Id.
        Dim Slot As New Dictionary(Of Integer, String) From {{0, Marker & ";next=" & Next_}}
        For Each Picture As Picture In Pictures
            Slot(Picture.Id) = Picture.Name
        Next
        ' String resources come in blocks of 16: block b holds strings 16*b to 16*b+15 and has
        ' resource id b+1. With names at 1, 2 and 17, blocks 0 and 1 are written as ids 1 and 2.
        For Each Block As Integer In Slot.Keys.Select(Function(K) K \ 16).Distinct()
            Using M As New IO.MemoryStream()
                Using W As New IO.BinaryWriter(M)
                    For I As Integer = 0 To 15
                        Dim Name As String = ""
                        ' Slots with no name are written as zero-length strings so every block has
                        ' exactly 16 entries.
                        Slot.TryGetValue(Block * 16 + I, Name)
                        If Name Is Nothing Then Name = ""
                        W.Write(CUShort(Name.Length))
                        W.Write(System.Text.Encoding.Unicode.GetBytes(Name))
                    Next
                End Using
                Items.Add(New Res With {.Type = RT_STRING, .Id = Block + 1, .Data = M.ToArray()})
            End Using
        Next

        ' Sorting by type then id keeps every directory level in ascending order, which resource
        ' lookup expects. The section is placed at virtual address &H1000, matching Wrap.
        Return Wrap(Section(Items.OrderBy(Function(R) R.Type).ThenBy(Function(R) R.Id).ToList(), &H1000))
    End Function

    ''' <summary>
    ''' Lays out a three-level resource directory (type, id, language) followed by the data. Offsets
    ''' inside the directory are relative to the section start; data entries hold addresses, so Rva
    ''' is added there.
    ''' </summary>
    Private Shared Function Section(Items As List(Of Res), Rva As Integer) As Byte()
        Dim Types As List(Of Integer) = Items.Select(Function(R) R.Type).Distinct().ToList()

        ' The root directory (16-byte header plus 8 bytes per type) comes first, then one
        ' directory per type with 8 bytes per item.
        Dim Pos As Integer = 16 + (8 * Types.Count)
        Dim DirAt As New Dictionary(Of Integer, Integer)
        For Each Type As Integer In Types
            DirAt(Type) = Pos
            Pos += 16 + (8 * Items.Where(Function(R) R.Type = Type).Count())
        Next
        ' Each item then gets a language-level directory with one entry: 16 + 8 = 24 bytes.
        Dim DataAt(Items.Count - 1) As Integer
        For I As Integer = 0 To Items.Count - 1
            DataAt(I) = Pos
            Pos += 24
        Next
        ' Then each item's 16-byte data entry: address, size, code page, reserved.
        Dim StubAt(Items.Count - 1) As Integer
        For I As Integer = 0 To Items.Count - 1
            StubAt(I) = Pos
            Pos += 16
        Next
        ' Data follows, each body rounded up to a multiple of 4, e.g. 1,025 bytes take 1,028.
        Dim BodyAt(Items.Count - 1) As Integer
        For I As Integer = 0 To Items.Count - 1
            BodyAt(I) = Pos
            ' Every offset is fixed here before writing, so the writes below must follow the same
            ' order.
            Pos += (Items(I).Data.Length + 3) And Not 3
        Next

        Using M As New IO.MemoryStream()
            Using W As New IO.BinaryWriter(M)
                ' Writes a 16-byte directory header whose only nonzero field is the count of id
                ' entries.
                Dim Put = Sub(Entries As Integer)
                              W.Write(CUInt(0))
                              W.Write(CUInt(0))
                              W.Write(CUShort(0))
                              W.Write(CUShort(0))
                              W.Write(CUShort(0))
                              W.Write(CUShort(Entries))
                          End Sub
                Put(Types.Count)
                For Each Type As Integer In Types
                    W.Write(CUInt(Type))
                    ' The high bit marks an offset to another directory rather than to a data
                    ' entry.
                    W.Write(&H80000000UI Or CUInt(DirAt(Type)))
                Next
                For Each Type As Integer In Types
                    Dim Mine As List(Of Integer) = Enumerable.Range(0, Items.Count).Where(Function(I) Items(I).Type = Type).ToList()
                    Put(Mine.Count)
                    For Each I As Integer In Mine
                        W.Write(CUInt(Items(I).Id))
                        W.Write(&H80000000UI Or CUInt(DataAt(I)))
                    Next
                Next
                ' Language entries use id 0 and, with the high bit clear, point at the item's data
                ' entry.
                For I As Integer = 0 To Items.Count - 1
                    Put(1)
                    W.Write(CUInt(0))
                    W.Write(CUInt(StubAt(I)))
                Next
                ' Data entries give the body's address in the loaded image, Rva plus its offset in
                ' the section.
                For I As Integer = 0 To Items.Count - 1
                    W.Write(CUInt(Rva + BodyAt(I)))
                    W.Write(CUInt(Items(I).Data.Length))
                    W.Write(CUInt(0))
                    W.Write(CUInt(0))
                Next
                For I As Integer = 0 To Items.Count - 1
                    W.Write(Items(I).Data)
                    ' Zero padding up to the same 4-byte rounding used to compute BodyAt.
                    Dim Pad As Integer = ((Items(I).Data.Length + 3) And Not 3) - Items(I).Data.Length
                    If Pad > 0 Then W.Write(New Byte(Pad - 1) {})
                Next
            End Using
            Return M.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Wraps the resource section in a minimal PE image: DOS header, PE signature, file header,
    ''' optional header with 16 data directories, one section header, then the section.
    ''' </summary>
    Private Shared Function Wrap(Rsrc As Byte()) As Byte()
        ' Size on disk rounded up to 512 bytes and size in memory to 4,096: a section of &H1234
        ' bytes takes &H1400 on disk and &H2000 in memory, and the file is &H1600 bytes.
        Dim RawSize As Integer = ((Rsrc.Length + &H1FF) \ &H200) * &H200
        Dim VirtSize As Integer = ((Rsrc.Length + &HFFF) \ &H1000) * &H1000
        Using M As New IO.MemoryStream()
            Using W As New IO.BinaryWriter(M)
                Dim Dos(63) As Byte
                Dos(0) = Asc("M"c)
                Dos(1) = Asc("Z"c)
                ' Offset 60 of the DOS header gives where the PE header starts, here right after
                ' the 64 bytes of the DOS header.
                Array.Copy(BitConverter.GetBytes(64), 0, Dos, 60, 4)
                W.Write(Dos)
                ' The bytes 'P','E',0,0 as a little-endian 32-bit value.
                W.Write(&H4550UI)
                W.Write(CUShort(&H8664))
                W.Write(CUShort(1))
                W.Write(CUInt(0))
                W.Write(CUInt(0))
                W.Write(CUInt(0))
                W.Write(CUShort(&HF0))
                W.Write(CUShort(&H202E))
                W.Write(CUShort(&H20B))
                W.Write(CByte(14))
                W.Write(CByte(0))
                W.Write(CUInt(0))
                W.Write(CUInt(RawSize))
                W.Write(CUInt(0))
                W.Write(CUInt(0))
                W.Write(CUInt(&H1000))
                W.Write(CULng(&H10000000))
                W.Write(CUInt(&H1000))
                W.Write(CUInt(&H200))
                W.Write(CUShort(6))
                W.Write(CUShort(0))
                W.Write(CUShort(0))
                W.Write(CUShort(0))
                W.Write(CUShort(6))
                W.Write(CUShort(0))
                W.Write(CUInt(0))
                ' Image size is the headers' 4,096-byte page plus the section's rounded size.
                W.Write(CUInt(&H1000 + VirtSize))
                W.Write(CUInt(&H200))
                W.Write(CUInt(0))
                W.Write(CUShort(2))
                W.Write(CUShort(&H8160))
                W.Write(CULng(&H100000))
                W.Write(CULng(&H1000))
                W.Write(CULng(&H100000))
                W.Write(CULng(&H1000))
                W.Write(CUInt(0))
                W.Write(CUInt(16))
                ' Only directory 2, the resource table, is filled, pointing at the whole section.
                For I As Integer = 0 To 15
                    If I = 2 Then
                        W.Write(CUInt(&H1000))
                        W.Write(CUInt(Rsrc.Length))
                    Else
                        W.Write(CUInt(0))
                        W.Write(CUInt(0))
                    End If
                Next
                ' Section names take exactly 8 bytes, so ".rsrc" is padded with three nulls.
                Dim Name() As Byte = System.Text.Encoding.ASCII.GetBytes(".rsrc" & vbNullChar & vbNullChar & vbNullChar)
                W.Write(Name)
                W.Write(CUInt(Rsrc.Length))
                W.Write(CUInt(&H1000))
                W.Write(CUInt(RawSize))
                W.Write(CUInt(&H200))
                W.Write(CUInt(0))
                W.Write(CUInt(0))
                W.Write(CUInt(0))
                W.Write(&H40000040UI)
                ' Headers are padded to 512 bytes so the section starts at the raw offset &H200
                ' given in its header.
                While M.Length < &H200
                    W.Write(CByte(0))
                End While
                W.Write(Rsrc)
                While M.Length < &H200 + RawSize
                    W.Write(CByte(0))
                End While
            End Using
            Return M.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Returns each stored name with its number, or Nothing when the file is missing, cannot be
    ''' loaded or lacks the marker; callers use Nothing to mean "not one of ours".
    ''' </summary>
    Public Shared Function Names(DllPath As String) As SortedDictionary(Of String, Integer)
        Dim H As nint = Open(DllPath)
        If H = nint.Zero Then Return Nothing
        Try
            Dim Header As String = Text(H, 0)
            If Header Is Nothing OrElse Not Header.StartsWith(Marker, StringComparison.Ordinal) Then Return Nothing
            Dim Theirs As New SortedDictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            ' Only slots below the stored next number are read; empty slots are skipped, so
            ' numbers freed by removed icons leave gaps.
            For I As Integer = 1 To NextFrom(Header) - 1
                Dim Slotted As String = Text(H, I)
                If Not String.IsNullOrEmpty(Slotted) Then Theirs(Slotted) = I
            Next
            Return Theirs
        Finally
            FreeLibrary(H)
        End Try
    End Function

    ''' <summary>
    ''' Reads only the stored next number and does not check the marker; 1 when there is no file or
    ''' no header.
    ''' </summary>
    Public Shared Function NextNumber(DllPath As String) As Integer
        Dim H As nint = Open(DllPath)
        If H = nint.Zero Then Return 1
        Try
            Dim Header As String = Text(H, 0)
            Return If(Header Is Nothing, 1, NextFrom(Header))
        Finally
            FreeLibrary(H)
        End Try
    End Function

    ''' <summary>
    ''' Returns the embedded theme text, or an empty string when there is none or the file is not
    ''' ours.
    ''' </summary>
    Public Shared Function ThemeText(DllPath As String) As String
        Dim H As nint = Open(DllPath)
        If H = nint.Zero Then Return ""
        Try
            Dim Header As String = Text(H, 0)
            If Header Is Nothing OrElse Not Header.StartsWith(Marker, StringComparison.Ordinal) Then Return ""
            ' Looks for RCDATA number 1, where Build places the theme.
            Dim Res As nint = FindResourceW(H, New nint(1), New nint(RT_RCDATA))
            If Res = nint.Zero Then Return ""
            Dim Size As Integer = CInt(SizeofResource(H, Res))
            If Size <= 0 Then Return ""
            Dim Loaded As nint = LockResource(LoadResource(H, Res))
            Dim Bytes(Size - 1) As Byte
            Marshal.Copy(Loaded, Bytes, 0, Size)
            ' Decoded as UTF-8 with any leading byte-order mark removed.
            Return System.Text.Encoding.UTF8.GetString(Bytes).TrimStart(ChrW(&HFEFF))
        Finally
            FreeLibrary(H)
        End Try
    End Function

    ''' <summary>
    ''' Gives an icon location in the "path,-id" form, where the negative number names the
    ''' group-icon resource; Nothing if the name is not found.
    ''' </summary>
    Public Shared Function Reference(DllPath As String, Name As String) As String
        Dim Theirs As SortedDictionary(Of String, Integer) = Names(DllPath)
        Dim Id As Integer
        If Theirs Is Nothing OrElse Not Theirs.TryGetValue(Name, Id) Then Return Nothing
        Return DllPath & ",-" & Id
    End Function

    ''' <summary>
    ''' Draws the named icon at Side pixels square, or Nothing at any failed step; the library
    ''' handle is always freed.
    ''' </summary>
    Public Shared Function Load(DllPath As String, Name As String, Side As Integer) As Bitmap
        Dim H As nint = Open(DllPath)
        If H = nint.Zero Then Return Nothing
        Try
            Dim Header As String = Text(H, 0)
            If Header Is Nothing OrElse Not Header.StartsWith(Marker, StringComparison.Ordinal) Then Return Nothing
            Dim Slot As Integer = 0
            For I As Integer = 1 To NextFrom(Header) - 1
                If String.Equals(Text(H, I), Name, StringComparison.OrdinalIgnoreCase) Then
                    Slot = I
                    Exit For
                End If
            Next
            If Slot = 0 Then Return Nothing

            ' The name's slot number is also the id of its group-icon resource.
            Dim Direct As nint = FindResourceW(H, New nint(Slot), New nint(RT_GROUP_ICON))
            If Direct = nint.Zero Then Return Nothing
            ' Lets Windows pick the frame in the group that best fits the requested size and
            ' returns its RT_ICON id.
            Dim Id As Integer = LookupIconIdFromDirectoryEx(LockResource(LoadResource(H, Direct)), True, Side, Side, 0)
            If Id = 0 Then Return Nothing
            Dim Res As nint = FindResourceW(H, New nint(Id), New nint(RT_ICON))
            If Res = nint.Zero Then Return Nothing
            Dim Pointer As nint = LockResource(LoadResource(H, Res))
            Dim Bytes As UInteger = SizeofResource(H, Res)
            ' Version &H30000 is the icon format version the API expects for these resources.
            Dim IconHandle As nint = CreateIconFromResourceEx(Pointer, Bytes, True, &H30000, Side, Side, 0)
            If IconHandle = nint.Zero Then Return Nothing
            Try
                Using Ic As Icon = Icon.FromHandle(IconHandle)
                    Using Shown As Bitmap = Ic.ToBitmap()
                        ' A fresh Bitmap is copied so the result outlives the icon handle
                        ' destroyed below.
                        Return New Bitmap(Shown)
                    End Using
                End Using
            Finally
                DestroyIcon(IconHandle)
            End Try
        Finally
            FreeLibrary(H)
        End Try
    End Function

    ''' <summary>
    ''' Returns zero instead of calling LoadLibraryExW for an empty path or a missing file.
    ''' </summary>
    Private Shared Function Open(DllPath As String) As nint
        If String.IsNullOrWhiteSpace(DllPath) OrElse Not IO.File.Exists(DllPath) Then Return nint.Zero
        Return LoadLibraryExW(DllPath, nint.Zero, AsDataFile)
    End Function

    ''' <summary>
    ''' Returns string N from the library, or Nothing when it is absent or empty.
    ''' </summary>
    Private Shared Function Text(H As nint, N As Integer) As String
        Dim Copy As nint
        ' With a maximum of 0, LoadStringW writes a read-only pointer into the loaded resource
        ' instead of copying; the string is not null-terminated, so the returned length is needed.
        Dim Len As Integer = LoadStringW(H, CUInt(N), Copy, 0)
        If Len <= 0 Then Return Nothing
        Return Marshal.PtrToStringUni(Copy, Len)
    End Function

    ''' <summary>
    ''' Reads the number after ";next=", falling back to 1 when it is missing, not a number, or
    ''' below 1.
    ''' </summary>
    Private Shared Function NextFrom(Header As String) As Integer
        Dim At As Integer = Header.IndexOf(";next=", StringComparison.Ordinal)
        Dim N As Integer
        If At >= 0 AndAlso Integer.TryParse(Header.Substring(At + 6), N) AndAlso N >= 1 Then Return N
        Return 1
    End Function

    ''' <summary>
    ''' Adds the conversion to the "Convert to" submenu, enabled only for a single selected folder
    ''' that passes Eligible.
    ''' </summary>
    Friend Shared Sub Add_Convert_Command(Declared As Menu_Commands)
        Dim Menus As Menu_List = Declared.Document_Commands.Submenu("Convert to").Submenus
        Dim Item As Menu_Item = Menus.Add_With("Icon Library (.dll)", Sub(S) Run(S.First, S.Owner, S.After_Change), Function(S) S.Single_ AndAlso Eligible(S.First))
        Item.Refresh = Sub(S, Made) Made.Tip = "Makes " & IO.Path.GetFileName(Target(S.First)) & " beside this folder"
    End Sub

    ''' <summary>
    ''' True for a .dll of ours that is not already under any of the default plug-in roots.
    ''' </summary>
    Public Shared Function Movable(FullPath As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(FullPath) OrElse Not FullPath.EndsWith(Suffix, StringComparison.OrdinalIgnoreCase) Then Return False
            If Not IO.File.Exists(FullPath) Then Return False
            If Names(FullPath) Is Nothing Then Return False
            Dim Folder As String = IO.Path.GetFullPath(IO.Path.GetDirectoryName(FullPath))
            For Each Default_ As String In PlugIns.DefaultRoots()
                ' A trailing separator is added before comparing so a root "C:\Plug" does not
                ' match a folder "C:\Plugins".
                Dim Root As String = IO.Path.GetFullPath(Default_).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
                If (Folder & IO.Path.DirectorySeparatorChar).StartsWith(Root, StringComparison.OrdinalIgnoreCase) Then Return False
            Next
            Return True
        Catch Ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves a library into its own plug-in folder and registers it; returns an empty string on
    ''' success, otherwise the message to show.
    ''' </summary>
    Public Shared Function MovedIn(FullPath As String) As String
        Try
            If Not Movable(FullPath) Then Return "That is not an icon library of ours."
            Dim Root As String = PlugIns.UserRoot
            Dim Named As String = IO.Path.GetFileNameWithoutExtension(FullPath)
            ' Layout is <user root>\<name>\<name>.dll, so the library's file name becomes the
            ' plug-in name.
            Dim Folder As String = IO.Path.Combine(Root, Named)
            Dim Target_ As String = IO.Path.Combine(Folder, Named & Suffix)
            If IO.File.Exists(Target_) Then Return Named & " is already a plug-in. Take that one away first, or rename this one."
            IO.Directory.CreateDirectory(Folder)
            IO.File.Move(FullPath, Target_)
            Preferences.SetPlugInEnabled(Named, True, False)
            PlugIns.Added(Target_)
            Return ""
        Catch Ex As IO.IOException
            Return "It could not be moved. Is something using it? (" & Ex.Message & ")"
        Catch Ex As UnauthorizedAccessException
            Return "It could not be moved: " & Ex.Message
        Catch Ex As Exception
            Return Ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Shows the outcome of MovedIn and calls AfterChange only on success.
    ''' </summary>
    Friend Shared Sub MoveIn(FullPath As String, Owner As Control, AfterChange As Action)
        Dim Done As String = MovedIn(FullPath)
        If Done = "" Then
            MessageBox.Show(Owner, IO.Path.GetFileNameWithoutExtension(FullPath) & " is now a plug-in, and loaded. Choose it under Theme in Settings.", "Plug-in", MessageBoxButtons.OK, MessageBoxIcon.Information)
            If AfterChange IsNot Nothing Then AfterChange()
        Else
            MessageBox.Show(Owner, Done, "Plug-in", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Runs Convert on the folder and reports the result, calling AfterChange only when a library
    ''' was written.
    ''' </summary>
    Private Shared Sub Run(Folder As String, Owner As Control, AfterChange As Action)
        Dim Made As Report = Convert(Folder)
        If Made.Worked Then
            Dim Said As String = IO.Path.GetFileName(Made.Path) & " holds " & Made.Count & " icon" & If(Made.Count = 1, "", "s") & "."
            ' The count of new icons is shown only when some, but not all, were new, which happens
            ' only when a library already existed.
            If Made.Added > 0 AndAlso Made.Added < Made.Count Then Said &= vbCrLf & Made.Added & " new."
            If Made.Dropped > 0 Then Said &= vbCrLf & Made.Dropped & " left out that the old one had."
            MessageBox.Show(Owner, Said, "Convert", MessageBoxButtons.OK, MessageBoxIcon.Information)
            If AfterChange IsNot Nothing Then AfterChange()
        Else
            MessageBox.Show(Owner, Made.Trouble, "Convert", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

End Class
