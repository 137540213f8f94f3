' Takes a snapshot of the clipboard as one object holding an HTML fragment, plain text, file-drop
' paths and PNG image bytes. Read fills each part separately, and Any reports whether at least one
' part came back non-empty. When the shared Reader delegate is set, Read and Offered use it and
' never touch the system clipboard. Fragment cuts the descriptive header off the Windows HTML
' clipboard format, leaving only the markup.
Imports System.ComponentModel
Imports System.Diagnostics.CodeAnalysis
Imports System.Windows.Forms.TextDataFormat

''' <summary>
''' The clipboard contents as WysiwygEditor reads them.
''' </summary>
Public NotInheritable Class HtmlClip

    Public Property Html As String = ""

    Public Property Text As String = ""

    Public Property Image As Byte()

    Public Property ImageMime As String = ""

    Public ReadOnly Property Files As New List(Of String)

    Public ReadOnly Property Any As Boolean
        Get
            ' An image counts only when it has bytes, so an empty array is treated the same as no
            ' image.
            Return Html <> "" OrElse Text <> "" OrElse (Image IsNot Nothing AndAlso Image.Length > 0) OrElse Files.Count > 0
        End Get
    End Property

    Public Shared Property Reader As Func(Of HtmlClip) = Nothing

    Public Shared Function Read() As HtmlClip
        If Reader IsNot Nothing Then Return Reader.Invoke()

        Dim Clip As New HtmlClip
        ' Each format has its own Try with an empty Catch, so if one read throws, that part keeps
        ' its default and the other formats are still read.
        Try
            If Clipboard.ContainsText(TextDataFormat.Html) Then Clip.Html = Fragment(Clipboard.GetText(TextDataFormat.Html))
        Catch ex As Exception
        End Try
        Try
            If Clipboard.ContainsText(UnicodeText) Then Clip.Text = Clipboard.GetText(UnicodeText)
        Catch ex As Exception
        End Try
        Try
            If Clipboard.ContainsFileDropList() Then
                For Each File As String In Clipboard.GetFileDropList()
                    Clip.Files.Add(File)
                Next
            End If
        Catch ex As Exception
        End Try
        Try
            If Clipboard.ContainsImage() Then
                ' The raw "PNG" stream is used when the clipboard offers it; otherwise GetImage is
                ' called and the bitmap is re-encoded as PNG.
                Dim Ms As System.IO.MemoryStream = TryCast(Clipboard.GetData("PNG"), System.IO.MemoryStream)
                If Ms IsNot Nothing AndAlso Ms.Length > 0 Then
                    Clip.Image = Ms.ToArray()
                Else
                    Using Img = Clipboard.GetImage()
                        If Img IsNot Nothing Then
                            Using Out As New System.IO.MemoryStream
                                Img.Save(Out, System.Drawing.Imaging.ImageFormat.Png)
                                Clip.Image = Out.ToArray()
                            End Using
                        End If
                    End Using
                End If
                ' Both paths produce PNG bytes, and ImageMime is set only when some bytes were
                ' actually obtained.
                If Clip.Image IsNot Nothing Then Clip.ImageMime = "image/png"
            End If
        Catch ex As Exception
        End Try
        Return Clip
    End Function

    Public Shared Function Offered() As Boolean
        ' With a Reader set, this builds a full clip just to test Any. Without one, any text,
        ' image or file list counts, and a clipboard exception reports False.
        If Reader IsNot Nothing Then Return Reader.Invoke().Any
        Try
            Return Clipboard.ContainsText() OrElse Clipboard.ContainsImage() OrElse Clipboard.ContainsFileDropList()
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function Fragment(Format As String) As String
        'EXTRACTS THE HTML BITS FROM THE CLIPBOARD'S HTML FORMAT, WHICH BEGINS WITH VARIOUS SEMANTIC STUFFS.
        If String.IsNullOrEmpty(Format) Then Return ""
        Dim BeginMark As String = "<!--StartFragment-->"
        ' For example, "Version:0.9 ... <!--StartFragment--><b>x</b><!--EndFragment-->" yields
        ' "<b>x</b>". If the end marker is missing, everything after the start marker is kept.
        Dim Start As Integer = Format.IndexOf(BeginMark, StringComparison.OrdinalIgnoreCase)
        If Start >= 0 Then
            Start += BeginMark.Length
            Dim Finish As Integer = Format.IndexOf("<!--EndFragment-->", Start, StringComparison.OrdinalIgnoreCase)
            Return If(Finish >= 0, Format.Substring(Start, Finish - Start), Format.Substring(Start)).Trim()
        Else
            ' If no "<" is present, the result is "".
            Start = Format.IndexOf("<"c) 'FORMATS WITHOUT THE STANDARD FRAGMENT COMMENTS STILL NEED THE SEMANTIC PREFIX STRIPPED
            Return If(Start >= 0, Format.Substring(Start), "").Trim()
        End If
    End Function

End Class
