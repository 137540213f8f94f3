Imports System.IO

''' <summary>
''' What kind of file a path is, read from its extension alone, so it is quick and never touches
''' the file. A folder is always a Folder; an extension not listed is Unknown.
''' </summary>
Public NotInheritable Class FileKinds

    Private Sub New()
    End Sub

    Private Shared ReadOnly ByExtension As Dictionary(Of String, FileKind) = Listed()

    Private Shared Function Listed() As Dictionary(Of String, FileKind)
        Dim Made As New Dictionary(Of String, FileKind)(StringComparer.OrdinalIgnoreCase)
        Dim Add = Sub(Kind As FileKind, Extensions As String)
                      For Each One As String In Extensions.Split(" "c)
                          Made("." & One) = Kind
                      Next
                  End Sub
        Add(FileKind.Application, "exe com msi appx msix appref-ms")
        Add(FileKind.Script, "bat cmd ps1 vbs vbe js wsf psm1 sh")
        Add(FileKind.PlainText, "txt text log ini md markdown nfo srt lrc")
        Add(FileKind.Markup, "rtf")
        Add(FileKind.Web, "htm html xhtml mht mhtml")
        Add(FileKind.Pictures, "jpg jpeg jpe jfif png gif bmp dib tif tiff ico webp heic heif avif")
        Add(FileKind.Music, "mp3 flac wav wave ogg oga opus m4a aac wma aif aiff wv ape mka mid midi rmi")
        Add(FileKind.Videos, "mp4 m4v mkv webm avi mov wmv mpg mpeg mpe ts m2ts mts flv 3gp ogv vob")
        Add(FileKind.Table, "csv tsv tab")
        Add(FileKind.Spreadsheet, "xlsx xlsm xls ods")
        Add(FileKind.Word, "docx docm doc dotx odt")
        Add(FileKind.Mail, "eml msg")
        Add(FileKind.Contact, "vcf vcard")
        Add(FileKind.ServerPage, "aspx ascx master")
        Add(FileKind.Torrent, "torrent")
        Add(FileKind.TablePage, "table")
        Return Made
    End Function

    ''' <summary>The kind of file FullPath is; IsFolder says the path is a folder.</summary>
    Public Shared Function KindOf(FullPath As String, IsFolder As Boolean) As FileKind
        If IsFolder Then Return FileKind.Folder
        Dim Kind As FileKind = FileKind.Unknown
        If String.IsNullOrEmpty(FullPath) Then Return Kind
        Try
            ByExtension.TryGetValue(Path.GetExtension(FullPath), Kind)
        Catch ex As ArgumentException
            ' A path with characters no path may hold has no kind.
        End Try
        Return Kind
    End Function

    ''' <summary>Whether FullPath is a sound recording, to be played or tagged as one.</summary>
    Public Shared Function IsRecording(FullPath As String) As Boolean
        Return KindOf(FullPath, False) = FileKind.Music
    End Function

End Class
