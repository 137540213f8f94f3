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

    ''' <summary>
    ''' The programs, by name and process id, that hold something in Folder open: at most Most of
    ''' them, and none where the handle list cannot be had (a program without the right to read
    ''' it, or a system without it).
    ''' </summary>
    Friend Shared Function Holding(Folder As String, Most As Integer) As System.Collections.Generic.List(Of String)
        Dim Found As New System.Collections.Generic.List(Of String)
        Dim Buffer As IntPtr = IntPtr.Zero
        Try
            Dim Under As String = System.IO.Path.GetFullPath(Folder).TrimEnd("\"c) & "\"
            Dim Size As Integer = 1 << 20
            Dim Needed As Integer
            Do
                Buffer = Marshal.AllocHGlobal(Size)
                Dim Status As Integer = NtQuerySystemInformation(SystemExtendedHandleInformation, Buffer, Size, Needed)
                If Status = 0 Then Exit Do
                If Status <> StatusInfoLengthMismatch Then Return Found
                ' The list grew: ask again with room to spare.
                Marshal.FreeHGlobal(Buffer) : Buffer = IntPtr.Zero
                Size = Math.Max(Needed + (1 << 16), Size * 2)
            Loop
            Dim Count As Long = Marshal.ReadIntPtr(Buffer).ToInt64()
            Dim Opened As New System.Collections.Generic.Dictionary(Of Long, IntPtr)
            Dim Named As New System.Collections.Generic.HashSet(Of Long)
            Dim Mine As IntPtr = GetCurrentProcess()
            Try
                For N As Long = 0 To Count - 1
                    Dim At As New IntPtr(Buffer.ToInt64() + FirstEntry + EntrySize * N)
                    Dim Pid As Long = Marshal.ReadIntPtr(At, 8).ToInt64()
                    If Named.Contains(Pid) Then Continue For
                    Dim Owner As IntPtr
                    If Not Opened.TryGetValue(Pid, Owner) Then
                        Owner = OpenProcess(ProcessDupHandle, False, CInt(Pid))
                        Opened(Pid) = Owner
                    End If
                    If Owner = IntPtr.Zero Then Continue For
                    Dim Copy As IntPtr = IntPtr.Zero
                    If Not DuplicateHandle(Owner, Marshal.ReadIntPtr(At, 16), Mine, Copy, 0UI, False, DuplicateSameAccess) Then Continue For
                    Try
                        ' Only a disk file has a path; asking a pipe for one can hang.
                        If GetFileType(Copy) <> FileTypeDisk Then Continue For
                        Dim Said As New StringBuilder(1024)
                        Dim Length As UInteger = GetFinalPathNameByHandleW(Copy, Said, CUInt(Said.Capacity), 0UI)
                        If Length = 0UI OrElse Length >= CUInt(Said.Capacity) Then Continue For
                        Dim Held As String = Said.ToString()
                        If Held.StartsWith("\\?\UNC\", StringComparison.Ordinal) Then
                            Held = "\\" & Held.Substring(8)
                        ElseIf Held.StartsWith("\\?\", StringComparison.Ordinal) Then
                            Held = Held.Substring(4)
                        End If
                        If Not (Held & "\").StartsWith(Under, StringComparison.OrdinalIgnoreCase) Then Continue For
                        Named.Add(Pid)
                        Found.Add(Called(CInt(Pid)))
                        If Found.Count >= Most Then Exit For
                    Finally
                        CloseHandle(Copy)
                    End Try
                Next
            Finally
                For Each One As IntPtr In Opened.Values
                    If One <> IntPtr.Zero Then CloseHandle(One)
                Next
            End Try
        Catch Ex As Exception
            ' No handle list to be had: nobody is named.
        Finally
            If Buffer <> IntPtr.Zero Then Marshal.FreeHGlobal(Buffer)
        End Try
        Return Found
    End Function

    ''' <summary>A process as the list names it: "notepad (1234)".</summary>
    Private Shared Function Called(Pid As Integer) As String
        Try
            Using Running As Process = Process.GetProcessById(Pid)
                Return Running.ProcessName & " (" & Pid & ")"
            End Using
        Catch Ex As Exception
            Return "process " & Pid
        End Try
    End Function

End Class
