Imports System.IO
Imports DesktopMinderUpdater
Imports Xunit

' The tests share the console and the working folders, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The Updater's entrance, Program.Main, as the program and Setup run it.</summary>
Public Class ProgramTests

    ''' <summary>Runs the Updater with these arguments; gives its exit code and what it wrote.</summary>
    Friend Shared Function Run(ParamArray Args As String()) As (Code As Integer, Said As String)
        Dim Was As TextWriter = Console.Out
        Dim Caught As New StringWriter()
        Console.SetOut(Caught)
        Try
            Return (Program.Main(Args), Caught.ToString())
        Finally
            Console.SetOut(Was)
        End Try
    End Function

    <Fact>
    Public Sub CheckOfAListNobodyServesIsUnreachable()
        Dim Install As String = Path.Combine(Path.GetTempPath(), "dm-upd-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Install)
        Dim Answer = Run("/check", "/anywhere", "/install:" & Install, "/list:http://127.0.0.1:9/none.json")
        Assert.Equal(CInt(UpdateOutcome.Unreachable), Answer.Code)
        Assert.Contains("RESULT|Unreachable|", Answer.Said)
    End Sub

    <Fact>
    Public Sub ListOffHttpsIsRefused()
        Dim Answer = Run("/check", "/list:ftp://x/y")
        Assert.Equal(6, Answer.Code)
        Assert.Contains("RESULT|Failed|A list of pieces must be on https.", Answer.Said)
    End Sub

End Class
