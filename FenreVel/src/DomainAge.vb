Imports System.Text

Public Class DomainAge

    ' Top level suffixes where throwaway names are cheap and are bought
    ' by the hundred
    Private Shared ReadOnly Cheap As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "shop", "pro", "top", "xyz", "click", "icu", "buzz", "cfd", "sbs",
        "rest", "monster", "cyou", "space", "vip", "loan", "bid", "win",
        "gq", "ml", "cf", "tk", "ga", "quest", "cam", "autos", "boats",
        "beauty", "makeup", "skin", "hair", "yachts"}

    Public Shared Function IsCheap(Domain As String) As Boolean
        Dim Dot As Integer = If(Domain, "").LastIndexOf("."c)
        ' The last label after the final dot is checked. A name with no dot, or Nothing, is never
        ' cheap.
        Return Dot >= 0 AndAlso Cheap.Contains(Domain.Substring(Dot + 1).Trim)
    End Function

    ''' <summary>
    ''' How long to wait before trying a domain again after the lookup
    ''' gave no answer, whether the site was unreachable or did not
    ''' record it.
    ''' </summary>
    Public Shared Property Retry As TimeSpan = TimeSpan.FromDays(7)

    Private ReadOnly Where As String
    Private ReadOnly Gate As New Object

    ' Domain, its registration date and when it was last looked up, both
    ' in UTC ticks. An answer of zero means nobody knows, and gets tried
    ' again after Retry has passed.
    Private ReadOnly Known As New Dictionary(Of String, (TicksWhen As Long, TicksAsked As Long))(
        StringComparer.OrdinalIgnoreCase)

    Private Loaded As Boolean = False

    ' How many more lookups the app will afford. Every lookup that goes
    ' out counts it down
    Public Property Budget As Integer = 0

    ' How many lookups in a row could not reach the network. Enough of them and the
    ' budget runs out too, so a transient network failure does not spend
    ' a whole inbox's allowance at once
    Private Misses As Integer = 0

    ' Set on this thread when a lookup could not reach the network
    <ThreadStatic> Private Shared Unreached As Boolean

    ''' <summary>
    ''' Does the lookup instead of the registry when it is set.
    ''' </summary>
    Public Property Source As Func(Of String, Date?) = Nothing

    Public Sub New(Folder As String)
        ' A blank or Nothing folder leaves just the bare file name.
        Where = System.IO.Path.Combine(If(Folder, ""), "DomainAge.txt")
    End Sub

    ''' <summary>
    ''' Where Minder saves its feeds, and this with them.
    ''' </summary>
    Public Shared Function Usually() As String
        Return System.IO.Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "Norbenia", "Desktop Minder", "Feeds")
    End Function

    ''' <summary>
    ''' When this domain was registered. Nothing if nobody knows.
    ''' Turn Ask off to only do this quick function without the
    ''' possibility of going to the network.
    ''' </summary>
    Public Function Created(Domain As String, Ask As Boolean) As Date?

        If String.IsNullOrWhiteSpace(Domain) Then Return Nothing
        ' The dictionary ignores case anyway. Trimming and lowering keep the saved keys uniform.
        Dim Key As String = Domain.Trim.ToLowerInvariant

        SyncLock Gate
            Load()

            Dim Said As (TicksWhen As Long, TicksAsked As Long) = Nothing
            If Known.TryGetValue(Key, Said) Then
                ' Known dates are never looked up again, and only unknown answers expire after
                ' Retry.
                If Said.TicksWhen > 0 Then Return New Date(Said.TicksWhen, DateTimeKind.Utc)
                If Date.UtcNow - New Date(Said.TicksAsked, DateTimeKind.Utc) < Retry _
                    Then Return Nothing
            End If

            ' Ask off, or a spent budget, gives Nothing without touching the cache.
            If Not Ask OrElse Budget <= 0 Then Return Nothing
            ' Spent inside the lock, so callers on other threads together never go past the
            ' budget.
            Budget -= 1
        End SyncLock

        ' Outside the lock because a lookup may spend a while on the
        ' network, and everything else that uses this has to keep running
        ' meanwhile
        Dim [When] As Date? = Nothing
        Unreached = False
        Try
            ' An exception from Source or the registry counts as no answer.
            [When] = If(Source IsNot Nothing, Source(Key), Registry(Key))
        Catch Ex As Exception

        End Try

        SyncLock Gate
            If [When] Is Nothing AndAlso (Source IsNot Nothing OrElse Unreached) Then
                ' The count runs across domains. It only counts lookups that could not reach the
                ' network, and is reset by any other.
                Misses += 1
            Else
                Misses = 0
            End If

            ' Nobody answering any of them says the app is offline. Stop
            ' for this inbox instead of waiting out the whole budget
            If Misses >= 3 Then
                ' The third miss in a row is not cached, so that domain is asked again once a
                ' budget is given back. The two misses before it were cached as zero.
                Budget = 0
            Else
                ' The date is stored as UTC ticks, with 0 for none. The whole file is rewritten
                ' after each lookup.
                Known(Key) = (If([When]?.ToUniversalTime.Ticks, 0L), Date.UtcNow.Ticks)
                Save()
            End If
        End SyncLock
        Return [When]?.ToUniversalTime
    End Function

    Private Sub Load()
        If Loaded Then Return
        ' Set before reading, so a failed read is not tried again and the cache carries on with
        ' whatever rows were read.
        Loaded = True
        Try

            If Not IO.File.Exists(Where) Then Return
            For Each Line In IO.File.ReadLines(Where)
                Dim Field = Line.Split(ControlChars.Tab)
                Dim WhenTicks As Long, AskedTicks As Long
                ' Rows that are not three tab-separated fields with numeric ticks are skipped.
                If Field.Length = 3 AndAlso Long.TryParse(Field(1), WhenTicks) _
                        AndAlso Long.TryParse(Field(2), AskedTicks) Then _
                    Known(Field(0)) = (WhenTicks, AskedTicks)
            Next

        Catch Ex As Exception

        End Try
    End Sub

    Private Sub Save()
        Try
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Where))
            Dim Rows As New List(Of String)
            For Each One In Known
                Rows.Add(One.Key & vbTab & One.Value.TicksWhen.ToString & vbTab & One.Value.TicksAsked.ToString)
            Next
            Dim Temp As String = Where & ".part"
            ' Written beside the file and then moved over it, so a failed write leaves the
            ' previous cache whole.
            IO.File.WriteAllLines(Temp, Rows)
            MoveFile(Temp, Where, True)

        Catch Ex As Exception

        End Try
    End Sub

    Private Shared Function Servers(Folder As String) As Text.Json.JsonElement?

        Try

            ' Shared across everything that uses this and refreshed once a
            ' week; IANA changes it when a top level suffix actually does,
            ' which is rare. When a fetch fails it waits an hour instead of
            ' trying again on every message that needs a name
            Dim Path As String = System.IO.Path.Combine(Folder, "rdap-bootstrap.json")
            Dim Tried As String = Path & ".tried"
            ' The ".tried" marker's write time holds off new fetches for an hour after a failed
            ' one. A stale copy goes on being used meanwhile.
            If Not (IO.File.Exists(Tried) AndAlso Date.UtcNow - IO.File.GetLastWriteTimeUtc(Tried) < TimeSpan.FromHours(1)) Then
                If Not IO.File.Exists(Path) OrElse Date.UtcNow - IO.File.GetLastWriteTimeUtc(Path) > TimeSpan.FromDays(7) Then
                    Dim Fresh As String = Fetched("https://data.iana.org/rdap/dns.json")
                    IO.Directory.CreateDirectory(Folder)
                    If Not String.IsNullOrWhiteSpace(Fresh) Then
                        IO.File.WriteAllText(Path, Fresh)
                    Else
                        IO.File.WriteAllText(Tried, "")
                    End If
                End If
            End If
            If Not IO.File.Exists(Path) Then Return Nothing

            Using Doc = Json.JsonDocument.Parse(IO.File.ReadAllText(Path))
                ' Cloned because the element has to outlive the disposed document.
                Return Doc.RootElement.Clone
            End Using

        Catch Ex As Exception
            Return Nothing

        End Try
    End Function

    Private Function Registry(Name As String) As Date?
        Dim Dot As Integer = Name.LastIndexOf("."c)
        ' No dot, or only a leading one, has no suffix to look up.
        If Dot <= 0 Then Return Nothing
        Dim Ending As String = Name.Substring(Dot + 1)

        Dim Zone As Text.Json.JsonElement? = Servers(IO.Path.GetDirectoryName(Where))
        If Zone Is Nothing Then
            Unreached = True
            Return Nothing
        End If

        Dim Link As String = ""
        ' Each service pairs a list of suffixes with a list of base URLs. The first https URL of
        ' the first matching service is used.
        For Each Service In Zone.Value.GetProperty("services").EnumerateArray
            If Service(0).EnumerateArray.Any(Function(E) String.Equals(E.GetString, Ending, StringComparison.OrdinalIgnoreCase)) Then
                For Each Address In Service(1).EnumerateArray
                    Dim One As String = Address.GetString
                    If One.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
                        Link = One
                        Exit For
                    End If
                Next
            End If
            If Link <> "" Then Exit For
        Next
        If Link = "" Then Return Nothing
        ' The base must end in "/" before "domain/" is appended.
        If Not Link.EndsWith("/") Then Link &= "/"

        Unreached = False
        Return Registered(Fetched(Link & "domain/" & Uri.EscapeDataString(Name)))
    End Function

    ''' <summary>
    ''' The registration date inside a lookup's answer.
    ''' </summary>
    Public Shared Function Registered(Answer As String) As Date?
        Try

            If String.IsNullOrWhiteSpace(Answer) Then Return Nothing
            Using Doc = System.Text.Json.JsonDocument.Parse(Answer)
                Dim Root = Doc.RootElement
                Dim All As Text.Json.JsonElement
                If Not Root.TryGetProperty("events", All) Then Return Nothing

                For Each One In All.EnumerateArray
                    Dim Action As Text.Json.JsonElement, [When] As Text.Json.JsonElement
                    Dim StampWhen As DateTimeOffset
                    ' Only the first "registration" event counts. A date with no offset is read as
                    ' UTC.
                    If One.TryGetProperty("eventAction", Action) _
                            AndAlso String.Equals(Action.GetString, "registration", StringComparison.OrdinalIgnoreCase) _
                            AndAlso One.TryGetProperty("eventDate", [When]) _
                            AndAlso DateTimeOffset.TryParse([When].GetString,
                                System.Globalization.CultureInfo.InvariantCulture,
                                System.Globalization.DateTimeStyles.AssumeUniversal, StampWhen) Then
                        Return StampWhen.UtcDateTime
                    End If
                Next
            End Using

        Catch Ex As Exception

        End Try
        Return Nothing
    End Function

    Private Shared Function Fetched(Url As String) As String
        Try

            ' A new client per call with a 6-second timeout. The call blocks the calling thread
            ' until the reply or the timeout.
            Using Http As New Net.Http.HttpClient With {.Timeout = TimeSpan.FromSeconds(6)}
                Http.DefaultRequestHeaders.UserAgent.ParseAdd("DesktopMinder/1.0 (+personal mail filter)")
                Http.DefaultRequestHeaders.Accept.ParseAdd("application/rdap+json, application/json")
                Using Reply = Http.GetAsync(Url).GetAwaiter().GetResult()
                    ' Any non-success status, and any exception including a timeout, gives
                    ' Nothing, which the callers treat as no answer.
                    If Not Reply.IsSuccessStatusCode Then Return Nothing
                    Return Reply.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                End Using
            End Using

        Catch Ex As Exception
            Unreached = True
            Return Nothing

        End Try
    End Function

End Class
