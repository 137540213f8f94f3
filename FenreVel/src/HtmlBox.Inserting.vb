Imports System.Globalization

Partial Public Class HtmlBox
    Inherits UserControl

#Region " Editor - Public API"

    ''' <summary>
    ''' Puts the caret in the element of the editable area that Selector matches.
    ''' </summary>
    ''' <returns>True if the page placed the caret.</returns>
    Public Async Function CaretInAsync( Selector As String ) As Task(Of Boolean)
        Dim result = Await Ask($"hb.caretIn({Quoted(Selector)})")
        Return result = "ok"
    End Function

    ' Runs a script that puts a payload into the editor. The page answers "ok" when it
    ' accepted the payload; only then is the content marked as modified.
    ' Returns False when the editor is locked or not formatted, or when the page refused.
    Private Async Function Inserted(Script As String) As Task(Of Boolean)
        If _Support <> TextSupport.Formatted OrElse _Locked Then Return False

        Dim r = Await Ask(Script)
        If r <> "ok" Then Return False

        ' Marked modified only after the page answered "ok".
        _Modified = True
        _Stale = True
        Return True
    End Function

    ''' <summary>
    ''' Puts a picture into the editable area: at the given screen point, or at the caret
    ''' when there is none. It completes when the page has applied (or refused) the
    ''' picture, or after a timeout.
    ''' </summary>
    ''' <returns>True if the picture was inserted.</returns>
    Public Async Function InsertPictureAsync(Bytes() As Byte, Mime As String,
            Optional ScreenPoint As Point? = Nothing, Optional Alt As String = "",
            Optional Following As Boolean = False, Optional AtDrop As Boolean = False) As Task(Of Boolean)

        If Bytes Is Nothing OrElse Bytes.Length = 0 Then Return False
        If _Support <> TextSupport.Formatted OrElse _Locked Then Return False

        ' The size check comes before waiting on Ready, so an oversized picture is refused at
        ' once, even before the editor has loaded.
        If Bytes.Length > MostPictureBytes Then
            ' Shows whole megabytes only: a limit of 15,728,640 bytes reads "15 MB".
            RaiseEvent PictureRefused("That picture is too big to put on a page (" &
                CLng(MostPictureBytes / (1024 * 1024)).ToString & " MB at most).")
            Return False
        End If

        Await Ready.Task
        ' Each call gets its own id, so several insertions in flight never share a result
        ' slot. The "N" format gives 32 hex digits with no hyphens, which is easy to embed in
        ' script.
        Dim id = Guid.NewGuid.ToString("N")
        ' RunContinuationsAsynchronously stops whoever completes this source from running the
        ' rest of this method inline inside its own call.
        Dim done As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        Placing(id) = done

        Try
            ' The literal null goes into the script when there is no point, and the page then
            ' uses the caret.
            Dim x = "null", y = "null"
            If ScreenPoint.HasValue Then
                ' The page gets coordinates relative to the Browser control, not the screen.
                Dim pos = Browser.PointToClient(ScreenPoint.Value)
                ' Invariant culture keeps the numbers as plain digits that are valid in
                ' script.
                x = pos.X.ToString(CultureInfo.InvariantCulture)
                y = pos.Y.ToString(CultureInfo.InvariantCulture)
            End If
            ' A blank Mime falls back to image/png. Base64 grows the payload by a third: a
            ' 3,000,000-byte picture becomes 4,000,000 characters of script.
            Dim Text = $"data:{If(String.IsNullOrWhiteSpace(Mime), "image/png", Mime)};base64,{Convert.ToBase64String(Bytes)}"
            Await Browser.CoreWebView2.ExecuteScriptAsync(
                $"hb.dropPicture({Quoted(id)},{Quoted(Text)},{x},{y},{Quoted(Alt)},{Flag(Following)},{Flag(AtDrop)});")
            Marked = Nothing

            ' The outcome arrives as an event. We'll wait 60 seconds.
            Return ReferenceEquals(Await Task.WhenAny(done.Task, Task.Delay(60000)), done.Task) AndAlso done.Task.Result
        Catch
            ' A script failure or any other exception counts as not inserted.
            Return False
        Finally
            ' Runs on success, timeout and failure alike, so Placing never keeps entries for
            ' finished calls.
            Placing.Remove(id)
        End Try
    End Function

    ''' <summary>
    ''' Puts markup into the editable area: at the given screen point, or at the caret
    ''' when there is none. It completes when the page has applied (or refused) the
    ''' markup, or after a timeout.
    ''' </summary>
    ''' <returns>True if the markup was inserted.</returns>
    Public Async Function InsertMarkupAsync(Html As String,
            Optional ScreenPoint As Point? = Nothing,
            Optional Following As Boolean = False, Optional AtDrop As Boolean = False) As Task(Of Boolean)

        If String.IsNullOrWhiteSpace(Html) OrElse _Support <> TextSupport.Formatted OrElse _Locked Then Return False

        Await Ready.Task
        Dim id = Guid.NewGuid.ToString("N")
        Dim done As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        Placing(id) = done

        Try
            Dim x = "null", y = "null"
            If ScreenPoint.HasValue Then
                Dim pos = Browser.PointToClient(ScreenPoint.Value)
                x = pos.X.ToString(CultureInfo.InvariantCulture)
                y = pos.Y.ToString(CultureInfo.InvariantCulture)
            End If
            Await Browser.CoreWebView2.ExecuteScriptAsync(
                $"hb.dropMarkup({Quoted(id)},{Quoted(Html)},{x},{y},{Flag(Following)},{Flag(AtDrop)});")
            Marked = Nothing

            ' The caller is waiting for this. We'll time out after 10 seconds.
            Return ReferenceEquals(Await Task.WhenAny(done.Task, Task.Delay(10000)), done.Task) AndAlso done.Task.Result
        Catch
            Return False
        Finally
            Placing.Remove(id)
        End Try
    End Function

    ''' <summary>
    ''' Makes sure the top of the content area is a picture from Src (with an Alt text).
    ''' </summary>
    ''' <returns>True if the page placed the picture.</returns>
    Public Async Function EnsureTopPictureAsync(Src As String, Optional Alt As String = "") As Task(Of Boolean)
        If String.IsNullOrWhiteSpace(Src) OrElse _Support <> TextSupport.Formatted Then Return False
        Dim r = Await Ask($"hb.ensureTopPicture({Quoted(Src)},{Quoted(Alt)})")
        If r <> "placed" Then Return False
        _Modified = True
        _Stale = True
        Return True
    End Function

    ''' <summary>
    ''' Makes the picture that uses the From_ source use the To_ source instead.
    ''' </summary>
    ''' <returns>True if the page changed a picture.</returns>
    Public Async Function RetargetPictureAsync(From_ As String, To_ As String) As Task(Of Boolean)
        If String.IsNullOrWhiteSpace(From_) OrElse String.IsNullOrWhiteSpace(To_) OrElse _Support <> TextSupport.Formatted Then Return False
        Dim r = Await Ask($"hb.retargetPicture({Quoted(From_)},{Quoted(To_)})")
        If r <> "changed" Then Return False
        _Modified = True
        _Stale = True
        Return True
    End Function

#End Region

End Class
