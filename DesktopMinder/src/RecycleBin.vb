Imports System.Runtime.InteropServices

''' <summary>
''' Shared helpers only. Nothing here keeps state between calls, and each listing is read fresh from
''' the shell.
''' </summary>
Public NotInheritable Class RecycleBin

  ' -- Restoring --------------------------------------------------------
  '
  ' Beside every recycled item the bin keeps a $I file carrying the
  ' *original full path*. This is the one piece of metadata the recycle
  ' bin keeps about an item besides its name. The folder part is read
  ' through the shell's own "Original Location" column, so what we show
  ' is what the shell reports, localised into whatever culture the user
  ' runs.

  ' The shell's Recycle Bin folder is a "virtual" folder with no
  ' filesystem path, yet every read here works through it. 10 is the
  ' CSIDL_BITBUCKET constant.
  Private Const BinFolder As Integer = 10
  ' The "Original Location" column of the bin's details view. It holds
  ' the folder the item was deleted from.
  Private Const OriginalLocationColumn As Integer = 1

  ''' <summary>
  ''' Private so the class can't be created; every member is Shared.
  ''' </summary>
  Private Sub New()
  End Sub

  ''' <summary>
  ''' One Recycle Bin item: its shell display name (usually bare, the
  ''' file extension often hidden away), the real path inside the bin,
  ''' and, where the shell reports it, the item's original folder.
  ''' </summary>
  Public NotInheritable Class Entry
    Public ReadOnly Name As String
    Public ReadOnly Path As String
    Public ReadOnly OriginalLocation As String

    Public Sub New(ByVal DisplayName As String, ByVal RealPath As String,
                   ByVal CameFrom As String)
      Name = DisplayName
      Path = RealPath
      OriginalLocation = CameFrom
    End Sub

    ' Where the item was deleted from, with its original name, extension
    ' included. The display Name can be the bare name with the extension
    ' trimmed away. Blank when the shell won't say.
    Public ReadOnly Property RestoreTo As String
      Get
        Return If(String.IsNullOrWhiteSpace(OriginalLocation), "",
                  IO.Path.Combine(OriginalLocation, OriginalName))
      End Get
    End Property

    ' The item's name when it was deleted, with the extension kept. It is
    ' read from the recycled item's $I metadata where possible. If that
    ' metadata is missing or unreadable, this falls back to the bin's
    ' display name, with the real file's own extension appended back.
    Public ReadOnly Property OriginalName As String
      Get
        Try
          Dim Info As String = MetadataPath
          If Info <> "" AndAlso IO.File.Exists(Info) Then
            Dim Bytes() As Byte = IO.File.ReadAllBytes(Info)
            Dim Original As String = ""
            ' Needing more than 28 bytes keeps both the Int64 read at 0 and the Int32 read at 24
            ' inside the array.
            If Bytes.Length > 28 AndAlso
               BitConverter.ToInt64(Bytes, 0) = 2 Then
              ' Version 2 (Windows 10 and newer): the Unicode path's
              ' character count lives at offset 24, and the path itself
              ' begins at 28.
              Dim PathChars As Integer = BitConverter.ToInt32(Bytes, 24)
              ' Clamping to the bytes actually present stops a length field larger than the file
              ' from reading past its end. For example, a 100-byte file holds (100 - 28) \ 2 = 36
              ' characters, so a stored count of 40 reads only 36.
              Dim Chars As Integer = (Bytes.Length - 28) \ 2
              If PathChars > 0 Then
                Original = Text.Encoding.Unicode.GetString(
                  Bytes, 28, Math.Min(PathChars, Chars) * 2)
              End If
            ElseIf Bytes.Length > 24 AndAlso
               BitConverter.ToInt64(Bytes, 0) = 1 Then
              ' Version 1: the path is read as Unicode from offset 24 to
              ' the end of the file. There is no length field to trim it
              ' against.
              Original = Text.Encoding.Unicode.GetString(Bytes, 24, Bytes.Length - 24)
            End If
            ' The stored path ends in a NUL. Cutting there drops it and any padding, which matters
            ' most for version 1, read to the end of the file.
            Dim NullAt As Integer = Original.IndexOf(ChrW(0))
            If NullAt >= 0 Then Original = Original.Substring(0, NullAt)
            ' The original path's final component is the item's original
            ' name. It is returned just as it is, extension and all if it
            ' has one.
            Dim Leaf As String = IO.Path.GetFileName(
              Original.TrimEnd(IO.Path.DirectorySeparatorChar,
                               IO.Path.AltDirectorySeparatorChar))
            ' An empty leaf, from a root-only path or an unrecognised version, falls through to
            ' the display-name fallback.
            If Leaf <> "" Then Return Leaf
          End If
        Catch
        End Try
        ' No readable metadata beside the item, for whatever reason.
        ' Continue from the display name instead, with the extension
        ' still to be settled below.
        Dim Result As String = If(Name, "")
        Try
          Dim Extension As String = IO.Path.GetExtension(Path)
          ' The extension is added only when the display name lacks it. For example, "report" with
          ' a real path ending ".txt" becomes "report.txt", while "report.txt" is left as is.
          If Extension <> "" AndAlso
             Not Result.EndsWith(Extension, StringComparison.OrdinalIgnoreCase) Then
            Result &= Extension
          End If
        Catch
        End Try
        Return Result
      End Get
    End Property

    ' The item's "$I" twin, which is the record of where it came from.
    ' It sits beside the item in the same folder: "$R" + suffix becomes
    ' "$I" + suffix. Blank if the item's name doesn't start with "$R" or
    ' the path can't be read.
    Public ReadOnly Property MetadataPath As String
      Get
        Try
          Dim Folder As String = IO.Path.GetDirectoryName(Path)
          Dim ItemName As String = IO.Path.GetFileName(Path)
          ' An item of the stand-in bin has its .trashinfo for a twin.
          If Not ItemName.StartsWith("$R", StringComparison.OrdinalIgnoreCase) Then Return TrashCan.InfoOf(Path)
          ' For example, "$RAB12CD.docx" pairs with "$IAB12CD.docx".
          Return IO.Path.Combine(Folder, "$I" & ItemName.Substring(2))
        Catch
          Return ""
        End Try
      End Get
    End Property
  End Class

  ' What sits in the bin right now.
  Public Shared Function Items() As List(Of Entry)
    Dim Found As New List(Of Entry)
    Try
      ' The shell automation object is created from its CLSID, and the bin is opened through it by
      ' CSIDL.
      Dim Bin As Shell32.Folder =
        CType(Activator.CreateInstance(
          Marshal.GetTypeFromCLSID(New Guid("13709620-C279-11CE-A49E-444553540000"))),
          Shell32.Shell).NameSpace(BinFolder)
      ' With no bin folder the list is empty, not an error.
      If Bin Is Nothing Then Return Found
      For Each Item As Shell32.FolderItem In Bin.Items
        ' One item we can't read shouldn't spoil the rest.
        Try
          Found.Add(New Entry(Item.Name, Item.Path, Bin.GetDetailsOf(Item, OriginalLocationColumn)))
        Catch ex As Exception
        End Try
      Next
    Catch ex As Exception
    End Try
    ' Without the shell (under Mono) the stand-in bin, the user's Trash, is read.
    If Found.Count = 0 AndAlso Environment.OSVersion.Platform = PlatformID.Unix Then
      Found.AddRange(TrashCan.Items().Select(Function(One) New Entry(One.Name, One.Path, One.CameFrom)))
    End If
    ' This never throws. A failure partway returns whatever was gathered so far, possibly nothing.
    Return Found
  End Function

  ''' <summary>
  ''' Restores every item in the bin to where it came from. Succeeds
  ''' once any item was moved.
  ''' </summary>
  Public Shared Function RestoreAll(Owner As IntPtr) As Task(Of Boolean)
    ' The bin's contents are read once, when the call is made.
    Return Restore(Items(), Owner)
  End Function

  ''' <summary>
  ''' Restores the given items to where they came from, through the
  ''' shell, one item at a time. Each item keeps its original name. An
  ''' original folder that no longer exists is created first. When an
  ''' item was moved, its $I metadata record is removed. Succeeds once
  ''' any item was moved.
  ''' </summary>
  Public Shared Async Function Restore(Chosen As IEnumerable(Of Entry),
                                       Owner As IntPtr) As Task(Of Boolean)
    Dim Moved As Boolean = False
    For Each Entry As Entry In Chosen
      ' Without an original folder there is nowhere to move the item, so it is left in the bin.
      If String.IsNullOrWhiteSpace(Entry.OriginalLocation) Then Continue For
      Try
        If Not IO.Directory.Exists(Entry.OriginalLocation) Then
          IO.Directory.CreateDirectory(Entry.OriginalLocation)
        End If
        ' The item is moved where its recycle metadata names it came from.
        Dim Moves As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
          {Entry.Path, Entry.OriginalName}
        }
        Dim Result As Transfers.Outcome = Await ShellFiles.Perform(
          Owner, ShellFiles.Operations.MoveItems, {Entry.Path}, Entry.OriginalLocation,
          True, False, False, False, Moves, False)
        If Result.Completed Then
          Discard(Entry.MetadataPath)
          Moved = True
        End If
      Catch ex As Exception
      End Try
    Next
    ' One item failing doesn't stop the rest. True means at least one item moved.
    Return Moved
  End Function

  ''' <summary>
  ''' Deletes the given items for good, through the shell. Both the items
  ''' and their $I records go in one operation, with no Recycle Bin
  ''' behind them this time.
  ''' </summary>
  Public Shared Async Function DeletePermanently(Chosen As IEnumerable(Of Entry),
                                                 Owner As IntPtr) As Task(Of Boolean)
    Dim Everything As New List(Of String)
    For Each Entry As Entry In Chosen
      Everything.Add(Entry.Path)
      Dim Info As String = Entry.MetadataPath
      If Info <> "" AndAlso IO.File.Exists(Info) Then Everything.Add(Info)
    Next
    ' When nothing is chosen, the shell is never called.
    If Everything.Count = 0 Then Return False
    Dim Result As Transfers.Outcome = Await ShellFiles.Perform(
      Owner, ShellFiles.Operations.DeleteItems, Everything, "",
      True, True, False, False, Nothing, False)
    Return Result.Completed
  End Function

  ''' <summary>
  ''' A blank or missing path is a no-op, and any error is swallowed.
  ''' </summary>
  Private Shared Sub Discard(ByVal Path As String)
    Try
      If Path <> "" AndAlso IO.File.Exists(Path) Then IO.File.Delete(Path)
    Catch ex As Exception
    End Try
  End Sub

  <DllImport("shell32.dll", EntryPoint:="SHEmptyRecycleBin", CharSet:=CharSet.Unicode)>
  Private Shared Function SHEmptyRecycleBin(hwnd As IntPtr, pszRootPath As String,
                                            dwFlags As UInteger) As Integer
  End Function
  Private Const SHERB_NOCONFIRMATION As UInteger = &H1
  Private Const SHERB_NOSOUND As UInteger = &H4

  Public Shared Function ClearAll(Owner As IntPtr) As Boolean
    Try
      ' A Nothing root path empties the bin on every drive. Zero is S_OK.
      Return SHEmptyRecycleBin(Owner, Nothing, SHERB_NOCONFIRMATION Or SHERB_NOSOUND) = 0
    Catch ex As DllNotFoundException
      ' Without shell32 (under Mono) the stand-in bin is emptied.
      Return TrashCan.Empty()
    Catch ex As Exception
      Return False
    End Try
  End Function

End Class
