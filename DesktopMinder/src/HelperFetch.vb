Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Threading
Imports FenreVel

''' <summary>
''' Downloads an approved binary and puts it on the shelf
'''
''' DesktopMinder's core does not ship the binaries or their plugins,
'''but it knows where they live, and where to look should they not be there.
''' This brings what the app renders
'''or queries with: ffmpeg, ffprobe, mkvpropedit, mkvmerge, and so forth.
''' It downloads a zip and not an exe. It can also download safely to the right place
'''Nothing downloaded through this is handed to anything until it has been measured against the hash list its source publishes along with the download.
''' </summary>
Public NotInheritable Class HelperFetch
    Private Sub New()
    End Sub
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''' Properties                                                                 ''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Where the zip comes from
    Public Shared Property Source As String = "https://github.com/BtbN/FFmpeg-Builds/releases/download/latest/"
    'In essence, when downloading from a site, you need both the download
    'and the hash. The hash list is a filename and the hash of that file,
    'one pair per entry.
    Public Const HashList As String = "checksums.sha256"
    ''' <summary>
    '''  This is where the zips are downloaded from
    ''' </summary>
    Friend Shared ReadOnly Web As HttpClient = HelperFetch.Made()
    '''<summary> Which zip to take for this PC: windows, 64 bit, and for no
    '''particular color of GPU. It is a guess for arm64 </summary>
    Public Shared Function ZipName() As String
        Dim Flavor As String =
            If(RuntimeInformation.OSArchitecture = Architecture.Arm64, "winarm64", "win64")
        ' On an Arm64 machine this gives "ffmpeg-master-latest-winarm64-gpl-shared.zip"; every
        ' other architecture gets the win64 name.
        Return "ffmpeg-master-latest-" & Flavor & "-gpl-shared.zip"
    End Function
    ''' <summary>
    ''' This is the client the downloader uses. It gets a User-Agent, because sites get rude with none. The timeout
    ''' is infinite, as these files can take time to download
    ''' </summary>
    Private Shared Function Made() As HttpClient
        ' With no timeout, only the Cancel token can end a stalled download.
        Dim Client As New HttpClient With {
            .Timeout = Timeout.InfiniteTimeSpan
            }
        Client.DefaultRequestHeaders.UserAgent.ParseAdd("DesktopMinder/1.0")
        Return Client
    End Function
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' A site that is on this computer
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''' <summary>
    ''' Whether the source is on this very machine (for testing); we skip the web
    ''' then, as the files there were published by this person anyway.
    ''' </summary>
    Private Shared Function Local() As Boolean
        ' Source can be changed at any time, so this is worked out again on each call.
        Return HelperFetch.IsLocal(HelperFetch.Source)
    End Function
    ''' <summary>
    ''' Whether a site is a folder on this computer
    ''' </summary>
    Friend Shared Function IsLocal(ByVal Site As String) As Boolean
        Try
            Return Not String.IsNullOrEmpty(Site) AndAlso Directory.Exists(Site)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    '''  Whether we download from a folder or a site, we now have a Task to take care of it
    '''Only the Task itself knows whether making the source works during the process. This then captures the
    ''' same and disposes the stream if the download is fine or we break out with a cancel.
    ''' Visuals are handled elsewhere.
    ''' </summary>
    Private Shared Function DownloadAsync(ByVal Zip As String, ByVal Target As String, ByVal Say As Action(Of String),
                                          ByVal Cancel As System.Threading.CancellationToken) As Task(Of String)
        Return DownloadAsync(HelperFetch.Source, Zip, Target, Say, Cancel, "Downloading " & Zip)
    End Function
#Region "Sizes"
    '''<summary> A size of thing is measured here </summary>
    Private Shared Function Megabytes(ByVal Bytes As Long) As String
        ' 1048576 is 2^20, so 5,767,168 bytes show as "5.5 MB", with the current culture's decimal
        ' separator.
        Return (Bytes / 1048576.0).ToString("0.#", System.Globalization.CultureInfo.CurrentCulture) & " MB"
    End Function
#End Region

#Region "Vetting"
    ''' <summary>
    ''' The only things in an MkvToolNix zip are mkvpropedit and mkvmerge, whereas the FFMpeg zip comes with tons
    '''more to open. So we see if the zip is sane
    ''' </summary>
    Public Shared Function Vet(ByVal ZipPath As String) As String
        ' More than 4000 entries causes the zip to be refused.
        Return Vet(ZipPath, 4000, "an ffmpeg build")
    End Function
    ''' <summary> Vets a zip against a given most count of entries and a name for whose build it is </summary>
    Friend Shared Function Vet(ByVal ZipPath As String, ByVal Most As Integer, ByVal Whose As String) As String
        Try
            Using Archive As ZipArchive = ZipFile.OpenRead(ZipPath)
                ' An empty zip is refused.
                If Archive.Entries.Count = 0 Then Return "nothing at all"
                If Archive.Entries.Count > Most Then Return "far more files than " & Whose & " has"

                For Each Entry As ZipArchiveEntry In Archive.Entries
                    Dim EntryName As String = Entry.FullName
                    ' Folder entries end in "/", which is dropped so Unsafe sees the plain name.
                    If EntryName.EndsWith("/", StringComparison.Ordinal) Then EntryName = EntryName.Substring(0, EntryName.Length - 1)

                    Dim Reason As String = ZipEntryNames.Unsafe(EntryName)
                    ' The first unsafe entry rejects the whole zip, and nothing is extracted.
                    If Not Reason = "" Then Return Reason
                Next
            End Using
            Return ""
        Catch ex As InvalidDataException
            ' A corrupt or truncated archive raises InvalidDataException.
            Return "a damaged zip"
        Catch ex As Exception
            Return "a zip that could not be read (" & ex.Message & ")"
        End Try
    End Function

#End Region

#Region "Unpacking"
    ''' <summary>Unpacks the zip's bin folder into Folder, refusing any entry that would land outside it</summary>
    Private Shared Function Unpack(ByVal ZipPath As String, ByVal Folder As String, ByVal Exe As String) As String
        Try
            Directory.CreateDirectory(Folder)
            ' Every file must land inside this root, so no entry can climb out of the folder
            Dim Root As String = Path.GetFullPath(Folder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim Placed As Integer = 0
            ' Find the first folder named bin in the zip and put files there in our folder
            ' it does not matter what version number the extracted dir has, the parent folder of bin
            ' is irrelevant here. Tho it should be a version number
            Using Archive As ZipArchive = ZipFile.OpenRead(ZipPath)
                For Each entry As ZipArchiveEntry In Archive.Entries
                    ' Folder entries are skipped; the folders are created from the file paths
                    ' instead.
                    If entry.FullName.EndsWith("/", StringComparison.Ordinal) Then Continue For
                    Dim Parts() As String = entry.FullName.Split("/"c)
                    ' Only the first segment named bin counts, in any letter case; deeper folders
                    ' under it are kept as subfolders.
                    Dim BinIndex As Integer = Array.FindIndex(Parts, Function(P) String.Equals(P, "bin", StringComparison.OrdinalIgnoreCase))
                    ' Entries with no bin segment are ignored, and so is a file that is itself
                    ' named bin.
                    If BinIndex = -1 OrElse BinIndex = Parts.Length - 1 Then Continue For
                    ' GetFullPath folds any ".." segments before the prefix test below, so an
                    ' entry like "x/bin/../../evil.dll" is caught. Only the path after bin is
                    ' kept: "ffmpeg-7.1/bin/ffmpeg.exe" lands as Folder\ffmpeg.exe.
                    Dim Landing As String = Path.GetFullPath(Path.Combine(Folder, String.Join(Path.DirectorySeparatorChar, Parts.Skip(BinIndex + 1))))
                    If Not Landing.StartsWith(Root, StringComparison.OrdinalIgnoreCase) Then
                        ' Files already extracted by this point sit only in Folder, which the
                        ' caller clears; the existing shelf has not been touched yet.
                        Return "A file in the zip would have landed outside its folder. Nothing was changed."
                    End If
                    Directory.CreateDirectory(Path.GetDirectoryName(Landing))
                    ' A later entry with the same landing path overwrites an earlier one.
                    entry.ExtractToFile(Landing, True)
                    Placed += 1
                Next
            End Using
            ' Placed counts only files found under a bin folder.
            If Placed = 0 Then
                Return "The zip has no bin folder, so there was nothing in it to install. Nothing was changed."
            End If
            ' At this point the binary/exe we need is somewhere in the unzipped bin folder. Find it. If it is not
            ' there, leave with an error
            If Not File.Exists(Path.Combine(Folder, Exe)) Then
                Return "The zip's bin folder has no " & Exe & " in it. Nothing was changed."
            End If
            Return ""
        Catch ex As Exception
            Return "Unpacking failed: " & ex.Message & " Nothing was changed."
        End Try
    End Function
#End Region

#Region "Swap"
    ''' <summary>
    '''     Moving the home folder aside on the way in is for practical reasons: if the new bin folder
    ''' cannot be put in the old one's place, then the old one is put back. Anything
    ''' still running out of Home, or a locked or read-only folder, can stop the swap.
    ''' </summary>
    ''' <param name="Home">The existing binary's shelf</param>
    ''' <param name="Holder">What is holding Home open, named in the error</param>
    ''' <returns> empty string when successful, else why it failed</returns>
    Friend Shared Function Swapped(ByVal Home As String, ByVal Fresh As String,
                                   Optional ByVal Holder As String = "Anything still rendering") As String
        ' Directory.Move fails when the destination exists, so any leftover ".old" from an earlier
        ' run is cleared before Home is moved onto it.
        Dim WayBack As String = Home & ".old"
        Clear(WayBack)

        Try
            ' On a first install there is no Home, and Fresh is simply moved into place.
            If Directory.Exists(Home) Then Directory.Move(Home, WayBack)
            Directory.Move(Fresh, Home)
        Catch ex As Exception
            Try
                ' in case we fail, try giving back the old one
                If Not Directory.Exists(Home) AndAlso Directory.Exists(WayBack) Then Directory.Move(WayBack, Home)
            Catch ex2 As Exception
            End Try
            Return "The new copy could not be put in place: " & ex.Message & " " & Holder &
                   " holds the old one open; try again when it has finished."
        End Try
        ' The old copy is removed only after the new one is in place. Clear ignores failures, so a
        ' locked ".old" can stay behind until the next swap clears it.
        Clear(WayBack)
        Return ""
    End Function
    ''' <summary> A utility to remove any temp folder</summary>
    Friend Shared Sub Clear(ByVal Folder As String)
        Try
            If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
        Catch ex As Exception
            ' EOL attempt no matter whether anything is left locked
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' A class to report back to the caller as to where the fetched item is, or why not
    ''' </summary>
    Public NotInheritable Class Outcome
        ''' <summary>
        ''' Where is it? An empty string is a fail
        ''' </summary>
        Public Property Where As String = ""
        ''' <summary>
        ''' Some measure of why/why not
        ''' </summary>
        Public Property Why As String = ""
        ''' <summary>
        ''' Whether the user pulled the plug or not
        ''' </summary>
        Public Property Stopped As Boolean = False

        ''' <summary>
        ''' It worked when there is a Where and no Why.
        ''' </summary>
        Public ReadOnly Property Worked As Boolean
            Get
                ' Both are needed: a Where alongside a Why still counts as a failure.
                Return Why = "" AndAlso Not Where = ""
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Finds the zip's published SHA-256 in the source's hash list.
    ''' </summary>
    Private Shared Async Function HashOf(ByVal Zip As String, ByVal Cancel As Threading.CancellationToken) As Task(Of String)
        Try
            Dim Checksums As String
            'There is no web in the never never land of local folders and file copies. But we still need
            'to check against the hashlist. Here we do that
            If HelperFetch.Local() Then
                Dim ListPath As String = Path.Combine(HelperFetch.Source, HashList)
                ' A missing local hash list returns no hash, and the caller then refuses the
                ' download.
                If Not File.Exists(ListPath) Then Return ""
                Checksums = Await Task.Run(Function() File.ReadAllText(ListPath), Cancel).ConfigureAwait(False)
            Else
                ' if the input is not local, read the hash list off the site
                Checksums = Await Web.GetStringAsync(HelperFetch.Source & HashList).ConfigureAwait(False)
            End If
            ' Each line is taken as the hash in its first field and the file name in its last
            ' field. The first line naming Zip wins, and its hash is lowercased.
            For Each Line As String In Checksums.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim Fields As String() = Line.Split({" ", vbTab}, StringSplitOptions.RemoveEmptyEntries)
                If Fields.Length >= 2 AndAlso
                   String.Equals(Fields(Fields.Length - 1), Zip, StringComparison.OrdinalIgnoreCase) Then Return Fields(0).Trim().ToLowerInvariant()
            Next
        Catch ex As OperationCanceledException
            ' Cancellation is passed on so the caller can report Stopped. Any other failure falls
            ' through to an empty hash, which also refuses the download.
            Throw
        Catch ex As Exception
        End Try
        Return ""
    End Function

#Region "Download"
    '''<summary>Internal because a fake source must be able to publish more than the ffmpeg zip<para/>
    ''' As well, the DownloadAsync was first ported from a UI-based download basis, where the act of
    '''downloading and naming the action at hand were tightly coupled. Now Say is only used to announce the proper size</summary>
    Friend Shared Async Function DownloadAsync(ByVal Site As String, ByVal Zip As String, ByVal Target As String,
                                               ByVal Say As Action(Of String), ByVal Cancel As System.Threading.CancellationToken,
                                               ByVal Heading As String) As Task(Of String)
        Try
            ' Recheck for a local website just in case
            If HelperFetch.IsLocal(Site) Then
                ' Forward slashes in Zip are mapped to this machine's separator, so a
                ' site-relative name works as a local path.
                Dim Direct As String = Path.Combine(Site, Zip.Replace("/"c, Path.DirectorySeparatorChar))
                If Not File.Exists(Direct) Then Return "The site has no " & Zip & "."
                ' An existing Target is overwritten.
                File.Copy(Direct, Target, True)
                Return ""
            End If
            ' Otherwise download from the site in an express, forward progressing fetch
            Using Response As HttpResponseMessage = Await Web.GetAsync(Site & Zip, HttpCompletionOption.ResponseHeadersRead, Cancel).ConfigureAwait(False)
                ' We have a response but if the site cannot honor it, we should stop immediately
                If Not Response.IsSuccessStatusCode Then
                    Return "The site answered " & CInt(Response.StatusCode) & " for " & Zip &
                           ". It may have moved what it publishes; nothing was changed."
                End If
                ' This returns a 0 for lazy fileservers, or accurate (I hope) when there is a header to track progress
                Dim ExpectedSize As Long = If(Response.Content.Headers.ContentLength, 0L)
                Dim Received As Long = 0L
                Dim ShownMb As Long = -1L
                ' We got the ball and we are running with it now
                Using FromSite As Stream = Await Response.Content.ReadAsStreamAsync().ConfigureAwait(False)
                    Using ToFile As New FileStream(Target, FileMode.Create, FileAccess.Write, FileShare.None, 81920, True)
                        Dim Octets(81919) As Byte
                        Do
                            ' A count of 0 means the stream has ended.
                            Dim count As Integer = Await FromSite.ReadAsync(Octets, 0, Octets.Length, Cancel).ConfigureAwait(False)
                            If count = 0 Then Exit Do
                            Await ToFile.WriteAsync(Octets, 0, count, Cancel).ConfigureAwait(False)
                            Received += count
                            ' Only speak up when another whole megabyte has come down
                            Dim MegabytesGotten As Long = Received \ 1048576L
                            If MegabytesGotten = ShownMb Then Continue Do
                            ShownMb = MegabytesGotten
                            Say(Heading & ": " & Megabytes(Received) & If(ExpectedSize > 0, " of " & Megabytes(ExpectedSize), ""))
                        Loop
                    End Using
                End Using
            End Using
            Return ""
        Catch ex As OperationCanceledException
            ' Cancellation is rethrown and not turned into a failure message, so FetchAsync can
            ' report Stopped.
            Throw
        Catch ex As Exception
            Return "The download did not finish: " & ex.Message & " Nothing was changed."
        End Try
    End Function
#End Region

#Region "Sha256Async"
    ''' <summary> Lookup if the already downloaded file's hash matches the site's </summary>
    '''<remarks> Each byte is two hex digits and this is a text digest we take, not the bytes
    ''' </remarks>
    Public Shared Async Function Sha256Async(ByVal FullPath As String, ByVal Cancel As Threading.CancellationToken) As Task(Of String)
        'reads from a disk stream and iterates through the raw bytes, never needing a string representation
        Using FS As New FileStream(FullPath, FileMode.Open, FileAccess.Read, FileShare.Read, 81920, True), SHA As SHA256 = SHA256.Create()
            Dim Octets As Byte() = Await Task.Run(Function() SHA.ComputeHash(FS), Cancel).ConfigureAwait(False)
            ' ToHexString gives uppercase, so the digest is lowercased to match the form HashOf
            ' returns.
            Return FenreVel.Net48.ToHexString(Octets).ToLowerInvariant()
        End Using
    End Function

#End Region

#Region "The def"
    ''' <summary>
    ''' Async Task to gather the fetched thing when found, then query for the hash list, grab the zip, validate, unpack,
    ''' and place. See the HashOf, Vet and Sha256Async methods for more in depth operation
    ''' </summary>
    Public Shared Async Function FetchAsync(ByVal Key As String, ByVal Told As Action(Of String),
                                            ByVal Cancel As Threading.CancellationToken) As Task(Of Outcome)
        ' mkvtoolnix is passed on before the Helpers lookup, so it need not be fetchable there.
        If String.Equals(Key, "mkvtoolnix", StringComparison.OrdinalIgnoreCase) Then Return Await MkvToolFetch.FetchAsync(Told, Cancel).ConfigureAwait(False)

        Dim Pick As Helpers.Helper = Helpers.Named(Key)
        ' A Told of Nothing is replaced with a no-op just after this, so callers may pass no
        ' listener.
        If Pick Is Nothing OrElse Not Pick.Fetchable Then Return New Outcome With {.Why = "There is nothing to fetch for that."}
        ' No one listening is fine too
        Told = If(Told, Sub(Words) Return)
        ' Unzip to here and remove the partial copy
        Dim Staging As String = Path.Combine(Helpers.Shelf, Key & ".fetching")
        ' Need a temporary shelf for the new binary (parallel or adjacent to)
        Dim [New] As String = Path.Combine(Helpers.Shelf, Key & ".new")

        Try
            ' Leftovers from an interrupted earlier fetch are removed so old files cannot mix with
            ' the new ones.
            HelperFetch.Clear(Staging)
            HelperFetch.Clear([New])
            Directory.CreateDirectory(Staging)

            Dim Zip As String = HelperFetch.ZipName()
            Told("Asking the site what it has published...")
            ' The hash list is read before any download, and a zip with no published hash is never
            ' downloaded.
            Dim Hash As String = Await HelperFetch.HashOf(Zip, Cancel).ConfigureAwait(False)
            ' No hash, do not fetch.
            If Hash = "" Then Return New Outcome With {.Why = "The site did not say what " & Zip & " should be. Nothing was downloaded."}
            ' Go get the Zip
            Dim ZipPath As String = Path.Combine(Staging, Zip)
            Dim Download As String = Await HelperFetch.DownloadAsync(Zip, ZipPath, Told, Cancel).ConfigureAwait(False)
            ' A cancel that comes in after DownloadAsync returns still stops here, before anything
            ' on the shelf changes.
            If Cancel.IsCancellationRequested Then Return New Outcome With {.Stopped = True, .Why = "Stopped. Nothing was changed."}
            If Not Download = "" Then Return New Outcome With {.Why = Download}

            ' Now that we have downloaded the zip, validate with the zip hash from the site
            Told("Checking what came down...")
            ' The hash is checked before Vet and Unpack, so an unverified zip is never opened as
            ' an archive.
            Dim ZipHash As String = Await HelperFetch.Sha256Async(ZipPath, Cancel).ConfigureAwait(False)
            ' The zip is good if and only if its sha 256 is the site's
            If Not String.Equals(ZipHash, Hash, StringComparison.OrdinalIgnoreCase) Then
                Return New Outcome With {.Why = "What came down is not what the site says it published (its SHA-256 does not match). It " &
                    "has been thrown away and nothing was changed."}
            End If

            '  Extract the Zip file into the new directory after validating it
            Told("Looking inside...")
            Dim Worried As String = HelperFetch.Vet(ZipPath)
            If Not Worried = "" Then Return New Outcome With {.Why = "The zip was refused whole, because it holds " & Worried & ". Nothing was unpacked."}

            Told("Unpacking...")
            ' Files are unpacked into [New], so Home stays unchanged until the swap.
            Dim Unpacked As String = HelperFetch.Unpack(ZipPath, [New], Pick.Exe)
            If Not Unpacked = "" Then Return New Outcome With {.Why = Unpacked}

            ' Put the new folder where the old one was
            Dim Home As String = Helpers.ShelfFor(Key)
            ' After a successful swap [New] no longer exists, so clearing it in Finally does
            ' nothing.
            Dim SwapError As String = HelperFetch.Swapped(Home, [New])
            If Not SwapError = "" Then Return New Outcome With {.Why = SwapError}

            ' This is necessary as we dropped the new binary onto the shelf and unless we drop the saved
            ' path for this helper, we will go back to square one
            Preferences.HelperPath(Key) = ""
            Helpers.Forget(Key)
            ' The exe is checked again at its final place, after the move.
            Dim Found As String = Path.Combine(Home, Pick.Exe)
            'check one last time for the exe in case anything has gone amiss
            If Not File.Exists(Found) Then
                Return New Outcome With {.Why = "The files were unpacked and " & Pick.Exe & " is not among them."}
            End If
            ' Done: clear the message and say where the new binary is
            Told("")
            ' An Outcome with a Where and no Why is the only one that counts as Worked.
            Return New Outcome With {.Where = Found}

        Catch ex As OperationCanceledException
            ' A cancel raised by any await above lands here as Stopped.
            Return New Outcome With {.Stopped = True, .Why = "Stopped. Nothing was changed."}

        Catch ex As Exception
            Return New Outcome With {.Why = "The fetch could not be finished: " & ex.Message & " Nothing was changed."}

        Finally
            ' Finally also runs on every early Return above, so the staging folder and the
            ' downloaded zip are always deleted, including a verified one.
            HelperFetch.Clear(Staging)
            HelperFetch.Clear([New])
        End Try
    End Function

#End Region

End Class
