Imports System.Diagnostics
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks

''' <summary>
''' Runs ffmpeg or ffprobe with separate arguments and hands back what it printed: its standard
''' output as bytes (frames, JSON, measurements) and its messages as text. A run is stopped
''' when it is cancelled or takes longer than it is given; it never throws.
''' </summary>
Public NotInheritable Class FfmpegPipe

    ''' <summary>
    ''' Shared members only, so no instance is ever made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' What one run left behind.
    ''' </summary>
    Public NotInheritable Class Result

        ''' <summary>
        ''' The run ended by itself with exit code 0.
        ''' </summary>
        Public ReadOnly Property Succeeded As Boolean
            Get
                Return Started AndAlso Not Canceled AndAlso Not TimedOut AndAlso ExitCode = 0
            End Get
        End Property

        ''' <summary>
        ''' The tool could be started at all.
        ''' </summary>
        Public Property Started As Boolean

        ''' <summary>
        ''' The run was stopped because it was cancelled.
        ''' </summary>
        Public Property Canceled As Boolean

        ''' <summary>
        ''' The run was stopped because it took longer than it was given.
        ''' </summary>
        Public Property TimedOut As Boolean

        ''' <summary>
        ''' The tool's exit code; -1 when it was stopped or never started.
        ''' </summary>
        Public Property ExitCode As Integer = -1

        ''' <summary>
        ''' Everything the tool wrote to its standard output; empty for a run that writes a file.
        ''' </summary>
        Public Property Output As Byte() = Array.Empty(Of Byte)()

        ''' <summary>
        ''' Everything the tool wrote to its standard error (where ffmpeg puts its messages), or
        ''' why it could not be started.
        ''' </summary>
        Public Property Messages As String = ""

    End Class

    ''' <summary>
    ''' Runs <paramref name="Tool"/> with <paramref name="Arguments"/>, each passed as its own
    ''' argument, at <paramref name="Priority"/>, and waits at most <paramref name="Patience"/>.
    ''' A run that <paramref name="Writes"/> a file has its standard output read and let go,
    ''' so a long render keeps no bytes it never uses.
    ''' </summary>
    Public Shared Async Function RunAsync(Tool As String, Arguments As IEnumerable(Of String), Cancel As CancellationToken,
                                          Patience As TimeSpan, Priority As ProcessPriorityClass,
                                          Optional Writes As Boolean = False) As Task(Of Result)
        Dim Said As New Result
        If String.IsNullOrEmpty(Tool) Then
            Said.Messages = "The tool is not there."
            Return Said
        End If
        If Cancel.IsCancellationRequested Then
            Said.Canceled = True
            Return Said
        End If

        Dim Info As New ProcessStartInfo(Tool, FenreVel.Net48.ArgumentLine(Arguments)) With {
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .RedirectStandardInput = True,
            .StandardErrorEncoding = Encoding.UTF8}

        Try
            Using Run As New Process With {.StartInfo = Info}
                Run.Start()
                Said.Started = True
                ' A priority the system refuses (as raising one may be) leaves the run as it is.
                Try : Run.PriorityClass = Priority : Catch : End Try
                ' Closing input gives the tool end of file at once, so it never waits on a key.
                Try : Run.StandardInput.Close() : Catch : End Try

                Dim Bytes As New MemoryStream
                Dim Reading As Task = If(Writes, Run.StandardOutput.BaseStream.CopyToAsync(Stream.Null),
                                         Run.StandardOutput.BaseStream.CopyToAsync(Bytes))
                Dim Messages As Task(Of String) = Run.StandardError.ReadToEndAsync()
                Dim Ending As Task = Task.Run(Sub() Run.WaitForExit())

                ' Patience is capped at Integer.MaxValue milliseconds, about 24.8 days.
                Dim Limit As Task = Task.Delay(CInt(Math.Min(Math.Max(0, Patience.TotalMilliseconds), Integer.MaxValue)), Cancel)
                If Await Task.WhenAny(Ending, Limit).ConfigureAwait(False) IsNot Ending Then
                    If Cancel.IsCancellationRequested Then Said.Canceled = True Else Said.TimedOut = True
                    Try : Run.Kill() : Catch : End Try
                    Await Ending.ConfigureAwait(False)
                End If

                ' Both streams are read to their end, so the last lines are not lost.
                Try : Await Reading.ConfigureAwait(False) : Catch : End Try
                Try : Said.Messages = Await Messages.ConfigureAwait(False) : Catch : End Try
                Said.Output = Bytes.ToArray()
                If Not Said.Canceled AndAlso Not Said.TimedOut Then Said.ExitCode = Run.ExitCode
            End Using
        Catch Ex As Exception
            ' A missing or unstartable tool ends here, with the reason as its only message.
            Said.Messages = (Said.Messages & vbLf & Ex.Message).Trim()
        End Try

        Return Said
    End Function

End Class
