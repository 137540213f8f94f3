Imports System.IO
Imports System.Threading
Imports System.Windows.Forms

''' <summary>A folder of its own for one test of the media jobs, gone afterwards; and the window
''' messages pumped while the program's awaits come back through them.</summary>
Friend NotInheritable Class Workbench
    Implements IDisposable
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "d2 " & Guid.NewGuid().ToString("N"))
    ''' <summary>The program's settings a test points elsewhere, put back afterwards.</summary>
    Private ReadOnly Choose = DesktopMinder.Publishing.Choose, Watched = DesktopMinder.FilmMemory.StorePath,
        Queue = DesktopMinder.Player_Settings.QueueFile, Renders = DesktopMinder.RenderQueue.WorkRoot, Look = DesktopMinder.WatchRules.LookSeconds
    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub
    Public Function Within(ParamArray Parts As String()) As String
        Dim Made = Path.Combine({Folder}.Concat(Parts).ToArray())
        Directory.CreateDirectory(Path.GetDirectoryName(Made))
        Return Made
    End Function
    ''' <summary>The first control of type T inside Root.</summary>
    Public Shared Function Find(Of T As Control)(Root As Control) As T
        For Each One As Control In Root.Controls
            If TypeOf One Is T Then Return DirectCast(One, T)
            Dim Deeper = Find(Of T)(One)
            If Deeper IsNot Nothing Then Return Deeper
        Next
        Return Nothing
    End Function
    ''' <summary>Pumps the window messages until Done, for at most Seconds; whether it came.</summary>
    Public Shared Function Pumped(Done As Func(Of Boolean), Optional Seconds As Integer = 60) As Boolean
        Dim Ends = Date.UtcNow.AddSeconds(Seconds)
        While Not Done() AndAlso Date.UtcNow < Ends
            Application.DoEvents()
            Thread.Sleep(10)
        End While
        Return Done()
    End Function
    ''' <summary>What Work gives, its awaits pumped through the window messages.</summary>
    Public Shared Function Awaited(Of T)(Work As Task(Of T), Optional Seconds As Integer = 60) As T
        If Not Pumped(Function() Work.IsCompleted, Seconds) Then Throw New TimeoutException()
        Return Work.GetAwaiter().GetResult()
    End Function
    ''' <summary>The samples of a sound file, decoded by ffmpeg: 44100 Hz, stereo, interleaved.</summary>
    Public Shared Function Samples(FullPath As String) As Single()
        Dim Run As New Diagnostics.ProcessStartInfo("ffmpeg", "-v error -i """ & FullPath & """ -f f32le -ac 2 -ar 44100 -") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Using Decoding = Diagnostics.Process.Start(Run), Taken As New MemoryStream
            Decoding.StandardOutput.BaseStream.CopyTo(Taken)
            Dim Bytes = Taken.ToArray()
            Dim Made(Bytes.Length \ 4 - 1) As Single
            Buffer.BlockCopy(Bytes, 0, Made, 0, Made.Length * 4)
            Return Made
        End Using
    End Function
    ''' <summary>The mean loudness (absolute sample) of a sound file between two times, in seconds.</summary>
    Public Shared Function LevelOf(FullPath As String, From_ As Double, To_ As Double) As Double
        Return Samples(FullPath).Skip(CInt(From_ * 88200)).Take(CInt((To_ - From_) * 88200)).Average(Function(S) Math.Abs(S))
    End Function
    ''' <summary>The length of a sound file in seconds.</summary>
    Public Shared Function SecondsOf(FullPath As String) As Double
        Return Samples(FullPath).Length / 88200
    End Function
    ''' <summary>Answers every message box that comes up, as a person pressing Answer, while it lasts.</summary>
    Public NotInheritable Class Answering
        Implements IDisposable
        Private ReadOnly Ticks As New Windows.Forms.Timer With {.Interval = 50}
        Public Sub New(Answer As DialogResult)
            AddHandler Ticks.Tick,
                Sub()
                    For Each Box As Form In Application.OpenForms.Cast(Of Form)().ToList()
                        If Box.GetType().Name = "MessageBoxForm" AndAlso Box.Visible AndAlso Box.DialogResult = DialogResult.None Then Box.DialogResult = Answer
                    Next
                End Sub
            Ticks.Start()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Ticks.Dispose()
        End Sub
    End Class
    Public Sub Dispose() Implements IDisposable.Dispose
        DesktopMinder.Publishing.Choose = Choose : DesktopMinder.FilmMemory.StorePath = Watched
        DesktopMinder.Player_Settings.QueueFile = Queue : DesktopMinder.RenderQueue.WorkRoot = Renders : DesktopMinder.WatchRules.LookSeconds = Look
        Try : Directory.Delete(Folder, True) : Catch : End Try
    End Sub
End Class
