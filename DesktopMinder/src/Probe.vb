Imports LibVLCSharp.Shared
Imports LibVLCSharp.WinForms

''' <summary>
''' A throwaway probe verifying that every named action in the frame grid runs against the same
''' vlc instance and a real window. For each row of the grid file a real player opens the media,
''' is paused, and one action runs, then the playback times before and after and the snapshot taken
''' are written to a report the frames can be checked against.
''' </summary>
Module Probe

    ''' <summary>Runs the probe with <paramref name="Args"/>: the grid, the directory to write into,
    ''' the settle time, defaulting to 800 milliseconds when absent, and "show" to make the window
    ''' visible.</summary>
    <STAThread>
    Public Sub Main(Args As String())
        ' The first two arguments are required, so a missing one throws before anything opens.
        Dim GridFile = Args(0)
        Dim OutDir = Args(1)
        Dim Settle = If(Args.Length > 2, Integer.Parse(Args(2)), 800)
        Dim Visible = Args.Length > 3 AndAlso Args(3) = "show"
        IO.Directory.CreateDirectory(OutDir)
        ' The native libvlc must be loaded before any LibVLC object is created.
        Core.Initialize(Nothing)
        Dim Vlc As New LibVLC("--quiet", "--no-video-title-show")
        Dim Play As New MediaPlayer(Vlc)
        Dim View As New VideoView With {.Dock = DockStyle.Fill, .MediaPlayer = Play}
        ' When hidden, the form is placed far off-screen rather than left unshown, so the video
        ' view still gets a real window to render into.
        Dim Frm As New Form With {
            .StartPosition = FormStartPosition.Manual,
            .Location = If(Visible, New Point(40, 40), New Point(-3000, -3000)),
            .Size = New Size(660, 400), .ShowInTaskbar = False, .Text = "VLC frame test"}
        Frm.Controls.Add(View)
        Frm.Show()
        Pump(300)
        ' Skip(1) drops the header row. Fields are split on bare commas, so no field may contain
        ' one, and each row needs at least seven fields.
        Dim Grid = IO.File.ReadAllLines(GridFile).Skip(1).Select(
            Function(L) L.Split(","c)).ToList
        Dim Report As New List(Of String) From {
            "index,film,zero,target,action,ms,expect,time_before,time_after,shot,file"}
        Dim LastKey = ""
        For I = 0 To Grid.Count - 1
            Dim Row = Grid(I)
            Dim Key = Row(0)
            Dim File = Row(1)
            Dim Beat = Row(2)
            Dim Act = Row(3)
            Dim Kind = Row(4)
            Dim MsArg = Long.Parse(Row(5))
            Dim Expect = Row(6)
            ' Media is reloaded only when the film and zero pair changes. Consecutive rows with
            ' the same pair act on the paused player left by the previous row.
            If Key & Beat <> LastKey Then
                LastKey = Key & Beat
                Play.Stop()
                Pump(200)
                Using Med As New Media(Vlc, New Uri(File))
                    Play.Media = Med
                End Using
                Play.Play()
                Dim Spun = 0
                ' The wait gives up after about 10 seconds and the run continues even if playback
                ' never started.
                Do Until Play.State = VLCState.Playing OrElse Spun >= 10000
                    Pump(50)
                    Spun += 50
                Loop
                Pump(400)
                Play.SetPause(True)
                Spun = 0
                Do Until Play.State = VLCState.Paused OrElse Spun >= 5000
                    Pump(50)
                    Spun += 50
                Loop
                Pump(300)
            End If
            Dim Before = Play.Time
            ' Any kind other than "seek" steps one frame, and its ms value is only reported.
            If Kind = "seek" Then Play.Time = MsArg Else Play.NextFrame()
            Pump(Settle)
            Dim Shot = IO.Path.Combine(OutDir, String.Format(
                "{0:000}_{1}_{2}_{3}_{4}.png", I, Key, Beat, Act, Kind))
            ' Output 0 is the first video output. The result is False when no snapshot could be
            ' stored.
            Dim Stored = Play.TakeSnapshot(0UI, Shot, 320UI, 180UI)
            Pump(100)
            Report.Add(String.Join(",", I, Key, Beat, Act, Kind, MsArg, Expect,
                Before, Play.Time, Stored, Shot))
        Next
        Play.Stop()
        ' The report is written only after every row has run, so an exception loses all results.
        IO.File.WriteAllLines(IO.Path.Combine(OutDir, "results.csv"), Report)
        Frm.Close()
        Play.Dispose()
        Vlc.Dispose()
    End Sub

    ''' <summary>Pumps Windows messages for the given number of milliseconds, so that the frames
    ''' play on as they would in the app.</summary>
    Private Sub Pump(Ms As Integer)
        ' Pump measures wall-clock time, and the short sleep keeps the loop from spinning a core.
        Dim Stop_ = DateTime.UtcNow.AddMilliseconds(Ms)
        Do While DateTime.UtcNow < Stop_
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop
    End Sub

End Module
