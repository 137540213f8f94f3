Imports Microsoft.Web.WebView2.Core

Partial Public Class HtmlBox
    Inherits UserControl

    ''' <summary>
    ''' Saves the picture referred to by <paramref name="Address"/> as a file at
    ''' <paramref name="Target"/>. Returns <c>True</c> if the save succeeded.
    ''' </summary>
    Public Async Function SavePictureAsync(Address As String, Target As String) As Task(Of Boolean)
        If String.IsNullOrWhiteSpace(Address) OrElse String.IsNullOrWhiteSpace(Target) Then Return False
        Try

            ' Prefer the picture's local file, if it has one.
            Dim File As String = PictureFile(Address)
            If File <> "" Then
                ' Copying a file onto itself would fail, so when both paths resolve to the same
                ' file (ignoring case) the file is left as it is and counted as saved.
                If Not String.Equals(IO.Path.GetFullPath(File), IO.Path.GetFullPath(Target), StringComparison.OrdinalIgnoreCase) Then
                    IO.File.Copy(File, Target, True)
                End If
                Return True
            End If

            ' Otherwise decode a data: URL, or download a picture from the web.
            If Address.StartsWith("data:", StringComparison.OrdinalIgnoreCase) Then
                Dim Mime As String = ""
                Dim Data() As Byte = DecodedData(Address, Mime)
                If Data Is Nothing Then
                    Dim Header As Integer = Address.IndexOf(","c)
                    ' A data: URL with no comma is malformed. Base64 data that could not be
                    ' decoded must not be written out as text, so both cases fail.
                    If Header < 0 OrElse Address.Substring(0, Header).EndsWith(";base64", StringComparison.OrdinalIgnoreCase) Then Return False
                    ' The payload is taken as percent-encoded text and saved as UTF-8 bytes.
                    Data = System.Text.Encoding.UTF8.GetBytes(Uri.UnescapeDataString(Address.Substring(Header + 1)))
                End If
                IO.File.WriteAllBytes(Target, Data)
                Return True
            End If

            Dim Link As Uri = Nothing
            ' Only http and https addresses are downloaded. Addresses on the virtual host are
            ' never fetched from the network.
            If Uri.TryCreate(Address, UriKind.Absolute, Link) AndAlso
                    (Link.Scheme = Uri.UriSchemeHttp OrElse Link.Scheme = Uri.UriSchemeHttps) AndAlso
                    Not String.Equals(Link.Host, VirtualHost, StringComparison.OrdinalIgnoreCase) Then
                ' A timeout or HTTP error throws, which ends in the Catch and returns False.
                Using Client As New Net.Http.HttpClient() With {.Timeout = TimeSpan.FromSeconds(30)}
                    IO.File.WriteAllBytes(Target, Await Client.GetByteArrayAsync(Link))
                End Using
                Return True
            End If

        Catch
            ' Return false, below.
        End Try

        ' Reached for other schemes, the virtual host, or any exception.
        Return False
    End Function

    ''' <summary>
    ''' Asks the editor for the picture's details, lets the user edit them, and writes
    ''' any change back into the picture.
    ''' </summary>
    Private Async Sub ShowPictureInfo()
        ' This is an Async Sub, so an exception escaping it would not be observed by any caller.
        Try
            Dim Json As String = Await Ask("hb.pictureInfo()")
            If Json = "" Then Exit Sub

            Dim Chosen As HtmlPictureInfo = PictureInfoPrompt.Ask(FindForm(), HtmlPictureInfo.FromJson(Json))
            ' Nothing means no change, so the editor is left untouched.
            If Chosen Is Nothing Then Exit Sub

            Send("hb.setPictureInfo(" & Quoted(Chosen.ToJson()) & ");")
        Catch
            ' Ignore failures; do nothing.
        End Try
    End Sub

    ''' <summary>
    ''' Gets the editor ready for use.
    ''' </summary>
    Private Async Sub Prepare()
        Try

            ' Start the engine with the control's own WebView2 environment, or with
            ' one that a test substitutes.
            Dim Environment As CoreWebView2Environment =
                Await If(EnvironmentSource IsNot Nothing, EnvironmentSource.Invoke(), OwnedEnvironment())
            Await Browser.EnsureCoreWebView2Async(Environment)

            ' Give the editor page only what it needs.
            With Browser.CoreWebView2.Settings
                .AreDevToolsEnabled = False
                .IsStatusBarEnabled = False
                .AreBrowserAcceleratorKeysEnabled = False
                .IsSwipeNavigationEnabled = False
                .IsZoomControlEnabled = False
                .IsPasswordAutosaveEnabled = False
                .IsGeneralAutofillEnabled = False
            End With
            AddHandler Browser.CoreWebView2.WebMessageReceived, AddressOf OnWebMessage
            ' Marking the request handled stops any new window from opening.
            AddHandler Browser.CoreWebView2.NewWindowRequested, Sub(s, e) e.Handled = True
            AddHandler Browser.CoreWebView2.ContextMenuRequested, AddressOf OnContextMenu

            ' Serve the editor's pages and pictures from the virtual host.
            Browser.CoreWebView2.AddWebResourceRequestedFilter("https://doc.htmlbox.norbenia/*", CoreWebView2WebResourceContext.All)
            AddHandler Browser.CoreWebView2.WebResourceRequested, AddressOf OnResourceWanted
            Browser.CoreWebView2.NavigateToString(Page())

        Catch E As Exception
            ' The editor could not start: say why, here, rather than leaving an
            ' unexplained blank panel.
            _StartupError = E.Message
            Notice.Text = "The editor could not start: " & E.Message
            Notice.Visible = True
            Notice.BringToFront()
            ' Anyone awaiting Ready sees the startup failure. TrySetException does nothing if
            ' Ready is already complete.
            Ready.TrySetException(E)
        End Try

    End Sub

    Public Async Function GetSelectedTextAsync() As Task(Of String)
        Return Await Ask("hb.selectedText()")
    End Function

    Public Async Function FindTextAsync() As Task(Of String)
        Return Await Ask("hb.findText()")
    End Function

    Public Async Function FindSelectionAsync() As Task(Of KeyValuePair(Of Integer, Integer))
        Dim R As String = Await Ask("hb.findSelection()")
        ' A reply without exactly two parts, or with parts that fail to parse, gives (0, 0).
        Dim Parts() As String = R.Split(","c)
        Dim X, Y As Integer
        If Parts.Length = 2 Then
            Integer.TryParse(Parts(0), X)
            Integer.TryParse(Parts(1), Y)
        End If
        Return New KeyValuePair(Of Integer, Integer)(X, Y)
    End Function

    Public Async Function FindSeedAsync() As Task(Of String)
        Return Await Ask("hb.findSeed()")
    End Function

    Public Async Function FindSelectAsync(Start As Integer, Length As Integer) As Task(Of Boolean)
        ' The script takes an end position, e.g. Start 5 and Length 3 send findSelect(5,8).
        Dim R As String = Await Ask("hb.findSelect(" & Start & "," & (Start + Length) & ")")
        Return R = "ok"
    End Function

End Class
