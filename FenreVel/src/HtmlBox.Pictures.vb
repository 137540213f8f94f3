Imports System.Text.Json

''' <summary>
''' An HtmlBox is an editing box that holds formatted text using HTML
''' </summary>
Partial Public Class HtmlBox
    Inherits UserControl

    ''' <summary>
    ''' Reload broken images from the cache, whose URLs match the given names
    ''' </summary>
    ''' <returns>The number of images that were inserted</returns>
    ''' <param name="Names">Names to reload, or null for all broken images</param>
    Public Async Function ReloadPicturesAsync(Names As IEnumerable(Of String)) As Task(Of Integer)
        Try
            ' Browser calls wait for Ready, since CoreWebView2 is Nothing until the browser
            ' has initialized.
            Await Ready.Task
            ' Nothing is sent as "" to mean every broken image. An empty collection is sent as
            ' "[]" instead, so the two are not interchangeable.
            Dim N As String = If(Names Is Nothing, "", JsonSerializer.Serialize(Names.ToArray()))
            Dim Count As String = Await Browser.CoreWebView2.ExecuteScriptAsync("hb.reloadPictures(" & Quoted(N) & ");")
            Dim Result As Integer = 0
            ' ExecuteScriptAsync returns the script result as JSON, so a string count arrives
            ' wrapped in quotes and a number arrives bare. Trimming quotes lets both parse.
            ' Unparseable or null text leaves 0.
            Int32.TryParse(If(Count, "").Trim(""""c), Result)
            Return Result
        Catch
            ' Any failure reports 0, the same as finding no matches.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Change the name of any matching file in the current document and rewire the link to it
    ''' </summary>
    ''' <returns>The number of links that were changed</returns>
    ''' <param name="OldName">The existing name to match, not containing any path</param>
    ''' <param name="NewName">The new name of the file, not containing any path</param>
    Public Async Function RenameFileAsync(OldName As String, NewName As String) As Task(Of Integer)
        If _Support <> TextSupport.Formatted Then Return 0
        Try
            Await Ready.Task
            Dim Count As String = Await Browser.CoreWebView2.ExecuteScriptAsync("hb.renameFile(" & Quoted(OldName) & "," & Quoted(NewName) & ");")
            Dim Result As Integer = 0
            Int32.TryParse(If(Count, "").Trim(""""c), Result)
            Return Result
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Remove any picture with the given Src from the current document and recover its width in the layout to the nearest available space
    ''' </summary>
    ''' <param name="Src">The image to remove. This must match a picture's source exactly</param>
    ''' <returns>The number of images that were removed</returns>
    Public Async Function RemovePictureAsync(Src As String) As Task(Of Integer)
        ' Unlike renaming, removal is also refused while the box is locked.
        If _Support <> TextSupport.Formatted OrElse _Locked Then Return 0
        Try
            Await Ready.Task
            Dim Count As String = Await Browser.CoreWebView2.ExecuteScriptAsync("hb.removePicture(" & Quoted(Src) & ");")
            Dim Result As Integer = 0
            Int32.TryParse(If(Count, "").Trim(""""c), Result)
            Return Result
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Maybe paste HTML, text, or both into the browser
    ''' </summary>
    ''' <param name="Html">The HTML to paste</param>
    ''' <param name="Text">Text to paste if the HTML is formatted and an image could not be pasted, or if the HTML is not formatted</param>
    ''' <param name="OnGround">If this is false, then the paste is refused if the picture's width exceeds the available space on the whiteboard</param>
    ''' <returns>true if the paste was successful, false otherwise</returns>
    Public Async Function PasteMarkupAsync(Html As String, Text As String, OnGround As Boolean) As Task(Of Boolean)
        If _Support <> TextSupport.Formatted OrElse _Locked Then Return False
        ' Whitespace-only HTML is ignored unless there is text, and whitespace text is still
        ' pasted.
        If String.IsNullOrWhiteSpace(Html) AndAlso String.IsNullOrEmpty(Text) Then Return False
        Try
            Await Ready.Task
            Dim Result As String = Await Browser.CoreWebView2.ExecuteScriptAsync(PasteScript(Html, Text, OnGround))
            ' The result is JSON text, so this matches the quoted string returned by the
            ' script.
            Return Result IsNot Nothing AndAlso Result.Contains("pasted")
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Use <see cref="PasteMarkupAsync"/> to put the clip's HTML and text on the ground
    ''' </summary>
    Private Async Sub PasteOnTheGround()
        Try
            Dim Clip As HtmlClip = HtmlClip.Read
            If Not Clip.Any Then Exit Sub
            Dim Args As New HtmlPasteEventArgs(Clip, True)
            RaiseEvent ClipboardPasting(Args)
            ' A ClipboardPasting handler can take over the paste by setting Handled.
            If Args.Handled Then Exit Sub
            ' HTML or text always wins over an image, and the image is inserted only when both
            ' are empty.
            If Clip.Html <> "" OrElse Clip.Text <> "" Then
                Await PasteMarkupAsync(Clip.Html, Clip.Text, True)
            ElseIf Clip.Image IsNot Nothing AndAlso Clip.Image.Length > 0 Then
                Await InsertPictureAsync(Clip.Image, Clip.ImageMime, Nothing, "", False, True)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Save a picture to disk after prompting for a destination
    ''' </summary>
    Private Async Sub SaveImageAs(Address As String)
        Try
            Dim Name As String = HtmlPictureInfo.FileNameOf(Address)
            If Name = "" Then
                Dim Mime As String = ""
                If Address.StartsWith("data:", StringComparison.OrdinalIgnoreCase) Then
                    Dim Comma As Integer = Address.IndexOf(","c)
                    ' "data:image/png;base64,..." has its comma at 21, so Substring(5, 16)
                    ' gives "image/png;base64" and the split keeps "image/png". A comma at 5
                    ' ("data:,") leaves Mime empty.
                    If Comma > 5 Then Mime = Address.Substring(5, Comma - 5).Split(";"c)(0)
                End If
                Name = "Picture" & ExtensionOf(Mime)
            End If
            Dim Extension As String = System.IO.Path.GetExtension(Name)
            Dim Destination As String = ""
            Using Dialog As New SaveFileDialog()
                Dialog.Title = "Save image as"
                Dialog.FileName = Name
                Dialog.DefaultExt = Extension.TrimStart("."c)
                ' Extension ".png" gives "PNG image (*.png)|*.png|All files (*.*)|*.*". With
                ' no extension only All files is offered.
                Dialog.Filter = If(Extension = "", "", $"{Extension.TrimStart("."c).ToUpperInvariant()} image (*{Extension})|*{Extension}|") & "All files (*.*)|*.*"
                Dialog.OverwritePrompt = True
                Dialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyPictures)
                If Dialog.ShowDialog(FindForm()) <> DialogResult.OK Then Exit Sub
                Destination = Dialog.FileName
            End Using
            Dim OldCursor As Cursor = Cursor
            Dim Success As Boolean
            Try
                Cursor = Cursors.WaitCursor
                Success = Await SavePictureAsync(Address, Destination)
            Finally
                ' The cursor is restored even when saving throws.
                Cursor = OldCursor
            End Try
            If Not Success Then MessageBox.Show(FindForm, "That image could not be saved.", "Save image as", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Catch
            'Minor issue; don't bother the user
        End Try
    End Sub

    ''' <summary>
    ''' Puts a new element of the given tag on the ground, as the ground's Insert menu offers: an
    ''' empty block or a two by two table, or a picture chosen from a file.
    ''' </summary>
    Private Async Sub InsertOnTheGround(Tag As String)
        Try
            If Tag = "img" Then
                Using Dialog As New OpenFileDialog()
                    Dialog.Title = "Insert image"
                    Dialog.Filter = "Pictures|*.png;*.jpg;*.jpeg;*.gif;*.webp;*.bmp;*.svg;*.ico|All files (*.*)|*.*"
                    If Dialog.ShowDialog(FindForm()) <> DialogResult.OK Then Exit Sub
                    Await InsertPictureAsync(System.IO.File.ReadAllBytes(Dialog.FileName), ContentTypeOf(Dialog.FileName), Nothing, "", False, True)
                End Using
            ElseIf Tag = "table" Then
                Await PasteMarkupAsync("<table><tr><td><br></td><td><br></td></tr><tr><td><br></td><td><br></td></tr></table>", "", True)
            Else
                Await PasteMarkupAsync("<" & Tag & "><br></" & Tag & ">", "", True)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Hands a missing picture to the host, which picks the file that replaces it.
    ''' </summary>
    Private Sub ReplaceMissingPicture(Src As String)
        RaiseEvent PictureReplacing(Src)
    End Sub

    ''' <summary>
    ''' Sets the alignment (Left, Center or Right) of the picture under the context click.
    ''' </summary>
    Private Async Sub AlignPicture(Side As String)
        Try
            Dim Json As String = Await Ask("hb.pictureInfo()")
            If Json = "" Then Exit Sub
            Dim Info As HtmlPictureInfo = HtmlPictureInfo.FromJson(Json)
            Info.Align = Side
            Send("hb.setPictureInfo(" & Quoted(Info.ToJson()) & ");")
        Catch
        End Try
    End Sub

End Class
