' Runs the one shared MonoTorrent engine behind every download and keeps the list of download
' folders it should resume. Replaceable shared delegates and properties decide how the engine is
' built, how time is read and where notes go. EngineNow builds the engine on first need under
' Lock, along with the Tick timer and the exit hook. Tick then walks a snapshot of Entries each
' beat to finish, pause, drop or schedule downloads, and lets the engine go after a quiet spell.
' The folder list lives in an INI file guarded by its own KnownGate, separate from Lock.
Imports System.Threading
Imports FenreVel
Imports MonoTorrent
Imports MonoTorrent.Client
Imports MonoTorrent.Connections

Partial Public NotInheritable Class Torrenting

#Region "Settings you could change"

    ''' <summary>How the engine is made.</summary>
    Public Shared Property EngineSettings As Func(Of EngineSettings) = AddressOf DefaultSettings

    ''' <summary>Extra places to look for the peers of a download.</summary>
    Public Shared Property PeerHints As _
        Func(Of InfoHashes, IEnumerable(Of Uri)) _
        = Function(Hashes) Enumerable.Empty(Of Uri)()

    ''' <summary>Gets the metadata of a download.</summary>
    Public Shared MetadataFetcher As Func(Of String, CancellationToken, Task(Of Byte())) _
        = AddressOf FetchWithEngine

    ''' <summary>Passes on a note.</summary>
    Public Shared Say As Action(Of String, Boolean) = AddressOf SaidOnStrip

    ''' <summary>Where the list of folders is kept.</summary>
    Public Shared Property KnownPath As String = IO.Path.Combine(IconLibrary.Norbenia(), "Desktop Minder Downloads.dmini")

    ''' <summary>
    ''' Milliseconds ResumeAtStart waits before resuming the known folders on an ordinary start; a
    ''' negative value is treated as zero there.
    ''' </summary>
    Public Shared Property StartUpDelay As Integer = 20_000

    ''' <summary>
    ''' Used instead of StartUpDelay when ShellDetection reports shell mode, so by default the wait
    ''' is 60 s rather than 20 s.
    ''' </summary>
    Public Shared Property ShellStartUpDelay As Integer = 60_000

    Public Shared Property FindingTimeout As TimeSpan = TimeSpan.FromMinutes(3)

    Public Shared Property QuietNoticeSeconds As Double = 20

    ''' <summary>
    ''' Tick counts these seconds from the first beat that finds no work, so with TickEvery at 1000
    ''' LetGo comes on about the twenty-first quiet beat.
    ''' </summary>
    Public Shared Property IdleSeconds As Integer = 20

    ''' <summary>
    ''' Milliseconds between beats, used both as the first delay and as the period. It is read only
    ''' when EngineNow creates the timer.
    ''' </summary>
    Public Shared Property TickEvery As Integer = 1000

    ''' <summary>What time is it, in UTC.</summary>
    Public Shared AskClock As Func(Of DateTime) = Function() DateTime.UtcNow

    ''' <summary>How long is too long when Stop does not work.</summary>
    Public Shared Property StopLimit As TimeSpan = TimeSpan.FromSeconds(2)

    Public Shared Property StopDelay As TimeSpan = TimeSpan.Zero

    Public Shared Property ReleasesPaused As Boolean = True

    Public Shared Property LetsGoForShellWork As Boolean = True

    Public Shared Property GuardsCommands As Boolean = True

#End Region

#Region "The engine"

    ''' <summary>
    ''' INI section that holds Count and the keys Folder1 to FolderN of the known-folder list.
    ''' </summary>
    Private Const Section As String = "Downloads"

    Public Const NothingWanted As String = "Every file is unchecked, so there is nothing to fetch."

    '
    ' Guards the list of known folders.
    '
    Private Shared ReadOnly KnownGate As New Object

    Public Shared SkippedAsked As Integer

    Private Shared ReadOnly Pending As New _
        Dictionary(Of String, Parked)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Guards Engine, Entries and the creation of Ticker. KnownGate is a separate lock that covers
    ''' only the folder list.
    ''' </summary>
    Private Shared ReadOnly Lock As New Object

    Private Shared ReadOnly Door As New SemaphoreSlim(1, 1)

    '
    ' The engine of the torrents.
    '
    Private Shared Engine As ClientEngine = Nothing

    '
    ' Every torrent managed at the moment.
    '
    Private Shared ReadOnly Entries As New _
        Dictionary(Of String, Entry)(StringComparer.OrdinalIgnoreCase)

    '
    ' When does it go through the torrents next?
    '
    Private Shared Ticker As Threading.Timer = Nothing

    '
    ' In one go at it or not.
    '
    Private Shared Ticking As Integer = 0

    '
    ' When the engine went idle.
    '
    Private Shared IdleSince As DateTime = Date.MinValue

    '
    ' How many metadata fetches are running now.
    '
    Private Shared Fetching As Integer = 0

    ''' <summary>
    ''' Set once EngineNow has hooked ProcessExit, so AtExit is added only once however often the
    ''' engine is rebuilt.
    ''' </summary>
    Private Shared Exiting As Boolean = False

    ''' <summary>
    ''' Port of the engine last built through DefaultSettings, recorded as a side effect when that
    ''' delegate runs.
    ''' </summary>
    Private Shared MadeWithPort As Integer = 0

    ''' <summary>
    ''' PortState compares against this and reads a mapping still unresolved 30 s after it as
    ''' Closed.
    ''' </summary>
    Private Shared EngineMadeAt As DateTime = DateTime.MinValue

    Private Shared ReadOnly Followers As New List(Of Task)()

    Private Shared Hearing As Boolean = False

    Private Shared ReadOnly Guarding As New SemaphoreSlim(1, 1)

    Private Shared Cut As Boolean = False
    Private Shared CutFor As String = ""

    Private Shared ReadOnly Waiters As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Private Shared PendingStartUp As Boolean = False

    Private Shared FetchStop As New CancellationTokenSource()

    Private Shared Watcher As Threading.Timer = Nothing
    Private Shared Listening As Integer = 0

    '
    ' The metadata already read, so it is not asked again.
    '
    Private Shared ReadOnly Recipes As New _
        Dictionary(Of String, KeyValuePair(Of Long, Torrent))(StringComparer.OrdinalIgnoreCase)

    Public Shared ReadOnly UncheckedState As String = "—"c.ToString()

    '
    ' How fast each download comes in.
    '
    Private Shared ReadOnly SeriesBook As New _
        Dictionary(Of String, SpeedSeries)(StringComparer.OrdinalIgnoreCase)

    '
    ' How fast everything comes in altogether.
    '
    Private Shared ReadOnly TotalSeries As New SpeedSeries()

    Private Shared ReadOnly Accepting As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Private Shared ReadOnly WaitCounts As New Dictionary(Of Control, Integer)()

    Private Shared ReadOnly Commands As New _
        Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Const DownloadLabel As String = "Download"
    Public Const PauseLabel As String = "Pause"
    Public Const AcceptLabel As String = "Accept Downloads"
    Private Const PauseTip As String = _
        "Stop fetching the files until Download is pressed again."
    Private Const NothingCheckedWhy As String = "Every file is unchecked."
    Private Const EveryDownload As String = "*"

#End Region

    Public Shared Event ListChanged As ListChangedEventHandler
    Public Shared Event Finished As FinishedEventHandler

    ''' <summary>
    ''' Private so the class is reached only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

#Region "Folders, the numbers and the place"

    ''' <summary>
    ''' Gives one spelling per folder so the case-insensitive keys and list comparisons match
    ''' whatever form the caller passed in.
    ''' </summary>
    Private Shared Function Normal(Folder As String) As String

        Dim Full As String = IO.Path.GetFullPath(Folder)
        ' Trailing separators are trimmed except on a root: "C:\Films\" becomes "C:\Films", while
        ' "C:\" keeps its separator because its length equals the root's.
        Return If(Full.Length > IO.Path.GetPathRoot(Full).Length, Full.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar), Full)

    End Function

    Private Shared Function DefaultSettings() As EngineSettings

        Dim CacheDirectory As String = IO.Path.Combine( _
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), _
            "Norbenia", "Desktop Minder", "Torrents")
        ' Recorded here because this delegate is what builds the engine's settings, so the value
        ' follows whatever port the last build used.
        MadeWithPort = Limits.Port

        ' Listening and DHT share Limits.Port. Automatic fast-resume saving is off, so Tick saves
        ' resume data itself about once a minute through SaveResumeAsync.
        Return (New EngineSettingsBuilder() With {
            .CacheDirectory = CacheDirectory,
            .UsePartialFiles = True,
            .AutoSaveLoadFastResume = False,
            .AutoSaveLoadMagnetLinkMetadata = True,
            .MaximumConnections = Limits.Connections,
            .MaximumDownloadRate = Limits.DownloadBytesPerSecond,
            .MaximumUploadRate = Limits.UploadBytesPerSecond,
            .DiskCacheBytes = Limits.DiskCacheBytes,
            .MaximumOpenFiles = Limits.OpenFiles,
            .ListenEndPoints = New Dictionary(Of String, Net.IPEndPoint) From {
                {"ipv4", New Net.IPEndPoint(Net.IPAddress.Any, Limits.Port)}
            },
            .DhtEndPoint = DhtPoint(),
            .AllowPortForwarding = Limits.OpenThePort,
            .AllowedEncryption = Encryption()
            }).ToSettings()

    End Function

    Private Shared Function DhtPoint() As Net.IPEndPoint

        ' A null DHT end point leaves DHT off in the engine, matching AllowDht in
        ' TorrentSettingsNow.
        If Not Limits.FindPeersWidely Then Return Nothing

        Return New Net.IPEndPoint(Net.IPAddress.Any, Limits.Port)

    End Function

    Private Shared Function Encryption() As List(Of EncryptionType)

        ' All three encryption types are always allowed; only their order, which is the
        ' preference, changes.
        If Limits.PreferEncryption Then

            Return New List(Of EncryptionType) From {EncryptionType.RC4Header, EncryptionType.RC4Full, EncryptionType.PlainText}

        End If

        Return New List(Of EncryptionType) From {EncryptionType.PlainText, EncryptionType.RC4Header, EncryptionType.RC4Full}

    End Function

    Private Shared Function TorrentSettingsNow() As TorrentSettings

        Dim TorrentSettingsMade As New TorrentSettingsBuilder() With {
            .CreateContainingDirectory = False,
            .UploadSlots = Limits.UploadSlots,
            .AllowDht = Limits.FindPeersWidely,
            .AllowPeerExchange = Limits.FindPeersWidely
        }

        ' In MonoTorrent an upload rate of zero means no limit, so 1 byte per second is the
        ' smallest real cap, and zero slots keeps peers from being unchoked.
        If Limits.Mode = DownloadSettings.ShareModes.Never Then

            TorrentSettingsMade.UploadSlots = 0
            TorrentSettingsMade.MaximumUploadRate = 1

        End If

        Return TorrentSettingsMade.ToSettings()

    End Function

    Public Shared Sub Reconfigure()

        ' With no engine nothing is sent. The next engine built by EngineNow reads EngineSettings
        ' fresh anyway.
        Dim StillEngine As ClientEngine = CurrentEngine

        If StillEngine IsNot Nothing Then

            Dim Holding As List(Of Entry)
            ' The entries are copied under Lock so the async work below never holds the lock while
            ' it awaits.
            SyncLock Lock
                Holding = Entries.Values.ToList()
            End SyncLock

            ' Fire and forget: the call returns before the settings land. A failure is passed to
            ' Say and the loop goes on, so one bad download does not block the rest.
            Task.Run(Async Function()
                         Try
                             Await StillEngine.UpdateSettingsAsync(EngineSettings.Invoke())
                         Catch Ex As Exception
                             Say.Invoke(Ex.Message, True)
                         End Try
                         For Each Down As Entry In Holding
                             Try
                                 ' TorrentSettingsNow is built again for each download, so each
                                 ' one gets the current Limits at the moment it is reached.
                                 Await Down.Manager.UpdateSettingsAsync(TorrentSettingsNow())
                             Catch Ex As Exception
                                 Say.Invoke(Ex.Message, True)
                             End Try
                         Next

                     End Function)

        End If

    End Sub

    ''' <summary>How the port is open.</summary>
    Public Shared ReadOnly Property PortState As PortStates
        Get

            Try

                Dim Still As ClientEngine = CurrentEngine

                ' With no engine, a disposed one, or forwarding switched off, there is nothing to
                ' report.
                If Still Is Nothing OrElse Still.Disposed OrElse
                        Not Limits.OpenThePort Then Return PortStates.Unknown

                Dim Mappings As PortForwarding.Mappings = Still.PortMappings

                If Mappings Is Nothing Then Return PortStates.Unknown

                ' Created is checked before Failed, so a port found in both reads as Open.
                For Each m As PortForwarding.Mapping In Mappings.Created

                    If m.PrivatePort = Limits.Port Then Return PortStates.Open

                Next

                For Each f As PortForwarding.Mapping In Mappings.Failed

                    If f.PrivatePort = Limits.Port Then Return PortStates.Closed

                Next

                If Mappings.Pending.Count > 0 Then Return PortStates.Asking

                ' With no entry for the port and nothing pending, the state stays Asking for 30 s
                ' after the engine was made and then becomes Closed. This check uses
                ' DateTime.UtcNow directly rather than AskClock.
                Return If((DateTime.UtcNow - Torrenting.EngineMadeAt).TotalSeconds > 30, _
                        PortStates.Closed, PortStates.Asking)

            Catch Ex As Exception

                Return PortStates.Unknown

            End Try

        End Get
    End Property

#End Region

#Region "The engine you can see"

    Private Shared Function EngineNow() As ClientEngine

        SyncLock Lock

            ' A disposed engine counts as absent, so a new one is built after LetGo or a dispose.
            If Engine IsNot Nothing AndAlso Not Engine.Disposed Then Return Engine

            Dim Why As String = HeldWhy()
            ' A non-empty HeldWhy blocks building, and its text becomes the exception message that
            ' callers see.
            If Why <> "" Then Throw New InvalidOperationException(Why)

            Dim Settings As EngineSettings = EngineSettings.Invoke()

            ' A failure here is ignored, so any real problem with the cache folder shows up when
            ' the engine itself uses it.
            Try

                IO.Directory.CreateDirectory(Settings.CacheDirectory)

            Catch FolderEx As Exception

            End Try

            Engine = New ClientEngine(Settings)
            ' A new engine starts with no idle clock and a fresh 30 s window for PortState.
            IdleSince = Date.MinValue
            EngineMadeAt = Date.UtcNow

            ' The timer is made only once here and is not rebuilt when the engine is.
            If Ticker Is Nothing Then

                Ticker = New Threading.Timer(AddressOf Tick, Nothing, TickEvery, TickEvery)

            End If

            If Not Exiting Then

                Exiting = True

                AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf AtExit

            End If

            Return Engine

        End SyncLock

    End Function

    Public Shared ReadOnly Property IsRunning As Boolean
        Get

            ' Unlike CurrentEngine, this reports False for an engine that exists but is disposed.
            SyncLock Lock

                Return Engine IsNot Nothing AndAlso Not Engine.Disposed

            End SyncLock

        End Get
    End Property

    Public Shared ReadOnly Property CurrentEngine As ClientEngine
        Get

            SyncLock Lock

                ' May return a disposed engine or Nothing, which is why PortState checks both.
                Return Engine

            End SyncLock

        End Get
    End Property

#End Region

#Region "The known folders"

    Public Shared Function KnownFolders() As List(Of String)

        SyncLock KnownGate

            ' The file is read again on every call, so the result reflects edits made outside the
            ' program too.
            Return ReadKnown()

        End SyncLock

    End Function

    Private Shared Function ReadKnown() As List(Of String)

        Dim Found As New List(Of String)()

        Try

            Dim Ini As New IniFile(KnownPath)

            ' A missing or unreadable file gives an empty list rather than an error.
            If Not Ini.Exists OrElse Ini.ReadFailed Then Return Found

            Dim Count As Integer = 0
            ' A non-numeric Count stays at 0, which yields an empty list.
            Integer.TryParse(Ini.ValueOr(Section, "Count", "0"), Count)

            For Index As Integer = 1 To Count

                Dim Folder As String = Ini.ValueOr(Section, "Folder" & Index.ToString(), "")

                ' Blank slots are skipped: Count=3 with an empty Folder2 gives two folders. An
                ' exception keeps whatever was gathered before it.
                If Folder <> "" Then Found.Add(Folder)

            Next

        Catch Ex As Exception

        End Try

        Return Found

    End Function

    Private Shared Function WriteKnown(Held As List(Of String)) As Boolean

        Try

            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(KnownPath))

            Dim Ini As New IniFile(KnownPath)

            ' Stops here so a file that could not be read is not overwritten with a list built
            ' from nothing.
            If Ini.ReadFailed Then Return False

            Dim OldCount As Integer = 0
            Integer.TryParse(Ini.ValueOr(Section, "Count", "0"), OldCount)

            ' Old keys up to the larger count are removed first: going from 5 folders to 3 clears
            ' Folder1 to Folder5, then writes Folder1 to Folder3, so no stale Folder4 or Folder5
            ' survives.
            For Index As Integer = 1 To Math.Max(OldCount, Held.Count)

                Ini.Remove(Section, "Folder" & Index.ToString())

            Next

            Ini.Value(Section, "Count") = Held.Count.ToString()

            For Index As Integer = 0 To Held.Count - 1

                Ini.Value(Section, "Folder" & (Index + 1).ToString()) = Held(Index)

            Next

            Return Ini.Save(True)

        Catch Ex As Exception

            Return False

        End Try

    End Function

    Public Shared Function Remember(Folder As String) As Boolean

        If String.IsNullOrWhiteSpace(Folder) Then Return False

        SyncLock KnownGate

            ' The whole read-change-write happens under KnownGate, so two callers cannot each add
            ' to a stale copy and lose the other's folder.
            Dim Held As List(Of String) = ReadKnown()
            Dim Wanted As String = Normal(Folder)

            ' Returns False for a duplicate after normalising, compared without case. It also
            ' returns False when WriteKnown fails.
            If Held.Any(Function(Known) String.Equals(Known, Wanted, StringComparison.OrdinalIgnoreCase)) Then Return False

            Held.Add(Wanted)

            Return WriteKnown(Held)

        End SyncLock

    End Function

    Public Shared Function Forget(Folder As String) As Boolean

        If String.IsNullOrWhiteSpace(Folder) Then Return False

        SyncLock KnownGate

            Dim Held As List(Of String) = ReadKnown()
            Dim Wanted As String = Normal(Folder)

            ' False when no entry matched. Otherwise every case-insensitive match is removed and
            ' the list is saved.
            If Held.RemoveAll(Function(Known) String.Equals(Known, Wanted, StringComparison.OrdinalIgnoreCase)) = 0 Then Return False

            Return WriteKnown(Held)

        End SyncLock

    End Function

    Public Shared Function ListFile() As String

        SyncLock KnownGate

            Try

                ' Makes the file, even with an empty list, so a caller can open the path. The path
                ' is returned even if writing failed.
                If Not IO.File.Exists(KnownPath) Then WriteKnown(ReadKnown())

            Catch Ex As Exception

            End Try

        End SyncLock

        Return KnownPath

    End Function

    Public Shared Function SetFilesAtOnce(Folder As String, Count As Integer) As Boolean

        Try

            Dim Key As String = Normal(Folder)

            If Not TorrentFolder.IsDownloadFolder(Key) Then Return False

            ' Clamped to 0 to 999: -4 becomes 0 and 1500 becomes 999.
            Dim AtOnce As Integer = Math.Max(0, Math.Min(999, Count))

            Dim Known As TorrentFolder.Facts = TorrentFolder.Read(Key)

            ' The stored facts are written only on a change, and a failed write aborts before the
            ' live download is touched.
            If Known.FilesAtOnce <> AtOnce Then

                Known.FilesAtOnce = AtOnce

                If Not TorrentFolder.Write(Key, Known) Then Return False

            End If

            Dim Down As Entry = Nothing

            SyncLock Lock

                Entries.TryGetValue(Key, Down)

            End SyncLock

            ' A running download takes the new value at once; AskNow set to 1 marks it for
            ' planning again.
            If Down IsNot Nothing Then

                Down.FilesAtOnce = AtOnce
                Interlocked.Exchange(Down.AskNow, 1)
                ScheduleAsync(Down)

            End If

            Return True

        Catch Ex As Exception

            Return False

        End Try

    End Function

#End Region

#Region "The beat"

    ''' <summary>
    ''' Takes the downloads of last time up again once the program has settled: the download
    ''' settings as kept reach the engine first (and the connection is guarded), renames are
    ''' heard, and after StartUpDelay, or ShellStartUpDelay when this is the Windows shell, the
    ''' known folders are resumed.
    ''' </summary>
    Public Shared Sub ResumeAtStart()
        Try
            ' The settings are applied and renames heard before any folder resumes, so resumed
            ' downloads start under the kept settings.
            DownloadSettings.Apply()
            HearRenames()
            Dim Delay As Integer = If(ShellDetection.IsShellMode(), ShellStartUpDelay, StartUpDelay)
            ' The wait and the resume run off the calling thread; ResumeAtStart returns at once
            ' and does not observe their failures.
            Task.Run(Async Function()
                         Await Task.Delay(Math.Max(0, Delay)).ConfigureAwait(False)
                         Await ResumeKnownAsync().ConfigureAwait(False)
                     End Function)
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A piece came in whole, and may finish a file, so the files are planned again at once.
    ''' </summary>
    Private Shared Sub PieceComplete(One As Entry, Hashed As PieceHashedEventArgs)
        ' A piece that failed its hash check changes nothing, so no re-plan is asked for.
        If Hashed Is Nothing OrElse Not Hashed.HashPassed Then Return
        Interlocked.Exchange(One.AskNow, 1)
        ScheduleAsync(One)
    End Sub

    ''' <summary>
    ''' One beat of the engine. Each download is measured; one whose wanted files are whole is
    ''' finished, and one that has shared enough stops sharing; a paused one that stays quiet is
    ''' let go of, and one whose folder is gone is dropped; the others plan their files, sample
    ''' their swarm and nudge their peers, and save their resume data now and then. The speeds
    ''' are kept, and an engine with nothing to do for IdleSeconds is let go of.
    ''' </summary>
    Private Shared Sub Tick(State As Object)
        ' A beat that finds the last one still going is skipped.
        If Interlocked.Exchange(Ticking, 1) = 1 Then Return
        Try
            ' One clock reading per beat, so every download in it is measured against the same
            ' moment.
            Dim Now_ As DateTime = AskClock()
            Dim Going As List(Of Entry)
            SyncLock Lock
                ' Entries is copied so downloads can be dropped or finished during the loop
                ' without holding Lock.
                Going = Entries.Values.ToList()
            End SyncLock
            Dim Down As Double = 0, Up As Double = 0
            ' Running metadata fetches keep the engine busy even when there are no entries.
            Dim Busy As Boolean = Fetching > 0
            For Each One As Entry In Going
                Try
                    ' A vanished folder drops the download and skips its measuring and speed
                    ' sampling for this beat.
                    If Not IO.Directory.Exists(One.Folder) Then
                        Dropped(One)
                        Continue For
                    End If
                    Measure(One, Now_)
                    Dim DownNow As Double = One.Manager.Monitor.DownloadRate, UpNow As Double = One.Manager.Monitor.UploadRate
                    Down += DownNow
                    Up += UpNow
                    Speeds(One.Folder).Add(Now_, DownNow, UpNow)
                    ' Finish runs once: Noted then blocks it, and later beats go on to the sharing
                    ' checks below.
                    If Not One.Noted AndAlso WantedWhole(One) Then Finish(One)
                    ' Sharing stops only for a finished download that is neither already stopped,
                    ' paused softly, nor at its target. The target is judged from the bytes sent
                    ' against the wanted bytes and the time since it finished.
                    If One.Noted AndAlso Not One.Reached AndAlso Not One.Stopped AndAlso Not One.Soft AndAlso
                            TargetReached(Limits.Mode, Limits.SeedRatio, Limits.ShareHours, One.Sent, Wanted(One), One.FinishedAt, Now_) Then
                        EndSharing(One)
                    ElseIf One.Soft Then
                        ' A soft-paused download is only watched; once SoftQuiet reports it quiet
                        ' it is released, and it is never scheduled or nudged.
                        If SoftQuiet(One, Now_) Then ReleasePausedAsync(One)
                    ElseIf Not One.Stopped AndAlso Not One.Reached Then
                        ScheduleAsync(One)
                        SampleSwarmAsync(One)
                        NudgeAsync(One)
                    End If
                    ' Resume data is saved about every 60 s per download, since automatic fast
                    ' resume is off in DefaultSettings.
                    If (Now_ - One.SavedAt).TotalSeconds >= 60 Then
                        One.SavedAt = Now_
                        SaveResumeAsync(One)
                    End If
                    If Working(One) Then Busy = True
                Catch Ex As Exception
                End Try
            Next
            TotalSeries.Add(Now_, Down, Up)
            ' AndAlso binds tighter than OrElse: any download that is neither soft-paused nor at
            ' its target keeps the engine, even a stopped one.
            If Busy OrElse Going.Count > 0 AndAlso Going.Any(Function(E) Not E.Soft AndAlso Not E.Reached) Then
                IdleSince = Date.MinValue
            ElseIf IdleSince = Date.MinValue Then
                ' The first quiet beat only starts the clock; the engine goes only after
                ' IdleSeconds of unbroken quiet.
                IdleSince = Now_
            ElseIf (Now_ - IdleSince).TotalSeconds >= IdleSeconds Then
                IdleSince = Date.MinValue
                LetGo()
            End If
        Catch Ex As Exception
        Finally
            ' Cleared in Finally so an exception cannot leave every later beat skipped.
            Interlocked.Exchange(Ticking, 0)
        End Try
    End Sub

    ''' <summary>
    ''' How many bytes of the download are wanted.
    ''' </summary>
    Private Shared Function Wanted(One As Entry) As Long
        ' Copied once so the whole sum uses one set of skipped indexes.
        Dim Skipped As HashSet(Of Integer) = One.Skipped
        ' Indexes are file positions: lengths 100, 200 and 300 with file 1 skipped give 400 bytes.
        Return One.Files.Where(Function(Track, Index) Not Skipped.Contains(Index)).Sum(Function(Track) Track.Length)
    End Function

#End Region

End Class
