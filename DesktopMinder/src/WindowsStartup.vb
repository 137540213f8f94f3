Imports Microsoft.Win32

''' <summary>
''' Places the application in the current user's Run key, so that Windows starts
''' it when the user signs in.
''' </summary>
Public Module WindowsStartup

  Private Const RunKey As String = "Software\Microsoft\Windows\CurrentVersion\Run"

  Private Const EntryName As String = "Desktop Minder"

  ''' <summary>
  ''' Whether the application begins with Windows.
  ''' </summary>
  Public Function IsInStartup() As Boolean

    Try

      Using RunEntries As RegistryKey = Registry.CurrentUser.OpenSubKey(RunKey, False)
        ' A missing key, a missing value or a blank value all count as absent.
        Return Not String.IsNullOrWhiteSpace(RunEntries?.GetValue(EntryName)?.ToString)
      End Using

    Catch ex As Exception
      Return False ' The entry is taken as absent.
    End Try

  End Function

  ''' <summary>
  ''' Sets the application in to or out of the start up as wanted, returning whether it is as wanted.
  ''' </summary>
  Public Function SetInStartup(Wanted As Boolean) As Boolean

    Try

      ' Opened writable, and made when it is not there.
      Using RunEntries As RegistryKey = Registry.CurrentUser.CreateSubKey(RunKey, True)

        If RunEntries Is Nothing Then Return False

        If Wanted Then
          ' The path is quoted, so a path with spaces is read as one.
          RunEntries.SetValue(EntryName, """" & Application.ExecutablePath & """", RegistryValueKind.String)
        Else
          ' False, so that removing a missing entry is not a failure.
          RunEntries.DeleteValue(EntryName, False)
        End If

      End Using

    Catch ex As Exception
    End Try

    ' Whether the entry now stands as wanted.
    Return (IsInStartup() = Wanted)

  End Function

End Module
