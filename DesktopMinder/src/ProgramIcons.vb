Imports System.Runtime.InteropServices

''' <summary>
''' Picks a program's own icon out of its file, in the size that comes closest to the
''' one wanted.
''' </summary>
Public NotInheritable Partial Class ProgramIcons

  Private Const RT_ICON As Integer = 3
  Private Const RT_GROUP_ICON As Integer = 14

  <DllImport("user32.dll")> Private Shared Function LookupIconIdFromDirectoryEx(ByVal Directory As System.IntPtr, ByVal ForIcon As Boolean, ByVal Width As Integer, ByVal Height As Integer, ByVal Flags As UInt32) As Integer
  End Function

  <DllImport("user32.dll")> Private Shared Function CreateIconFromResourceEx(ByVal Bits As System.IntPtr, ByVal Size As UInt32, ByVal ForIcon As Boolean, ByVal Version As UInt32, ByVal Width As Integer, ByVal Height As Integer, ByVal Flags As UInt32) As System.IntPtr
  End Function

  <DllImport("user32.dll")> Private Shared Function DestroyIcon(ByVal Handle As System.IntPtr) As Boolean
  End Function

  Private Sub New()
  End Sub

  ''' <summary>
  ''' One of the program's own pictures; returns Nothing if it is not to be had.
  ''' </summary>
  ''' <param name="FullPath">The program's path in full.</param>
  ''' <param name="Which">Which one: 0 or more picks the icon group by its position, a
  ''' minus number picks the group whose ID is that number without the minus.</param>
  ''' <param name="Side">The wanted side, in pixels.</param>
  Public Shared Function Pictured(ByVal FullPath As String, ByVal Which As Integer, ByVal Side As Integer) As Image
    Try
      If String.IsNullOrWhiteSpace(FullPath) OrElse
         Not System.IO.File.Exists(FullPath) Then Return Nothing

      Using Res As New Resources(FullPath)
        If Not Res.Opened Then Return Nothing

        Dim Groups As List(Of Resources.Entry) = Res.Listed(RT_GROUP_ICON)
        If Groups.Count = 0 Then Return Nothing

        Dim Chosen As Resources.Entry = Nothing
        If Which >= 0 Then
          If Which < Groups.Count Then Chosen = Groups(Which)
        Else
          Chosen = Groups.FirstOrDefault(Function(G) G.Id = -Which)
        End If
        If Chosen Is Nothing Then Return Nothing

        Dim GroupBytes As Byte() = Res.Bytes(Chosen)
        If GroupBytes Is Nothing OrElse GroupBytes.Length < 6 Then Return Nothing

        ' Windows itself picks the icon in the group that fits the side best.
        Dim Want As Integer = 0
        Dim Pinned As System.Runtime.InteropServices.GCHandle =
          System.Runtime.InteropServices.GCHandle.Alloc(GroupBytes, System.Runtime.InteropServices.GCHandleType.Pinned)
        Try
          Want = LookupIconIdFromDirectoryEx(Pinned.AddrOfPinnedObject(), True, Side, Side, 0)
        Finally
          Pinned.Free()
        End Try
        If Want = 0 Then Return Nothing

        Dim Piece As Resources.Entry =
          Res.Listed(RT_ICON).FirstOrDefault(Function(E) E.Id = Want)
        If Piece Is Nothing Then Return Nothing

        Dim PieceBytes As Byte() = Res.Bytes(Piece)
        If PieceBytes Is Nothing OrElse PieceBytes.Length = 0 Then Return Nothing

        Return Made(PieceBytes, Side)
      End Using
    Catch
      ' A broken program file just gives no picture.
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' The picture one icon resource holds, made at the side asked for; Nothing when Windows
  ''' cannot make it.
  ''' </summary>
  Private Shared Function Made(ByVal Bits As Byte(), ByVal Side As Integer) As Image
    Dim Pinned As GCHandle = GCHandle.Alloc(Bits, GCHandleType.Pinned)
    Try
      ' &H30000 is the icon format version every icon resource since Windows 3 is in.
      Dim Handle As IntPtr = CreateIconFromResourceEx(Pinned.AddrOfPinnedObject(), CUInt(Bits.Length), True, &H30000UI, Side, Side, 0)
      If Handle = IntPtr.Zero Then Return Nothing
      Try
        Using One As Icon = Icon.FromHandle(Handle)
          Return One.ToBitmap()
        End Using
      Finally
        DestroyIcon(Handle)
      End Try
    Finally
      Pinned.Free()
    End Try
  End Function

  ''' <summary>Reading the resources out of the program's own file. The file may still
  ''' be in use; it is opened for reading only.</summary>
  Private NotInheritable Class Resources
    Implements System.IDisposable

    Private ReadOnly Stream As System.IO.FileStream
    Private ReadOnly Sections As List(Of Section) = New List(Of Section)()
    Private ResourceRva As UInteger
    Private ResourceAt As Long = -1

    Public ReadOnly Property Opened As Boolean
      Get
        Return ResourceAt >= 0
      End Get
    End Property

    Public Sub New(ByVal FullPath As String)
      ' Opened just for reading, even while the program is still running.
      Stream = New System.IO.FileStream(FullPath, System.IO.FileMode.Open,
                                        System.IO.FileAccess.Read,
                                        System.IO.FileShare.Read Or
                                        System.IO.FileShare.Write Or
                                        System.IO.FileShare.Delete, 4096)
      Try
        ReadHeaders()
      Catch
        ' A broken file can never blow the caller up: it just has no pictures.
        ResourceAt = -1
      End Try
    End Sub

    Private Sub ReadHeaders()
      Dim Dos As Byte() = Read(0, 64)
      If Dos Is Nothing OrElse Dos(0) <> &H4D OrElse Dos(1) <> &H5A Then Exit Sub

      Dim AfterDos As Integer = BitConverter.ToInt32(Dos, 60)
      Dim Head As Byte() = Read(AfterDos, 24)
      If Head Is Nothing OrElse BitConverter.ToUInt32(Head, 0) <> &H4550UI Then Exit Sub ' "PE"

      Dim CountSections As Integer = BitConverter.ToUInt16(Head, 6)
      Dim SizeOfOptional As Integer = BitConverter.ToUInt16(Head, 20)

      Dim [Optional] As Byte() = Read(AfterDos + 24, SizeOfOptional)
      If [Optional] Is Nothing OrElse [Optional].Length < 2 Then Exit Sub

      ' 0x20B is a 64-bit header, 0x10B a 32-bit one: the data directories start at a
      ' different place.
      Dim DirectoriesAt As Integer = If(BitConverter.ToUInt16([Optional], 0) = &H20B, 112, 96)
      If [Optional].Length < DirectoriesAt + 24 Then Exit Sub

      ' Entry 2 of the data directories is the resource directory,
      ' IMAGE_DIRECTORY_ENTRY_RESOURCE.
      ResourceRva = BitConverter.ToUInt32([Optional], DirectoriesAt + 16)
      If ResourceRva = 0 Then Exit Sub

      Dim RawSections As Byte() = Read(AfterDos + 24 + SizeOfOptional, CountSections * 40)
      If RawSections Is Nothing Then Exit Sub

      For At As Integer = 0 To CountSections - 1
        Dim Where As Integer = At * 40
        Sections.Add(New Section With {
          .VirtualSize = BitConverter.ToUInt32(RawSections, Where + 8),
          .VirtualAddress = BitConverter.ToUInt32(RawSections, Where + 12),
          .RawSize = BitConverter.ToUInt32(RawSections, Where + 16),
          .RawAt = BitConverter.ToUInt32(RawSections, Where + 20)})
      Next

      ResourceAt = FileOffset(ResourceRva)
    End Sub

    ''' <summary>
    ''' Where inside the file the given virtual address lies; -1 if no section holds it.
    ''' </summary>
    Private Function FileOffset(ByVal Rva As UInteger) As Long
      For Each Section As Section In Sections
        Dim Span As UInteger = Math.Max(Section.VirtualSize, Section.RawSize)
        If Rva >= Section.VirtualAddress AndAlso Rva < Section.VirtualAddress + Span Then
          Dim BeyondStart As UInteger = Rva - Section.VirtualAddress
          If BeyondStart >= Section.RawSize Then Return -1
          Return CLng(Section.RawAt) + CLng(BeyondStart)
        End If
      Next
      Return -1
    End Function

    ''' <summary>Every resource of the given type.</summary>
    Public Function Listed(ByVal Type As Integer) As List(Of Entry)
      Dim Items As New List(Of Entry)()
      Try
        Dim SubAt As Long = SubdirectoryFor(ResourceAt, Type)
        If SubAt < 0 Then Return Items

        For Each Found As (Row As Integer, Id As UInteger) In EntriesOf(SubAt)
          If (Found.Id And &H80000000UI) = 0 Then Continue For
          Dim [Stop] As Long = ResourceAt + (Found.Id And &H7FFFFFFFUI)
          Dim Languages As List(Of (Row As Integer, Id As UInteger)) = EntriesOf([Stop])
          If Languages.Count = 0 OrElse (Languages(0).Id And &H80000000UI) <> 0 Then Continue For

          Dim Header As Byte() = Read(ResourceAt + Languages(0).Id, 16)
          If Header Is Nothing Then Continue For
          Dim DataAt As Long = FileOffset(BitConverter.ToUInt32(Header, 0))
          Dim Size As Integer = BitConverter.ToInt32(Header, 4)
          If DataAt < 0 OrElse Size <= 0 OrElse Size > 64 * 1024 * 1024 Then Continue For

          Items.Add(New Entry With {.Id = Found.Row, .DataAt = DataAt, .Size = Size})
        Next
      Catch
      End Try
      Return Items
    End Function

    Public Function Bytes(ByVal Which As Entry) As Byte()
      Return Read(Which.DataAt, Which.Size)
    End Function

    Private Function SubdirectoryFor(ByVal DirectoryAt As Long, ByVal Id As Integer) As Long
      For Each Entry As (Row As Integer, Id As UInteger) In EntriesOf(DirectoryAt)
        If Entry.Row = Id AndAlso (Entry.Id And &H80000000UI) <> 0 Then
          Return ResourceAt + (Entry.Id And &H7FFFFFFFUI)
        End If
      Next
      Return -1
    End Function

    Private Function EntriesOf(ByVal DirectoryAt As Long) As List(Of (Row As Integer, Id As UInteger))
      Dim Items As New List(Of (Row As Integer, Id As UInteger))()
      Dim Header As Byte() = Read(DirectoryAt, 16)
      If Header Is Nothing Then Return Items

      Dim CountNamed As UInt16 = BitConverter.ToUInt16(Header, 12)
      Dim CountKind As Integer = BitConverter.ToUInt16(Header, 14)
      Dim Count As Integer = CountNamed + CountKind
      If Count <= 0 OrElse Count > 4096 Then Return Items

      Dim Rows As Byte() = Read(DirectoryAt + 16, Count * 8)
      If Rows Is Nothing Then Return Items

      For At As Integer = 0 To Count - 1
        Dim Id As UInteger = BitConverter.ToUInt32(Rows, At * 8)
        Dim Row As Integer = If((Id And &H80000000UI) <> 0, -1, CInt(Id And &HFFFFUI))
        Items.Add((Row, BitConverter.ToUInt32(Rows, At * 8 + 4)))
      Next
      Return Items
    End Function

    Private Function Read(ByVal At As Long, ByVal Count As Integer) As Byte()
      If At < 0 OrElse Count <= 0 OrElse At + Count > Stream.Length Then Return Nothing
      Dim Buffer As Byte() = New Byte(Count - 1) {}
      Stream.Position = At
      Dim Got As Integer = 0
      While Got < Count
        Dim More As Integer = Stream.Read(Buffer, Got, Count - Got)
        If More <= 0 Then Return Nothing
        Got += More
      End While
      Return Buffer
    End Function

    Public Sub Dispose() Implements System.IDisposable.Dispose
      Stream.Dispose()
    End Sub

    Public NotInheritable Class Entry
      Public Id As Integer
      Public DataAt As Long
      Public Size As Integer
    End Class

    Private Structure Section
      Public VirtualAddress As UInteger
      Public VirtualSize As UInteger
      Public RawAt As UInteger
      Public RawSize As UInteger
    End Structure
  End Class

End Class
