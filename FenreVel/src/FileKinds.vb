Option Strict On

''' <summary>
''' Tells what kind of file a path names, from its extension.
''' </summary>
Public NotInheritable Class FileKinds
    Private Sub New()
    End Sub

    ''' <summary>Scores and sequences: Music, but not recordings.</summary>
    Private Shared ReadOnly Scores As String() = {".mid", ".midi", ".rmi", ".kar"}

    Private Shared ReadOnly Kinds As New Dictionary(Of String, FileKind)(StringComparer.OrdinalIgnoreCase)

    Shared Sub New()
        Dim Lists As New Dictionary(Of FileKind, String) From {
            {FileKind.Application, ".exe .com .bat .cmd .msi .appref-ms .ps1 .vbs"},
            {FileKind.PlainText, ".txt .text .log .ini .cfg .md .nfo"},
            {FileKind.RichText, ".rtf"},
            {FileKind.Web, ".htm .html .xhtml .mht .mhtml"},
            {FileKind.Pictures, ".jpg .jpeg .jfif .png .gif .bmp .tif .tiff .webp .heic .heif .avif .ico .svg"},
            {FileKind.Music, ".mp3 .flac .wav .ogg .oga .opus .m4a .aac .wma .aif .aiff .ape .wv .mka " & String.Join(" ", Scores)},
            {FileKind.Videos, ".mp4 .m4v .mkv .webm .avi .mov .wmv .mpg .mpeg .ts .m2ts .3gp .flv .ogv"},
            {FileKind.Table, ".csv .tsv .tab"},
            {FileKind.Mail, ".eml"},
            {FileKind.Word, ".docx .doc .docm .dotx .odt"},
            {FileKind.Contact, ".vcf .vcard"},
            {FileKind.ServerPage, ".aspx .ascx"},
            {FileKind.Torrent, ".torrent"},
            {FileKind.Spreadsheet, ".xlsx .xlsm .xls .ods"},
            {FileKind.TablePage, ".table"}}
        For Each Entry As KeyValuePair(Of FileKind, String) In Lists
            For Each Extension As String In Entry.Value.Split(" "c)
                Kinds(Extension) = Entry.Key
            Next
        Next
    End Sub

    ''' <summary>The kind of the file or folder; Unknown for an extension not known.</summary>
    ''' <param name="IsFolder">True when the path names a folder, whatever its name.</param>
    Public Shared Function KindOf(ByVal FullPath As String, ByVal IsFolder As Boolean) As FileKind
        If IsFolder Then Return FileKind.Folder
        Dim Kind As FileKind = FileKind.Unknown
        Kinds.TryGetValue(IO.Path.GetExtension(If(FullPath, "")), Kind)
        Return Kind
    End Function

    ''' <summary>Whether the file is recorded sound: Music, but not a score such as MIDI.</summary>
    Public Shared Function IsRecording(ByVal FullPath As String) As Boolean
        Return KindOf(FullPath, False) = FileKind.Music AndAlso
            Not Scores.Contains(IO.Path.GetExtension(FullPath), StringComparer.OrdinalIgnoreCase)
    End Function
End Class
