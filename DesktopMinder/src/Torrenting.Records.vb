' Records that hold the state of torrent downloads: a summary per download with file totals and
' swarm counts, a track per file, an entry per download with its engine objects and scheduling
' memory, and small result objects returned to callers. Summary works out its file totals from
' Rows and reports Running from Phase, leaving out rows marked Skipped. FileTrack takes its path
' from the engine's file list of the Entry it is built from. Entry.Matches hands its test to
' TouchedBy.
Imports MonoTorrent
Imports MonoTorrent.Client

Partial Public NotInheritable Class Torrenting

    Partial Public NotInheritable Class Summary

        Private _SwarmKnown As Boolean
        Private _PeersConnected As Integer
        Private _PeerSeeds As Integer
        Private _PeersSending As Integer
        Private _PeersWithWanted As Integer
        Private _PeersKnown As Integer
        Private _QuietSeconds As Double
        Private _Notice As String

        Public ReadOnly Property FilesDone As Integer
            Get
                ' Counts rows that are both wanted and complete. For example, one skipped complete
                ' row, one complete row and one partial row give 1.
                Return Rows.Where(Function(R) Not R.Skipped AndAlso R.Complete).Count
            End Get
        End Property

        Public ReadOnly Property TotalLength As Long
            Get
                ' Skipped rows add nothing. With no wanted rows the sum is 0, so a caller dividing
                ' TotalDone by this must treat zero itself.
                Return Rows.Where(Function(R) Not R.Skipped).Sum(Function(R) R.Length)
            End Get
        End Property

        Public ReadOnly Property TotalDone As Long
            Get
                ' Uses the same Skipped filter as TotalLength, so the two totals cover the same
                ' files and can be set against each other.
                Return Rows.Where(Function(R) Not R.Skipped).Sum(Function(R) R.Done)
            End Get
        End Property

        Public ReadOnly Property WantedLeft As Boolean
            Get
                ' True as soon as one wanted row is incomplete. False when Rows is empty or every
                ' row is skipped or complete.
                Return Rows.Any(Function(R) Not R.Skipped AndAlso Not R.Complete)
            End Get
        End Property

        ''' <summary>
        ''' This and the swarm counts below are only stored as set. The summary does not check them
        ''' against each other or against the rows.
        ''' </summary>
        Public Property SwarmKnown As Boolean
            Get
                Return _SwarmKnown
            End Get
            Set(value As Boolean)
                _SwarmKnown = value
            End Set
        End Property

        Public Property PeersConnected As Integer
            Get
                Return _PeersConnected
            End Get
            Set(value As Integer)
                _PeersConnected = value
            End Set
        End Property

        Public Property PeerSeeds As Integer
            Get
                Return _PeerSeeds
            End Get
            Set(value As Integer)
                _PeerSeeds = value
            End Set
        End Property

        Public Property PeersSending As Integer
            Get
                Return _PeersSending
            End Get
            Set(value As Integer)
                _PeersSending = value
            End Set
        End Property

        Public Property PeersWithWanted As Integer
            Get
                Return _PeersWithWanted
            End Get
            Set(value As Integer)
                _PeersWithWanted = value
            End Set
        End Property

        Public Property PeersKnown As Integer
            Get
                Return _PeersKnown
            End Get
            Set(value As Integer)
                _PeersKnown = value
            End Set
        End Property

        Public Property QuietSeconds As Double
            Get
                Return _QuietSeconds
            End Get
            Set(value As Double)
                _QuietSeconds = value
            End Set
        End Property

        Public Property Notice As String
            Get
                Return _Notice
            End Get
            Set(value As String)
                _Notice = value
            End Set
        End Property

        ''' <summary>
        ''' Only these three phases count as running. Any other value of Phase gives False.
        ''' </summary>
        Public ReadOnly Property Running As Boolean
            Get
                Return Phase = Phases.Downloading OrElse
                       Phase = Phases.Checking OrElse
                       Phase = Phases.Sharing
            End Get
        End Property

    End Class

    Private NotInheritable Class FileTrack
        ''' <summary>
        ''' The track of file Index of the download: its name within the folder, as the engine
        ''' places it, and its length.
        ''' </summary>
        Public Sub New(One As Entry, Index As Integer, Size As Long)
            ' Index must lie within the engine's file list for this manager, or the lookup fails
            ' before any field is set.
            Dim Live As ITorrentManagerFile = One.Manager.Files(Index)
            FullPath = Live.DownloadCompleteFullPath
            ' Trims any trailing separator and adds exactly one, so "C:\D" and "C:\D\" both give
            ' "C:\D\". A sibling folder such as "C:\Dx" then fails the prefix test.
            Dim Inside As String = One.Folder.TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
            ' The prefix test ignores case. For a FullPath of "C:\D\a\b.txt" the name is
            ' "a\b.txt". If the file lies outside the folder, the torrent's own path is used, with
            ' forward slashes turned into backslashes.
            Name = If(FullPath.StartsWith(Inside, StringComparison.OrdinalIgnoreCase), FullPath.Substring(Inside.Length), Live.Path.Replace("/"c, "\"c))
            ' The length comes from the caller's Size, not from the engine file.
            Length = Size
        End Sub
        Public ReadOnly Rate As New RateTracker
        Public Name As String = ""
        Public Length As Long = 0
        Public Done As Long = 0
        Public FullPath As String = ""
        Public Whole As Boolean = False
        Public Forget As Integer = 0
    End Class

    Private NotInheritable Class SwarmFacts
        Public Connected As Integer = 0
        Public Seeds As Integer = 0
        Public Sending As Integer = 0
        Public WithWanted As Integer = 0
        Public Known As Integer = 0
        ''' <summary>
        ''' Starts as an empty array rather than Nothing, so readers find zero items. At records
        ''' construction time in UTC.
        ''' </summary>
        Public FilePeers As Integer() = Array.Empty(Of Integer)
        Public At As Date = Date.UtcNow
    End Class

    Private NotInheritable Class Entry
        Public Folder As String = ""
        Public Manager As TorrentManager
        Public Torrent As Torrent
        ''' <summary>
        ''' Files and Priorities start empty rather than Nothing, so loops over them run zero times
        ''' before they are filled.
        ''' </summary>
        Public Files As FileTrack() = Array.Empty(Of FileTrack)
        Public ReadOnly Whole As New RateTracker
        Public Noted As Boolean = False
        Public Stopped As Boolean = False
        Public SavedAt As Date = Date.UtcNow
        Public Soft As Boolean = False
        Public PausedAt As DateTime = Nothing
        Public Priorities As Priority() = Array.Empty(Of Priority)
        Public Allowed As TorrentSettings = Nothing
        Public FilesAtOnce As Integer = 3
        Public Scheduling As Integer = 0
        Public ReadOnly Asking As New FileAsking.Memory
        Public AskFresh As Integer = 0
        Public AskNow As Integer = 0
        Public ReadOnly Nudged As New PeerNudging.Memory
        Public Nudging As Integer = 0
        Public Releasing As Integer = 0
        Public Skipped As New HashSet(Of Integer)
        Public SampledSkipped As HashSet(Of Integer) = Nothing
        Public LastGrowth As Date = Date.UtcNow
        Public LastWanted As Long = -1
        Public Swarm As SwarmFacts = Nothing
        Public Sampling As Integer = 0
        Public Sent As Long = 0
        Public LastMonitor As Long = 0
        Public FinishedAt As Date = Nothing
        Public Reached As Boolean = False
        Public SentSaved As Long = -1
        ''' <summary>
        ''' Where its files were moved to by the shell, by where they were; Nothing when none.
        ''' </summary>
        Public Landed As Dictionary(Of String, String) = Nothing
        ''' <summary>
        ''' A path the shell is working on inside it right now, or "".
        ''' </summary>
        Public ShellWorkPath As String = ""
        ''' <summary>
        ''' Whether the path is its folder, lies in it, or holds it.
        ''' </summary>
        Public Function Matches(FullPath As String) As Boolean
            ' Passes this entry to TouchedBy, which decides the folder, inside and enclosing
            ' cases.
            Return TouchedBy(Me, FullPath)
        End Function
    End Class

    Private NotInheritable Class Parked
        Public Folder As String = ""
        Public Restart As Boolean = False
        Public Since As Date = Date.UtcNow
    End Class

    Public NotInheritable Class ShellHold
        ''' <summary>
        ''' Both lists are read-only references. Their contents can change, but the lists cannot be
        ''' replaced. Keys is visible only within the assembly.
        ''' </summary>
        Friend ReadOnly Keys As New List(Of String)
        Public ReadOnly Property Folders As New List(Of String)
    End Class

    Public NotInheritable Class VerbState
        Public Property Verb As Verbs = Verbs.Download
        ''' <summary>
        ''' A new VerbState defaults to the download verb with its label, enabled, and with no tip
        ''' or reason.
        ''' </summary>
        Public Property Label As String = DownloadLabel
        Public Property Tip As String = ""
        Public Property Enabled As Boolean = True
        Public Property Why As String = ""
    End Class

    Public NotInheritable Class AcceptResult
        Public Property Accepted As Boolean = False
        Public Property Folder As String = ""
        Public Property Why As String = ""
        ''' <summary>
        ''' A new result starts not accepted, with empty folder and reason and a count of 0.
        ''' </summary>
        Public Property Deleted As Integer = 0
    End Class

    Public NotInheritable Class DownloadResult
        Public Property Folder As String = ""
        Public Property Why As String = ""
    End Class

End Class
