''' <summary>
''' Calls into Windows' own DLLs (user32, shell32, dwmapi...), which are not there under Mono:
''' where such a call cannot be made, the caller goes on with the answer it gives instead.
''' </summary>
Public Module WindowsCalls

    ''' <summary>
    ''' Keeps a WebView2 hidden until its browser engine has started. Where the engine cannot run
    ''' (under Mono there is no WebView2Loader.dll), a WebView2 on show fails at its first paint,
    ''' in user32's BeginPaint; hidden, it is never painted.
    ''' </summary>
    Public Function ShownWhenReady(Browser As Microsoft.Web.WebView2.WinForms.WebView2) As Microsoft.Web.WebView2.WinForms.WebView2
        Browser.Visible = False
        AddHandler Browser.CoreWebView2InitializationCompleted, Sub(Sender, Done) Browser.Visible = Done.IsSuccess
        Return Browser
    End Function

    ''' <summary>What Work gives, or Otherwise where its Windows DLL or entry point is not there.</summary>
    Public Function Tried(Of T)(Work As Func(Of T), Otherwise As T) As T
        Try
            Return Work()
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            Return Otherwise
        End Try
    End Function

    ''' <summary>Does Work, or nothing where its Windows DLL or entry point is not there.</summary>
    Public Sub Tried(Work As Action)
        Try
            Work()
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
        End Try
    End Sub

    ''' <summary>
    ''' The program FileName (such as ffmpeg.exe) in Folder, or "" when it is not there. Away from
    ''' Windows the same program carries no .exe, and is found by that name too.
    ''' </summary>
    Public Function ProgramIn(Folder As String, FileName As String) As String
        Dim Full As String = IO.Path.Combine(Folder, FileName)
        If IO.File.Exists(Full) Then Return Full
        Full = IO.Path.ChangeExtension(Full, Nothing)
        If IO.Path.DirectorySeparatorChar <> "\"c AndAlso IO.File.Exists(Full) Then Return Full
        Return ""
    End Function

    ''' <summary>
    ''' Puts a file or folder in the Recycle Bin, showing the shell's dialogs as Shown says. Mono's
    ''' SendToRecycleBin deletes for good, so away from Windows the stand-in bin takes it.
    ''' </summary>
    Public Sub ToRecycleBin(FullPath As String, Optional Shown As FileIO.UIOption = FileIO.UIOption.OnlyErrorDialogs)
        If Environment.OSVersion.Platform = PlatformID.Unix Then
            TrashCan.Put(FullPath)
        ElseIf IO.Directory.Exists(FullPath) Then
            FileIO.FileSystem.DeleteDirectory(FullPath, Shown, FileIO.RecycleOption.SendToRecycleBin)
        Else
            FileIO.FileSystem.DeleteFile(FullPath, Shown, FileIO.RecycleOption.SendToRecycleBin)
        End If
    End Sub

End Module
