''' <summary>
''' Calls into Windows' own DLLs (user32, shell32, dwmapi...), which are not there under Mono:
''' where such a call cannot be made, the caller goes on with the answer it gives instead.
''' </summary>
Public Module WindowsCalls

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

End Module
