' Puts a chosen icon file onto a folder, a .lnk shortcut or a .url page, takes it off again, and
' repoints such items when an icon is renamed. Dress and Undress first check the target with Wears
' and then branch by kind. After a success they update a hidden roster of wearing paths through
' Noted and signal the change through Told. Shortcuts and pages are rewritten inside Rewritten,
' which lifts their attributes and puts them back afterwards. Follow walks the roster plus extra
' places and repoints what still names the old icon, and every roster read or write happens under
' Gate.
Imports System.Runtime.InteropServices

Partial Public NotInheritable Class Dressing
  ''' <summary>
  ''' Name of the hidden icon copy kept inside a dressed folder; Wearing and Repointed treat a
  ''' folder as dressed only while this file exists.
  ''' </summary>
  Public Const FolderIcon As String = ".Icon.ico"
  Private Const WindowsFile As String = "desktop.ini"
  Private Const ShellSection As String = ".ShellClassInfo"
  Private Const UrlSection As String = "InternetShortcut"
  Public Const WearersFile As String = "Wearers.txt"
  ''' <summary>
  ''' Message for the IOExceptions Repointed throws; Follow copies the message into Missed.
  ''' </summary>
  Private Const Unwritable As String = "it could not be written, and shows no icon until it is given it again"
  ''' <summary>
  ''' Values passed to SHChangeNotify by Told: an item or a directory update, with Item given as a
  ''' path string that matches the Unicode buffer Told allocates, and without waiting.
  ''' </summary>
  Private Const UpdateItem As Integer = 8192
  Private Const UpdateDir As Integer = 4096
  Private Const ByPath As UInteger = 5
  Private Const DoNotWait As UInteger = 8192

  <DllImport("shell32.dll", CharSet:=CharSet.Unicode)>
  Private Shared Sub SHChangeNotify(What As Integer, How As UInteger, Item As IntPtr, Other As IntPtr)
  End Sub
  ''' <summary>
  ''' Lock shared by Wearers, Noted and Candidates, so a roster read can never interleave with a
  ''' rewrite.
  ''' </summary>
  Private Shared ReadOnly Gate As New Object

  ''' <summary>
  ''' Only shared members are used, so no instance is ever made.
  ''' </summary>
  Private Sub New()
  End Sub
  ''' <summary>
  ''' Checks the extension only, so a .lnk or .url path that does not exist still passes; later file
  ''' calls then fail and are caught.
  ''' </summary>
  Public Shared Function Wears(FullPath As String) As Boolean
    Try
      If String.IsNullOrWhiteSpace(FullPath) Then Return False
      If IO.Directory.Exists(FullPath) Then Return True
      Dim Kind As String = IO.Path.GetExtension(FullPath)
      Return Kind.Equals(".lnk", StringComparison.OrdinalIgnoreCase) OrElse Kind.Equals(".url", StringComparison.OrdinalIgnoreCase)
    Catch Ex As Exception
      Return False
    End Try
  End Function
  ''' <summary>
  ''' Returns the icon's base name, or "" when nothing is worn. For example, a shortcut pointing at
  ''' C:\Lib\Star.ico gives "Star", but only if IconLibrary.Holds that file.
  ''' </summary>
  Public Shared Function Wearing(FullPath As String) As String
    Dim Unused As Integer
    Try
      If IO.Directory.Exists(FullPath) Then
        If Not IO.File.Exists(IO.Path.Combine(FullPath, FolderIcon)) Then Return ""
        ' Folders keep the name in Folder_Settings, because the icon copy itself is always named
        ' FolderIcon.
        Return New Folder_Settings(FullPath).IconName()
      End If
      Dim IconFile As String = ""
      If IO.Path.GetExtension(FullPath).Equals(".lnk", StringComparison.OrdinalIgnoreCase) Then
        IconFile = Shortcuts.IconNamed(FullPath)
      ElseIf IO.Path.GetExtension(FullPath).Equals(".url", StringComparison.OrdinalIgnoreCase) Then
        IconFile = UrlFile.IconOf(FullPath, Unused)
      End If
      If IconFile = "" OrElse Not IconLibrary.Holds(IconFile) Then Return ""
      Return IO.Path.GetFileNameWithoutExtension(IconFile)
    Catch Ex As Exception
      Return ""
    End Try
  End Function
  Public Shared Function Dress(FullPath As String, IconPath As String) As Boolean
    Dim Worn As Boolean
    Try
      If Not Wears(FullPath) Then Return False
      If String.IsNullOrWhiteSpace(IconPath) OrElse Not IO.File.Exists(IconPath) Then Return False
      If IO.Directory.Exists(FullPath) Then
        Worn = DressFolder(FullPath, IconPath)
      ElseIf IO.Path.GetExtension(FullPath).Equals(".lnk", StringComparison.OrdinalIgnoreCase) Then
        Worn = DressLink(FullPath, IconPath)
      Else
        Worn = DressPage(FullPath, IconPath)
      End If
      ' Only library icons that are not shipped are listed; dressing with any other icon passes
      ' False, which drops the path from the roster if it was there.
      If Worn Then Noted(FullPath, IconLibrary.Holds(IconPath) AndAlso Not IconLibrary.IsShipped(IconPath))
      Return Worn
    Catch Ex As Exception
      Return False
    End Try
  End Function
  ''' <summary>
  ''' Each target is bared before it is written, so a hidden or read-only copy left by an earlier
  ''' dressing can be overwritten.
  ''' </summary>
  Private Shared Function DressFolder(FolderPath As String, IconPath As String) As Boolean
    Dim IconFile As String = IO.Path.Combine(FolderPath, FolderIcon)
    Bare(IconFile)
    IO.File.Copy(IconPath, IconFile, True)
    IO.File.SetAttributes(IconFile, IO.FileAttributes.Hidden)
    Dim Ini As String = IO.Path.Combine(FolderPath, WindowsFile)
    Bare(Ini)
    Using File As New FenreVel.Settings(Ini)
      ' The ",0" selects the first icon in the file.
      File.SetValue(ShellSection, "IconResource", FolderIcon & ",0")
      File.Save(True)
    End Using
    If IO.File.Exists(Ini) Then IO.File.SetAttributes(Ini, IO.FileAttributes.Hidden Or IO.FileAttributes.System)
    Dim Dir As New IO.DirectoryInfo(FolderPath)
    ' The shell reads desktop.ini only for folders marked System or ReadOnly, so without this flag
    ' the icon would not show.
    Dir.Attributes = Dir.Attributes Or IO.FileAttributes.System
    Dim Trimmings As New Folder_Settings(FolderPath)
    ' Storing the base name lets Wearing and Repointed match the folder by icon name later.
    Trimmings.SetIconName(IO.Path.GetFileNameWithoutExtension(IconPath))
    Trimmings.Save()
    Told(FolderPath, True)
    Return True
  End Function
  ''' <summary>
  ''' Opens the existing shortcut by path and rewrites its icon location. Undress calls it with "",
  ''' which leaves the location as ",0".
  ''' </summary>
  Private Shared Function DressLink(FullPath As String, IconPath As String) As Boolean
    Dim Worn As Boolean = Rewritten(FullPath, Function() As Boolean
                                                Dim Shell As New IWshRuntimeLibrary.WshShell
                                                Dim Link As IWshRuntimeLibrary.WshShortcut = CType(Shell.CreateShortcut(FullPath), IWshRuntimeLibrary.WshShortcut)
                                                Link.IconLocation = IconPath & ",0"
                                                Link.Save()
                                                Return True
                                              End Function)
    If Worn Then Told(FullPath, False)
    Return Worn
  End Function
  Private Shared Function DressPage(FullPath As String, IconPath As String) As Boolean
    ' AndAlso means IconIndex is written only when IconFile was written successfully.
    Dim Worn As Boolean = Rewritten(FullPath, Function() UrlFile.SetValue(FullPath, "IconFile", IconPath) AndAlso UrlFile.SetValue(FullPath, "IconIndex", "0"))
    If Worn Then Told(FullPath, False)
    Return Worn
  End Function
  ''' <summary>
  ''' Reads the attributes before anything changes, so a missing file throws here untouched. The
  ''' Finally restores them even when Work throws. Failures in that restore are swallowed, so Work's
  ''' own result or exception is what the caller sees.
  ''' </summary>
  Private Shared Function Rewritten(FullPath As String, Work As Func(Of Boolean)) As Boolean
    Dim AsRead As IO.FileAttributes = IO.File.GetAttributes(FullPath)
    Bare(FullPath)
    Try
      Return Work.Invoke()
    Finally
      Try
        IO.File.SetAttributes(FullPath, AsRead)
      Catch Ex As Exception
      End Try
    End Try
  End Function
  Public Shared Function Undress(FullPath As String) As Boolean
    Try
      If Not Wears(FullPath) Then Return False
      Dim Undressed As Boolean
      If IO.Directory.Exists(FullPath) Then
        Undressed = UndressFolder(FullPath)
      ElseIf IO.Path.GetExtension(FullPath).Equals(".lnk", StringComparison.OrdinalIgnoreCase) Then
        Undressed = DressLink(FullPath, "")
      Else
        ' Pages are handled inline rather than through DressPage, so Told is called here for this
        ' branch.
        Undressed = Rewritten(FullPath, Function() UrlFile.SetValue(FullPath, "IconFile", Nothing) AndAlso UrlFile.SetValue(FullPath, "IconIndex", Nothing))
        If Undressed Then Told(FullPath, False)
      End If
      If Undressed Then Noted(FullPath, False)
      Return Undressed
    Catch Ex As Exception
      Return False
    End Try
  End Function
  ''' <summary>
  ''' Always returns True once no step throws. The folder's System attribute is left set.
  ''' </summary>
  Private Shared Function UndressFolder(FolderPath As String) As Boolean
    Dim IconFile As String = IO.Path.Combine(FolderPath, FolderIcon)
    If IO.File.Exists(IconFile) Then
      Bare(IconFile)
      IO.File.Delete(IconFile)
    End If
    Dim Ini As String = IO.Path.Combine(FolderPath, WindowsFile)
    If IO.File.Exists(Ini) Then
      Bare(Ini)
      Using File As New FenreVel.Settings(Ini)
        ' IconResource is removed only when it points at FolderIcon, so an icon set by some other
        ' means stays.
        If File.GetValue(ShellSection, "IconResource", "").StartsWith(FolderIcon, StringComparison.OrdinalIgnoreCase) Then
          File.DeleteValue(ShellSection, "IconResource")
          File.Save(True)
        End If
      End Using
      IO.File.SetAttributes(Ini, IO.FileAttributes.Hidden Or IO.FileAttributes.System)
    End If
    Dim Trimmings As New Folder_Settings(FolderPath)
    Trimmings.SetIconName("")
    Trimmings.Save()
    Told(FolderPath, True)
    Return True
  End Function
  Private Shared Function Roll() As String
    Return IO.Path.Combine(IconLibrary.Mine, WearersFile)
  End Function
  ''' <summary>
  ''' Turns the unreadable case into an empty list, so callers of Wearers cannot tell it apart from
  ''' an empty roster.
  ''' </summary>
  Public Shared Function Wearers() As List(Of String)
    SyncLock Gate
      Return If(Listed(), New List(Of String))
    End SyncLock
  End Function
  ''' <summary>
  ''' Has three outcomes: an empty list when the file is absent, Nothing when checking or reading
  ''' fails, and otherwise the trimmed, non-blank lines with case-insensitive duplicates removed.
  ''' For example, "C:\A", " c:\a " and "" give just "C:\A". Callers hold Gate.
  ''' </summary>
  Private Shared Function Listed() As List(Of String)
    Dim File As String = Roll()
    Try
      If Not IO.File.Exists(File) Then Return New List(Of String)
    Catch Ex As Exception
      Return Nothing
    End Try
    Try
      Return IO.File.ReadAllLines(File).Select(Function(Line As String) Line.Trim()).Where(Function(Line As String) Line <> "").Distinct(StringComparer.OrdinalIgnoreCase).ToList()
    Catch Ex As Exception
      Return Nothing
    End Try
  End Function
  ''' <summary>
  ''' Read-modify-write under Gate. It returns without writing when the roster could not be read, so
  ''' a partial list never replaces it, and when membership already matches Wearing_. Membership
  ''' uses SamePath, so "C:\A\" and "c:\a" count as one entry.
  ''' </summary>
  Private Shared Sub Noted(FullPath As String, Wearing_ As Boolean)
    Try
      SyncLock Gate
        Dim List As List(Of String) = Listed()
        If List Is Nothing Then Return
        If List.Any(Function(One As String) SamePath(One, FullPath)) = Wearing_ Then Return
        If Wearing_ Then
          List.Add(FullPath)
        Else
          List.RemoveAll(Function(One As String) SamePath(One, FullPath))
        End If
        Dim File As String = Roll()
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(File))
        ' Clears the Hidden flag left by the previous write, because File.WriteAllLines refuses to
        ' overwrite a hidden file.
        Bare(File)
        IO.File.WriteAllLines(File, CType(List, IEnumerable(Of String)))
        IO.File.SetAttributes(File, IO.FileAttributes.Hidden)
      End SyncLock
    Catch Ex As Exception
    End Try
  End Sub
  ''' <summary>
  ''' Returns how many items were repointed. Done is keyed on Whole, so a path reached through both
  ''' the roster and Also is handled once. Each repointed item is noted, so items found only through
  ''' Also join the roster.
  ''' </summary>
  Public Shared Function Follow(OldIcon As String, NewIcon As String, Optional Also As IEnumerable(Of String) = Nothing, Optional Missed As List(Of String) = Nothing) As Integer
    Dim Retagged As Integer = 0
    Dim Done As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Dim Unknown As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    For Each FullPath As String In Candidates(Also, Missed, Unknown)
      If Not Done.Add(Whole(FullPath)) Then Continue For
      Try
        ' Only roster entries, which Candidates records in Unknown, are probed. An unreadable one
        ' is reported instead of being skipped silently as not wearing the icon.
        If Unknown.Contains(FullPath) AndAlso Not Readable(FullPath) Then
          Throw New IO.IOException("it could not be read, and may still name the icon by its old name")
        End If
        If Repointed(FullPath, OldIcon, NewIcon) Then
          Retagged += 1
          Noted(FullPath, True)
        End If
      Catch Ex As Exception
        ' Each entry reads "path -- reason", with any trailing separator removed.
        If Missed IsNot Nothing Then Missed.Add(FullPath.TrimEnd(IO.Path.DirectorySeparatorChar) & " -- " & Ex.Message)
      End Try
    Next
    Return Retagged
  End Function
  ''' <summary>
  ''' Probes one byte. For a folder it probes the file Folder_Settings.FileFor names instead. An
  ''' empty name or a missing file counts as readable, since there is nothing to fail. Sharing
  ''' ReadWrite and Delete keeps another process's open handle from failing the probe.
  ''' </summary>
  Private Shared Function Readable(FullPath As String) As Boolean
    Try
      If IO.Directory.Exists(FullPath) Then
        FullPath = Folder_Settings.FileFor(FullPath)
        If FullPath = "" Then Return True
      ElseIf Not IO.File.Exists(FullPath) Then
        Return True
      End If
      Using Probe As New IO.FileStream(FullPath, IO.FileMode.Open, IO.FileAccess.Read,
                                       IO.FileShare.ReadWrite Or IO.FileShare.Delete)
        Probe.ReadByte()
      End Using
      Return True
    Catch Ex As Exception
      Return False
    End Try
  End Function
  ''' <summary>
  ''' The roster comes first and is recorded in Known. Each extra file is then added as it is. Each
  ''' local extra folder is added along with its top-level .url and .lnk files, while remote folders
  ''' are skipped. A failing extra is dropped without notice. The result is returned through the
  ''' function name.
  ''' </summary>
  Private Shared Function Candidates(Also As IEnumerable(Of String), Missed As List(Of String), Known As HashSet(Of String)) As List(Of String)
    Dim List As List(Of String)
    SyncLock Gate
      List = Listed()
    End SyncLock
    If List Is Nothing Then
      If Missed IsNot Nothing Then Missed.Add(IO.Path.Combine(IconLibrary.Mine, WearersFile) & " -- the list of what wears your icons could not be read, so only the places on show were looked in")
    End If
    Candidates = If(List, New List(Of String))
    For Each Ever As String In Candidates
      Known.Add(Ever)
    Next
    For Each Extra As String In If(Also, Array.Empty(Of String))
      Try
        If String.IsNullOrWhiteSpace(Extra) Then Continue For
        If IO.File.Exists(Extra) Then
          Candidates.Add(Extra)
        ElseIf IO.Directory.Exists(Extra) AndAlso Not Volumes.IsRemote(Extra) Then
          Candidates.Add(Extra)
          Candidates.AddRange(IO.Directory.EnumerateFiles(Extra, "*.url"))
          Candidates.AddRange(IO.Directory.EnumerateFiles(Extra, "*.lnk"))
        End If
      Catch Ex As Exception
      End Try
    Next
  End Function
  ''' <summary>
  ''' False means the item does not wear OldIcon. An IOException means it matched but could not be
  ''' rewritten, which Follow records in Missed. Folders are matched by icon base name, while
  ''' shortcuts and pages are matched by full path through SamePath.
  ''' </summary>
  Private Shared Function Repointed(FullPath As String, OldIcon As String, NewIcon As String) As Boolean
    If IO.Directory.Exists(FullPath) Then
      If Not IO.File.Exists(IO.Path.Combine(FullPath, FolderIcon)) Then Return False
      Dim Trimmings As New Folder_Settings(FullPath)
      If Not Trimmings.IconName().Equals(IO.Path.GetFileNameWithoutExtension(OldIcon), StringComparison.OrdinalIgnoreCase) Then Return False
      Trimmings.SetIconName(IO.Path.GetFileNameWithoutExtension(NewIcon))
      If Not Trimmings.Save() Then Throw New IO.IOException("its settings could not be written; it keeps its icon, but the gallery will not know which one it is")
      Return True
    ElseIf Not IO.File.Exists(FullPath) Then
      Return False
    ElseIf IO.Path.GetExtension(FullPath).Equals(".lnk", StringComparison.OrdinalIgnoreCase) Then
      Dim Spec As String = Shortcuts.IconSpecOf(FullPath)
      If Spec = "" Then Return False
      ' Splits at the last comma. For example, "C:\Icons\Old.ico",3 gives the file
      ' C:\Icons\Old.ico and index "3", and the new location keeps index 3. A spec with no comma
      ' is all file and gets index "0".
      Dim Location As Integer = Spec.LastIndexOf(","c)
      Dim File As String = (If(Location >= 0, Spec.Substring(0, Location), Spec)).Trim.Trim(""""c)
      Dim Index As String = If(Location >= 0, Spec.Substring(Location + 1).Trim, "0")
      If Not SamePath(File, OldIcon) Then Return False
      Try
        Rewritten(FullPath, Function() As Boolean
                              Dim Shell As New IWshRuntimeLibrary.WshShell
                              Dim Link As IWshRuntimeLibrary.WshShortcut = CType(Shell.CreateShortcut(FullPath), IWshRuntimeLibrary.WshShortcut)
                              Link.IconLocation = NewIcon & "," & If(Index = "", "0", Index)
                              Link.Save()
                              Return True
                            End Function)
      Catch Ex As Exception
        Throw New IO.IOException(Unwritable & " (" & Ex.Message & ")", Ex)
      End Try
      Told(FullPath, False)
      Return True
    ElseIf IO.Path.GetExtension(FullPath).Equals(".url", StringComparison.OrdinalIgnoreCase) Then
      If Not SamePath(UrlFile.IconOf(FullPath, 0), OldIcon) Then Return False
      ' Only IconFile changes here, so the page keeps its existing IconIndex.
      If Not Rewritten(FullPath, Function() UrlFile.SetValue(FullPath, "IconFile", NewIcon)) Then Throw New IO.IOException(Unwritable)
      Told(FullPath, False)
      Return True
    End If
    Return False
  End Function
  Private Shared Function SamePath(One As String, Other As String) As Boolean
    Try
      ' A blank path on either side never matches, even another blank one.
      If String.IsNullOrWhiteSpace(One) OrElse String.IsNullOrWhiteSpace(Other) Then Return False
      Return String.Equals(Whole(One), Whole(Other), StringComparison.OrdinalIgnoreCase)
    Catch Ex As Exception
      Return False
    End Try
  End Function
  Private Shared Function Whole(Named As String) As String
    Try
      ' Strips spaces and quotes, expands environment variables, makes the path absolute and drops
      ' a trailing separator. For example, ' "C:\Icons\Star.ico\" ' becomes C:\Icons\Star.ico. If
      ' any step throws, the raw input is returned.
      Return IO.Path.GetFullPath(Environment.ExpandEnvironmentVariables(If(Named, "").Trim.Trim(""""c))).TrimEnd(IO.Path.DirectorySeparatorChar)
    Catch Ex As Exception
      Return If(Named, "")
    End Try
  End Function
  Private Shared Sub Bare(FullPath As String)
    Try
      ' Normal clears the ReadOnly, Hidden and System flags so that the next write or delete
      ' succeeds. A missing file or a failure is ignored.
      If IO.File.Exists(FullPath) Then IO.File.SetAttributes(FullPath, IO.FileAttributes.Normal)
    Catch Ex As Exception
    End Try
  End Sub
  ''' <summary>
  ''' Tells the shell, and the program's own faces, that the item at FullPath wears another icon
  ''' now. The shell's notice is a courtesy: where shell32 is not there it goes unsaid.
  ''' </summary>
  Private Shared Sub Told(FullPath As String, IsFolder As Boolean)
    ' The path goes to shell32 as an unmanaged Unicode copy, which the Finally frees whether or
    ' not the call succeeds.
    Dim Named As IntPtr = Marshal.StringToHGlobalUni(FullPath)
    Try
      SHChangeNotify(If(IsFolder, UpdateDir, UpdateItem), ByPath Or DoNotWait, Named, IntPtr.Zero)
    Catch Ex As Exception
    Finally
      Marshal.FreeHGlobal(Named)
    End Try
    DocumentFaces.Refreshed(FullPath)
  End Sub
End Class
