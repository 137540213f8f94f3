Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System.Text.Json

Partial Public Class HtmlBox : Inherits UserControl

    ' == == == == == == == == == == == == == == == == == == == == == == == == == ==

#Region "  Delegates"

    Public Delegate Sub AlignmentNotFloatedEventHandler(Side As String)
    Public Delegate Sub ChangedEventHandler()
    Public Delegate Sub ClipboardPastingEventHandler(E As HtmlPasteEventArgs)
    Public Delegate Sub FilesDroppedEventHandler(Paths As IReadOnlyList(Of String))
    Public Delegate Sub FormatChangedEventHandler()
    Public Delegate Sub LinkActivatedEventHandler(Address As String)
    Public Delegate Sub MountedEventHandler()
    Public Delegate Sub PictureDraggedEventHandler(Src As String, Effect As String)
    Public Delegate Sub PicturePastedEventHandler(Bytes As Byte(), Mime As String)
    Public Delegate Sub PictureRefusedEventHandler(Why As String)
    Public Delegate Sub PictureReplacingEventHandler(Src As String)
    Public Delegate Sub ScopeAskedEventHandler(sender As Object, e As HtmlScopeEventArgs)
    Public Delegate Sub ShortcutPressedEventHandler(Shortcut As Keys)
#End Region

    ' == == == == == == == == == == == == == == == == == == == == == == == == == ==

#Region "Existing functions"

    ''' <summary>
    ''' Replaces text in the document at position.
    ''' </summary>
    ''' <param name="Start"></param>
    ''' <param name="Length"></param>
    ''' <param name="Text">Must be pure text</param>
    ''' <returns>Success</returns>
    Public Async Function FindReplaceAsync(Start As Integer, Length As Integer, Text As String) As Task(Of Boolean)
        If _Locked Then Return False
        ' The script takes start and end offsets, not a length. For example, Start 5 and
        ' Length 3 send 5,8. Only an "ok" reply counts as success.
        Return Await Ask("hb.findReplace(" & Start & "," & Start + Length & "," _
                             & Quoted(Text) & ")") = "ok"
    End Function

    ''' <summary>
    ''' Replaces a list of texts with corresponding texts, at corresponding positions,
    ''' and puts the caret at a position with a length of zero.
    ''' Adapts the following ranges accordingly to the required length.
    ''' </summary>
    ''' <param name="Texts">Must be pure text</param>
    ''' <returns>The 0 based index of the replacement which is interrupted by the caret or 0</returns>
    Public Async Function FindReplaceAllAsync(Starts As IList(Of Integer), Lengths As IList(Of Integer),
                                             Texts As IList(Of String), CaretAt As Integer) As Task(Of Integer)
        ' A locked box or an empty list returns 0 without touching the page.
        If _Locked OrElse Starts.Count = 0 Then Return 0

        ' Wrapped in String() because Ask only accepts a JSON string; a bare number such as 3
        ' fails to deserialize as a string and comes back as "".
        Dim s = Await Ask("String(hb.findReplaceAll(" _
            & JsonSerializer.Serialize(Starts) & "," _
            & JsonSerializer.Serialize(Lengths) & "," _
            & JsonSerializer.Serialize(Texts) & "," _
            & CaretAt & "))")
        Dim i As Integer = 0
        ' A reply that does not parse leaves i at 0.
        Integer.TryParse(s, i)
        ' Negative replies are reported as 0, the same as "no interruption".
        Return Math.Max(i, 0)
    End Function

    ''' <summary>
    ''' Marks the ranges where search expressions are found.
    ''' </summary>
    ''' <returns>The number of times the search expressions have been found</returns>
    Public Async Function FindMarkAsync(Starts As IList(Of Integer), Lengths As IList(Of Integer)) As Task(Of Integer)
        Dim s = Await Ask("String(hb.findMark(" _
            & JsonSerializer.Serialize(Starts) & "," _
            & JsonSerializer.Serialize(Lengths) & "))")
        Dim i As Integer = 0
        Integer.TryParse(s, i)
        Return i
    End Function

    ''' <summary>
    ''' Removes entirely all recently found marks
    ''' </summary>
    Public Async Function FindUnmarkAsync() As Task
        Await Ask("hb.findUnmark()")
    End Function
#End Region

    ' == == == == == == == == == == == == == == == == == == == == == == == == == ==
    ' === SCRIPTS, QUERIES ===

#Region "Scripts"

    ''' <summary>
    ''' Executes Scripts like hb.setXXX()
    ''' </summary>
    Private Async Sub Send(Script As String)
        ' Every failure is swallowed, including a page that never became ready. Because this
        ' is an Async Sub, callers cannot await it or learn the outcome.
        Try
            ' CoreWebView2 may only be used after Ready completes, so the script waits here.
            Await Ready.Task
            Await Browser.CoreWebView2.ExecuteScriptAsync(Script)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns from a query like hb.getXXX() packed into a JSON scalar
    ''' </summary>
    Private Shadows Async Function Ask(Expression As String) As Task(Of String)
        ' Unlike Send, exceptions from ExecuteScriptAsync are not caught here and reach the
        ' caller.
        Await Ready.Task
        Dim s As String = Await Browser.CoreWebView2.ExecuteScriptAsync(Expression)
        'if Expression returns nothing WebView2 returns its "null"
        If String.IsNullOrEmpty(s) OrElse s = "null" Then Return ""
        Try
            ' Any JSON result that is not a string throws here and yields "". For example, "3"
            ' gives "" while "\"3\"" gives "3".
            Return If(JsonSerializer.Deserialize(Of String)(s), "")
        Catch
            Return ""
        End Try
    End Function
#End Region

End Class

Friend NotInheritable Class LinkPrompt
    Private Sub New() : End Sub

    Public Shared Function Ask(Owner As IWin32Window, Current As String) As String
        Using f As New Form()
            f.Text = "Link" : f.FormBorderStyle = FormBorderStyle.FixedDialog : f.StartPosition = FormStartPosition.CenterParent
            f.MinimizeBox = False : f.MaximizeBox = False : f.ShowInTaskbar = False : f.ClientSize = New Size(420, 96)

            Dim l As New Label() With {.Text = "Where should this link go?", .AutoSize = True, .Location = New Point(12, 12)}
            Dim t As New TextBox() With {.Text = If(Current, "")} : t.Location = New Point(12, 34) : t.Width = 396
            Dim ok As New Button() : ok.Text = "OK" : ok.DialogResult = DialogResult.OK : ok.Location = New Point(252, 62) : ok.Width = 75
            Dim cancel As New Button() : cancel.Text = "Cancel" : cancel.DialogResult = DialogResult.Cancel : cancel.Location = New Point(333, 62) : cancel.Width = 75
            f.Controls.AddRange(New Control() {l, t, ok, cancel})
            f.AcceptButton = ok : f.CancelButton = cancel
            ' The current address is selected, so typing replaces it.
            t.SelectAll()
            ' Cancel, Escape or closing the window return Nothing, which callers can tell
            ' apart from an empty address.
            If f.ShowDialog(Owner) <> DialogResult.OK Then Return Nothing
            Return t.Text.Trim()
        End Using
    End Function
End Class
