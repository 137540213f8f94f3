''' <summary>
''' Notes in the log how the program ended: an error that nothing caught, with its stack, or a
''' plain exit, so that the log tells a crash from a close. Installed once, first thing at start.
''' </summary>
Friend NotInheritable Class ExitNotes

    Private Shared Installed As Boolean = False

    Private Sub New()
    End Sub

    Public Shared Sub Install()
        If Installed Then Exit Sub
        Installed = True
        AddHandler AppDomain.CurrentDomain.UnhandledException,
            Sub(Sender As Object, E As UnhandledExceptionEventArgs)
                Dim Ex As Exception = TryCast(E.ExceptionObject, Exception)
                Note("ended by an error nothing caught: " & If(Ex Is Nothing, "(unknown)", Ex.GetType().Name & ": " & Ex.Message & Environment.NewLine & Ex.StackTrace))
            End Sub
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() Note("exited, code " & Environment.ExitCode.ToString())
    End Sub

    Private Shared Sub Note(Said As String)
        ' A failure to log is swallowed, as the program is going anyway.
        Try
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(FenreVel.Busy.Log))
            IO.File.AppendAllText(FenreVel.Busy.Log, Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & "  " & Said & Environment.NewLine)
        Catch
        End Try
    End Sub

End Class
