' Serves the embedded browser's resource requests from a base folder on disk and relays messages
' between the editor page and the control. A request's URL path has any leading generation segment
' removed and is mapped to a file under the base folder. Anything that resolves outside that
' folder, or is absent, gets a 404, except that missing pictures can be answered with a drawn SVG
' mark. The page itself is built from two embedded resources, with the script spliced into the
' shell. Messages the script posts are JSON objects keyed by "k"; each one updates cached state,
' raises an event or sends a reply back through Send, and paragraph-scope questions go through
' ScopeAsked or a prompt before the answer returns to the page.
Option Strict On

Imports System.Drawing
Imports System.Text
Imports System.IO
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core

Partial Public Class HtmlBox
    Inherits UserControl

    ''' <summary> True when the address points at a file under the article's virtual host that is
    ''' not present in the base folder -- the case it replaces with a "Picture missing" mark. </summary>
    Public Function PictureIsMissing(Address As String) As Boolean
        ' The path mapping here repeats the one in OnResourceWanted, so the two must change
        ' together. Relative addresses, a blank address, an unset base folder or any host other
        ' than VirtualHost all give False.
        Dim Uri_ As Uri = Nothing
        If _BaseFolder = "" OrElse String.IsNullOrWhiteSpace(Address) OrElse
           Not Uri.TryCreate(Address, UriKind.Absolute, Uri_) Then Return False
        If Not String.Equals(Uri_.Host, VirtualHost, StringComparison.OrdinalIgnoreCase) Then Return False
        Try
            ' Root ends in exactly one separator so the StartsWith test cannot accept a sibling
            ' folder sharing the prefix, e.g. base "C:\art" against "C:\articles\x.png".
            Dim Root As String = Path.GetFullPath(_BaseFolder).TrimEnd(Path.DirectorySeparatorChar) &
                                 Path.DirectorySeparatorChar
            ' Example: "/~g3/img/a%20b.png" becomes "img\a b.png" on Windows: the generation
            ' segment is dropped, percent escapes are decoded and slashes become separators.
            Dim File_ As String = Uri.UnescapeDataString(WithoutGeneration(Uri_.AbsolutePath).TrimStart("/"c)).Replace("/"c, Path.DirectorySeparatorChar)
            ' GetFullPath collapses ".." segments, so "../x.png" lands outside Root and yields
            ' False rather than being reported missing.
            Dim Full As String = Path.GetFullPath(Path.Combine(Root, File_))
            Return Full.StartsWith(Root, StringComparison.OrdinalIgnoreCase) AndAlso Not File.Exists(Full)
        Catch ex As Exception
            ' Paths that GetFullPath rejects, such as ones with invalid characters, count as not
            ' missing.
            Return False
        End Try
    End Function
    ''' <summary> Serves the page's resource requests from the base folder, confined to that
    ''' folder. Missing pictures become the drawn mark. </summary>
    Private Sub OnResourceWanted(sender As Object, e As CoreWebView2WebResourceRequestedEventArgs)
        ' Unlike PictureIsMissing, the request's host is not compared here; any absolute request
        ' URI is mapped onto the base folder.
        Dim Environment_ As CoreWebView2Environment = Browser.CoreWebView2.Environment
        Dim Uri_ As Uri = Nothing
        ' Without a base folder there is nothing to serve, so every request is refused.
        If _BaseFolder = "" OrElse Not Uri.TryCreate(e.Request.Uri, UriKind.Absolute, Uri_) Then
            e.Response = Environment_.CreateWebResourceResponse(Nothing, 404, "Not Found", "")
            Return
        End If
        Dim File_ As String = Uri.UnescapeDataString(WithoutGeneration(Uri_.AbsolutePath).TrimStart("/"c)).Replace("/"c, Path.DirectorySeparatorChar)
        Dim Root As String = Path.GetFullPath(_BaseFolder).TrimEnd(Path.DirectorySeparatorChar) &
                             Path.DirectorySeparatorChar
        Dim Full As String = ""
        Try
            ' A path GetFullPath rejects leaves Full empty, which the test below treats as not
            ' found.
            Full = Path.GetFullPath(Path.Combine(Root, File_))
        Catch ex As Exception
        End Try
        If Full = "" OrElse Not Full.StartsWith(Root, StringComparison.OrdinalIgnoreCase) OrElse Not File.Exists(Full) Then
            ' The mark is served only when missing pictures are enabled, the browser asked for an
            ' image, the extension maps to an image type and the path stays inside Root. A missing
            ' "photo.jpg" gets the mark, while a missing "style.css" or "../x.png" gets 404.
            If _MissingPictures AndAlso Full <> "" AndAlso e.ResourceContext = CoreWebView2WebResourceContext.Image AndAlso
               ContentTypeOf(Full).StartsWith("image/", StringComparison.Ordinal) AndAlso Full.StartsWith(Root, StringComparison.OrdinalIgnoreCase) Then
                Try
                    ' no-store keeps the browser from caching the mark, so a later load can fetch
                    ' the real picture once the file exists.
                    e.Response = Environment_.CreateWebResourceResponse(
                        New MemoryStream(Encoding.UTF8.GetBytes(MissingPicture(Path.GetFileName(Full)))), 200, "OK",
                        "Content-Type: image/svg+xml" & vbCrLf & "Cache-Control: no-store" & vbCrLf & "Access-Control-Allow-Origin: *")
                    Return
                Catch ex As Exception
                End Try
            End If
            ' Reached for every failure that does not produce the mark, including an exception
            ' while building it.
            e.Response = Environment_.CreateWebResourceResponse(Nothing, 404, "Not Found", "")
        Else
            Try
                ' The share flags let the file be rewritten, replaced or deleted by others while
                ' the browser is still reading it.
                e.Response = Environment_.CreateWebResourceResponse(
                    New FileStream(Full, FileMode.Open, FileAccess.Read, FileShare.Read Or FileShare.Write Or FileShare.Delete), 200, "OK",
                    "Content-Type: " & ContentTypeOf(Full) & vbCrLf & "Access-Control-Allow-Origin: *")
            Catch ex As Exception
                ' Covers the file vanishing or being locked between the Exists check and the open.
                e.Response = Environment_.CreateWebResourceResponse(Nothing, 404, "Not Found", "")
            End Try
        End If
    End Sub
    ''' <summary> The path without any leading ~gN/ generation folder. </summary>
    Private Shared Function WithoutGeneration(AbsolutePath As String) As String
        ' Only a segment at the very start is removed: "/~g12/pics/a.png" gives "/pics/a.png",
        ' "/pics/~g1/a.png" stays as it is, and Nothing gives "".
        Return Regex.Replace(If(AbsolutePath, ""), "^/~g\d+/", "/")
    End Function

    ''' <summary> A broken-image-icon style mark for a picture missing from the article's own
    ''' folder. </summary>
    Private Shared Function MissingPicture(FileName As String) As String
        Dim Shown As String = If(FileName, "")
        ' Names longer than 38 characters keep their first 35 plus "...", so the shown name is at
        ' most 38 characters.
        If Shown.Length > 38 Then Shown = Shown.Substring(0, 35) & "..."
        ' Ampersands are escaped first so the entities added by the next two replacements are not
        ' escaped again. The name is text content, so quotes need no escaping.
        Shown = Shown.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
        ' A 320 by 240 dashed frame holding a picture outline struck by a red slash, with the
        ' caption and file name below it.
        Return "<svg xmlns=""http://www.w3.org/2000/svg"" width=""320"" height=""240"" viewBox=""0 0 320 240"">" &
               "<rect x=""1"" y=""1"" width=""318"" height=""238"" rx=""6"" fill=""#f1f1f1"" stroke=""#b4b4b4"" stroke-width=""2"" stroke-dasharray=""8 6""/>" &
               "<g fill=""none"" stroke=""#9b9b9b"" stroke-width=""6"" stroke-linejoin=""round"" stroke-linecap=""round"">" &
               "<rect x=""100"" y=""50"" width=""120"" height=""86"" rx=""8""/><circle cx=""135"" cy=""78"" r=""9""/>" &
               "<path d=""M104 128 L146 92 L176 118 L196 100 L216 120""/></g>" &
               "<path d=""M92 150 L228 40"" stroke=""#c0392b"" stroke-width=""7"" stroke-linecap=""round""/>" &
               "<text x=""160"" y=""180"" text-anchor=""middle"" font-family=""Segoe UI, Arial, sans-serif"" font-size=""16"" font-weight=""600"" fill=""#666"">Picture missing</text>" &
               "<text x=""160"" y=""203"" text-anchor=""middle"" font-family=""Segoe UI, Arial, sans-serif"" font-size=""13"" fill=""#888"">" & Shown & "</text>" &
               "</svg>"
    End Function

    ''' <summary> MIME type guessed from the file's extension, for serving local resources. </summary>
    Private Shared Function ContentTypeOf(Path_ As String) As String
        ' Lower-casing lets ".PNG" match. An unknown or absent extension gives
        ' application/octet-stream, which also fails the image/ test that decides on the
        ' missing-picture mark.
        Select Case IO.Path.GetExtension(Path_).ToLowerInvariant
            Case ".png" : Return "image/png"
            Case ".jpg", ".jpeg" : Return "image/jpeg"
            Case ".gif" : Return "image/gif"
            Case ".webp" : Return "image/webp"
            Case ".bmp" : Return "image/bmp"
            Case ".svg" : Return "image/svg+xml"
            Case ".ico" : Return "image/x-icon"
            Case ".css" : Return "text/css"
            Case ".woff" : Return "font/woff"
            Case ".woff2" : Return "font/woff2"
            Case ".ttf" : Return "font/ttf"
            Case ".otf" : Return "font/otf"
            Case ".txt" : Return "text/plain"
            Case ".mp4", ".m4v" : Return "video/mp4"
            Case ".webm" : Return "video/webm"
            Case ".ogv" : Return "video/ogg"
            Case ".mov" : Return "video/quicktime"
            Case ".mp3" : Return "audio/mpeg"
            Case ".m4a" : Return "audio/mp4"
            Case ".wav" : Return "audio/wav"
            Case ".ogg", ".oga" : Return "audio/ogg"
            Case ".flac" : Return "audio/flac"
            Case ".htm", ".html" : Return "text/html"
            Case Else : Return "application/octet-stream"
        End Select
    End Function

    Private Shared Function Resource(Name As String) As String
        ' Name is a manifest resource name, looked up in this control's own assembly.
        Using Stream_ As Stream = GetType(HtmlBox).Assembly.GetManifestResourceStream(Name)
            ' Fails loudly instead of returning an empty page or script.
            If Stream_ Is Nothing Then Throw New InvalidOperationException("HtmlBox is missing its resource " & Name & ".")
            Using Reader As New StreamReader(Stream_, Encoding.UTF8)
                Return Reader.ReadToEnd
            End Using
        End Using
    End Function
    Private Shared Function Page() As String
        ' String.Replace puts the script in place of every occurrence of the marker comment in the
        ' shell.
        Return Resource("FenreVel.HtmlBox.shell.html").Replace("/*@@SCRIPT@@*/", Resource("FenreVel.HtmlBox.editor.js"))
    End Function

    ''' <summary> Serialises a string for hand-off to the page. </summary>
    Private Shared Function Quoted(Value As String) As String
        ' The result is a quoted JSON string literal, which is also a valid JavaScript string;
        ' Nothing is sent as an empty string.
        Return JsonSerializer.Serialize(If(Value, ""))
    End Function
    Private Shared Function Flag(Value As Boolean) As String
        Return If(Value, "true", "false")
    End Function
    Private Shared Function Css(Value As Color) As String
        ' Alpha is dropped; e.g. R 255, G 0, B 128 gives "#ff0080".
        Return "#" & Value.R.ToString("x2") & Value.G.ToString("x2") & Value.B.ToString("x2")
    End Function
    ''' <summary> The support level as the editor page knows it. </summary>
    Private Function SupportName() As String
        ' Every support level other than Plain is reported as "formatted".
        Return If(_Support <> TextSupport.Plain, "formatted", "plain")
    End Function
    ''' <summary> Handles a message the editor script posted. </summary>
    Private Sub OnWebMessage(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
        Dim Json As String
        Try
            ' Throws when the page posted something other than a string; such messages are
            ' ignored.
            Json = e.TryGetWebMessageAsString
        Catch ex As Exception
            Return
        End Try
        If Json Is Nothing Then Return
        ' Any exception, whether from a missing property, a property of the wrong kind or an event
        ' handler raised below, is swallowed, and the rest of that message's handling is skipped.
        Try
            Using Message As JsonDocument = JsonDocument.Parse(Json)
                Dim Root As JsonElement = Message.RootElement
                Select Case Root.GetProperty("k").GetString
                    Case "ready" : BeginSession()
                    Case "mounted" : RaiseEvent Mounted()
                    ' _Stale marks the cached _Html and _Text as out of date until the next
                    ' "snapshot" message.
                    Case "changed" : _Modified = True : _Stale = True : RaiseEvent Changed()
                    Case "snapshot" : _Stale = False : _Html = Root.GetProperty("html").GetString : _Text = Root.GetProperty("text").GetString
                    ' Only the text is refreshed here; _Html and _Stale are left as they were.
                    Case "loaded" : _Text = Root.GetProperty("text").GetString
                    Case "state" : _Format = ReadFormat(Root.GetProperty("v")) : _Toolbar.Reflect(_Format) : RaiseEvent FormatChanged()
                    Case "link" : RaiseEvent LinkActivated(Root.GetProperty("href").GetString)
                    Case "rightclick"
                        ' Optional properties default to "" or False when they are absent or not
                        ' of the expected JSON kind.
                        _ContextMedia = Root.GetProperty("media").GetBoolean
                        Dim AlignProperty As JsonElement
                        _ContextAlign = If(Root.TryGetProperty("align", AlignProperty) AndAlso AlignProperty.ValueKind = JsonValueKind.String, AlignProperty.GetString, "")
                        Dim SceneryProperty As JsonElement
                        _ContextScenery = Root.TryGetProperty("scenery", SceneryProperty) AndAlso SceneryProperty.ValueKind = JsonValueKind.True
                        ' The time is taken only when the flag is set, so _ContextSceneryAt
                        ' otherwise keeps its previous value.
                        If _ContextScenery Then _ContextSceneryAt = DateTime.UtcNow
                        Dim GroundProperty As JsonElement
                        _ContextGround = Root.TryGetProperty("ground", GroundProperty) AndAlso GroundProperty.ValueKind = JsonValueKind.True
                        Dim SrcProperty As JsonElement
                        _ContextSrc = If(Root.TryGetProperty("src", SrcProperty) AndAlso SrcProperty.ValueKind = JsonValueKind.String, SrcProperty.GetString, "")
                        Dim FlagProperty As JsonElement
                        ' FlagProperty is reused; each TryGetProperty overwrites it before it is
                        ' read.
                        _ContextCell = Root.TryGetProperty("cell", FlagProperty) AndAlso FlagProperty.ValueKind = JsonValueKind.True
                        _ContextHeadingRow = Root.TryGetProperty("headingRow", FlagProperty) AndAlso FlagProperty.ValueKind = JsonValueKind.True
                        _ContextHeadingColumn = Root.TryGetProperty("headingColumn", FlagProperty) AndAlso FlagProperty.ValueKind = JsonValueKind.True
                    Case "pasterich"
                        Dim Clip As New HtmlClip() With {.Html = Root.GetProperty("html").GetString, .Text = Root.GetProperty("text").GetString}
                        Dim Mime As String = ""
                        Dim Image() As Byte = DecodedData(Root.GetProperty("image").GetString, Mime)
                        ' An image is attached only when decoding yields at least one byte.
                        If Image IsNot Nothing AndAlso Image.Length > 0 Then Clip.Image = Image : Clip.ImageMime = Mime
                        Dim PasteEventArgs As New HtmlPasteEventArgs(Clip, False)
                        RaiseEvent ClipboardPasting(PasteEventArgs)
                        ' A handler that sets Handled takes over the paste; otherwise the clip's
                        ' HTML and text are sent to the page.
                        If PasteEventArgs.Handled Then Return
                        Send(PasteScript(Clip.Html, Clip.Text, False))
                    Case "alignNotFloated" : RaiseEvent AlignmentNotFloated(Root.GetProperty("side").GetString)
                    Case "pictureDragged" : RaiseEvent PictureDragged(Root.GetProperty("src").GetString, Root.GetProperty("effect").GetString)
                    Case "placed"
                        Dim Placement As TaskCompletionSource(Of Boolean) = Nothing
                        ' Unknown ids are ignored, and TrySetResult keeps a repeated reply for the
                        ' same id from throwing.
                        If Placing.TryGetValue(Root.GetProperty("id").GetString, Placement) Then Placement.TrySetResult(Root.GetProperty("ok").GetBoolean)
                    Case "refused" : RaiseEvent PictureRefused(Root.GetProperty("why").GetString)
                    Case "pasted"
                        Dim PasteMime As String = ""
                        Dim Data() As Byte = DecodedData(Root.GetProperty("address").GetString, PasteMime)
                        ' Empty or undecodable data raises nothing.
                        If Data IsNot Nothing AndAlso Data.Length > 0 Then RaiseEvent PicturePasted(Data, PasteMime)
                    Case "dropped"
                        Dim Paths As New List(Of String)()
                        ' Dropped files arrive as additional objects rather than in the JSON;
                        ' entries without a path are skipped.
                        For Each Dropped As Object In e.AdditionalObjects
                            Dim File_ As CoreWebView2File = TryCast(Dropped, CoreWebView2File)
                            If File_ IsNot Nothing AndAlso Not String.IsNullOrEmpty(File_.Path) Then Paths.Add(File_.Path)
                        Next
                        If Paths.Count > 0 Then RaiseEvent FilesDropped(Paths)
                    Case "scope"
                        Dim Scope_ As New List(Of String)()
                        For Each Item As JsonElement In Root.GetProperty("names").EnumerateArray
                            Scope_.Add(Item.GetString)
                        Next
                        AnswerScope(Root.GetProperty("id").GetString, Scope_, Root.GetProperty("count").GetInt32)
                    Case "key" : PassKey(Root)
                End Select
            End Using
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary> The picker caption a style reads under, mirroring the picker's own rule. </summary>
    Private Function CaptionOf(Selector As String) As String
        ' Example: "p.note.wide" gives element "p" and classes "note wide". Backslashes, which
        ' escape characters in the selector, are removed.
        Dim Dot As Integer = Selector.IndexOf("."c)
        Dim Element As String = If(Dot < 0, Selector, Selector.Substring(0, Dot))
        Dim Classes As String = If(Dot < 0, "", Selector.Substring(Dot + 1).Replace("\", "").Replace("."c, " "c))
        For Each _Style As HtmlStyle In _Styles
            If _Style.Matches(Element, Classes) Then Return _Style.Caption
        Next
        ' When no style matches, the raw selector serves as its own caption.
        Return Selector
    End Function

    ''' <summary> Asks the application which range a paragraph-scope formatting applies to and
    ''' hands the choice back to the page. With nothing handling it the user is asked directly,
    ''' so the box still works unhosted. </summary>
    Private Sub AnswerScope(Id As String, Names As List(Of String), Count As Integer)
        ' Duplicate captions are dropped in first-seen order, so two selectors that read under the
        ' same caption are listed once.
        Dim Captions As New List(Of String)()
        For Each Name As String In Names
            Dim Caption As String = CaptionOf(Name)
            If Not Captions.Contains(Caption) Then Captions.Add(Caption)
        Next
        Dim EventArgs As New HtmlScopeEventArgs(Captions, Count)
        RaiseEvent ScopeAsked(Me, EventArgs)
        ' The prompt appears only when no handler claimed the event.
        If Not EventArgs.Handled Then
            Dim Remember As Boolean = False
            EventArgs.Choice = ScopePrompt.Ask(FindForm, Captions, Count, Remember)
            EventArgs.Remember = Remember
        End If
        ' Style maps to "all", Paragraph to "this", and every other choice to "cancel".
        Dim Command As String = If(EventArgs.Choice = HtmlScopeChoice.Style, "all",
                                If(EventArgs.Choice = HtmlScopeChoice.Paragraph, "this", "cancel"))
        ' Remember is sent as true only for a choice that was not cancelled.
        Send("hb.answerScope(" & Quoted(Id) & "," & Quoted(Command) & "," & Flag(EventArgs.Remember AndAlso EventArgs.Choice <> HtmlScopeChoice.Cancelled) & ");")
        ' Focus goes back to the editor after any prompt.
        FocusEditor()
    End Sub
End Class
