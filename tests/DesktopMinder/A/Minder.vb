Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports DesktopMinder

''' <summary>
''' A home of Desktop Minder's own for the tests of its start, desktops, settings and helpers: its
''' Desktop folder, its data and its key in the registry lie in a temporary folder, pointed at by
''' the environment (Mono reads XDG_DESKTOP_DIR, XDG_DATA_HOME and XDG_CONFIG_HOME at each call)
''' and by the program's own settable places.
''' </summary>
Public NotInheritable Class Minder
    Implements IDisposable

    Public ReadOnly Home As String = Path.Combine(Path.GetTempPath(), "dm-a-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Desktop As String = Path.Combine(Home, "Desktop")
    Private ReadOnly Was As New Dictionary(Of String, String)
    Private ReadOnly WasShelf As String = Helpers.Shelf
    Private Made As Frame

    Public Sub New()
        Directory.CreateDirectory(Desktop)
        ' The program's log is fixed where it is first used, and written to up to the run's end: it
        ' stays in the runner's own home rather than in a folder that is taken away.
        Dim Logs As String = FenreVel.Busy.Log
        For Each Pair In {("XDG_DESKTOP_DIR", Desktop), ("XDG_DATA_HOME", Path.Combine(Home, "data")), ("XDG_CONFIG_HOME", Path.Combine(Home, "config"))}
            Was(Pair.Item1) = Environment.GetEnvironmentVariable(Pair.Item1)
            Environment.SetEnvironmentVariable(Pair.Item1, Pair.Item2)
        Next
        FenreVel.SystemRegistry.Root = "Software\Norbenia\Desktop Minder " & Path.GetFileName(Home)
        Preferences.FilePath = Path.Combine(Home, "Apps", Preferences.FileName)
        DesktopsKnown.StorePath = Path.Combine(Home, "Apps", "Desktop Minder Desktops.dmini")
        Butterflies.Folder = Path.Combine(Home, "Butterflies")
        Helpers.Shelf = Path.Combine(Home, "Helpers")
        DesktopColors.Reload()
    End Sub

    ''' <summary>The main window, made and shown as the program's start shows it, its desktops built.</summary>
    Public Function Window() As Frame
        If Made Is Nothing Then
            Made = New Frame()
            Made.Show()
            Pumped(Function() Made.Opacity >= 1)
            Settled()
        End If
        Return Made
    End Function

    ''' <summary>The main window closed, as its Exit closes it.</summary>
    Public Sub Closed()
        If Made Is Nothing Then Return
        Made.Close()
        Pumped(Function() Made.IsDisposed OrElse Not Made.Visible)
        Made.Dispose()
        Made = Nothing
    End Sub

    ''' <summary>
    ''' Waits out the start's progress box, which keeps its own thread until its least time is up:
    ''' a run that ends while it still paints is cut off in the middle of it.
    ''' </summary>
    Public Shared Sub Settled()
        Pumped(Function() Not Application.OpenForms.OfType(Of FenreVel.InitializationBox)().Any())
        Thread.Sleep(200)
    End Sub

    Public Shared Function Tabs(Window As Form) As Desktop_Tabs
        Return DirectCast(Window.Controls.Find("Desktops", True)(0), Desktop_Tabs)
    End Function

    Public Function Desktops() As List(Of Desktop_General)
        Return Tabs(Window()).TabPages.OfType(Of Desktop_General)().ToList()
    End Function

    ''' <summary>The first control of type T under Root whose text is Words.</summary>
    Public Shared Function Found(Of T As Control)(Root As Control, Words As String) As T
        For Each Child As Control In Root.Controls
            If TypeOf Child Is T AndAlso Child.Text = Words Then Return DirectCast(Child, T)
            Dim Deeper As T = Found(Of T)(Child, Words)
            If Deeper IsNot Nothing Then Return Deeper
        Next
        Return Nothing
    End Function

    ''' <summary>What Work comes to, the window messages pumped while it runs.</summary>
    Public Shared Function Done(Of T)(Work As Task(Of T)) As T
        If Not Pumped(Function() Work.IsCompleted) Then Throw New TimeoutException()
        Return Work.Result
    End Function

    ''' <summary>Pumps the window messages until Done, for at most Seconds.</summary>
    Public Shared Function Pumped(Done As Func(Of Boolean), Optional Seconds As Integer = 30) As Boolean
        Dim Ends As Date = Date.UtcNow.AddSeconds(Seconds)
        While Not Done() AndAlso Date.UtcNow < Ends
            Application.DoEvents()
            Thread.Sleep(10)
        End While
        Return Done()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Closed()
        For Each Pair In Was
            Environment.SetEnvironmentVariable(Pair.Key, Pair.Value)
        Next
        Try : Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(FenreVel.SystemRegistry.Root, False) : Catch : End Try
        Try : Directory.Delete(Home, True) : Catch : End Try
        ' A helper fetched onto this home's shelf is not looked for again once the home is gone.
        Helpers.Shelf = WasShelf
        Helpers.Forget()
        ' The closed window stood the player and the renders down for good, as at the program's end;
        ' the next test starts as a new run would, with both working again.
        For Each Mark In {(GetType(Jukebox), "Leaving"), (GetType(RenderQueue), "Closing")}
            Mark.Item1.GetField(Mark.Item2, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, False)
        Next
        ' What the closed window leaves behind is finished now: under Mono, a domain unloaded
        ' with its finalizers still to run can hang at the end of the run.
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

End Class
