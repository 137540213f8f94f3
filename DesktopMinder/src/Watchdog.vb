''' <summary>
''' A watchdog for the drawing thread.  If the Windows Forms message
''' loop stops pumping, the program cannot draw and cannot answer;
''' this notices, and writes to the log what every thread was doing.
''' </summary>
Public NotInheritable Class Watchdog

  ' The drawing thread stamps the time, on a timer, every 250 ms.
  ' The guard thread notices when the stamp stops moving.
  Private Shared Beat As Int64 = 0
  Private Shared Pulse As System.Windows.Forms.Timer = Nothing
  Private Shared Guard As System.Threading.Thread = Nothing
  Private Shared Sampled As Boolean = False

  Private Sub New()
  End Sub

  Public Shared ReadOnly Property Log As String
    Get
      Return FenreVel.Busy.Log
    End Get
  End Property

  ''' <summary>
  ''' Arm the watchdog.  Call once, on the drawing thread, after the
  ''' form has started.
  ''' </summary>
  Public Shared Sub Start()

    ' A second call returns here, so only one timer and one guard thread ever exist.
    If Pulse IsNot Nothing Then Exit Sub

    ' Seeding the stamp before the guard starts keeps its first gap small; left at 0, the gap
    ' would be the whole uptime and raise a false stall at once.
    Beat = FenreVel.Net48.TickCount64
    FenreVel.Ledger.Since()

    ' A Windows Forms timer ticks only while the message loop of the thread that made it is
    ' pumping, which makes its stamp the heartbeat. It must therefore be created on the drawing
    ' thread.
    Pulse = New System.Windows.Forms.Timer With {.Interval = 250}
    AddHandler Pulse.Tick, Sub() Beat = FenreVel.Net48.TickCount64
    Pulse.Start()

    Guard = New System.Threading.Thread(AddressOf Watch)
    ' As a background thread, the endless loop does not keep the process alive after the form
    ' closes.
    Guard.IsBackground = True
    Guard.Name = "Watchdog"
    Guard.Start()

  End Sub

  Private Shared Sub Watch()

    Dim silent As Boolean = False
    Dim since As Int64 = 0

    Do
      Threading.Thread.Sleep(250)
      Dim gap As Int64 = FenreVel.Net48.TickCount64 - System.Threading.Interlocked.Read(Beat)

      ' The stamp moves every 250 ms, so a healthy gap stays near 500 ms at most. Silence is noted
      ' after 2 s, stacks are taken after 4 s, and recovery is declared once the gap falls under
      ' 500 ms.
      If Not silent AndAlso gap > 2000 Then
        ' First notice: remember when the silence began.
        silent = True
        ' This is the moment of the last stamp, not the moment of noticing.
        since = FenreVel.Net48.TickCount64 - gap
        Sampled = False

      ElseIf silent AndAlso Not Sampled AndAlso gap > 4000 Then
        ' Sample once per stall, and only after a little more time,
        ' so the stacks show where it is stuck.
        Sampled = True
        Write("drawing thread silent " & (gap / 1000).ToString("0.0") &
              " s so far; stacks:" & Environment.NewLine & Stacks())

      ElseIf silent AndAlso gap < 500 Then
        silent = False
        Dim froze As Int64 = FenreVel.Net48.TickCount64 - since
        Write("drawing thread silent " & (froze / 1000).ToString("0.0") & " s: " & FenreVel.Ledger.Since())

      End If
    Loop

  End Sub

  ''' <summary>
  ''' Ask dotnet-stack, if it is installed, what every thread is doing.
  ''' </summary>
  Private Shared Function Stacks() As String

    Try
      Dim tool As String = IO.Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.UserProfile),
        ".dotnet", "tools", "dotnet-stack.exe")

      If Not IO.File.Exists(tool) Then Return "  (dotnet-stack is not installed)"

      Dim info As New System.Diagnostics.ProcessStartInfo(tool, "report -p " & CStr(Process.GetCurrentProcess().Id)) With {
        .UseShellExecute = False,
        .RedirectStandardOutput = True,
        .RedirectStandardError = True,
        .CreateNoWindow = True
      }

      Using ps As System.Diagnostics.Process = System.Diagnostics.Process.Start(info)
        Dim whole As System.Threading.Tasks.Task(Of String) = ps.StandardOutput.ReadToEndAsync()
        Dim trouble As System.Threading.Tasks.Task(Of String) = ps.StandardError.ReadToEndAsync()
        If Not ps.WaitForExit(30000) Then
          Try
            ps.Kill()
          Catch
          End Try
          Return "  (dotnet-stack did not finish within 30 s)"
        End If
        Return whole.Result & If(trouble.Result <> "", Environment.NewLine & trouble.Result, "")
      End Using

    Catch ex As Exception
      Return "  (could not sample: " & ex.Message & ")"
    End Try

  End Function

  Private Shared Sub Write(Line As String)
    Try
      ' Any failure to log is swallowed so the guard loop keeps running.
      IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Log))
      IO.File.AppendAllText(Log,
        DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "  " & Line & Environment.NewLine)
    Catch ex As Exception
    End Try
  End Sub

End Class
