Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>Works out which program has a file or folder open, so a move or rename
''' that Windows refused can say "close this first" instead of stopping at a silent
''' error. Windows keeps no map from a file back to who holds it, so the only way
''' to get one is to list every open handle on the computer and see which are in
''' the folder: the same map Sysinternals' Handle tool reads.
'''
''' This lists the lot in one call and keeps only the program and process *names*,
''' which any account can read, never the handles themselves. Opening a handle into
''' another program's memory to learn its name is blocked when that program runs
''' under an administrator.</summary>
Friend NotInheritable Partial Class HandleHolders

    ''' <summary>
    ''' The extended handle list, whose entries hold the process id and the handle value at pointer
    ''' width.
    ''' </summary>
    Private Const SystemExtendedHandleInformation As Integer = 64
    ''' <summary>
    ''' The status returned when the buffer is too small for the list. The list can grow between
    ''' calls, so it has to be sized again and asked for again.
    ''' </summary>
    Private Const StatusInfoLengthMismatch As Integer = &HC0000004
    ''' <summary>
    ''' The access right another process must be opened with before a handle can be copied out of
    ''' it.
    ''' </summary>
    Private Const ProcessDupHandle As UInteger = 64UI
    Private Const DuplicateSameAccess As UInteger = 2UI
    ''' <summary>
    ''' What GetFileType returns for a disk file, the only kind with a path to compare against the
    ''' folder.
    ''' </summary>
    Private Const FileTypeDisk As UInteger = 1UI
    ''' <summary>
    ''' Layout of the list: entries begin 16 bytes in and each takes 40. Entry n starts at 16 + 40 ×
    ''' n, so the third entry, n = 2, starts at 96.
    ''' </summary>
    Private Const EntrySize As Integer = 40
    Private Const FirstEntry As Integer = 16

    ''' <summary>Every open handle on the computer, in one list.</summary>
    <DllImport("ntdll.dll")> Private Shared Function NtQuerySystemInformation(
        InfoClass As Integer, Buffer As IntPtr, Length As Integer, ByRef Needed As Integer) As Integer
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)> Private Shared Function OpenProcess(
        Access As UInteger, Inherit As Boolean, Pid As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' Every handle from OpenProcess and every copy from DuplicateHandle has to be closed here, or
    ''' it stays open in this program.
    ''' </summary>
    <DllImport("kernel32.dll")> Private Shared Function CloseHandle(Handle As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)> Private Shared Function DuplicateHandle(
        FromProcess As IntPtr, FromHandle As IntPtr, ToProcess As IntPtr,
        ByRef Copy As IntPtr, Access As UInteger, Inherit As Boolean, Options As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' This is a pseudo-handle for this program, which needs no closing.
    ''' </summary>
    <DllImport("kernel32.dll")> Private Shared Function GetCurrentProcess() As IntPtr
    End Function

    <DllImport("kernel32.dll")> Private Shared Function GetFileType(Handle As IntPtr) As UInteger
    End Function

    ''' <summary>
    ''' When the buffer is too small this returns the length needed, and it returns zero on failure.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode)> Private Shared Function GetFinalPathNameByHandleW(
        Handle As IntPtr, Path As StringBuilder, Length As UInteger, Flags As UInteger) As UInteger
    End Function

    Private Sub New()
    End Sub

    ''' <summary>
    ''' This always returns text to show. An empty list gets its own message rather than an empty
    ''' one.
    ''' </summary>
    Friend Shared Function WhyHeld(Folder As String) As String
        Dim Held As System.Collections.Generic.List(Of String) = Holding(Folder, 8)
        If Held.Count = 0 Then Return "Windows would not say what has it open. Nothing could be found with a file or folder in it open, so it may be a program running as an administrator, or something that has since let go. Try again."
        Return "These have it, or something in it, open:" & vbCrLf & vbCrLf & String.Join(vbCrLf, Held) & vbCrLf & vbCrLf & "Close what is using it (a File Explorer window on it, its preview pane) and try again."
    End Function
End Class
