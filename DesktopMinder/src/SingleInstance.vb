Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' Keeps Desktop Minder from running more than once. The first start takes a
''' named mutex and holds it for life. A later start can find it taken and ask
''' the running copy to come forward.
''' </summary>
Friend NotInheritable Class SingleInstance
    ''' <summary>
    ''' The Local\ prefix scopes the mutex to the current session, so each signed-in user can run
    ''' one copy.
    ''' </summary>
    Private Const GateName As String = "Local\DesktopMinder.SingleInstance"
    Private Const WakeName As String = "DesktopMinder.BringForward"

    <DllImport("user32.dll", EntryPoint:="RegisterWindowMessage", CharSet:=CharSet.Unicode)>
    Private Shared Function RegisterWindowMessage(ByVal Name As String) As UInt32
    End Function

    <DllImport("user32.dll", EntryPoint:="PostMessage")>
    Private Shared Function PostMessage(ByVal Window As IntPtr, ByVal Message As UInt32, ByVal WParam As IntPtr, ByVal LParam As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="AllowSetForegroundWindow")>
    Private Shared Function AllowSetForegroundWindow(ByVal ProcessId As Integer) As Boolean
    End Function

    Private Shared Held As Mutex = Nothing

    ''' <summary>
    ''' The message that says bring forward. Computed the same in every copy,
    ''' so a second start broadcasts the one the first is listening for.
    ''' </summary>
    Public Shared ReadOnly WakeMessage As Integer = Registered()

    Private Sub New()
    End Sub

    Private Shared Function Registered() As Integer
        Try
            Return CInt(RegisterWindowMessage(WakeName))
        Catch ex As Exception
            ' Zero marks a failed registration, and WakeTheOther then posts nothing.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Takes the mutex when this is the first copy to ask for it. Returns True
    ''' when it was taken (carry on starting), False when a copy already holds it.
    ''' </summary>
    Public Shared Function Claim() As Boolean
        Try
            Dim Created As Boolean = False
            ' Created is True only when this call made the mutex. Because initiallyOwned is True,
            ' it is then owned from the start.
            Dim Gate As New Mutex(True, GateName, Created)
            If Created Then
                ' Kept in a shared field so the handle stays open, and the mutex held, for the
                ' life of the process.
                Held = Gate
                Return True
            End If
            ' This closes only this copy's handle; the running copy keeps holding the mutex.
            Gate.Dispose()
            Return False
        Catch ex As Exception
            ' If the mutex cannot be made, starting goes ahead rather than being refused.
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Asks the copy already running to come to the front.
    ''' </summary>
    Public Shared Sub WakeTheOther()
        Try
            If WakeMessage = 0 Then Exit Sub
            ' -1 is ASFW_ANY, which lets the process that handles the message take the foreground.
            AllowSetForegroundWindow(-1)
            ' &HFFFF is HWND_BROADCAST, so the message goes to every top-level window. PostMessage
            ' returns without waiting.
            PostMessage(New IntPtr(&HFFFF), CUInt(WakeMessage), IntPtr.Zero, IntPtr.Zero)
        Catch ex As Exception
        End Try
    End Sub

End Class
