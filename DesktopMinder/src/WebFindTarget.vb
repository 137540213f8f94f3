' Lets a find form search the text of a WebView2 page and every frame inside it. It injects a
' script from the assembly's resources into an isolated world in each frame and talks to that
' script over the DevTools protocol. ReadAll joins each frame's text into one string, separated by
' line feeds, and records a Segment per frame; the selection, show and mark methods use those
' segments to turn positions in the joined text back into offsets within one frame. Each public
' page-talking method waits on one gate and calls only ungated private workers. Navigation clears
' the cached worlds and segments, and TextEdited asks the form to read again after navigation, a
' binding call from the script, or a stale answer.
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Threading
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Public NotInheritable Class WebFindTarget : Implements IFindTarget

    '''<summary>A frame has two parts: the session that answers for it and
    '''its identifier within that session.</summary>
    Private NotInheritable Class FrameRef
        ''' <summary>
        ''' An empty session means the page's own DevTools target rather than an attached frame
        ''' session.
        ''' </summary>
        Public Session As String = ""
        Public Id As String = ""
        ''' <summary>
        ''' Indexes Worlds, Barred and Drawn; Release splits it at the first bar to recover the
        ''' session.
        ''' </summary>
        Public Function Key() As String
            Return Session & "|" & Id
        End Function
    End Class

    '''<summary>Where one frame's text lies in the joined text, and the
    '''version of the text that the frame gave.</summary>
    Private NotInheritable Class Segment
        Public Frame As FrameRef
        ''' <summary>
        ''' Offset of this frame's first character in the joined text; the first segment starts at 0
        ''' and each later one starts just after the line feed that follows the previous text.
        ''' </summary>
        Public Start As Integer
        Public Length As Integer
        ''' <summary>
        ''' Taken from before the colon in the script's text() answer and passed back verbatim to
        ''' select and mark, so the script can answer "stale" when its text has changed since.
        ''' </summary>
        Public Version As String = ""
    End Class

    ''' <summary>
    ''' Script text shared by all instances; it stays Nothing while the resource is missing, so the
    ''' next call looks again.
    ''' </summary>
    Private Shared Source As String = Nothing
    ''' <summary>
    ''' How long Ask skips a frame whose script could not be set up on its second attempt.
    ''' </summary>
    Private Shared ReadOnly BarredFor As TimeSpan = TimeSpan.FromSeconds(3)

    Private View As WebView2
    Private Core As CoreWebView2 = Nothing
    ''' <summary>
    ''' Count of spans the form asked to mark, including any beyond MostDrawn that are not drawn.
    ''' </summary>
    Private _Marked As Integer = 0
    ''' <summary>
    ''' Frame key to the execution context id of its isolated world; PageChanged accepts binding
    ''' calls only from these ids.
    ''' </summary>
    Private ReadOnly Worlds As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Frame key to the UTC time until which Ask answers empty for that frame without calling the
    ''' page.
    ''' </summary>
    Private ReadOnly Barred As New Dictionary(Of String, DateTime)
    ''' <summary>
    ''' Replaced as a whole by ReadAll; readers loop over a ToList copy.
    ''' </summary>
    Private Segments As New List(Of Segment)
    ''' <summary>
    ''' Keys of frames that currently hold marks, so Marking sends unmark only to frames that had
    ''' some.
    ''' </summary>
    Private ReadOnly Drawn As New HashSet(Of String)
    ''' <summary>
    ''' Key of the first frame listed by the last frame walk, which is the top frame; Reveal does
    ''' not scroll for it.
    ''' </summary>
    Private MainKey As String = ""
    ''' <summary>
    ''' Lets one page conversation run at a time; SemaphoreSlim is not reentrant, so gated methods
    ''' call only ungated workers such as SelectionNow.
    ''' </summary>
    Private ReadOnly Gate As New SemaphoreSlim(1, 1)
    Private Const MostDrawn As Integer = 5000
    ''' <summary>
    ''' Milliseconds Call_ waits for a DevTools answer.
    ''' </summary>
    Private Const Patience As Integer = 10000
    ''' <summary>
    ''' Frames found and frames reached by the last ReadAll.
    ''' </summary>
    Private _Frames As Integer = 0
    Private _Reached As Integer = 0

    Public Sub New(Browser As WebView2)
        View = Browser
        AddHandler View.CoreWebView2InitializationCompleted, AddressOf Started
        ' If the control's CoreWebView2 already exists, Hook attaches now; otherwise Started
        ' attaches when initialization completes.
        Hook()
    End Sub

    Public Event LockChanged As EventHandler Implements IFindTarget.LockChanged

    Public Event TextEdited As EventHandler Implements IFindTarget.TextEdited

    Private Bindings As CoreWebView2DevToolsProtocolEventReceiver = Nothing

    ''' <summary>
    ''' The guard on Core makes every later call a no-op, so it is called freely before each use of
    ''' the page.
    ''' </summary>
    Private Sub Hook()
        If Core Is Nothing AndAlso View IsNot Nothing AndAlso View.CoreWebView2 IsNot Nothing Then
            Core = View.CoreWebView2
            AddHandler Core.ContentLoading, AddressOf Loading
            AddHandler Core.NavigationCompleted, AddressOf Arrived
            Bindings = Core.GetDevToolsProtocolEventReceiver("Runtime.bindingCalled")
            AddHandler Bindings.DevToolsProtocolEventReceived, AddressOf PageChanged
        End If
    End Sub

    ''' <summary>
    ''' Counts a dmFindChanged binding call only when its context id is one of this instance's
    ''' worlds; malformed parameters are swallowed.
    ''' </summary>
    Private Sub PageChanged(sender As Object, e As CoreWebView2DevToolsProtocolEventReceivedEventArgs)
        Try
            If Gone Then Exit Sub
            Dim Root As JsonElement = JsonDocument.Parse(e.ParameterObjectAsJson).RootElement
            If Root.GetProperty("name").GetString() <> "dmFindChanged" Then Exit Sub
            If Not Worlds.ContainsValue(Root.GetProperty("executionContextId").GetInt32()) Then Exit Sub
            RaiseEvent TextEdited(Me, EventArgs.Empty)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Started(sender As Object, e As CoreWebView2InitializationCompletedEventArgs)
        Hook()
    End Sub

    ''' <summary>
    ''' A new document takes its isolated worlds with it, so all per-document caches are dropped;
    ''' frames get a fresh world and a fresh chance on the next Ask.
    ''' </summary>
    Private Sub Loading(sender As Object, e As CoreWebView2ContentLoadingEventArgs)
        Worlds.Clear()
        Barred.Clear()
        Segments.Clear()
        Drawn.Clear()
        _Marked = 0
    End Sub

    ''' <summary>
    ''' Tells the form to read the new page's text.
    ''' </summary>
    Private Sub Arrived(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
        RaiseEvent TextEdited(Me, EventArgs.Empty)
    End Sub

    Private Function Unusable() As Boolean
        Return View Is Nothing OrElse View.IsDisposed
    End Function

    Private Gone As Boolean = False

    Public ReadOnly Property IsGone As Boolean Implements IFindTarget.IsGone
        Get
            Return Gone OrElse Unusable()
        End Get
    End Property

    Public ReadOnly Property IsLocked As Boolean Implements IFindTarget.IsLocked
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IgnoresBreaks As Boolean Implements IFindTarget.IgnoresBreaks
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property OwnerForm As Form Implements IFindTarget.OwnerForm
        Get
            Return View.FindForm()
        End Get
    End Property

    Public ReadOnly Property ScreenBounds As Rectangle Implements IFindTarget.ScreenBounds
        Get
            Return View.RectangleToScreen(View.ClientRectangle)
        End Get
    End Property

    Public ReadOnly Property Marked As Integer Implements IFindTarget.Marked
        Get
            Return _Marked
        End Get
    End Property

    Public ReadOnly Property Frames As Integer
        Get
            Return _Frames
        End Get
    End Property

    Public ReadOnly Property Reached As Integer
        Get
            Return _Reached
        End Get
    End Property

    Private Shared Function Script() As String
        If Source Is Nothing Then
            ' An absent resource yields an empty script and leaves Source unset.
            Using Stream As Stream = GetType(WebFindTarget).Assembly.GetManifestResourceStream("DesktopMinder.FindPage.js")
                If Stream Is Nothing Then
                    Return ""
                End If
                Using Reader As New StreamReader(Stream)
                    Source = Reader.ReadToEnd()
                End Using
            End Using
        End If
        Return Source
    End Function

    Private Function IsBarred(Key As String) As Boolean
        Dim Until As DateTime
        ' Expired entries stay in the dictionary but no longer count.
        Return Barred.TryGetValue(Key, Until) AndAlso Until > DateTime.UtcNow
    End Function

    '''<summary>The segment whose run of text a position lies in.</summary>
    Private Function SegmentAt(Position As Integer) As Segment
        ' Relies on Segments being in ascending Start order, as ReadAll builds them. With segments
        ' at 0 (length 2) and 3, position 2, the line feed, maps to the first; nothing is returned
        ' only when there are no segments or Position is negative.
        Dim Result As Segment = Nothing
        For Each One As Segment In Segments
            If One.Start > Position Then Exit For
            Result = One
        Next
        Return Result
    End Function

    '''<summary>The page names a place in the text, not a place in the chain that holds it, so it always replaces in nothing. The form then searches again, from where it sits.</summary>
    Public Function ReplaceAsync(Span As TextSpan, With_ As String) As Task(Of Boolean) Implements IFindTarget.ReplaceAsync
        Return Task.FromResult(False)
    End Function

    ''' <summary>
    ''' Like ReplaceAsync, changes nothing and reports zero replacements.
    ''' </summary>
    Public Function ReplaceAllAsync(Spans As IList(Of TextSpan), With_ As IList(Of String), CaretAt As Integer) As Task(Of Integer) Implements IFindTarget.ReplaceAllAsync
        Return Task.FromResult(0)
    End Function

    Public Sub Dispose() Implements IFindTarget.Dispose
        ' Set first so binding events arriving during teardown are ignored by PageChanged.
        Gone = True
        ' Not awaited: Release runs until its first page call and finishes on its own, catching
        ' its own errors.
        Release()
        Try
            If View IsNot Nothing Then RemoveHandler View.CoreWebView2InitializationCompleted, AddressOf Started
            If Core IsNot Nothing Then
                RemoveHandler Core.ContentLoading, AddressOf Loading
                RemoveHandler Core.NavigationCompleted, AddressOf Arrived
            End If
            If Bindings IsNot Nothing Then RemoveHandler Bindings.DevToolsProtocolEventReceived, AddressOf PageChanged
        Catch ex As Exception
        End Try
    End Sub

    '''<summary>Calls a page method, in a frame's session (or the page's own when the session is empty), giving up when the page does not answer in time.</summary>
    Private Async Function Call_(Session As String, Method As String, Parameters As String) As Task(Of String)
        Dim Calling As Task(Of String) = If(Session = "", Core.CallDevToolsProtocolMethodAsync(Method, Parameters), Core.CallDevToolsProtocolMethodForSessionAsync(Session, Method, Parameters))
        ' Races the call against Patience milliseconds.
        Dim First As Task = Await Task.WhenAny(Calling, Task.Delay(Patience))
        If First IsNot Calling Then
            Dim Late As Task(Of String) = Calling
            ' The abandoned call keeps running; reading its exception if it faults keeps it from
            ' going unobserved.
            Late.ContinueWith(Sub(Abandoned As Task)
                                  Dim Ignore As Exception = Abandoned.Exception
                              End Sub, TaskContinuationOptions.OnlyOnFaulted)
            Throw New TimeoutException("The page did not answer.")
        End If
        Return Await Calling
    End Function

    '''<summary>The page's own frame and every frame it contains, down to the deepest of them, each of them answered for by the page or by the session that came with it.</summary>
    Private Async Function FramesOf(Session As String, Into As List(Of FrameRef)) As Task
        ' Each frame is tagged with the session that was asked, so later calls reach it through
        ' that session.
        Dim Root As JsonDocument = JsonDocument.Parse(Await Call_(Session, "Page.getFrameTree", "{}"))
        Dim Walk As Action(Of JsonElement) = Nothing
        Walk = Sub(Node As JsonElement)
                   Dim Frame As New FrameRef With {.Session = Session}
                   Dim Info As JsonElement = Node.GetProperty("frame")
                   Info = Info.GetProperty("id")
                   Frame.Id = Info.GetString()
                   ' Added before its children, so the list is depth first with the root first;
                   ' for the empty session that root is the top frame, which ReadAll keeps as
                   ' MainKey.
                   Into.Add(Frame)
                   Dim Children As JsonElement
                   If Node.TryGetProperty("childFrames", Children) Then
                       For Each Child As JsonElement In Children.EnumerateArray()
                           Walk(Child)
                       Next
                   End If
               End Sub
        Walk(Root.RootElement.GetProperty("frameTree"))
    End Function

    Private Async Function AllFrames() As Task(Of List(Of FrameRef))
        Dim Sessions As FrameSessions = FrameSessions.Of_(Core)
        Await Sessions.Ready()
        Dim Result As New List(Of FrameRef)
        ' The page's own tree comes first and a failure there propagates; a session whose tree
        ' cannot be read is skipped so the rest are still listed.
        Await FramesOf("", Result)
        For Each Session As String In Sessions.Open()
            Try
                Await FramesOf(Session, Result)
            Catch ex As Exception
            End Try
        Next
        Return Result
    End Function

    '''<summary>Creates an isolated world in one frame and puts the script there.</summary>
    Private Async Function Prepare(Frame As FrameRef) As Task(Of Integer)
        ' Makes a fresh isolated world in the frame, enables the runtime, adds the change binding,
        ' runs the script there, and only then caches the world.
        Dim Created As JsonDocument = JsonDocument.Parse(Await Call_(Frame.Session, "Page.createIsolatedWorld",
                                               "{""frameId"":" & JsonSerializer.Serialize(Frame.Id) & ",""worldName"":""Desktop Minder Find""}"))
        Dim World As Integer = Created.RootElement.GetProperty("executionContextId").GetInt32()
        ' Failing to enable the runtime or add the binding is ignored: find still works, but this
        ' frame sends no change notices.
        Try
            Await Call_(Frame.Session, "Runtime.enable", "{}")
            Await Call_(Frame.Session, "Runtime.addBinding", "{""name"":""dmFindChanged"",""executionContextId"":" & World & "}")
        Catch ex As Exception
        End Try
        ' The script's completion value must be non-empty; an exception or missing value comes
        ' back empty and aborts before the world is cached.
        If Await Evaluate(Frame.Session, World, Script()) = "" Then
            Throw New InvalidOperationException("The find script did not start.")
        End If
        Worlds(Frame.Key()) = World
        Return World
    End Function

    '''<summary>Runs an expression where the script lives, returning the answer as text.</summary>
    Private Async Function Evaluate(Session As String, Id As Integer, Expression As String) As Task(Of String)
        ' Runs with returnByValue, so the answer carries a plain value rather than a remote
        ' object.
        Dim Answer As JsonDocument = JsonDocument.Parse(Await Call_(Session, "Runtime.evaluate",
                                               "{""expression"":" & JsonSerializer.Serialize(Expression) & ",""contextId"":" & Id & ",""returnByValue"":true}"))
        Dim Problem As JsonElement
        If Answer.RootElement.TryGetProperty("exceptionDetails", Problem) Then Return ""
        Dim Carried As JsonElement
        If Not Answer.RootElement.TryGetProperty("result", Problem) Then Return ""
        If Not Problem.TryGetProperty("value", Carried) Then Return ""
        ' Strings come back bare; a number comes back as its raw JSON text, so 3 gives "3".
        Select Case Carried.ValueKind
            Case JsonValueKind.String
                Return Carried.GetString()
            Case Else
                Return Carried.ToString()
        End Select
    End Function

    '''<summary>Asks the script of one frame, reaching it, again once if it is no longer there. A frame that cannot be reached twice is left alone for a while.</summary>
    Private Async Function Ask(Frame As FrameRef, Expression As String) As Task(Of String)
        Dim Key As String = Frame.Key()
        ' A barred frame answers empty without any page call.
        If IsBarred(Key) Then Return ""
        For Attempt As Integer = 1 To 2
            Dim Broken As Boolean = False
            Try
                If Unusable() Then Return ""
                Hook()
                If Core Is Nothing Then Return ""
                Dim World As Integer
                If Not Worlds.TryGetValue(Key, World) Then
                    Try
                        World = Await Prepare(Frame)
                    Catch ex As Exception
                        ' Only a failed set-up on the second attempt bars the frame; the rethrow
                        ' lands in the outer catch, which ends the loop.
                        If Attempt = 2 Then Barred(Key) = DateTime.UtcNow + BarredFor
                        Throw
                    End Try
                End If
                If Unusable() Then Return ""
                Dim Answer As String = Await Evaluate(Frame.Session, World, Expression)
                ' A non-empty answer is final; an empty first answer may mean the world is gone,
                ' so the script's presence is checked.
                If Answer <> "" OrElse Attempt = 2 Then
                    Return Answer
                End If
                ' If the script is still there, empty was the real answer.
                If Await Evaluate(Frame.Session, World, "typeof dmFind") = "object" Then
                    Return Answer
                End If
                ' Otherwise the world is dropped so the second attempt prepares a new one.
                Worlds.Remove(Key)
            Catch ex As Exception
                Worlds.Remove(Key)
                Broken = True
            End Try
            If Broken AndAlso Attempt = 1 Then
                ' A short pause only after a first-attempt failure; a second failure ends the loop
                ' with an empty answer.
                Await Task.Delay(150)
            End If
        Next
        Return ""
    End Function

    Public Async Function TextAsync() As Task(Of String) Implements IReadTarget.TextAsync
        Await Gate.WaitAsync()
        Try
            Return Await ReadAll()
        Finally
            Gate.Release()
        End Try
    End Function

    '''<summary>Reads every frame in turn, joining their texts with line breaks and remembering where each frame's text begins and which version it had.</summary>
    Private Async Function ReadAll() As Task(Of String)
        ' Segments is replaced only at the end, or by an empty list on failure, so readers never
        ' see a half-built list.
        Dim Fresh As New List(Of Segment)
        _Frames = 0
        _Reached = 0
        Try
            If Unusable() Then
                Segments = Fresh
                Return ""
            End If
            Hook()
            If Core Is Nothing Then
                Segments = Fresh
                Return ""
            End If
            Dim All As List(Of FrameRef) = Await AllFrames()
            _Frames = All.Count
            If All.Count > 0 Then MainKey = All(0).Key()
            Dim Text As New StringBuilder
            For Each Frame As FrameRef In All
                Dim Told As String = Await Ask(Frame, "dmFind.text()")
                ' A frame barred during this Ask is neither counted nor read; one that answered
                ' without a colon counts as reached but adds no text.
                If IsBarred(Frame.Key()) Then Continue For
                _Reached += 1
                ' Only the first colon splits, so the text may contain colons but the version may
                ' not.
                Dim Colon As Integer = Told.IndexOf(":"c)
                If Colon < 0 Then Continue For
                Dim Item As String = Told.Substring(Colon + 1)
                If Item = "" Then Continue For
                ' The line feed goes only between non-empty texts: "ab" and "cde" join as ab, a
                ' line feed, cde, with segments at 0 (length 2) and 3 (length 3).
                If Text.Length > 0 Then Text.Append(ControlChars.Lf)
                Fresh.Add(New Segment With {.Frame = Frame, .Start = Text.Length, .Length = Item.Length, .Version = Told.Substring(0, Colon)})
                Text.Append(Item)
            Next
            Segments = Fresh
            Return Text.ToString()
        Catch ex As Exception
            Segments = New List(Of Segment)
            Return ""
        End Try
    End Function

    Public Async Function SelectionAsync() As Task(Of TextSpan) Implements IReadTarget.SelectionAsync
        Await Gate.WaitAsync()
        Try
            Return Await SelectionNow()
        Finally
            Gate.Release()
        End Try
    End Function

    ''' <summary>
    ''' The first frame with a real range wins, shifted by its segment start: a segment at 3
    ''' answering "1,2,0" gives a span at 4 of length 1. Failing that, the first frame flagged 1
    ''' gives a caret; with neither, the caret is at 0.
    ''' </summary>
    Private Async Function SelectionNow() As Task(Of TextSpan)
        Dim CaretAt As TextSpan? = Nothing
        For Each Segment As Segment In Segments.ToList()
            Dim At() As String = (Await Ask(Segment.Frame, "dmFind.selection()")).Split(","c)
            If At.Length <> 3 Then Continue For
            Dim Start As Integer = 0
            Dim [End] As Integer = 0
            ' Unparsable numbers stay 0.
            Integer.TryParse(At(0), Start)
            Integer.TryParse(At(1), [End])
            If [End] > Start Then
                Return New TextSpan(Segment.Start + Start, [End] - Start)
            ElseIf At(2) = "1" AndAlso Not CaretAt.HasValue Then
                CaretAt = New TextSpan(Segment.Start + Start, 0)
            End If
        Next
        Return If(CaretAt.HasValue, CaretAt.Value, New TextSpan(0, 0))
    End Function

    '''<summary>The first seed for a search that any frame offers.</summary>
    Public Async Function SeedAsync() As Task(Of String) Implements IReadTarget.SeedAsync
        Await Gate.WaitAsync()
        Try
            Dim Candidates As New List(Of FrameRef)
            ' Uses the frames from the last read when there are some, otherwise lists the frames
            ' afresh; any error ends the search with an empty seed.
            If Segments.Count > 0 Then
                Candidates.AddRange(Segments.Select(Function(S) S.Frame))
            ElseIf Not Unusable() Then
                Hook()
                If Core IsNot Nothing Then Candidates = Await AllFrames()
            End If
            For Each Frame As FrameRef In Candidates
                Dim Told As String = Await Ask(Frame, "dmFind.seed()")
                If Told <> "" Then Return Told
            Next
        Catch ex As Exception
        Finally
            Gate.Release()
        End Try
        Return ""
    End Function

    Public Async Function ShowAsync(Span As TextSpan) As Task Implements IReadTarget.ShowAsync
        Dim Stale As Boolean = False
        Await Gate.WaitAsync()
        Try
            Stale = Await Showing(Span)
        Finally
            Gate.Release()
        End Try
        ' Raised after the gate is released, so handlers can call the gated methods at once.
        If Stale Then RaiseEvent TextEdited(Me, EventArgs.Empty)
    End Function

    Private Async Function Showing(Span As TextSpan) As Task(Of Boolean)
        Dim Segment As Segment = SegmentAt(Span.Start)
        If Segment Is Nothing Then Return False
        Dim StartInFrame As Integer = Span.Start - Segment.Start
        ' Clipped at the segment's end: segment at 0 with length 2, span at 1 with length 5 gives
        ' offsets 1 to 2.
        Dim EndInFrame As Integer = Math.Min(Span.Start + Span.Length - Segment.Start, Segment.Length)
        For Each One As Segment In Segments.ToList()
            If One Is Segment Then Continue For
            ' Frames without a world are skipped, so deselecting never sets up a new script.
            If Not Worlds.ContainsKey(One.Frame.Key()) Then Continue For
            Await Ask(One.Frame, "dmFind.deselect()")
        Next
        Dim Told As String = Await Ask(Segment.Frame, "dmFind.select(" & StartInFrame & "," & EndInFrame & "," & Segment.Version & ")")
        ' The frame's text changed since it was read; it is not revealed, and the caller raises
        ' TextEdited.
        If Told = "stale" Then Return True
        Await Reveal(Segment.Frame)
        Return False
    End Function

    '''<summary>Brings a contained frame to the reader's eye, in the page it belongs to.</summary>
    Private Async Function Reveal(Frame As FrameRef) As Task
        Try
            ' Asks the page's own target for the element holding the frame and scrolls it into
            ' view; the top frame is skipped, and any failure leaves the view as it is.
            If Core Is Nothing OrElse Frame.Key() = MainKey Then Exit Function
            Dim Found As JsonDocument = JsonDocument.Parse(
                Await Core.CallDevToolsProtocolMethodAsync("DOM.getFrameOwner",
                                                           "{""frameId"":" & JsonSerializer.Serialize(Frame.Id) & "}"))
            Dim Node As Integer = Found.RootElement.GetProperty("backendNodeId").GetInt32()
            Await Core.CallDevToolsProtocolMethodAsync("DOM.scrollIntoViewIfNeeded", "{""backendNodeId"":" & Node & "}")
        Catch ex As Exception
        End Try
    End Function

    Public Async Function MarkAsync(Spans As IList(Of TextSpan)) As Task Implements IReadTarget.MarkAsync
        Dim Stale As Boolean = False
        Await Gate.WaitAsync()
        Try
            Stale = Await Marking(Spans)
        Finally
            Gate.Release()
        End Try
        If Stale Then RaiseEvent TextEdited(Me, EventArgs.Empty)
    End Function

    Private Async Function Marking(All As IList(Of TextSpan)) As Task(Of Boolean)
        ' Counts every span, even those beyond the drawing limit.
        _Marked = All.Count
        Dim Stale As Boolean = False
        Dim Shown As IList(Of TextSpan) = All
        If All.Count > MostDrawn Then
            Dim View As TextSpan = Await SelectionNow()
            Dim First As Integer = View.Start
            Dim Position As Integer = 0
            For Index As Integer = 0 To All.Count - 1
                If All(Index).Start >= First Then
                    Position = Index
                    Exit For
                End If
            Next
            ' Draws MostDrawn spans from the first one at or after the selection, pulled back so
            ' the window is full: with 8000 spans and that index 6500, the skip is min(6500,
            ' 3000), giving indices 3000 to 7999. When no span lies at or after it, Position stays
            ' 0.
            Shown = All.Skip(Math.Min(Position, All.Count - MostDrawn)).Take(MostDrawn).ToList()
        End If
        For Each Segment As Segment In Segments.ToList()
            Dim Starts As New List(Of Integer)
            Dim Lengths As New List(Of Integer)
            For Each One As TextSpan In Shown
                ' Keeps spans starting inside the segment or exactly at its end; one starting at
                ' the end, on the line feed, is kept only if empty.
                If One.Start < Segment.Start OrElse One.Start > Segment.Start + Segment.Length Then Continue For
                If One.Start = Segment.Start + Segment.Length AndAlso One.Length > 0 Then Continue For
                Starts.Add(One.Start - Segment.Start)
                ' A span crossing the line feed is cut at the segment's end: segment at 0 with
                ' length 2, span at 1 with length 4 becomes offset 1, length 1.
                Lengths.Add(Math.Min(One.Length, Segment.Start + Segment.Length - One.Start))
            Next
            If Starts.Count > 0 Then
                Drawn.Add(Segment.Frame.Key())
                Dim Told As String = Await Ask(Segment.Frame, "String(dmFind.mark(" & JsonSerializer.Serialize(Starts) & "," & JsonSerializer.Serialize(Lengths) & "," & Segment.Version & "))")
                If Told = "stale" Then Stale = True
            ElseIf Drawn.Remove(Segment.Frame.Key()) Then
                Await Ask(Segment.Frame, "dmFind.unmark()")
            End If
        Next
        Return Stale
    End Function

    Public Async Function UnmarkAsync() As Task Implements IReadTarget.UnmarkAsync
        ' Reset even when the view is gone.
        _Marked = 0
        If Unusable() Then Exit Function
        Await Gate.WaitAsync()
        Try
            Dim All As List(Of Segment) = Segments.ToList()
            Drawn.Clear()
            For Each Segment As Segment In All
                ' Frames without a world hold no marks, and asking them would set up a new script.
                If Not Worlds.ContainsKey(Segment.Frame.Key()) Then Continue For
                Await Ask(Segment.Frame, "dmFind.unmark()")
            Next
        Finally
            Gate.Release()
        End Try
    End Function

    Public Async Function InfoAsync() As Task(Of String)
        Await Gate.WaitAsync()
        Try
            Dim Told As New List(Of String)
            For Each Segment As Segment In Segments.ToList()
                Dim Answer As String = Await Ask(Segment.Frame, "dmFind.info()")
                If Answer <> "" Then Told.Add(Answer)
            Next
            ' Each frame's non-empty answer goes between brackets, separated by commas; no answers
            ' give "[]".
            Return "[" & String.Join(",", Told) & "]"
        Finally
            Gate.Release()
        End Try
    End Function

    '''<summary>Asks the script in every world to let go of what it holds on the page.</summary>
    Private Async Function Release() As Task
        Try
            If Unusable() OrElse Core Is Nothing Then Exit Function
            For Each World As KeyValuePair(Of String, Integer) In Worlds.ToList()
                Try
                    ' The part of the key before the first bar is the session; a failure in one
                    ' world does not stop the others being asked.
                    Await Evaluate(World.Key.Substring(0, World.Key.IndexOf("|"c)), World.Value, "dmFind.release()")
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Function

End Class
