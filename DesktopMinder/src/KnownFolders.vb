Imports System.Runtime.InteropServices

''' <summary>The shell's known folders.</summary>
Partial Public NotInheritable Class KnownFolders

    ''' <summary>
    ''' Shell known-folder lookup. The path comes back as a native string pointer, not a managed
    ''' string.
    ''' </summary>
    <DllImport("shell32.dll", EntryPoint:="SHGetKnownFolderPath", CharSet:=CharSet.Unicode)>
    Private Shared Function SHGetKnownFolderPath(ByRef Which As Guid, Flags As UInteger, Token As IntPtr, ByRef Path As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' The shell id for Downloads. Asking the shell follows a relocated Downloads folder.
    ''' </summary>
    Private Shared ReadOnly DownloadsId As New Guid("374DE290-123F-4565-9164-39C4925E467B")

    Private Sub New()
    End Sub

    ''' <summary>The user's Downloads folder.</summary>
    Public Shared Function Downloads() As String
        Return PathOf(DownloadsId)
    End Function

    ''' <summary>
    ''' Where the shell keeps the folder, following it where the user moved it; without a shell
    ''' to ask, the Downloads folder in the user's own folder.
    ''' </summary>
    Private Shared Function PathOf(Which As Guid) As String
        Dim Found As IntPtr = IntPtr.Zero
        Try
            If SHGetKnownFolderPath(Which, 0, IntPtr.Zero, Found) = 0 AndAlso Found <> IntPtr.Zero Then Return Marshal.PtrToStringUni(Found)
        Catch ex As Exception
        Finally
            ' The shell's string is the caller's to free.
            If Found <> IntPtr.Zero Then Marshal.FreeCoTaskMem(Found)
        End Try
        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Downloads")
    End Function

End Class
