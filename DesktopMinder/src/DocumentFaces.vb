Partial Public NotInheritable Class DocumentFaces
    ' One seam between the app and the operating system's icons.  The app asks
    ' GetIcon, or GetIconAsync, for an object's icon at the size it wants.
    ' Each question has a strict order in which sources answer it, ending in
    ' a generic face, so every question has exactly one answer:
    '
    '   Per file: a shortcut, an .exe, .ico or .cur shows its own icon
    '   Per document type and per extension: an icon of our own, taught
    '   through Teach
    '   Per extension: the icon Windows uses for the type
    '   Per folder: the icon of a Desktop.dmini, a category face, a website's
    '   face, a custom icon in desktop.ini, or a Cover or Folder picture
    '
    ' Slow questions run on a small pool of threads.  GetIconAsync returns the
    ' quick answer at once and tells through FaceChanged when a better one is
    ' at hand.  Answers are kept in memory and on disk.

    Public Const MostCovers As Integer = 1000
    ''' <summary>
    ''' Default for DecodedKept; Reset puts the limit back to this.
    ''' </summary>
    Public Const MostDecoded As Integer = 150
    ''' <summary>
    ''' Every side asked for is clamped to 16 through this. It is also the top size tier and the
    ''' longest edge a folder picture is shrunk to.
    ''' </summary>
    Public Const LargestCover As Integer = 256

    Private Sub New()
    End Sub

#Region "Changes"

    ''' <summary>
    ''' The current appearance.  It counts up on every change; the same number
    ''' means the same face of any object.
    ''' </summary>
    Public Shared ReadOnly Property Version() As Integer
        Get
            ' Read without Gate, so any thread sees the latest increment at once.
            Return System.Threading.Volatile.Read(_Version)
        End Get
    End Property

    Private Shared _Version As Integer = 0

    ''' <summary>Something, anywhere, has changed.</summary>
    Public Shared Event Changed()

    Private Shared Sub Bump()

        ' The number goes up before the event, so a handler that reads Version already sees the
        ' new one.
        System.Threading.Interlocked.Increment(_Version)

        ' A handler that throws must not stop the worker, the theme change or the Teach that
        ' bumped.
        Try
            RaiseEvent Changed()
        Catch
            ' Keep faith with the outside world.
        End Try

    End Sub

    ''' <summary>
    ''' One file's newly found icon is at hand.
    ''' </summary>
    Public Shared Event FaceChanged(FullPath As String)

    Private Shared Sub Announce(FullPath As String)

        Try
            RaiseEvent FaceChanged(FullPath)
        Catch
            ' Keep faith with the outside world.
        End Try

    End Sub

    ''' <summary>
    ''' Something changed the face of the object at this very place.
    ''' </summary>
    Public Shared Event PathRefreshed(FullPath As String)

    ''' <summary>
    ''' Lets anyone who learns that the face at this place has changed say so.
    ''' </summary>
    Public Shared Sub Refreshed(FullPath As String)

        ' A null or empty path raises neither event.
        If Not String.IsNullOrEmpty(FullPath) Then
            ' FaceChanged listeners hear before PathRefreshed ones.
            Announce(FullPath)

            Try
                RaiseEvent PathRefreshed(FullPath)
            Catch
                ' Keep faith with the outside world.
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Changes every appearance at once.  Anyone watching learns through
    ''' Version and throws away every icon it has read.
    ''' </summary>
    Public Shared Sub Invalidate()

        ' Bump must come first. Warm's pictures are kept under the Version they were drawn at, so
        ' warming earlier would keep them under the old number and throw them away again.
        Bump()

        ' Ask our own faces into memory again.
        Warm()

    End Sub

#End Region

#Region "State"

    Private Shared ReadOnly Gate As New Object

    ''' <summary>
    ''' Started is set before Build runs, so a second caller waiting on Gate does not build again.
    ''' Built is set after, so the unlocked fast path in Start and EnsureStarted is taken only once
    ''' everything is built.
    ''' </summary>
    Private Shared Started As Boolean = False
    Private Shared Built As Boolean = False
    Private Shared Handling As Boolean = False

    ''' <summary>
    ''' Goes up on every reset.  The work of a chore started earlier must not
    ''' put its results away later.
    ''' </summary>
    Private Shared Generation As Integer = 0

    Private Shared HomeOverride As String = ""

    Private Shared ReadOnly ChoreGate As New Object

    ''' <summary>
    ''' A chore can be asked for as often as anyone likes but runs only once
    ''' at a time.
    ''' </summary>
    Private Shared ChoreRunning As Boolean = False
    ''' <summary>
    ''' A request made while a chore runs sets this, and the running loop makes one more pass.
    ''' </summary>
    Private Shared ChorePending As Boolean = False
    ''' <summary>
    ''' Stays set until a pass takes it, so a full request merged with quick ones is not lost.
    ''' </summary>
    Private Shared ChoreFull As Boolean = False

    ''' <summary>
    ''' It is set when there is no chore waiting and none running.
    ''' </summary>
    Private Shared ReadOnly Idle As New System.Threading.ManualResetEventSlim(True)

    ''' <summary>
    ''' The silence left for the app to start up before the shell's types are
    ''' reconciled.
    ''' </summary>
    Public Shared ReconcileDelay As Integer = 3000

    ''' <summary>
    ''' May be called any number of times; Build runs once per Reset.
    ''' </summary>
    Public Shared Sub Start()

        If Not Built Then
            SyncLock Gate
                If Not Started Then
                    Started = True
                    Build()
                    Built = True
                End If
            End SyncLock
        End If

        ' Listening is arranged on every call, because only the drawing thread can set it up and
        ' the first call may come from another thread.
        ListenSoon()

    End Sub

    ''' <summary>
    ''' Every public entry calls this first.
    ''' </summary>
    Private Shared Sub EnsureStarted()

        If Not Built Then
            Start()
            Return
        End If

        ' Listen does nothing unless this is the drawing thread.
        If Not Listening Then Listen()

    End Sub

    Private Shared Sub Build()

        BuildFaces()

        ' Keeps the theme handler from being added twice across Reset and Start.
        If Not Handling Then
            AddHandler AppTheme.Changed, AddressOf ThemeChanged
            Handling = True
        End If

        ' A quick pass: disk tables, warming, then a reconcile after ReconcileDelay.
        Chore(False)

    End Sub

    Private Shared Sub ThemeChanged()

        ' Themed faces depend on the theme, so every kept picture is stale.
        Bump()
        Warm()

    End Sub

    ''' <summary>
    ''' Brings everything back to its first state: caches emptied, seams and limits restored,
    ''' listening and watching stopped. Home sets the folder on disk, and empty means the default.
    ''' The next Start or public entry builds again.
    ''' </summary>
    Public Shared Sub Reset(Optional Home As String = "")

        SyncLock Gate
            ' Advanced first and under Gate, so a chore, job or timer already under way sees that
            ' its Gen is stale and puts nothing away.
            System.Threading.Interlocked.Increment(Generation)
            Started = False
            Built = False

            If Handling Then
                RemoveHandler AppTheme.Changed, AddressOf ThemeChanged
                Handling = False
            End If

            StopWatching()
            StopListening()

            HomeOverride = If(Home, "")

            ClearFaces()
            ClearShell()
            ClearCovers()

            ShellFetcher = AddressOf ShellPictureOf
            ShellBigFetcher = AddressOf ShellBigPictureOf
            ShellExtensions = AddressOf RegistryExtensions
            IsNetwork = AddressOf OnTheNetwork
            CoversKept = MostCovers
            DecodedKept = MostDecoded
            Holding = False
            RecheckAfter = 30000
            AssociationDelay = 1500
            System.Threading.Interlocked.Exchange(_ShellCalls, 0)
        End SyncLock

        ' Version moves without raising Changed.
        System.Threading.Interlocked.Increment(_Version)

    End Sub

    ''' <summary>
    ''' The folder where faces are kept on disk.
    ''' </summary>
    Public Shared ReadOnly Property Home() As String
        Get
            If HomeOverride <> "" Then
                Return HomeOverride
            End If

            Return System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData),
                                          "Norbenia", "Desktop Minder", "Faces")
        End Get
    End Property

#End Region

#Region "Settled"

    ''' <summary>
    ''' Waits at most the time given for every chore to come to an end, True
    ''' when nothing is going on any more.
    ''' </summary>
    Public Shared Function Settled(Optional TimeoutMs As Integer = 0) As Boolean

        ' Only chores count, not questions waiting on Jobs. A timeout of 0 only looks, without
        ' waiting.
        Return Idle.Wait(TimeoutMs)

    End Function

#End Region

#Region "Chores"

    ''' <summary>
    ''' Only the first caller starts a thread; later ones just leave a request for it.
    ''' </summary>
    Private Shared Sub Chore(Full As Boolean)

        SyncLock ChoreGate
            ChorePending = True
            If Full Then ChoreFull = True
            ' Idle is reset under ChoreGate before the running check, so Settled cannot report
            ' idle between a request and its pass.
            Idle.Reset()
            If ChoreRunning Then Return
            ChoreRunning = True
        End SyncLock

        Try
            Dim Worker As New System.Threading.Thread(AddressOf Chores) With {.IsBackground = True, .Name = "Document faces"}
            ' Shell calls made on this thread run in a single-threaded apartment.
            Worker.SetApartmentState(System.Threading.ApartmentState.STA)
            Worker.Start()
        Catch
            ' Clearing both flags and setting Idle keeps Settled from waiting forever and lets a
            ' later request try again.
            SyncLock ChoreGate
                ChoreRunning = False
                ChorePending = False
                Idle.Set()
            End SyncLock
        End Try

    End Sub

    Private Shared Sub Chores()

        Try
            System.Threading.Thread.CurrentThread.Priority = System.Threading.ThreadPriority.BelowNormal
        Catch
            ' Keep faith with the outside world.
        End Try

        Do
            Dim Full As Boolean
            Dim Gen As Integer

            SyncLock ChoreGate
                ' The exit is decided under ChoreGate, so a request that arrives just before it is
                ' never left unserved.
                If Not ChorePending Then
                    ChoreRunning = False
                    Idle.Set()
                    Exit Do
                End If

                ChorePending = False
                Full = ChoreFull
                ChoreFull = False
                ' The generation is taken with the request; Work gives up once a Reset moves it
                ' on.
                Gen = System.Threading.Volatile.Read(Generation)
            End SyncLock

            Try
                Work(Full, Gen)
            Catch
                ' Keep faith with the outside world.
            End Try
        Loop

    End Sub

    ''' <summary>
    ''' Disk tables load before reconciling, so the reconcile compares against what was saved and
    ''' asks the shell only about extensions that changed.
    ''' </summary>
    Private Shared Sub Work(Full As Boolean, Gen As Integer)

        If Gen = Generation Then WatchLibrary()
        If Not ShellLoaded(Gen) Then LoadShell(Gen)
        If Not CoversLoaded(Gen) Then LoadCovers(Gen)

        If Gen = Generation Then
            Warm()
            ' Only the quick pass waits here; a full pass has already waited AssociationDelay.
            If Not Full AndAlso ReconcileDelay > 0 Then System.Threading.Thread.Sleep(ReconcileDelay)
            If Gen = Generation Then ReconcileShell(Full, Gen)
        End If

    End Sub

#End Region

#Region "Questioning"

    ''' <summary>
    ''' The questions still waiting for a worker.
    ''' </summary>
    Private Shared ReadOnly Jobs As New System.Collections.Concurrent.BlockingCollection(Of System.Action)

    ''' <summary>
    ''' The questions on their way, by path, size and qualifier, so that the
    ''' same question is asked only once at a time.
    ''' </summary>
    Private Shared ReadOnly Flights As New Dictionary(Of String, System.Threading.Tasks.Task(Of System.Drawing.Image))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>How many workers Jobs is served by.</summary>
    Private Const Hands As Integer = 4

    ''' <summary>
    ''' Workers started so far, at most Hands; it is never counted down.
    ''' </summary>
    Private Shared Crew As Integer = 0

    Private Shared ReadOnly Free As New System.Threading.ManualResetEventSlim(True)
    Private Shared Held As Boolean = False

    ''' <summary>
    ''' Workers start lazily. Crew is checked again under Flights, so two callers cannot pass Hands.
    ''' </summary>
    Private Shared Sub Hire()

        If System.Threading.Volatile.Read(Crew) < Hands Then
            SyncLock Flights
                If Crew >= Hands Then Return

                Try
                    Dim Hand As New System.Threading.Thread(AddressOf Serve) With {.IsBackground = True}
                    Hand.Name = "Document faces " & (Crew + 1).ToString()
                    Hand.SetApartmentState(System.Threading.ApartmentState.STA)
                    Hand.Start()
                    ' Counted only once the thread has started.
                    Crew += 1
                Catch
                    ' Keep faith with the outside world.
                End Try
            End SyncLock
        End If

    End Sub

    ''' <summary>Workers do not go on until this is let go of.</summary>
    Public Shared Property Holding() As Boolean
        Get
            Return Held
        End Get
        Set(Value As Boolean)
            ' While True, workers stop before each job, and questions keep queueing.
            Held = Value
            If Value Then Free.Reset() Else Free.Set()
        End Set
    End Property

    Private Shared Sub Serve()

        Try
            System.Threading.Thread.CurrentThread.Priority = System.Threading.ThreadPriority.BelowNormal
        Catch
            ' Keep faith with the outside world.
        End Try

        For Each Job As System.Action In Jobs.GetConsumingEnumerable()
            Try
                ' Waits after taking a job, so a held worker already holds one.
                Free.Wait()
                Job.Invoke()
            Catch
                ' Keep faith with the outside world.
            End Try
        Next

    End Sub

    ''' <summary>
    ''' The definitive face, without making the caller wait: when it has to be
    ''' read, the quick face stands in and FaceChanged tells when it is there.
    ''' </summary>
    Public Shared Function GetIconAsync(Target As IO.FileSystemInfo, Side As Integer,
                                        Optional Qualifier As String = "") As System.Threading.Tasks.Task(Of System.Drawing.Image)

        EnsureStarted()

        Dim QualifierOf As String = If(Qualifier, "")
        Dim Want As Integer = Clamped(Side)

        Try
            ' When no reading is needed, the quick face is the answer, at once.
            If Target Is Nothing OrElse Not NeedsReadingAt(Target, Want, QualifierOf) Then
                Return System.Threading.Tasks.Task.FromResult(Quick(Target, Want, QualifierOf))
            End If

            Dim FullPath As String = Target.FullName
            ' One key per question, for example "C:\Pics\a.jpg|48|", compared ignoring case.
            Dim Flight As String = FullPath & "|" & Want.ToString() & "|" & QualifierOf
            Dim Promise As System.Threading.Tasks.TaskCompletionSource(Of System.Drawing.Image) = Nothing

            SyncLock Flights
                Dim Going As System.Threading.Tasks.Task(Of System.Drawing.Image) = Nothing
                ' If the same question is already on its way, its task is shared and no second
                ' read starts.
                If Flights.TryGetValue(Flight, Going) Then Return Going

                Promise = New System.Threading.Tasks.TaskCompletionSource(Of System.Drawing.Image)(
                        System.Threading.Tasks.TaskCreationOptions.RunContinuationsAsynchronously)
                Flights(Flight) = Promise.Task
            End SyncLock

            Dim Placeholder As System.Drawing.Image = Quick(Target, Want, QualifierOf)

            Jobs.Add(Sub()
                         Dim Found As System.Drawing.Image = Nothing
                         Try
                             Found = GetIcon(Target, Want, QualifierOf)
                         Catch
                             Found = Nothing
                         End Try

                         SyncLock Flights
                             ' Removed before the result is set; a question asked from now on
                             ' reads afresh.
                             Flights.Remove(Flight)
                         End SyncLock

                         Promise.TrySetResult(Found)
                         ' Compared by reference: FaceChanged fires only when reading gave a
                         ' different picture than the quick one.
                         If Found IsNot Nothing AndAlso Found IsNot Placeholder Then Announce(FullPath)
                     End Sub)
            Hire()

            Return Promise.Task
        Catch
            ' Any failure, queueing included, falls back to the quick face.
            Return System.Threading.Tasks.Task.FromResult(Quick(Target, Want, QualifierOf))
        End Try

    End Function

    ''' <summary>
    ''' The face that is at hand at once, without touching the object itself.
    ''' </summary>
    Public Shared Function Quick(Target As IO.FileSystemInfo, Side As Integer,
                                 Optional Qualifier As String = "") As System.Drawing.Image

        EnsureStarted()

        Dim Want As Integer = Clamped(Side)
        Dim QualifierOf As String = If(Qualifier, "")

        Try
            If Target Is Nothing Then Return Generic(Want)
            ' Folders are never read here: they get a category face or the shell's folder face.
            If TypeOf Target Is IO.DirectoryInfo Then Return QuickFolder(Want, QualifierOf)

            Dim FullPath As String = Target.FullName
            ' Partial torrent files take the face of their finished name.
            If TorrentFolder.IsPartialName(FullPath) Then Return Unfinished(FullPath, Want, QualifierOf)

            Dim Ext As String = ExtensionOf(FullPath)
            Dim Taught As Looked = Resolve(Ext, FenreVel.FileKinds.KindOf(FullPath, False), QualifierOf)

            If Taught.Face IsNot Nothing Then
                Dim Figure As System.Drawing.Image = Taught.Face.Picture(Want)
                If Figure IsNot Nothing Then Return Figure
            End If

            Return ShellFace(Ext, Want)
        Catch
            ' Any failure gives the generic file face.
            Return Generic(Want)
        End Try

    End Function

    ''' <summary>
    ''' The face the shell gives a type or a folder, bigger where it has one.
    ''' </summary>
    Public Shared Function KindFace(Extension As String, ForFolder As Boolean, Side As Integer) As System.Drawing.Image

        EnsureStarted()

        Try
            Dim Key As String = If(ForFolder, ":folder",
                                   If(String.IsNullOrEmpty(Extension), ":file", Extension.ToLowerInvariant()))
            Dim Want As Integer = Clamped(Side)

            ' The shell table holds only small and large pictures, so bigger sides try the
            ' big-icon cache first.
            If Want > 32 Then
                Dim Big As System.Drawing.Image = ShellBigFace(Key, Want)
                If Big IsNot Nothing Then Return Big
            End If

            Return ShellFace(Key, Want)
        Catch
            ' Unlike Quick, a failure gives Nothing.
            Return Nothing
        End Try

    End Function

    ''' <summary>True when the definitive face has to be read from the object.</summary>
    Public Shared Function NeedsReading(Target As IO.FileSystemInfo, Optional Qualifier As String = "") As Boolean

        ' At LargestCover, types with thumbnails count as needing reading.
        Return NeedsReadingAt(Target, LargestCover, Qualifier)

    End Function

    Public Shared Function NeedsReading(Target As IO.FileSystemInfo, Side As Integer, Optional Qualifier As String = "") As Boolean

        Return NeedsReadingAt(Target, Clamped(Side), Qualifier)

    End Function

    ''' <summary>
    ''' Follows FileFace's order and is True where FileFace would look at the file itself.
    ''' </summary>
    Private Shared Function NeedsReadingAt(Target As IO.FileSystemInfo, Side As Integer, Qualifier As String) As Boolean

        EnsureStarted()

        Try
            If Target Is Nothing Then Return False
            If TypeOf Target Is IO.DirectoryInfo Then Return True

            Dim FullPath As String = Target.FullName
            Dim Ext As String = ExtensionOf(FullPath)
            If Shortcuts.IsShortcut(FullPath) OrElse IsSelfIcon(Ext) Then Return True

            Dim Kind As FenreVel.FileKind = FenreVel.FileKinds.KindOf(FullPath, False)
            ' A message without a qualifier needs its basket, which only reading finds.
            If Kind = FenreVel.FileKind.Mail AndAlso String.IsNullOrEmpty(Qualifier) Then Return True
            If Resolve(Ext, Kind, If(Qualifier, "")).PerFile Then Return True

            Return Side > 32 AndAlso ShellThumbs(Ext)
        Catch
            ' When in doubt, read.
            Return True
        End Try

    End Function

#End Region

#Region "Unfinished"

    ' The faces of partial torrent files, by the finished file's extension.
    Private Shared ReadOnly Unfinished_ As New Dictionary(Of String, System.Drawing.Image)(StringComparer.Ordinal)
    ''' <summary>
    ''' -1 matches no Version, so the first use clears the cache and records the current Version.
    ''' </summary>
    Private Shared UnfinishedVersion As Integer = -1

#End Region

End Class
