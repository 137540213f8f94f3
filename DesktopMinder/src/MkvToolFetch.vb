Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' Fetches MKVToolNix for Settings, Helpers: asks mkvtoolnix.download which Windows release is
''' the latest, downloads its portable archive, measures it against the hash list published
''' beside it, and keeps only mkvpropedit, mkvextract and their licence on the shelf. Nothing is
''' put on the shelf before the hash matches, and a failed fetch leaves the copy there as it was.
''' </summary>
Public NotInheritable Class MkvToolFetch

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Where the Windows releases are published, one folder per version; a folder on this
    ''' computer laid out the same way serves as well (for testing).
    ''' </summary>
    Public Shared Property Source As String = "https://mkvtoolnix.download/windows/releases/"

    ''' <summary>
    ''' The hash list in each release's folder: a SHA-256 and a file name on each line.
    ''' </summary>
    Public Const HashList As String = "sha256sums.txt"

    ''' <summary>
    ''' The files kept out of the archive, wherever they stand in it.
    ''' </summary>
    Private Shared ReadOnly Kept As String() = {MkvToolNix.PropEditExe, MkvToolNix.ExtractExe, "COPYING.txt"}

    ''' <summary>
    ''' The portable archive of a version for this PC, such as "mkvtoolnix-64-bit-95.0.7z".
    ''' </summary>
    Public Shared Function ArchiveName(Version As String) As String
        Return "mkvtoolnix-64-bit-" & Version & ".7z"
    End Function

    ''' <summary>
    ''' The highest version the source lists, or "" when it lists none: the names of its folders
    ''' when it is on this computer, else the links of its page.
    ''' </summary>
    Friend Shared Async Function LatestAsync(Cancel As CancellationToken) As Task(Of String)
        Dim Names As IEnumerable(Of String)
        If HelperFetch.IsLocal(Source) Then
            Names = Directory.GetDirectories(Source).Select(Function(One) Path.GetFileName(One))
        Else
            Using Asked As Net.Http.HttpResponseMessage = Await HelperFetch.Web.GetAsync(Source, Cancel).ConfigureAwait(False)
                If Not Asked.IsSuccessStatusCode Then Return ""
                Dim Page As String = Await Asked.Content.ReadAsStringAsync().ConfigureAwait(False)
                Names = Regex.Matches(Page, "href=""(\d+(?:\.\d+)*)/""").Cast(Of Match)().Select(Function(Hit) Hit.Groups(1).Value)
            End Using
        End If
        ' Versions are compared part by part as numbers, so 95.0 is above 9.10.
        Dim Best As Version = Nothing, BestName As String = ""
        For Each Name As String In Names
            Dim Read As Version = Nothing
            If Not Regex.IsMatch(Name, "^\d+(\.\d+)*$") Then Continue For
            If Not Version.TryParse(If(Name.Contains("."), Name, Name & ".0"), Read) Then Continue For
            If Best Is Nothing OrElse Read > Best Then Best = Read : BestName = Name
        Next
        Return BestName
    End Function

    ''' <summary>
    ''' The SHA-256 the release's hash list gives for Archive, lowercased, or "" when it gives none.
    ''' </summary>
    Private Shared Async Function HashOf(Version As String, Archive As String, Cancel As CancellationToken) As Task(Of String)
        Dim Checksums As String
        If HelperFetch.IsLocal(Source) Then
            Dim HashFile As String = Path.Combine(Source, Version, HashList)
            If Not File.Exists(HashFile) Then Return ""
            Checksums = File.ReadAllText(HashFile)
        Else
            Using Asked As Net.Http.HttpResponseMessage = Await HelperFetch.Web.GetAsync(Source & Version & "/" & HashList, Cancel).ConfigureAwait(False)
                If Not Asked.IsSuccessStatusCode Then Return ""
                Checksums = Await Asked.Content.ReadAsStringAsync().ConfigureAwait(False)
            End Using
        End If
        ' As in HelperFetch: the hash is the first field, the file name the last; a name may be
        ' marked binary with a leading "*".
        For Each Line As String In Checksums.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim Fields As String() = Line.Split({" ", vbTab}, StringSplitOptions.RemoveEmptyEntries)
            If Fields.Length >= 2 AndAlso String.Equals(Fields(Fields.Length - 1).TrimStart("*"c), Archive, StringComparison.OrdinalIgnoreCase) Then
                Return Fields(0).Trim().ToLowerInvariant()
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Takes the kept files out of the archive into Folder, each by its own name, so nothing can
    ''' land outside it. Returns "" or why not.
    ''' </summary>
    Private Shared Function Unpacked(ArchivePath As String, Folder As String) As String
        Try
            Directory.CreateDirectory(Folder)
            Using Archive As SharpCompress.Archives.IArchive = SharpCompress.Archives.ArchiveFactory.OpenArchive(ArchivePath, Nothing)
                ' A .7z is read in one pass, as Archives does.
                Using Reader As SharpCompress.Readers.IReader = Archive.ExtractAllEntries()
                    Do While Reader.MoveToNextEntry()
                        Dim One As SharpCompress.Common.IEntry = Reader.Entry
                        If One.IsDirectory Then Continue Do
                        Dim Name As String = One.Key.Replace("\"c, "/"c).Split("/"c).Last()
                        If Not Kept.Contains(Name, StringComparer.OrdinalIgnoreCase) Then Continue Do
                        Using Data As Stream = Reader.OpenEntryStream(), Landing As New FileStream(Path.Combine(Folder, Name), FileMode.Create, FileAccess.Write)
                            Data.CopyTo(Landing)
                        End Using
                    Loop
                End Using
            End Using
            For Each Needed As String In {MkvToolNix.PropEditExe, MkvToolNix.ExtractExe}
                If Not File.Exists(Path.Combine(Folder, Needed)) Then Return "The archive has no " & Needed & " in it. Nothing was changed."
            Next
            Return ""
        Catch ex As Exception
            Return "Unpacking failed: " & ex.Message & " Nothing was changed."
        End Try
    End Function

    ''' <summary>
    ''' Fetches the latest MKVToolNix onto the shelf, telling Told how it goes; the outcome says
    ''' where mkvpropedit now is, or why it was not fetched.
    ''' </summary>
    Public Shared Async Function FetchAsync(Told As Action(Of String), Cancel As CancellationToken) As Task(Of HelperFetch.Outcome)
        Told = If(Told, Sub(Words) Return)
        Dim Home As String = Helpers.ShelfFor(MkvToolNix.Key)
        Dim Staging As String = Home & ".fetching"
        Dim [New] As String = Home & ".new"
        Try
            HelperFetch.Clear(Staging)
            HelperFetch.Clear([New])
            Directory.CreateDirectory(Staging)

            Told("Asking mkvtoolnix.download what it has published...")
            Dim Version As String = Await LatestAsync(Cancel).ConfigureAwait(False)
            If Version = "" Then Return New HelperFetch.Outcome With {.Why = "The site did not say which MKVToolNix is the latest. Nothing was downloaded."}
            Dim Archive As String = ArchiveName(Version)
            ' The hash list is read before any download, and an archive with no published hash is
            ' never downloaded.
            Dim Hash As String = Await HashOf(Version, Archive, Cancel).ConfigureAwait(False)
            If Hash = "" Then Return New HelperFetch.Outcome With {.Why = "The site did not say what " & Archive & " should be. Nothing was downloaded."}

            Dim ArchivePath As String = Path.Combine(Staging, Archive)
            Dim Download As String = Await HelperFetch.DownloadAsync(Source, Version & "/" & Archive, ArchivePath, Told, Cancel,
                                                                     "Downloading MKVToolNix " & Version).ConfigureAwait(False)
            If Cancel.IsCancellationRequested Then Return New HelperFetch.Outcome With {.Stopped = True, .Why = "Stopped. Nothing was changed."}
            If Download <> "" Then Return New HelperFetch.Outcome With {.Why = Download}

            Told("Checking what came down...")
            Dim ZipHash As String = Await HelperFetch.Sha256Async(ArchivePath, Cancel).ConfigureAwait(False)
            If Not String.Equals(ZipHash, Hash, StringComparison.OrdinalIgnoreCase) Then
                Return New HelperFetch.Outcome With {.Why = "What came down is not what the site says it published (its SHA-256 does not match). It " &
                    "has been thrown away and nothing was changed."}
            End If

            Told("Unpacking mkvpropedit and mkvextract...")
            Dim Why As String = Unpacked(ArchivePath, [New])
            If Why <> "" Then Return New HelperFetch.Outcome With {.Why = Why}
            Why = HelperFetch.Swapped(Home, [New], "Anything still changing a film's tags")
            If Why <> "" Then Return New HelperFetch.Outcome With {.Why = Why}
            MkvToolNix.LookAgain()
            Return New HelperFetch.Outcome With {.Where = Path.Combine(Home, MkvToolNix.PropEditExe)}
        Catch ex As OperationCanceledException
            Return New HelperFetch.Outcome With {.Stopped = True, .Why = "Stopped. Nothing was changed."}
        Catch ex As Exception
            Return New HelperFetch.Outcome With {.Why = "The fetch could not be finished: " & ex.Message & " Nothing was changed."}
        Finally
            HelperFetch.Clear(Staging)
            HelperFetch.Clear([New])
        End Try
    End Function

End Class
