Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' What a desktop shell asks of the machine: lock it, sign the user out, restart or shut it
''' down, hand the desktop to Explorer, and the signed-in user's name as people see it. An act
''' Windows refuses, or that has no Windows to go to, gives False, and LastShutdownError keeps
''' the Windows error code of the last refusal (0 when the last act went through).
''' </summary>
Public NotInheritable Class SystemTools

    Private Sub New()
    End Sub

    Private Const EWX_LOGOFF As UInteger = 0
    Private Const EWX_SHUTDOWN As UInteger = 1
    Private Const EWX_REBOOT As UInteger = 2
    Private Const EWX_FORCE As UInteger = 4
    Private Const EWX_POWEROFF As UInteger = 8
    Private Const SHTDN_REASON_FLAG_PLANNED As UInteger = &H80000000UI
    Private Const TOKEN_ADJUST_PRIVILEGES As Integer = &H20
    Private Const TOKEN_QUERY As Integer = &H8
    Private Const SE_PRIVILEGE_ENABLED As Integer = 2
    Private Const ERROR_CALL_NOT_IMPLEMENTED As Integer = 120
    Private Const NameDisplay As Integer = 3

    <StructLayout(LayoutKind.Sequential, Pack:=4)>
    Private Structure TOKEN_PRIVILEGES
        Public Count As Integer
        Public Luid As Long
        Public Attributes As Integer
    End Structure

    <DllImport("user32.dll", EntryPoint:="LockWorkStation", SetLastError:=True)>
    Private Shared Function LockDesk() As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function ExitWindowsEx(Flags As UInteger, Reason As UInteger) As Boolean
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Private Shared Function OpenProcessToken(Process As IntPtr, Access As Integer, ByRef Token As IntPtr) As Boolean
    End Function

    <DllImport("advapi32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Shared Function LookupPrivilegeValue(System As String, Name As String, ByRef Luid As Long) As Boolean
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Private Shared Function AdjustTokenPrivileges(Token As IntPtr, DisableAll As Boolean, ByRef NewState As TOKEN_PRIVILEGES,
                                                  Length As Integer, Previous As IntPtr, ReturnLength As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll")>
    Private Shared Function CloseHandle(Handle As IntPtr) As Boolean
    End Function

    <DllImport("secur32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function GetUserNameEx(Format As Integer, Name As StringBuilder, ByRef Size As UInteger) As Boolean
    End Function

    ''' <summary>The Windows error code of the last refused act; 0 when it went through.</summary>
    Public Shared Property LastShutdownError As Integer

    ''' <summary>What LastShutdownError means, in Windows' words.</summary>
    Public Shared Function LastShutdownErrorText() As String
        Return New Win32Exception(LastShutdownError).Message
    End Function

    ''' <summary>Locks the computer, as Windows+L does.</summary>
    Public Shared Function LockWorkstation() As Boolean
        Try
            Return LockDesk()
        Catch Ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function SignOutUser(Force As Boolean) As Boolean
        Return Exiting(EWX_LOGOFF Or If(Force, EWX_FORCE, 0UI))
    End Function

    Public Shared Function RestartComputer(Force As Boolean) As Boolean
        Return Exiting(EWX_REBOOT Or If(Force, EWX_FORCE, 0UI))
    End Function

    Public Shared Function ShutDownComputer(Force As Boolean) As Boolean
        Return Exiting(EWX_SHUTDOWN Or EWX_POWEROFF Or If(Force, EWX_FORCE, 0UI))
    End Function

    ''' <summary>Asks Windows to end the session with these flags, with the shutdown right taken first.</summary>
    Private Shared Function Exiting(Flags As UInteger) As Boolean
        LastShutdownError = 0
        Try
            Dim Token As IntPtr = IntPtr.Zero
            If OpenProcessToken(Process.GetCurrentProcess().Handle, TOKEN_ADJUST_PRIVILEGES Or TOKEN_QUERY, Token) Then
                Try
                    Dim Right As New TOKEN_PRIVILEGES With {.Count = 1, .Attributes = SE_PRIVILEGE_ENABLED}
                    If LookupPrivilegeValue(Nothing, "SeShutdownPrivilege", Right.Luid) Then
                        AdjustTokenPrivileges(Token, False, Right, 0, IntPtr.Zero, IntPtr.Zero)
                    End If
                Finally
                    CloseHandle(Token)
                End Try
            End If
            If ExitWindowsEx(Flags, SHTDN_REASON_FLAG_PLANNED) Then Return True
            LastShutdownError = Marshal.GetLastWin32Error()
        Catch Ex As Exception
            ' No Windows to ask: the act is not there to be done.
            LastShutdownError = ERROR_CALL_NOT_IMPLEMENTED
        End Try
        Return False
    End Function

    ''' <summary>Starts Explorer as the shell; False when it could not be started.</summary>
    Public Shared Function StartExplorerShell() As Boolean
        Try
            Dim Explorer As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Windows), "explorer.exe")
            If Not IO.File.Exists(Explorer) Then Return False
            Using Started As Process = Process.Start(New ProcessStartInfo(Explorer) With {.UseShellExecute = False})
                Return Started IsNot Nothing
            End Using
        Catch Ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>The signed-in user's display name, else the account name.</summary>
    Public Shared Function UserDisplayName() As String
        Try
            Dim Size As UInteger = 256
            Dim Name As New StringBuilder(CInt(Size))
            If GetUserNameEx(NameDisplay, Name, Size) AndAlso Name.Length > 0 Then Return Name.ToString()
        Catch Ex As Exception
        End Try
        Return Environment.UserName
    End Function

End Class
