' Runs find-and-replace for a Monaco editor hosted in a WebView2 by building small JavaScript
' snippets and running them with ExecuteScriptAsync. Every query and edit goes through Ask, which
' returns an empty string when the control is disposed, has no core, the script throws or it
' yields null, so callers treat failure as an empty or zero result. Span offsets are turned into
' line/column positions inside the page with getPositionAt. The constructor subscribes to page
' messages and Dispose removes that handler; UnmarkAsync only clears highlights after a MarkAsync
' with a nonempty list.
Imports System.Text.Json

Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

''' <summary>
''' The code editor's IFindTarget — text over JS. The editor already IS the document,
''' so there's no buffer sync, no GUI layer; change notifications fall out of the page's
''' own postMessage (content:). Positions are Monaco 0-based absolute offsets
''' (model.getOffsetAt/getPositionAt) — already in TextSpan's unit. Find results paint
''' via a decorations collection behind window.dmFindMarks.
''' </summary>
Public NotInheritable Class CodeFindTarget
    Implements IFindTarget

    Private View As WebView2
    ''' <summary>
    ''' Captured once in the constructor: if the WebView2 core was not ready yet, this stays Nothing
    ''' and no messages are heard, though Ask still reaches the core later through View.
    ''' </summary>
    Private Core As CoreWebView2 = Nothing

    ''' <summary>
    ''' Count of spans last passed to MarkAsync; UnmarkAsync uses zero to skip the script round
    ''' trip.
    ''' </summary>
    Private _Marked As Integer = 0

    ''' <summary>
    ''' Declared for the interface but not raised in this class, since IsLocked is always False.
    ''' </summary>
    Public Event LockChanged As EventHandler Implements IFindTarget.LockChanged
    ''' <summary>The buffer's text changed without a program edit — reload shortly.</summary>
    Public Event TextEdited As EventHandler Implements IFindTarget.TextEdited

    ''' <summary>
    ''' Set by Dispose so IsGone reports True even while the control itself is still alive.
    ''' </summary>
    Private Gone As Boolean = False

    Public Sub New(Browser As WebView2)
        View = Browser
        Core = View.CoreWebView2
        If Core Is Nothing Then Return
        AddHandler Core.WebMessageReceived, AddressOf Heard
    End Sub

    ''' <summary>
    ''' Any string message that starts with "content:" counts as a user edit; other messages, or
    ''' ones that cannot be read as a string, are ignored.
    ''' </summary>
    Private Sub Heard(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
        Try
            Dim Text As String = e.TryGetWebMessageAsString()
            If Text IsNot Nothing AndAlso Text.StartsWith("content:", StringComparison.Ordinal) Then RaiseEvent TextEdited(Me, EventArgs.Empty)
        Catch ex As Exception
        End Try
    End Sub

    Private Function Unusable() As Boolean
        Return View Is Nothing OrElse View.IsDisposed OrElse View.CoreWebView2 Is Nothing
    End Function

    Public ReadOnly Property IsGone As Boolean Implements IFindTarget.IsGone
        Get
            ' True after Dispose, or once the control is disposed or lost its core.
            Return Gone OrElse Unusable()
        End Get
    End Property

    Public ReadOnly Property IsLocked As Boolean Implements IFindTarget.IsLocked
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property IgnoresBreaks As Boolean Implements IFindTarget.IgnoresBreaks
        Get
            Return False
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

    Public Function TextAsync() As Task(Of String) Implements IFindTarget.TextAsync
        Return Ask("(function(){return Editor ? Editor.getModel().getValue() : '';})()")
    End Function

    Public Function SeedAsync() As Task(Of String) Implements IFindTarget.SeedAsync
        Return Ask("(function(){if(!Editor)return '';var s=Editor.getSelection();return s.isEmpty()?'':Editor.getModel().getValueInRange(s);})()")
    End Function

    ''' <summary>
    ''' Returns a JS fragment, not a full script: it declares m, a, b and the selection r, which
    ''' ShowAsync then uses for scrolling.
    ''' </summary>
    Private Shared Function Select_(Start As Integer, Finish As Integer) As String
        Return "var m=Editor.getModel(),a=m.getPositionAt(" & Start & "),b=m.getPositionAt(" & Finish &
               "),r=new monaco.Selection(a.lineNumber,a.column,b.lineNumber,b.column);Editor.setSelection(r);"
    End Function

    Public Sub Dispose() Implements IFindTarget.Dispose
        Gone = True
        Try
            If Core IsNot Nothing Then RemoveHandler Core.WebMessageReceived, AddressOf Heard
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' ExecuteScriptAsync returns the script's result JSON-encoded, so a returned string abc
    ''' arrives with quotes and is decoded here; every script returns a string for this reason,
    ''' because a bare number would fail to deserialize and fall to the catch.
    ''' </summary>
    Private Async Function Ask(Expression As String) As Task(Of String)
        Try
            If Unusable() Then Return ""
            Dim Result As String = Await View.CoreWebView2.ExecuteScriptAsync(Expression)
            ' undefined and null results both come back as the text null.
            If String.IsNullOrEmpty(Result) OrElse Result = "null" Then Return ""
            Return If(JsonSerializer.Deserialize(Of String)(Result), "")
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Async Function SelectionAsync() As Task(Of TextSpan) Implements IFindTarget.SelectionAsync
        ' The page answers "start,end", e.g. "12,17", which becomes TextSpan(12, 5); with no
        ' editor it answers "0,0".
        Dim Raw As String = Await Ask("(function(){if(!Editor)return '0,0';var m=Editor.getModel(),s=Editor.getSelection();return " &
                                      "m.getOffsetAt(s.getStartPosition())+','+m.getOffsetAt(s.getEndPosition());})()")
        Dim Parts As String() = Raw.Split(","c)
        Dim A As Integer = 0, B As Integer = 0
        If Parts.Length = 2 Then
            Integer.TryParse(Parts(0), A)
            Integer.TryParse(Parts(1), B)
        End If
        ' If only one part parses, B - A can go negative, so the length is clamped to zero.
        Return New TextSpan(A, Math.Max(0, B - A))
    End Function

    Public Async Function ShowAsync(Span As TextSpan) As Task Implements IFindTarget.ShowAsync
        ' Selects the span, then scrolls only when it is not already visible.
        Await Ask("(function(){if(!Editor)return '';" & Select_(Span.Start, Span.Start + Span.Length) &
                  "Editor.revealRangeInCenterIfOutsideViewport(r);return 'ok';})()")
    End Function

    Public Async Function ReplaceAsync(Span As TextSpan, With_ As String) As Task(Of Boolean) Implements IFindTarget.ReplaceAsync
        ' The undo stops on both sides make the replacement a single undo step, and the
        ' JSON-serialized text arrives as a JS string literal with quotes and line breaks intact.
        ' Afterwards the inserted text is selected: span (10,3) replaced by "hello" selects
        ' offsets 10 to 15.
        Dim Result As String = Await Ask("(function(){if(!Editor)return '';" &
                                         "var m=Editor.getModel(),a=m.getPositionAt(" & Span.Start & "),b=m.getPositionAt(" & (Span.Start + Span.Length) & ");" &
                                         "Editor.pushUndoStop();" &
                                         "Editor.executeEdits('find',[{range:new monaco.Range(a.lineNumber,a.column,b.lineNumber,b.column)," &
                                         "text:" & JsonSerializer.Serialize(With_) & ",forceMoveMarkers:true}]);" &
                                         "Editor.pushUndoStop();" &
                                         "var e=m.getPositionAt(" & (Span.Start + With_.Length) & "),s=m.getPositionAt(" & Span.Start & ");" &
                                         "Editor.setSelection(new monaco.Selection(s.lineNumber,s.column,e.lineNumber,e.column));" &
                                         "return 'ok';})()")
        ' False whenever Ask returned "", such as no editor, a disposed control or a script error.
        Return Result = "ok"
    End Function

    Public Async Function ReplaceAllAsync(Spans As IList(Of TextSpan), With_ As IList(Of String), CaretAt As Integer) As Task(Of Integer) Implements IFindTarget.ReplaceAllAsync
        ' An empty list returns 0 without touching the page.
        If Spans.Count = 0 Then Return 0
        ' Starts and ends are sent as parallel JSON arrays; With_ is matched to them by index.
        Dim Starts As String = JsonSerializer.Serialize(Spans.Select(Function(S) S.Start))
        Dim Ends As String = JsonSerializer.Serialize(Spans.Select(Function(S) S.Start + S.Length))
        ' All ranges are computed against the unedited model and applied in one executeEdits
        ' batch, so span offsets refer to the original text. The caret is placed afterwards, so
        ' CaretAt is read as an offset in the edited text.
        Dim Result As String = Await Ask("(function(){if(!Editor)return '';" &
                                         "var m=Editor.getModel(),s=" & Starts & ",e=" & Ends & ",t=" & JsonSerializer.Serialize(With_) & ",edits=[];" &
                                         "for(var i=0;i<s.length;i++){var a=m.getPositionAt(s[i]),b=m.getPositionAt(e[i]);" &
                                         "edits.push({range:new monaco.Range(a.lineNumber,a.column,b.lineNumber,b.column),text:t[i],forceMoveMarkers:true});}" &
                                         "Editor.pushUndoStop();Editor.executeEdits('find',edits);Editor.pushUndoStop();" &
                                         "var c=m.getPositionAt(" & CaretAt & ");" &
                                         "Editor.setSelection(new monaco.Selection(c.lineNumber,c.column,c.lineNumber,c.column));" &
                                         "return String(edits.length);})()")
        Dim Count As Integer = 0
        ' A failed script leaves "" and TryParse leaves Count at 0.
        Integer.TryParse(Result, Count)
        Return Count
    End Function

    Public Async Function MarkAsync(Spans As IList(Of TextSpan)) As Task Implements IFindTarget.MarkAsync
        ' Set before the script runs, so the count reflects the request even if painting fails.
        _Marked = Spans.Count
        Dim Starts As String = JsonSerializer.Serialize(Spans.Select(Function(S) S.Start))
        Dim Ends As String = JsonSerializer.Serialize(Spans.Select(Function(S) S.Start + S.Length))
        ' The previous highlight collection is cleared before the new one replaces it, so
        ' highlights from an older search do not pile up.
        Await Ask("(function(){if(!Editor)return '';var m=Editor.getModel(),s=" & Starts & ",e=" & Ends & ",d=[];" &
                  "for(var i=0;i<s.length;i++){var a=m.getPositionAt(s[i]),b=m.getPositionAt(e[i]);" &
                  "d.push({range:new monaco.Range(a.lineNumber,a.column,b.lineNumber,b.column),options:{inlineClassName:'dm-find-hit'}});}" &
                  "if(window.dmFindMarks)window.dmFindMarks.clear();" &
                  "window.dmFindMarks=Editor.createDecorationsCollection(d);return String(d.length);})()")
    End Function

    Public Async Function UnmarkAsync() As Task Implements IFindTarget.UnmarkAsync
        ' Nothing was marked, so there is no collection to clear.
        If _Marked = 0 Then Return
        _Marked = 0
        ' Nulling the collection lets the next MarkAsync skip its clear step.
        Await Ask("(function(){if(window.dmFindMarks){window.dmFindMarks.clear();window.dmFindMarks=null;}return 'ok';})()")
    End Function
End Class
