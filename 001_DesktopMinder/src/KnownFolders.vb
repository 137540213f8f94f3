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

End Class
