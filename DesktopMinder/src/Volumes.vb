Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

''' <summary>
''' Questions about drives: how much space they have, what they are
''' called, and giving them a new name.
''' </summary>
Public NotInheritable Class Volumes

  Private Sub New()
  End Sub

  ''' <summary>
  ''' The bytes free to the caller on the drive holding FullPath,
  ''' or -1 on any trouble.
  ''' </summary>
  Public Shared Function FreeSpace(FullPath As String) As Int64

    Try
      ' -1 means trouble, because 0 free bytes is a real answer.
      If String.IsNullOrWhiteSpace(FullPath) Then Return -1L

      Dim toCaller As UInt64 = 0
      Dim total As UInt64 = 0
      Dim free As UInt64 = 0

      ' GetDiskFreeSpaceEx takes any path on the drive; on a volume
      ' too big for an Int64 you get the largest an Int64 can hold.
      If Not DiskFreeSpace(FullPath, toCaller, total, free) Then Return -1L

      ' Without the clamp, CLng would overflow for a value above Int64.MaxValue.
      Return CLng(Math.Min(toCaller, CULng(Int64.MaxValue)))

    Catch ex As Exception
      Return -1L
    End Try

  End Function

  ''' <summary>
  ''' The drive's capacity and the space free to the caller, or
  ''' Nothing on any trouble.
  ''' </summary>
  Public Shared Function SpaceOn(FullPath As String) As DiskSpace

    Try
      If String.IsNullOrWhiteSpace(FullPath) Then Return Nothing

      Dim toCaller As UInt64 = 0
      Dim total As UInt64 = 0
      Dim free As UInt64 = 0

      ' Both come from this one call, so they come together too.
      If Not DiskFreeSpace(FullPath, toCaller, total, free) Then Return Nothing

      ' Capacity is passed first and free-to-caller second, each clamped the same way.
      Return New DiskSpace(CLng(Math.Min(total, CULng(Int64.MaxValue))), CLng(Math.Min(toCaller, CULng(Int64.MaxValue))))

    Catch ex As Exception
      Return Nothing
    End Try

  End Function

  ''' <summary>
  ''' Whether Root is a drive whose space is worth showing: a
  ''' removable, fixed or network drive.
  ''' </summary>
  Public Shared Function HasRoomToShow(Root As String) As Boolean

    Try
      ' This is checked first, so a DriveInfo is only ever built for a root.
      If Not IsDrive(Root) Then Return False

      Select Case New DriveInfo(Root).DriveType
        Case DriveType.Removable, DriveType.Fixed, DriveType.Network
          Return True
        Case Else
          Return False
      End Select

    Catch ex As Exception
      Return False
    End Try

  End Function

  ''' <summary>
  ''' A number of bytes as a short text in KB, MB or GB.
  ''' </summary>
  Public Shared Function Roomy(Bytes As Int64) As String

    Const gigabyte As Double = 1024 * 1024 * 1024
    Const megabyte As Double = 1024 * 1024

    ' For example, 150 GB shows "150 GB", 1.5 GB shows "1.5 GB", 500 MB shows "500 MB", and 3000
    ' bytes shows "3 KB". A -1 from FreeSpace is not caught here and comes out in KB. Separators
    ' follow the current culture.
    If Bytes >= 100 * gigabyte Then Return (Bytes / gigabyte).ToString("N0") & " GB"
    If Bytes >= gigabyte Then Return (Bytes / gigabyte).ToString("N1") & " GB"
    If Bytes >= megabyte Then Return (Bytes / megabyte).ToString("N0") & " MB"
    Return (Bytes / 1024).ToString("N0") & " KB"

  End Function

  ''' <summary>
  ''' Whether FullPath may be looked into freely: nothing at all, a
  ''' shell item, or a place on the system drive.
  ''' </summary>
  Public Shared Function CanBeMapped(FullPath As String) As Boolean

    Try
      If String.IsNullOrWhiteSpace(FullPath) Then Return True

      ' A shell item ("::{...}") names no drive at all.
      If FullPath.StartsWith("::", StringComparison.Ordinal) Then Return True

      ' Anything reached over the network is not.
      If FullPath.StartsWith("\\", StringComparison.Ordinal) Then Return False

      ' A relative path resolves against the current directory before its root is taken.
      Dim d As String = Path.GetPathRoot(Path.GetFullPath(FullPath))
      If String.IsNullOrEmpty(d) OrElse d.StartsWith("\\", StringComparison.Ordinal) Then Return False

      ' The comparison ignores case, so "c:\" matches a system root of "C:\".
      Return String.Equals(d, SystemRoot_, StringComparison.OrdinalIgnoreCase)

    Catch ex As Exception
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Whether FullPath is the root of a drive (e.g. "C:\").
  ''' </summary>
  Public Shared Function IsDrive(FullPath As String) As Boolean

    Try
      If String.IsNullOrWhiteSpace(FullPath) Then Return False
      ' "C:\" is a drive. "C:" resolves to the current directory on C, so it counts only when that
      ' directory is the root.
      Dim full As String = Path.GetFullPath(FullPath)
      Return String.Equals(full, Path.GetPathRoot(full), StringComparison.OrdinalIgnoreCase)
    Catch ex As Exception
      Return False
    End Try

  End Function

  ''' <summary>
  ''' What a drive is called: its name with the letter in brackets
  ''' (e.g. "OS (C:)"), or just "C:" when it has no name.
  ''' </summary>
  Public Shared Function TitleOf(FullPath As String) As String

    Dim letter_ As String
    Try
      ' Trailing separators go, so "C:\" becomes "C:".
      letter_ = Path.GetPathRoot(Path.GetFullPath(FullPath)).
        TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
    Catch ex As Exception
      letter_ = If(FullPath, "").TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
    End Try

    Dim name As String = NameOf_(FullPath)

    If name = "" Then Return letter_
    ' A root with no colon, such as a share, gets its name alone, without brackets.
    If letter_ = "" OrElse Not letter_.Contains(":"c) Then Return name

    Return name & " (" & letter_ & ")"

  End Function

  ''' <summary>
  ''' Whether FullPath is on the network: a UNC path or a mapped drive.
  ''' </summary>
  Public Shared Function IsRemote(FullPath As String) As Boolean

    Try
      If String.IsNullOrWhiteSpace(FullPath) Then Return False

      If FullPath.StartsWith("\\") Then Return True

      Dim drive As String = Path.GetPathRoot(FullPath)
      ' Only a letter root reaches DriveInfo. A relative path has an empty root and answers False.
      If String.IsNullOrEmpty(drive) OrElse drive.Length < 2 OrElse drive(1) <> ":"c Then Return False

      Return New IO.DriveInfo(drive).DriveType = DriveType.Network

    Catch ex As Exception
      Return False
    End Try

  End Function

  ''' <summary>
  ''' The name a drive is known by: the name recorded for a network
  ''' mapping, else its volume label.  "" for anything that is not a
  ''' drive, or on any trouble.
  ''' </summary>
  Public Shared Function NameOf_(FullPath As String) As String

    ' Only the root of a drive has a name.
    If Not IsDrive(FullPath) Then Return ""

    Try
      Dim drive As New DriveInfo(FullPath)

      ' A mapped network drive may have a name recorded for it in the
      ' registry, where Explorer keeps it; if so, that is its name.
      If drive.DriveType = DriveType.Network Then
        Dim share As String = RemoteShare(drive)
        If share <> "" Then
          ' The key or its value may be absent; either way the volume label is used.
          Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(MountPointFor(share))
            If key IsNot Nothing Then
              Dim said As String = TryCast(key.GetValue("_LabelFromReg"), String)
              If Not String.IsNullOrEmpty(said) Then Return said
            End If
          End Using
        End If
      End If

      ' Otherwise the volume's own label.
      Return If(drive.VolumeLabel, "")
    Catch ex As Exception
      Return ""
    End Try

  End Function

  ''' <summary>
  ''' Give the drive FullPath a new label.  A blank label removes the name.
  ''' </summary>
  Public Shared Function Rename(FullPath As String, NewLabel As String) As Boolean

    ' Only the root of a drive can be renamed.
    If Not IsDrive(FullPath) Then
      Complain("Only a drive can be renamed here.")
      Return False
    End If

    ' The length check, the character check and the blank test all apply to the trimmed text, so
    ' all-blank input clears the name.
    Dim label As String = If(NewLabel, "").Trim()

    ' Any label longer than 32 characters, such as one of 33, is refused before Windows is asked.
    If label.Length > LongestLabel Then
      Complain("A drive name can be at most " & LongestLabel.ToString() & " characters.")
      Return False
    End If

    ' Characters no drive name may contain.
    If label.IndexOfAny(Forbidden) >= 0 Then
      Complain("A drive name cannot contain any of  \ / : * ? "" < > |")
      Return False
    End If

    ' The drive must be readable.
    Dim drive As DriveInfo
    Try
      drive = New DriveInfo(FullPath)
    Catch ex As Exception
      Complain("That drive could not be read.")
      Return False
    End Try

    ' A network mapping is named in the registry; any other drive on its volume.
    If drive.DriveType = DriveType.Network Then
      Return NameTheMapping(drive, label)
    End If

    Return NameTheVolume(drive, label)

  End Function

  ''' <summary>
  ''' Give the volume Which the label Wanted; a blank Wanted removes it.
  ''' </summary>
  Private Shared Function NameTheVolume(Which As DriveInfo, Wanted As String) As Boolean

    Try
      ' The shell is refreshed only when the label actually changed.
      If SetVolumeLabelW(Which.RootDirectory.FullName, Wanted) Then
        Refresh()
        Return True
      End If

      ' Why it failed is only known from the last error.
      Dim why As Int32 = Marshal.GetLastWin32Error()
      If why = ERROR_ACCESS_DENIED Then
        Complain("Renaming " & Which.Name & " needs administrator rights.")
      Else
        Complain("Windows would not rename " & Which.Name & " (error " & why.ToString() & ").")
      End If

    Catch ex As Exception
      Complain("Could not rename " & Which.Name & ":" & vbCrLf & vbCrLf & ex.Message)
    End Try

    Return False

  End Function

  ''' <summary>
  ''' Record Wanted as the name Explorer shows for the mapped drive
  ''' Which; a blank Wanted removes it.
  ''' </summary>
  Private Shared Function NameTheMapping(Which As DriveInfo, Wanted As String) As Boolean

    ' A mapping is named after the share it stands for.
    Dim share As String = RemoteShare(Which)
    If share = "" Then
      Complain("Could not work out what " & Which.Name & " is mapped to.")
      Return False
    End If

    Try
      ' CreateSubKey makes the key if it is missing, so even clearing a name may leave an empty
      ' key behind.
      Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(MountPointFor(share))

        If key Is Nothing Then
          Complain("Could not record a name for " & Which.Name & ".")
          Return False
        End If

        If Wanted = "" Then
          ' With False, a value that was never there raises no error.
          key.DeleteValue("_LabelFromReg", False)
        Else
          key.SetValue("_LabelFromReg", Wanted, RegistryValueKind.String)
        End If

      End Using

      ' This runs after the key is closed, so the value is written before the shell is told.
      Refresh()
      Return True

    Catch ex As Exception
      Complain("Could not rename " & Which.Name & ":" & vbCrLf & vbCrLf & ex.Message)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' The remote path a mapped drive stands for, as recorded under
  ''' HKCU\Network, or "" if there is none.
  ''' </summary>
  Private Shared Function RemoteShare(Which As DriveInfo) As String

    Try
      Dim area As String = Which.RootDirectory.FullName
      ' Name is like "Z:\", so this is just the letter, "Z". Only a letter with a key under
      ' HKCU\Network is found; any other mapping gives "".
      Dim runLetter As String = Which.Name.Substring(0, 1)

      Using runKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Network\" & runLetter)
        If runKey IsNot Nothing Then
          Dim remotePath As String = TryCast(runKey.GetValue("RemotePath"), String)
          If Not String.IsNullOrWhiteSpace(remotePath) Then Return remotePath
        End If
      End Using

      Return ""

    Catch ex As Exception
      Return ""
    End Try

  End Function

  ''' <summary>
  ''' The registry path Explorer keeps a mapping's label in.  The
  ''' share's leading backslashes go, and the others become "#".
  ''' </summary>
  Private Shared Function MountPointFor(Share As String) As String
    ' For example, "\\server\share" becomes "...\MountPoints2\##server#share".
    Dim words As String = Share.TrimStart("\"c).Replace("\"c, "#"c)
    Return "Software\Microsoft\Windows\CurrentVersion\Explorer\MountPoints2\##" & words
  End Function

  ''' <summary>
  ''' Tell the shell that something has changed, so the new name shows.
  ''' </summary>
  Private Shared Sub Refresh()
    Try
      SHChangeNotify(SHCNE_ASSOCCHANGED, SHCNF_IDLIST, IntPtr.Zero, IntPtr.Zero)
    Catch ex As Exception
      ' Not worth upsetting the person over.
    End Try
  End Sub

  ''' <summary>
  ''' Every failing path in renaming shows this box before returning False, and the box holds up the
  ''' calling thread until it is dismissed.
  ''' </summary>
  Private Shared Sub Complain(Why As String)
    FenreVel.SuperMessages.MsgBox(Why, "Rename", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
  End Sub

#Region "Windows"

  ' The 9 characters (\/:*?"<>|) not allowed in a label.
  Private Shared ReadOnly Forbidden As Char() = "\/:*?""<>|".ToCharArray()

  ' The longest label we accept (NTFS allows 32 characters).
  Private Const LongestLabel As Int32 = 32

  ' Tell the shell something has changed.
  Private Const SHCNE_ASSOCCHANGED As Int32 = &H8000000
  Private Const SHCNF_IDLIST As UInt32 = &H0
  Private Const ERROR_ACCESS_DENIED As Int32 = 5

  ' The drive Windows is installed on (under Mono there is no system directory: the root, "/").
  Private Shared ReadOnly SystemRoot_ As String = IO.Path.GetPathRoot(If(Environment.SystemDirectory = "", "/", Environment.SystemDirectory))

  ''' <summary>
  ''' Set (or, given an empty label, clear) a volume's label.
  ''' </summary>
  <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
  Private Shared Function SetVolumeLabelW(RootPath As String, Label As String) As Boolean
  End Function

  ''' <summary>
  ''' Tell the shell that something has changed.
  ''' </summary>
  <DllImport("shell32.dll", CharSet:=CharSet.Unicode)>
  Private Shared Sub SHChangeNotify(EventId As Int32, Flags As UInt32, Item1 As IntPtr, Item2 As IntPtr)
  End Sub

  ''' <summary>
  ''' GetDiskFreeSpaceEx, or where kernel32 does not have it (under Mono) the same three
  ''' numbers from the drive mounted deepest above Directory.
  ''' </summary>
  Private Shared Function DiskFreeSpace(Directory As String, ByRef FreeToCaller As UInt64,
                                        ByRef Total As UInt64, ByRef TotalFree As UInt64) As Boolean
    Try
      Return GetDiskFreeSpaceExW(Directory, FreeToCaller, Total, TotalFree)
    Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
      Dim Full As String = Path.GetFullPath(Directory)
      Dim Holding As DriveInfo = DriveInfo.GetDrives().Where(Function(D) Full.StartsWith(D.RootDirectory.FullName, StringComparison.Ordinal)).
        OrderByDescending(Function(D) D.RootDirectory.FullName.Length).FirstOrDefault()
      If Holding Is Nothing OrElse Not Holding.IsReady Then Return False
      FreeToCaller = CULng(Holding.AvailableFreeSpace) : Total = CULng(Holding.TotalSize) : TotalFree = CULng(Holding.TotalFreeSpace)
      Return True
    End Try
  End Function

  ''' <summary>
  ''' In bytes: free to the caller, total, and total free, for the
  ''' drive holding Directory.
  ''' </summary>
  <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
  Private Shared Function GetDiskFreeSpaceExW(ByVal Directory As String,
                                              ByRef FreeToCaller As UInt64,
                                              ByRef Total As UInt64,
                                              ByRef TotalFree As UInt64) As Boolean
  End Function

#End Region

End Class
