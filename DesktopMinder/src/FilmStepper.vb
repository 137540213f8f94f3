Option Infer On
Option Strict On

Imports System.Drawing.Imaging
Imports System.IO
Imports System.Threading
Imports FenreVel

''' <summary>Lets an open MediaBox step frame by frame through a paused
''' movie. Each shown frame is captioned with its second and its place
''' within that second. The current frame can be copied to the clipboard
''' or saved to a file. Frames come from a FrameFetcher asynchronously,
''' and an answer that arrives after the MediaBox moved on or was closed
''' is thrown away.</summary>
Partial Public NotInheritable Class FilmStepper

    Public Enum StillFileType
        Png
        Jpeg
    End Enum

#Region "State"

    ''' <summary>
    ''' A ConditionalWeakTable holds each stepper only as long as its Box lives, and does not
    ''' keep the Box alive itself.
    ''' </summary>
    Private Shared ReadOnly Attached As New Runtime.CompilerServices.ConditionalWeakTable(
        Of MediaBox, FilmStepper)

    Private Shared LastType As StillFileType = StillFileType.Png

    Private ReadOnly Box As MediaBox
    Private ReadOnly Fetcher As FrameFetcher
    Private Pending As CancellationTokenSource
    Private Coming As Task(Of FrameStretch)
    Private ComingStop As CancellationTokenSource
    Private ReadOnly Lasting As New CancellationTokenSource
    Private WithEvents Refit As System.Windows.Forms.Timer
    Private Landing As Integer

    Private Shared ReadOnly Ahead As New Instant(7, 20)
    Private Shared ReadOnly Lead As New Instant(1, 4)
    Private Shared ReadOnly Grain As New Instant(1, 2000000)

    Private ShownAt As Instant
    Private ShownFilm As String
    Private ShownPosition As Long

    Private ReadOnly Counts As New Dictionary(Of Long, Task(Of List(Of Instant)))
    Private CountFilm As String
    Private CountStop As New CancellationTokenSource

#End Region

#Region "Entry"

    ''' <summary>Return the single FilmStepper for this Box, made on
    ''' the first call and returned on every later call. Returns
    ''' Nothing when the Box is missing or the fetcher is not
    ''' ready.</summary>
    Public Shared Function Attach(ByVal Box As MediaBox,
                                  Optional ByVal Fetcher As FrameFetcher = Nothing) As FilmStepper
        If Box Is Nothing OrElse Not FrameFetcher.Ready Then Return Nothing
        ' TryGetValue and Add run under one lock, so two callers cannot make two steppers for
        ' one Box. Add would throw on a duplicate.
        SyncLock Attached
            Dim Existing As FilmStepper = Nothing
            If Attached.TryGetValue(Box, Existing) Then Return Existing
            Dim Made As New FilmStepper(Box, If(Fetcher, FrameFetcher.Common))
            Attached.Add(Box, Made)
            Return Made
        End SyncLock
    End Function

    ''' <summary>Hooks the stepper to its Box: a step asked, a still shown, a move to another
    ''' place or film and a new size each reach it, and the parked frame carries the copy menu.
    ''' When the Box goes, every search for it stops.</summary>
    Private Sub New(ByVal Box As MediaBox, ByVal Fetcher As FrameFetcher)
        Me.Box = Box
        Me.Fetcher = Fetcher
        ' 150 ms after the last resize of a burst, the frame is fetched again.
        Refit = New System.Windows.Forms.Timer With {.Interval = 150}
        Box.ParkedMenu = BuiltMenu()
        ' The box offers its step buttons once there is a stepper to land the frames.
        Box.Steps = True
        AddHandler Box.StepAsked, AddressOf Stepping
        AddHandler Box.Stilled, AddressOf Stilling
        AddHandler Box.MovedOn, AddressOf Leaving
        AddHandler Box.PictureResized, AddressOf Resized
        AddHandler Box.Disposed, Sub()
                                     Refit.Stop() : Refit.Dispose()
                                     Leaving()
                                     Try : Lasting.Cancel() : Catch : End Try
                                 End Sub
    End Sub

#End Region

#Region "Still"

    ''' <summary>Return the right-click menu that copies the current
    ''' frame to the clipboard or to a file.</summary>
    Private Function BuiltMenu() As ContextMenuStrip
        Dim MenuClipboardImage As New ToolStripMenuItem("To Clipboard")
        AddHandler MenuClipboardImage.Click, AddressOf CopyToClipboard
        Dim MenuSaveImage As New ToolStripMenuItem("To File...")
        AddHandler MenuSaveImage.Click, AddressOf SaveToFile
        Dim MenuCopyImage As New ToolStripMenuItem("Copy Image")
        MenuCopyImage.DropDownItems.Add(MenuClipboardImage)
        MenuCopyImage.DropDownItems.Add(MenuSaveImage)
        Dim Menu As New ContextMenuStrip
        Menu.Items.Add(MenuCopyImage)
        Return Menu
    End Function

    ''' <summary>A save dialog already set up for the current
    ''' frame.</summary>
    Public Shared Function ConfiguredDialog(ByVal Film As String,
                                            ByVal Caption As String,
                                            ByVal StartOn As StillFileType) As SaveFileDialog
        Dim Dialog As New SaveFileDialog With {
            .Title = "Save the frame as",
            .InitialDirectory = Path.GetDirectoryName(Film),
            .FileName = StillName(Film, Caption),
            .Filter = "PNG picture (*.png)|*.png|JPEG picture (*.jpg)|*.jpg",
            .FilterIndex = If(StartOn = StillFileType.Jpeg, 2, 1),
            .AddExtension = True
        }
        Dialog.OverwritePrompt = True
        Return Dialog
    End Function

    ''' <summary>Write a picture to disk as lossless PNG or as JPEG at
    ''' quality 92. Any failure returns False. This is the synchronous
    ''' half of the save, which the caller runs through
    ''' Task.Run.</summary>
    Public Shared Function WriteStill(ByVal Picture As Bitmap,
                                      ByVal Path As String,
                                      ByVal Type As StillFileType) As Boolean
        Try
            If Type = StillFileType.Png Then
                Picture.Save(Path, ImageFormat.Png)
            Else
                Dim Encoder = Imaging.ImageCodecInfo.GetImageEncoders() _
                    .First(Function(C) C.FormatID = ImageFormat.Jpeg.Guid)
                Using Carried As New EncoderParameters(1)
                    Carried.Param(0) = New EncoderParameter(
                        System.Drawing.Imaging.Encoder.Quality, 92L)
                    Picture.Save(Path, Encoder, Carried)
                End Using
            End If
            Return True
        Catch Ex As Exception
            Return False
        End Try
    End Function

    Private Shared Function TypeFromPath(ByVal Path As String) As StillFileType
        ' Every extension other than .png, including none, is saved as JPEG.
        Return If(IO.Path.GetExtension(Path).ToLowerInvariant() = ".png",
            StillFileType.Png, StillFileType.Jpeg)
    End Function

    ''' <summary>Build a file name for a still from the movie</summary>
    Public Shared Function StillName(ByVal Film As String,
                                     ByVal Caption As String) As String
        Return Path.GetFileNameWithoutExtension(Film) & " " & TimeName(Caption)
    End Function

    Private Shared Function TimeName(ByVal Caption As String) As String
        Dim Comma As Integer = Caption.LastIndexOf(","c)
        ' A caption without a comma is used as it stands.
        If Comma < 0 Then Return Caption
        Dim Time As String = Caption.Substring(0, Comma)
        Dim Mark As String = Caption.Substring(Comma)
        Dim Parts As String() = Time.Split(":"c)
        ' "1:02:05,3" gives "1h02m05s,3" and "2:05,3" gives "2m05s,3". The comma and frame
        ' number stay, and no colon reaches the file name.
        Dim Back As String = If(Parts.Length = 3,
            Parts(0) & "h" & Parts(1) & "m" & Parts(2) & "s",
            Parts(0) & "m" & Parts(1) & "s")
        Return Back & Mark
    End Function

#End Region

#Region "Act"

    ''' <summary>Cancel the landing that is under way.</summary>
    Private Sub Abandon()
        ' Cancel throws if the source was disposed or a callback fails; such a failure is
        ' ignored.
        Try : Pending?.Cancel() : Catch : End Try
    End Sub

    ''' <summary>The movie is done. Cancel the work for it and drop the
    ''' counts that are unfinished or belong to another movie.</summary>
    Private Sub Leaving()
        Abandon()
        Try : ComingStop?.Cancel() : Catch : End Try
        Try : CountStop.Cancel() : Catch : End Try
        ' A cancelled source cannot be reset. Without a fresh one, every later count would
        ' start already cancelled.
        CountStop = New CancellationTokenSource
        ' ToList is needed because Counts cannot change while being enumerated. The unfinished
        ' searches were just cancelled, and removing them keeps Counted from handing them out
        ' again.
        For Each Key As Long In Counts.Where(Function(Entry) Not Entry.Value.IsCompleted) _
            .Select(Function(Entry) Entry.Key).ToList
            Counts.Remove(Key)
        Next
        ' Finished counts are kept only while the Box is still on the film they were made for.
        If Not String.Equals(Box.Source, CountFilm, StringComparison.OrdinalIgnoreCase) Then
            Counts.Clear()
        End If
    End Sub

    ''' <summary>A step forward or back arrives from a key or the wheel:
    ''' land one frame that way.</summary>
    Private Sub Stepping(ByVal Forward As Boolean)
        Land(If(Forward, 1, -1))
    End Sub

    ''' <summary>Redraw the frame at the current place when steps are
    ''' shown and no words cover the picture.</summary>
    Private Sub Stilling()
        If Box.StepsShown AndAlso Not Box.ShowsWords Then Land(0)
    End Sub

    ''' <summary>The Box changed size. Wait a moment before fetching the
    ''' frame again, so a run of small changes asks for it
    ''' once.</summary>
    Private Sub Resized()
        ' Stopping and starting restarts the wait, so only the last resize of a burst ticks.
        Refit.Stop()
        Refit.Start()
    End Sub

    ''' <summary>Fetch the parked frame again at the new size, once the
    ''' picture is big enough and no landing is under way.</summary>
    Private Sub Refit_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Refit.Tick
        Refit.Stop()
        If Box.IsDisposed Then Return
        Dim Wanted As Size = Box.PictureSize
        If Wanted.Width < 16 OrElse Wanted.Height < 16 Then Return
        ' A landing is under way, so the timer restarts to try again later instead of fetching
        ' twice.
        If Landing > 0 Then Refit.Start() : Return
        If Box.IsParked Then Land(0)
    End Sub

    ''' <summary>Return the frame times of one second of the movie,
    ''' starting the search only when it is not known or under way. All
    ''' counts are dropped when the movie changes.</summary>
    Private Function Counted(ByVal Film As String, ByVal Whole As Long,
                             ByVal Begins As Instant) As Task(Of List(Of Instant))
        If Not String.Equals(CountFilm, Film, StringComparison.OrdinalIgnoreCase) Then
            Counts.Clear()
            CountFilm = Film
        End If
        Dim Existing As Task(Of List(Of Instant)) = Nothing
        ' A running search or a successful non-Nothing list is reused. A failed, cancelled or
        ' Nothing result is searched again.
        If Counts.TryGetValue(Whole, Existing) AndAlso
                (Not Existing.IsCompleted OrElse
                (Existing.Status = TaskStatus.RanToCompletion AndAlso Existing.Result IsNot Nothing)) Then
            Return Existing
        End If
        ' Searches one second, from Begins to Begins + 1 s, keyed by the whole second.
        Existing = Fetcher.FrameTimesAsync(Film, Begins, Begins + New Instant(1, 1), CountStop.Token)
        Counts(Whole) = Existing
        Return Existing
    End Function

    Private Shared Function Said(ByVal Whole As Long) As String
        ' 125 gives "2:05" and 3725 gives "1:02:05"; hours are not padded.
        Dim Second As String = (Whole Mod 60).ToString("00", Globalization.CultureInfo.InvariantCulture)
        If Whole >= 3600 Then _
            Return (Whole \ 3600).ToString(Globalization.CultureInfo.InvariantCulture) & ":" &
                (Whole \ 60 Mod 60).ToString("00", Globalization.CultureInfo.InvariantCulture) & ":" & Second
        Return (Whole \ 60).ToString(Globalization.CultureInfo.InvariantCulture) & ":" & Second
    End Function

    ''' <summary>Tell if the Box is still up, still on this very movie
    ''' and with this very move number, so a late step draws nothing
    ''' over a state it did not belong to.</summary>
    Private Function StillAsked(ByVal Film As String, ByVal Asked As Integer) As Boolean
        Return Not Box.IsDisposed AndAlso Box.Moves = Asked AndAlso
            String.Equals(Box.Source, Film, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>The file time at which the player's position is zero:
    ''' zero for Matroska and WebM files, the file's start time for
    ''' others.</summary>
    Friend Shared Function PlayerZero(ByVal Film As String, ByVal Start As Instant) As Instant
        Dim Ext As String = Path.GetExtension(Film).ToLowerInvariant()
        ' An .mp4 with a start time of 0.5 s has player position 0 at file time 0.5 s; an .mkv
        ' has it at file time 0.
        If Ext = ".mkv" OrElse Ext = ".webm" Then Return Instant.Zero
        Return Start
    End Function

#Region "Copy"

    ''' <summary>Copy the current frame to the clipboard, as a bitmap
    ''' and as PNG.</summary>
    Private Async Sub CopyToClipboard(ByVal sender As Object, ByVal e As EventArgs)
        ' Taken before the await, so a landing during the fetch does not change which frame is
        ' copied.
        Dim Film As String = ShownFilm
        Dim At As Instant = ShownAt
        If Film = "" Then Return
        Using Picture = Await Fetcher.StillAsync(Film, At, Lasting.Token)
            If Picture Is Nothing Then Box.Tell("Could not copy") : Return
            Try
                Dim Carry As New DataObject()
                ' A copy of its own: Mono's clipboard keeps the picture, and this one is disposed below.
                Carry.SetData(DataFormats.Bitmap, True, New Bitmap(Picture))
                Using Carried As New MemoryStream()
                    Picture.Save(Carried, ImageFormat.Png)
                    ' The PNG bytes go into a fresh stream because Carried is disposed at the
                    ' end of its Using.
                    Carry.SetData("PNG", False, New MemoryStream(Carried.ToArray()))
                End Using
                Clipboard.SetDataObject(Carry, True)
                Box.Tell("Copied")
            Catch Ex As Exception
                Box.Tell("Could not copy")
            End Try
        End Using
    End Sub

    ''' <summary>Save the current frame to a file the user picks, as PNG
    ''' or JPEG.</summary>
    Private Async Sub SaveToFile(ByVal sender As Object, ByVal e As EventArgs)
        Dim Film As String = ShownFilm
        Dim At As Instant = ShownAt
        Dim Caption As String = Box.ClockShows
        If Film = "" Then Return
        ' The still is fetched while the dialog is open, which shortens the wait after OK.
        Dim Picturing As Task(Of Bitmap) = Fetcher.StillAsync(Film, At, Lasting.Token)
        Using AsFile As SaveFileDialog = ConfiguredDialog(Film, Caption, LastType)
            If AsFile.ShowDialog(Box.FindForm()) <> DialogResult.OK Then
                Try
                    Using Unused As Bitmap = Await Picturing
                    End Using
                Catch
                End Try
                Return
            End If
            ' Shared by all steppers, so the next dialog starts on the type chosen last.
            LastType = TypeFromPath(AsFile.FileName)
            Dim Picture As Bitmap = Nothing
            Using Busied As New Busy(True)
                Try : Picture = Await Picturing : Catch : End Try
            End Using
            If Picture Is Nothing Then _
                MessageBox.Show(Box.FindForm(), "The frame could not be saved there.",
                                "Copy Image", MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
            Dim Path As String = AsFile.FileName
            Dim Saved As Boolean
            ' The Await is inside the Using, so Picture is disposed only after the write
            ' finishes.
            Using Picture
                Saved = Await Task.Run(Function() WriteStill(Picture, Path, LastType))
            End Using
            If Saved Then Box.Tell("Saved") Else _
                MessageBox.Show(Box.FindForm(), "The frame could not be saved there.",
                                "Copy Image", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Using
    End Sub

#End Region

#End Region

#Region "Land"

    ''' <summary>Show the frame Way frames from the current place (0 for
    ''' the current frame itself), fetching a neighbouring stretch when
    ''' the step leaves the one at hand. A step far enough into a
    ''' stretch fetches the next one ahead of time.</summary>
    Private Async Sub Land(ByVal Way As Integer)
        Dim Film As String = Box.Source
        If Film = "" Then Return
        Abandon()
        ' Each landing owns its token, and Abandon above cancels the previous one, so only the
        ' latest step draws.
        Dim Jump As New CancellationTokenSource()
        Pending = Jump
        Dim Asked As Integer = Box.Moves
        Dim Running As Boolean = Box.IsParked
        Dim Position As Long = Box.Position
        Dim Edge As Boolean = Not Running AndAlso Box.HasEnded
        ' Refit_Tick waits while this is above zero. Finally decrements it on every exit.
        Landing += 1
        ' As an Async Sub, any exception here would reach the UI thread. The empty Catch
        ' swallows cancellation and fetch failures alike.
        Try
            Dim Begins As Instant = Await Fetcher.StartOfAsync(Film, Jump.Token)
            If Jump.IsCancellationRequested OrElse Not StillAsked(Film, Asked) Then Return
            Dim Frame As Instant
            ' Reusing ShownAt when the Box is parked at the position last shown avoids turning
            ' the millisecond position back into a time, which need not equal the frame's own
            ' time. A frame at 41.7 ms is parked at 42 ms.
            Dim Truth As Boolean = Running AndAlso Position = ShownPosition AndAlso
                String.Equals(ShownFilm, Film, StringComparison.OrdinalIgnoreCase)
            If Truth Then
                Frame = ShownAt
            ElseIf Edge Then
                Frame = Await Fetcher.EndOfAsync(Film, Jump.Token)
                If Jump.IsCancellationRequested OrElse Not StillAsked(Film, Asked) Then Return
            Else
                Frame = PlayerZero(Film, Begins) + Instant.FromMilliseconds(Position)
            End If
            Dim Stretch As FrameStretch = Await Fetcher.FetchAsync(
                Film, Frame, Box.PictureSize, Jump.Token, ProcessPriorityClass.Normal)
            If Jump.IsCancellationRequested OrElse Not StillAsked(Film, Asked) Then Return
            ' With Truth the frame time is exact, so no fallback search is tried.
            If Truth AndAlso Stretch Is Nothing Then Return
            Dim At As Integer = If(Stretch Is Nothing, -1, Stretch.IndexAt(Frame))
            If Stretch IsNot Nothing AndAlso Stretch.IsReleased Then Return
            ' A frame time before the first frame of a stretch that starts at the file start
            ' has no earlier frame, so the first frame is shown.
            If At < 0 AndAlso Stretch IsNot Nothing AndAlso
                    Stretch.FromStart AndAlso Stretch.Count > 0 AndAlso
                    Frame < Stretch.TimeOf(0) Then At = 0
            ' No frame sits at Frame. The search goes backward (False) from one microsecond
            ' past Frame, then fetches the stretch around the frame found.
            If At < 0 Then
                Dim Slipped As Nullable(Of Instant) = Await Fetcher.NeighborAsync(
                    Film, Frame + New Instant(1, 1000000), False, Jump.Token)
                If Not Slipped.HasValue OrElse Jump.IsCancellationRequested OrElse
                        Not StillAsked(Film, Asked) Then Return
                Frame = Slipped.Value
                Stretch = Await Fetcher.FetchAsync(Film, Frame, Box.PictureSize, Jump.Token, ProcessPriorityClass.Normal)
                If Stretch Is Nothing OrElse Jump.IsCancellationRequested OrElse
                        Not StillAsked(Film, Asked) Then Return
                At = Stretch.IndexAt(Frame)
                If At < 0 Then Return
            End If
            Dim Time As Instant = Stretch.TimeOf(At)
            Dim Saved As Integer = At + Way
            ' The step leaves this stretch. A redraw (Way 0) or a step past either end of the
            ' file stops here; otherwise the neighbouring frame and its stretch are fetched.
            If Saved < 0 OrElse Saved >= Stretch.Count Then
                If Way = 0 Then Return
                If (Way > 0 AndAlso Stretch.ReachesEnd) OrElse
                        (Way < 0 AndAlso Stretch.FromStart) Then Return
                Dim Slipped As Nullable(Of Instant) = Await Fetcher.NeighborAsync(
                    Film, Time, Way > 0, Jump.Token)
                If Not Slipped.HasValue OrElse Jump.IsCancellationRequested OrElse
                        Not StillAsked(Film, Asked) Then Return
                Dim Near As FrameStretch = Await Fetcher.FetchAsync(
                    Film, Slipped.Value, Box.PictureSize, Jump.Token, ProcessPriorityClass.Normal)
                If Near Is Nothing OrElse Jump.IsCancellationRequested OrElse
                        Not StillAsked(Film, Asked) Then Return
                Saved = Near.IndexAt(Slipped.Value)
                If Saved < 0 Then Return
                Stretch = Near
            End If
            Time = Stretch.TimeOf(Saved)
            ' A redraw keeps the player where it was. A step turns the frame time into
            ' milliseconds rounded up and never below zero, so Head is not earlier than the
            ' frame.
            Dim Head As Long = If(Way = 0, Position,
                Math.Max(0L, (Time - PlayerZero(Film, Begins)).MillisecondsUp))
            Using Picture As Bitmap = Fetcher.CopyOf(Stretch, Saved)
                If Picture Is Nothing Then Return
                Box.Park(Picture, Head)
            End Using
            ' Set only after Park, so the next Land's reuse test and Name's final check see
            ' the frame now shown.
            ShownAt = Time : ShownFilm = Film : ShownPosition = Head
            Name(Film, Begins, Time, Head, Stretch, Asked)
            If Way <> 0 Then
                Dim Forward As Boolean = Way > 0
                Dim Remaining As Instant = If(Forward, Stretch.Till - Time, Time - Stretch.From)
                Dim Quarter As Instant = (Stretch.Till - Stretch.From) / New Instant(4, 1)
                ' Ahead / Lead is (7/20) / (1/4) = 1.4, so Reach is 35% of the stretch. For a
                ' 4 s stretch, Quarter is 1 s and Reach is 1.4 s. A forward step that leaves
                ' 1.2 s fetches the stretch around Time + 1 s.
                Dim Reach As Instant = Quarter * Ahead / Lead
                If Remaining < Reach AndAlso
                        (Coming Is Nothing OrElse Coming.IsCompleted) Then
                    Dim Near As Instant = If(Forward, Time + Quarter, Time - Quarter)
                    ComingStop?.Dispose()
                    ' Linked to Lasting, so it stops when either source is cancelled.
                    ComingStop = CancellationTokenSource.CreateLinkedTokenSource(Lasting.Token)
                    Coming = Fetcher.FetchAsync(Film, Near, Box.PictureSize, ComingStop.Token, ProcessPriorityClass.Normal)
                End If
            End If
        Catch
        Finally
            Landing -= 1
        End Try
    End Sub

    ''' <summary>Caption the parked frame with its whole second and its
    ''' place among the frames of that second, counting in the stretch
    ''' when it covers the second and asking for the second's frame
    ''' times otherwise. The caption is set only when the same frame is
    ''' still parked at the same place.</summary>
    Private Async Sub Name(ByVal Film As String, ByVal Start As Instant, ByVal Time As Instant,
                           ByVal Position As Long, ByVal Stretch As FrameStretch, ByVal Asked As Integer)
        Try
            ' Subtracting Grain moves every second boundary half a microsecond earlier, so a
            ' frame stamped a hair before a whole second is still counted in that second.
            Dim Near As Instant = PlayerZero(Film, Start) - Grain
            Dim Inside As Instant = Time - Near
            If Inside < Instant.Zero Then Return
            ' Integer division: an Inside of 2.5 s gives 2500 ms and Second 2.
            Dim Second As Long = Inside.Milliseconds \ 1000
            Dim Keyframe As Instant = Near + New Instant(Second, 1)
            Dim Place As Integer = 0
            ' The stretch gives a full count only when it holds every frame from the second's
            ' start. That means it begins at or before Keyframe, or at the file's start where
            ' no earlier frame exists. Place counts Keyframe through Time inclusive, so the
            ' first frame of a second is 1.
            If Stretch.From <= Keyframe OrElse Stretch.FromStart Then
                For Looking As Integer = 0 To Stretch.Count - 1
                    Dim Seen As Instant = Stretch.TimeOf(Looking)
                    If Seen >= Keyframe AndAlso Seen <= Time Then Place += 1
                Next
            End If
            ' The stretch gave no count, so the second's full list of frame times is asked
            ' for. No caption is set unless Time is exactly one of them.
            If Place = 0 Then
                Dim Found = Await Counted(Film, Second, Keyframe)
                If Found Is Nothing OrElse Not Found.Contains(Time) Then Return
                Place = Found.Where(Function(Frame As Instant) Frame <= Time).Count()
            End If
            ' The awaits above let the user move on. The caption is written only when the box,
            ' film, move number, parked position and shown frame all still match this call.
            If Not StillAsked(Film, Asked) OrElse Not Box.IsParked OrElse
                    Box.Position <> Position OrElse ShownAt <> Time OrElse
                    ShownPosition <> Position OrElse
                    Not String.Equals(ShownFilm, Film, StringComparison.OrdinalIgnoreCase) Then Return
            Box.ParkedCaption = Said(Second) & "," & Place.ToString(Globalization.CultureInfo.InvariantCulture)
        Catch
        End Try
    End Sub

#End Region

End Class
