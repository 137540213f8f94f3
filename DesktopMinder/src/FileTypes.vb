Imports Microsoft.Win32

''' <summary>
''' Makes Desktop Minder known to Windows as a program, under the user's own classes, with the
''' kinds of file it has documents for, so Open With can name it. Nothing here asks for
''' administrator rights; a registry that cannot be written leaves things as they were.
''' </summary>
Public NotInheritable Class FileTypes

    Private Sub New()
    End Sub

    Public Shared Sub RegisterThisProgram()
        Try
            Dim Named As String = IO.Path.GetFileName(Application.ExecutablePath)
            Using Program As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Classes\Applications\" & Named)
                Program.SetValue("FriendlyAppName", "Desktop Minder")
                Using Types As RegistryKey = Program.CreateSubKey("SupportedTypes")
                    For Each Extension As String In Document_Type_Registry.Extensions
                        Types.SetValue(Extension, "")
                    Next
                End Using
            End Using
        Catch ex As Exception
        End Try
    End Sub

End Class
