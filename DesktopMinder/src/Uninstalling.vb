''' <summary>Whatever needs to happen once this copy of the program is no longer to be</summary>
Module Uninstalling

    Private Const Uninstaller As String = "unins000.exe"

    ''' <returns>The path of the uninstaller in this folder, or "" when there is none to speak of</returns>
    Public Function UninstallerPath() As String
        Try
            Dim One As String = IO.Path.Combine(AppContext.BaseDirectory, Uninstaller)
            ' Any failure in finding the folder counts as no uninstaller.
            Return If(IO.File.Exists(One), One, "")
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function Requested() As Boolean
        Try
            ' An unreadable command line counts as no request.
            Return New FenreVel.CommandLineArgs().Has("uninstall")
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Sets the uninstaller in motion, then steps aside, that it may remove this folder once this copy lets go its hold upon it</summary>
    Public Function Begin() As Boolean
        Dim One As String = UninstallerPath()
        If One = "" Then
            MessageBox.Show("This copy of Desktop Minder was not put here by Setup, so there is no uninstaller to run." & vbCrLf & vbCrLf & "Deleting its folder removes it.", "Uninstall Desktop Minder", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
        Try
            ' The three pings hold off about two seconds, long enough for this copy to exit and
            ' free its folder. The empty quotes fill start's title, so the quoted path is not
            ' taken for one.
            Process.Start(New ProcessStartInfo("cmd.exe", "/c ping -n 3 127.0.0.1 >nul & start """" """ & One & """") With {.CreateNoWindow = True, .UseShellExecute = False, .WindowStyle = ProcessWindowStyle.Hidden})
            ' True means only that cmd.exe started; the uninstaller follows later.
            Return True
        Catch ex As Exception
            MessageBox.Show("The uninstaller could not be started:" & vbCrLf & vbCrLf & ex.Message, "Uninstall Desktop Minder", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try
    End Function

End Module
