Option Strict On
Option Explicit On

Imports System.IO
Imports System.Net.Http

''' <summary>
''' A scam-link feed list. OpenPhish publishes the URLs of known
''' phishing sites in plain text at a stable address. Loading it and
''' asking Listed(url) gives a watchlist with nothing to sign.
''' Lists live as plain text under Feeds, one URL per line, so an
''' old or hand-written list simply works. An offline load, or one
''' that finds nothing listed, leaves nothing to go on, not a
''' threat.
''' </summary>
Public Class FeedSource
    Public Property Name As String = ""
    Public Property Url As String = ""
End Class

Public Class ScamFeeds

    ''' <summary>A list older than this is fetched again, though a failed fetch is not retried within an hour.</summary>
    Public Shared Property Stale As TimeSpan = TimeSpan.FromHours(20)

    ''' <summary>The list of feeds to load.</summary>
    Public Shared ReadOnly Property Usual As FeedSource() = {
        New FeedSource With {.Name = "openphish", .Url = "https://openphish.com/feed.txt"}}

    Private ReadOnly Folder As String
    Private ReadOnly Sources As FeedSource()
    Private ReadOnly Gate As New Object
    ''' <summary>
    ''' The comparer ignores case everywhere, so path and query case do not matter either, even
    ''' though only the host is lowercased.
    ''' </summary>
    Private Listed_ As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private LoadedAt As Date = Date.MinValue

    ''' <summary>Substitute way of getting a feed: the Url goes in, the text of the list or nothing comes out (tests and such).</summary>
    Public Property Fetch As Func(Of String, String) = Nothing

    Public Sub New(Where As String, Optional From_ As IEnumerable(Of FeedSource) = Nothing)
        Folder = Where
        Sources = If(From_ Is Nothing, Usual, From_.ToArray)
    End Sub

    ''' <summary>The place the feeds usually keep their downloaded lists.</summary>
    Public Shared Function Usually() As String
        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                               "Norbenia", "Desktop Minder", "Feeds")
    End Function

    ''' <summary>How many web addresses are currently known.</summary>
    Public ReadOnly Property Count As Integer
        Get
            SyncLock Gate
                Return Listed_.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>Gets a fresh copy of each list (unless the copy on hand is still good enough), then reads in what it can. Supports a forced reload, never throws, and tells whether there is anything to go on.</summary>
    Public Function Refresh(Optional Force As Boolean = False) As Boolean
        Try
            Directory.CreateDirectory(Folder)
        Catch ex As Exception
        End Try
        Dim Gathered As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each One In Sources
            ' Each feed has its own Try, so one bad feed does not keep the others from loading.
            Try
                Dim File_ = IO.Path.Combine(Folder, Safe(One.Name) & ".txt")
                Dim Stamp = IO.Path.Combine(Folder, Safe(One.Name) & ".stamp")
                If Force OrElse Old(File_, Stamp) Then Download(One, File_, Stamp)
                If File.Exists(File_) Then
                    For Each Line In File.ReadLines(File_)
                        ' Feed lines keep their query, so an entry with a query stays distinct
                        ' from one without.
                        Dim Sends As String = Normal(Line, True)
                        If Sends <> "" Then Gathered.Add(Sends)
                    Next
                End If
            Catch ex As Exception
            End Try
        Next
        SyncLock Gate
            ' The whole set is swapped under the lock, so a reader sees the old set or the new
            ' one, never a half-filled one. If every feed fails, the list becomes empty.
            Listed_ = Gathered
            LoadedAt = Date.UtcNow
        End SyncLock
        Return Gathered.Count > 0
    End Function

    ''' <summary>Whether the web address, as given, is on one of the feeds; trailing slash, case of the host, and leading www. do not matter.</summary>
    Public Function Listed(Url As String) As Boolean
        Dim Sends As String = Normal(Url)
        If Sends = "" Then Return False
        SyncLock Gate
            ' The first lookup matches entries that have no query. The second matches entries that
            ' include this exact query.
            Return Listed_.Contains(Sends) OrElse Listed_.Contains(Normal(Url, True))
        End SyncLock
    End Function

    ''' <summary>Whether the list is missing or should be got fresh: a failed fetch is not repeated within an hour, otherwise a list older than Stale is old, and a missing or unreadable stamp counts as old.</summary>
    Private Shared Function Old(File_ As String, Stamp As String) As Boolean
        Try
            Dim Tried = File_ & ".tried"
            Dim AtTick As Long
            If File.Exists(Tried) AndAlso
               Long.TryParse(File.ReadAllText(Tried).Trim, AtTick) AndAlso
               (Date.UtcNow - New Date(AtTick, DateTimeKind.Utc)) < TimeSpan.FromHours(1) Then
                Return False
            End If
            If Not File.Exists(File_) OrElse Not File.Exists(Stamp) Then Return True
            Dim When_ As Long
            If Not Long.TryParse(File.ReadAllText(Stamp).Trim, When_) Then Return True
            Return (Date.UtcNow - New Date(When_, DateTimeKind.Utc)) > Stale
        Catch ex As Exception
            ' Any read error counts as old, so a fetch is attempted.
            Return True
        End Try
    End Function

    ''' <summary>Gets a feed and keeps it. An empty answer, or one that looks like a web page rather than a list, is set aside and only the attempt is noted.</summary>
    Private Sub Download(One As FeedSource, File_ As String, Stamp As String)
        Dim Got As String = Nothing
        Try
            If Fetch IsNot Nothing Then
                Got = Fetch(One.Url)
            Else
                Got = Fetched(One.Url)
            End If
        Catch ex As Exception
        End Try
        ' An HTML page or an empty answer is not written, so the list already on disk stays in
        ' use. Only the attempt time is stored.
        If String.IsNullOrWhiteSpace(Got) OrElse Got.TrimStart.StartsWith("<"c, StringComparison.Ordinal) Then
            Try
                File.WriteAllText(File_ & ".tried", Date.UtcNow.Ticks.ToString)
            Catch ex As Exception
            End Try
            Return
        End If
        Try
            ' Writing to a side file and then moving it means a failed write never leaves a half
            ' list under the real name.
            Dim Part = File_ & ".part"
            File.WriteAllText(Part, Got)
            MoveFile(Part, File_, True)
            ' The stamp is written after the move. If writing the stamp fails, the list counts as
            ' old next time and is fetched again.
            File.WriteAllText(Stamp, Date.UtcNow.Ticks.ToString)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Fetches the text of the list at the address given, or nothing if it doesn't work out.</summary>
    Private Shared Function Fetched(Url As String) As String
        Using Client As New HttpClient With {.Timeout = TimeSpan.FromSeconds(30)}
            Client.DefaultRequestHeaders.UserAgent.ParseAdd("DesktopMinder/1.0 (+personal mail filter)")
            ' ResponseHeadersRead lets the status and length be checked before the body is read.
            Using Seen = Client.GetAsync(Url, HttpCompletionOption.ResponseHeadersRead).GetAwaiter().GetResult
                If Not Seen.IsSuccessStatusCode Then Return Nothing
                If Seen.Content.Headers.ContentLength.HasValue AndAlso
                   Seen.Content.Headers.ContentLength.Value > 20 * 1024 * 1024 Then Return Nothing
                Dim Body = Seen.Content.ReadAsStringAsync().GetAwaiter().GetResult
                ' The length check is repeated because ContentLength may be absent. The limit is
                ' 20,971,520 characters, not bytes.
                Return If(Body.Length > 20 * 1024 * 1024, Nothing, Body)
            End Using
        End Using
    End Function

    ''' <summary>Web address in one form, so that variants of it (host case, a leading www., an ending slash) are equal. Returns an empty string if it is not a usable address.</summary>
    Friend Shared Function Normal(Url As String, Optional KeepQuery As Boolean = False) As String
        Try
            Dim Address = (If(Url, "")).Trim
            If Address = "" Then Return ""
            ' Adding a scheme lets "example.com/x" parse as absolute. Without it, TryCreate fails.
            If Not Address.Contains("://") Then Address = "http://" & Address
            Dim Parts As Uri = Nothing
            If Not Uri.TryCreate(Address, UriKind.Absolute, Parts) OrElse Parts.Host = "" Then Return ""
            Dim Host = Parts.Host.ToLowerInvariant
            If Host.StartsWith("www.") Then Host = Host.Substring(4)
            Dim Path = Parts.AbsolutePath.TrimEnd("/"c)
            Return Host & Path & If(KeepQuery, Parts.Query, "")
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>Name of a feed safe to become a filename.</summary>
    Private Shared Function Safe(Name As String) As String
        Dim Clean = ""
        For Each C In (If(Name, ""))
            ' For example, "open phish!" becomes "open_phish_". Two feeds whose names clean to the
            ' same text share one file.
            Clean &= If(Char.IsLetterOrDigit(C) OrElse C = "-"c, C, "_"c)
        Next
        Return If(Clean <> "", Clean, "list")
    End Function

End Class
