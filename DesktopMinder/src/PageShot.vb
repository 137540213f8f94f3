Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text
Imports System.Text.Json

''' <summary>
''' Renders a webpage off-screen and hands it back as PNG bytes. The page is
''' served from one virtual host, shot.norbenia: the page itself under one name,
''' and files of the given folder by their relative path. Nothing else is
''' answered. The viewport is as wide as asked, up to MostWidth, and as high
''' as asked or, when no height is given, as high as the whole page.
''' </summary>
Public NotInheritable Class PageShot

    ''' <summary>
    ''' The one host the capturer ever serves.
    ''' </summary>
    Private Const Host As String = "shot.norbenia"
    ''' <summary>
    ''' The path the host answers with the page itself.
    ''' </summary>
    Private Const PageName As String = "__page.html"
    ''' <summary>
    ''' The widest a capture may be.
    ''' </summary>
    Public Const MostWidth As Integer = 1350

    ''' <summary>
    ''' Empty on a success; the reason on a failure.
    ''' </summary>
    Public Shared Property LastWhy As String = ""

    Private Sub New()
    End Sub

    Private Shared Function Json(ByVal Value As Object) As String
        Return JsonSerializer.Serialize(Value)
    End Function

    ''' <summary>
    ''' An off-screen window that is never activated, sized to the viewport
    ''' the picture must come back at, holding the renderer.
    ''' </summary>
    Private NotInheritable Class ShotWindow : Inherits Form

        ''' <summary>The renderer, filling the window.</summary>
        Public ReadOnly View As Microsoft.Web.WebView2.WinForms.WebView2 = FenreVel.ShownWhenReady(New Microsoft.Web.WebView2.WinForms.WebView2 With {.Dock = DockStyle.Fill})

        ''' <summary>Borderless, placed far off any monitor, kept out of the taskbar.</summary>
        Public Sub New(ByVal Width As Integer, ByVal Height As Integer)
            FormBorderStyle = FormBorderStyle.None
            StartPosition = FormStartPosition.Manual
            Location = New Point(-32000, -32000)
            ClientSize = New Size(Width, Height)
            ShowInTaskbar = False
            Controls.Add(View)
        End Sub

        ''' <summary>Never takes the focus when shown.</summary>
        Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>A tool window that does not activate.</summary>
        Protected Overrides ReadOnly Property CreateParams As CreateParams
            Get
                Dim Params As CreateParams = MyBase.CreateParams
                Params.ExStyle = Params.ExStyle Or &H8000000 Or &H80
                Return Params
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Render the page to PNG bytes; Nothing on a failure, with the reason in
    ''' LastWhy. With no height given, the page's images and fonts are waited
    ''' for, its full height is measured and the viewport is resized to it.
    ''' With Transparent, the default background is painted clear.
    ''' </summary>
    Public Shared Async Function RenderAsync(ByVal Folder As String, ByVal Html As String, ByVal Width As Integer, ByVal Height As Integer, ByVal Transparent As Boolean) As Task(Of Byte())
        LastWhy = ""
        ' Clamped before any use so the window, both metric overrides and the clip share one
        ' width; for example 2000 becomes 1350 and 0 becomes 16.
        Width = Math.Max(16, Math.Min(Width, MostWidth))
        Dim Window As ShotWindow = Nothing
        Try
            Dim Env As Microsoft.Web.WebView2.Core.CoreWebView2Environment = Await Document_Formatted.SharedEnvironment()
            ' Without a given height, 1200 is only the viewport the page first loads in; the
            ' measured height replaces it before the capture.
            Dim ShotHeight As Integer = If(Height > 0, Height, 1200)
            Window = New ShotWindow(Width, ShotHeight)
            ' From here on, the Finally closes and disposes the window on every path, failures
            ' included.
            Window.Show()
            Await Window.View.EnsureCoreWebView2Async(Env)
            Dim Core As Microsoft.Web.WebView2.Core.CoreWebView2 = Window.View.CoreWebView2
            Dim Page As String = If(Html, "")
            ' Root ends in exactly one separator, so the prefix test in Served cannot admit a
            ' sibling folder that merely starts alike, e.g. C:\Pics2 under C:\Pics. With no
            ' folder, Root stays empty and only the page is served.
            Dim Root As String = If(Folder = "", "", Path.GetFullPath(Folder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar)
            ' The filter and handler are in place before navigating, so even the first request,
            ' for the page itself, is answered here.
            Core.AddWebResourceRequestedFilter("https://" & Host & "/*", Microsoft.Web.WebView2.Core.CoreWebView2WebResourceContext.All)
            AddHandler Core.WebResourceRequested, Sub(Sender, E)
                                                      PageShot.Served(Env, Core, Page, Root, E)
                                                  End Sub
            ' The page lays out and is captured at this override, at one image pixel per CSS
            ' pixel.
            Await Core.CallDevToolsProtocolMethodAsync("Emulation.setDeviceMetricsOverride", Json(New With {.width = Width, .height = ShotHeight, .deviceScaleFactor = 1, .mobile = False}))
            Await Core.CallDevToolsProtocolMethodAsync("Emulation.setScrollbarsHidden", "{""hidden"":true}")
            If Transparent Then Await Core.CallDevToolsProtocolMethodAsync("Emulation.setDefaultBackgroundColorOverride", "{""color"":{""r"":0,""g"":0,""b"":0,""a"":0}}")
            Dim Loaded As New TaskCompletionSource(Of Boolean)
            Dim Finished As EventHandler(Of Microsoft.Web.WebView2.Core.CoreWebView2NavigationCompletedEventArgs) = Sub(Sender, E)
                                                                                                                        Loaded.TrySetResult(E.IsSuccess)
                                                                                                                    End Sub
            AddHandler Core.NavigationCompleted, Finished
            Core.Navigate("https://" & Host & "/" & PageName)
            ' Waits at most 30 seconds; a timeout is reported like a failed navigation.
            Await Task.WhenAny(Loaded.Task, Task.Delay(30000))
            If Not (Loaded.Task.IsCompleted AndAlso Loaded.Task.Result) Then
                LastWhy = "The page did not load."
                Return Nothing
            End If
            ' Wait for every image to decode and the fonts to be ready, then
            ' take the page's full height.
            Dim Settled As String = Await Core.CallDevToolsProtocolMethodAsync("Runtime.evaluate", Json(New With {.expression = "Promise.all(Array.from(document.images).map(function(i){return i.decode().catch(function(){});})).then(function(){return document.fonts.ready;}).then(function(){return Math.max(document.documentElement.scrollHeight, document.body ? document.body.scrollHeight : 0);})", .awaitPromise = True, .returnByValue = True}))
            ' A given height is used as it is, and the measured value is ignored.
            Dim Full As Integer = Height
            If Full <= 0 Then
                ' Stays 1 when the result holds no number, so the clip never gets a zero or
                ' negative height.
                Full = 1
                Using Doc As JsonDocument = JsonDocument.Parse(Settled)
                    Dim ResultElement As JsonElement = Doc.RootElement.GetProperty("result")
                    Dim ValueElement As JsonElement = Nothing
                    If ResultElement.TryGetProperty("value", ValueElement) AndAlso ValueElement.ValueKind = JsonValueKind.Number Then Full = Math.Max(1, ValueElement.GetInt32())
                End Using
                ' The viewport grows to the whole page, so the clip below stays inside it and
                ' captureBeyondViewport can stay False.
                Await Core.CallDevToolsProtocolMethodAsync("Emulation.setDeviceMetricsOverride", Json(New With {.width = Width, .height = Full, .deviceScaleFactor = 1, .mobile = False}))
                ' Gives the page a moment to lay out at its new height before the shot.
                Await Task.Delay(100)
            End If
            Dim Picture As String = Await Core.CallDevToolsProtocolMethodAsync("Page.captureScreenshot", Json(New With {.format = "png", .fromSurface = True, .captureBeyondViewport = False, .clip = New With {.x = 0, .y = 0, .width = Width, .height = Full, .scale = 1}}))
            Using Doc As JsonDocument = JsonDocument.Parse(Picture)
                ' The PNG comes back base64-encoded in "data".
                Return Convert.FromBase64String(Doc.RootElement.GetProperty("data").GetString())
            End Using
        Catch Fail As Exception
            LastWhy = "The page could not be photographed: " & Fail.Message
            Return Nothing
        Finally
            ' An error while closing is swallowed, so it cannot replace the bytes or the LastWhy
            ' already set.
            Try
                If Not Window Is Nothing Then
                    Window.Close()
                    Window.Dispose()
                End If
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Answers one request on the capture host: the page itself, a file
    ''' under the root, or 404.
    ''' </summary>
    Private Shared Sub Served(ByVal Env As Microsoft.Web.WebView2.Core.CoreWebView2Environment, ByVal Core As Microsoft.Web.WebView2.Core.CoreWebView2, ByVal Text As String, ByVal Root As String, ByVal E As Microsoft.Web.WebView2.Core.CoreWebView2WebResourceRequestedEventArgs)
        Try
            Dim Asked As System.Uri = Nothing
            If Not System.Uri.TryCreate(E.Request.Uri, System.UriKind.Absolute, Asked) Then
                E.Response = Env.CreateWebResourceResponse(Nothing, 404, "Not Found", "")
                Return
            End If
            ' Unescaped before both tests, so a link to "a%20b.png" finds the file "a b.png".
            Dim Cleared As String = System.Uri.UnescapeDataString(Asked.AbsolutePath.TrimStart("/"c))
            ' Matched without regard to case, and it takes precedence over any file of the same
            ' name in the folder.
            If String.Equals(Cleared, PageName, StringComparison.OrdinalIgnoreCase) Then
                E.Response = Env.CreateWebResourceResponse(New System.IO.MemoryStream(New System.Text.UTF8Encoding(False).GetBytes(Text)), 200, "OK", "Content-Type: text/html; charset=utf-8")
                Return
            End If
            Dim Full As String = ""
            ' GetFullPath resolves ".." segments, so the prefix test below sees where the path
            ' really lands.
            If Root <> "" Then Full = System.IO.Path.GetFullPath(System.IO.Path.Combine(Root, Cleared.Replace("/"c, System.IO.Path.DirectorySeparatorChar)))
            ' No folder, a path outside Root, or anything that is not an existing file gets a 404;
            ' folders themselves are never listed.
            If Full = "" OrElse Not Full.StartsWith(Root, StringComparison.OrdinalIgnoreCase) OrElse Not System.IO.File.Exists(Full) Then
                E.Response = Env.CreateWebResourceResponse(Nothing, 404, "Not Found", "")
                Return
            End If
            ' The whole file is read into memory for each request.
            E.Response = Env.CreateWebResourceResponse(New System.IO.MemoryStream(System.IO.File.ReadAllBytes(Full)), 200, "OK", "Content-Type: " & ContentTypeOf(Full) & vbCrLf & "Access-Control-Allow-Origin: *")
        Catch Fail As Exception
            ' Any error while answering still answers, with a 404, so the request is not left
            ' pending.
            E.Response = Env.CreateWebResourceResponse(Nothing, 404, "Not Found", "")
        End Try
    End Sub

    ''' <summary>
    ''' The content type of a served file, by its extension.
    ''' </summary>
    Private Shared Function ContentTypeOf(ByVal FullPath As String) As String
        ' Compared in lower case, so ".PNG" matches; unknown extensions go out as
        ' application/octet-stream.
        Select Case Path.GetExtension(FullPath).ToLowerInvariant()
            Case ".png"
                Return "image/png"
            Case ".jpg", ".jpeg"
                Return "image/jpeg"
            Case ".gif"
                Return "image/gif"
            Case ".webp"
                Return "image/webp"
            Case ".bmp"
                Return "image/bmp"
            Case ".svg"
                Return "image/svg+xml"
            Case ".css"
                Return "text/css"
            Case ".woff"
                Return "font/woff"
            Case ".woff2"
                Return "font/woff2"
            Case ".ttf"
                Return "font/ttf"
            Case ".otf"
                Return "font/otf"
            Case Else
                Return "application/octet-stream"
        End Select
    End Function

End Class
