Imports System.IO

''' <summary>
''' Names as the lists show them and as they are typed back: a file's extension shown or hidden,
''' an audio, film or picture project folder under the name of the file it makes, a folder that is
''' a document as an item, a plain folder as it is.
''' </summary>
Public NotInheritable Class FileNames

    Private Sub New()
    End Sub

    ''' <summary>True for a folder shown as a folder: not a project folder nor a document kept as a folder.</summary>
    Public Shared Function ShownAsFolder(ByVal FullPath As String, ByVal IsFolder As Boolean) As Boolean
        If Not IsFolder OrElse String.IsNullOrEmpty(FullPath) Then Return False
        If ProjectFolders.IsAudioProjectName(FullPath) OrElse ProjectFolders.IsVideoProjectName(FullPath) OrElse
           ProjectFolders.IsClaimedPictureProject(FullPath) Then Return False
        Return Not Document_Type_Registry.IsDocumentFolder(FullPath)
    End Function

    ''' <summary>True for a project folder whose finished file stands beside it, so the folder is hidden behind the file.</summary>
    Public Shared Function IsShadowedProject(ByVal FolderPath As String) As Boolean
        Return ProjectFolders.IsShadowed(FolderPath, AddressOf File.Exists)
    End Function

    ''' <summary>
    ''' The name shown for Name: a folder shown as a folder as it is, a project by its file's name,
    ''' anything else without its extension unless extensions are shown. "report.txt" shows as
    ''' "report", ".gitignore" as itself.
    ''' </summary>
    Public Shared Function Shown(ByVal Name As String, ByVal AsFolder As Boolean, ByVal WithExtensions As Boolean) As String
        Name = If(Name, "")
        If AsFolder Then Return Name
        If ProjectFolders.IsProjectName(Name) Then Return ProjectFolders.ShownName(Name, WithExtensions)
        If WithExtensions Then Return Name
        Dim Stem As String = Path.GetFileNameWithoutExtension(Name)
        Return If(Stem = "", Name, Stem)
    End Function

    ''' <summary>True where the name shown is not the whole name.</summary>
    Public Shared Function Hides(ByVal Name As String, ByVal AsFolder As Boolean, ByVal WithExtensions As Boolean) As Boolean
        Return Shown(Name, AsFolder, WithExtensions) <> If(Name, "")
    End Function

    ''' <summary>
    ''' The whole name for a Label typed over the name shown: what was hidden is put back, so
    ''' "summary" typed over "report" (report.txt) gives "summary.txt", and "take2" over a project
    ''' "song.wav.edit" gives "take2.wav.edit". A blank label gives "".
    ''' </summary>
    Public Shared Function Typed(ByVal Name As String, ByVal AsFolder As Boolean, ByVal WithExtensions As Boolean, ByVal Label As String) As String
        Dim Said As String = If(Label, "").Trim()
        If Said = "" Then Return ""
        If AsFolder OrElse Not Hides(Name, AsFolder, WithExtensions) Then Return Said
        If ProjectFolders.IsProjectName(Name) Then Return ProjectFolders.TypedName(Name, WithExtensions, Said)
        Dim Extension As String = Path.GetExtension(Name)
        Return If(Said.EndsWith(Extension, StringComparison.OrdinalIgnoreCase), Said, Said & Extension)
    End Function
End Class
