Imports System.Runtime.InteropServices

''' <summary>
''' Starting an app by its App User Model Id through the shell's
''' IApplicationActivationManager, run on a worker thread with a timeout so a
''' blocking shell or first-run app can never lock the UI.
''' </summary>
Public NotInheritable Class PackagedApps
    Private Sub New()
    End Sub

    ''' <summary>The virtual folder prefix a shell address carries.</summary>
    Private Const AppsFolder As String = "shell:AppsFolder\"

    ''' <summary>HRESULT_FROM_WIN32(ERROR_TIMEOUT), reported when the activation took too long.</summary>
    Public Const TimedOut As Integer = &H800705B4

    ''' <summary>The longest wait for an activation before we give up on it.</summary>
    Private Const Patience As Integer = 12000

    ''' <summary>The App User Model Id a shell address carries, or "" when it has none.</summary>
    Public Shared Function IdIn(Address As String) As String
        If Address Is Nothing OrElse Not Address.StartsWith(AppsFolder, StringComparison.OrdinalIgnoreCase) Then Return ""
        ' The prefix match ignores case, and only the trimmed text after it is kept;
        ' "shell:AppsFolder\" alone gives "".
        Return Address.Substring(AppsFolder.Length).Trim()
    End Function

    ''' <summary>Start the app a given id names, reporting the HRESULT the activation returned.</summary>
    Public Shared Function Start(AppId As String, ByRef HResult As Integer) As Boolean
        HResult = 0
        Dim Result As Integer = 0
        ' The activation runs on a pool thread, and the wait ends after Patience (12000 ms, 12
        ' seconds). On a timeout that thread is left running and its result is dropped, so Result
        ' is read only when Ran is true.
        Dim Ran As Boolean = Task.Run(Sub() Result = Activate(AppId)).Wait(Patience)
        If Not Ran Then
            HResult = TimedOut
            Return False
        End If
        HResult = Result
        ' Any non-negative HRESULT counts as started, so S_FALSE (1) succeeds as well.
        Return HResult >= 0
    End Function

    ''' <summary>Activates an app by its AppUserModelId through the shell.</summary>
    Private Shared Function Activate(AppId As String) As Integer
        Try
            Dim PID As UInteger
            ' PID is required by the interface but not used. A COM failure surfaces as an
            ' exception, and its HResult is returned as a negative value rather than thrown.
            Return CType(New ActivationManager(), IApplicationActivationManager).ActivateApplication(AppId, Nothing, 0, PID)
        Catch Ex As Exception
            Return Ex.HResult
        End Try
    End Function

    ''' <summary>Start the app a given id names.</summary>
    Public Shared Function Start(AppId As String) As Boolean
        ' Passing Nothing for the ByRef argument discards the HRESULT.
        Return Start(AppId, Nothing)
    End Function

    ''' <summary>Start the app a given id names, off the UI thread.</summary>
    Public Shared Async Function StartAsync(AppId As String) As Task(Of (Ran As Boolean, HResult As Integer))
        ' Start blocks for up to Patience, so it is moved off the caller's thread here; on a
        ' timeout the tuple carries TimedOut.
        Return Await Task.Run(Function()
                                  Dim Result As Integer
                                  Dim Ran As Boolean = Start(AppId, Result)
                                  Return (Ran, Result)
                              End Function)
    End Function

#Region "  COM "

    ''' <summary>The shell's own start-an-app interface.</summary>
    <ComImport, Guid("2e941141-7f97-4756-ba1d-9decde894a3d"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IApplicationActivationManager

        ''' <summary>Launches the app an AppUserModelId names.</summary>
        Function ActivateApplication(<MarshalAs(UnmanagedType.LPWStr)> AppUserModelId As String, <MarshalAs(UnmanagedType.LPWStr)> Arguments As String, Options As Integer, <Out> ByRef ProcessId As UInteger) As Integer
    End Interface

    ''' <summary>The activation manager coclass through which the interface is reached.</summary>
    <ComImport, Guid("45ba127d-10a8-46ea-8ab7-56ea9078943c")>
    Private Class ActivationManager
    End Class

#End Region

End Class
