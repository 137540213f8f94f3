Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json

''' <summary>
''' One shared HttpClient serves every request, and the three Latest properties are written by
''' CheckForUpdateAsync and read later by CheckAndInstall, so they always hold whatever the most
''' recent check parsed.
''' </summary>
Public Module UpdateChecker
    Private ReadOnly Client As New HttpClient()

    Public Property LatestVersion As String
    Public Property LatestSetupUrl As String
    Public Property LatestReleaseNotes As String

    ''' <summary>
    ''' Fetches the manifest, asks the user, downloads the installer and its signature, verifies
    ''' them, writes the installer to the temp folder, launches it and ends this process; any
    ''' exception along the way falls into the single catch and is shown as an error box.
    ''' </summary>
    Public Async Sub CheckAndInstall(AppName As String, CurrentVersion As String, Optional Owner As Form = Nothing)
        Try
            ' A False result means the published version is not newer, and no dialog appears.
            If Await CheckForUpdateAsync(AppName, CurrentVersion) Then
                If MessageBox.Show($"A new version of {AppName} is available (v{LatestVersion}).{vbCrLf}{vbCrLf}Release notes: {LatestReleaseNotes}{vbCrLf}{vbCrLf}Download and install now?", $"{AppName} Update", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
                    Dim SetupPath As String = Path.Combine(Path.GetTempPath(),
                        Path.GetFileName(New Uri(LatestSetupUrl).LocalPath))
                    Dim bytes As Byte() = Await Client.GetByteArrayAsync(LatestSetupUrl)
                    ' The installer runs only with its author's signature, from the file beside it.
                    Dim Signature As Byte() = Await Client.GetByteArrayAsync(UpdateSigning.SignatureAddress(New Uri(LatestSetupUrl)))
                    ' The check runs on the bytes in memory before anything is written, so an
                    ' installer that fails it is never saved or started.
                    If Not UpdateSigning.Verify(bytes, Signature, SetupUpdates.PublicKey) Then Throw New CryptographicException("The installer is not signed by its author.")

                    File.WriteAllBytes(SetupPath, bytes)

                    ' UseShellExecute has the shell open the file, so it need not be launched as a
                    ' bare executable.
                    Process.Start(New ProcessStartInfo(SetupPath) With {.UseShellExecute = True})
                    ' Exiting right after the launch keeps this process from holding its files
                    ' open while the installer runs.
                    Environment.Exit(0)
                End If
            End If
        Catch ex As Exception
            ' The same message box covers network, JSON, version-parsing and signature failures.
            MessageBox.Show($"The update for {AppName} could not be installed.{vbCrLf}{vbCrLf}{ex.Message}", $"{AppName} Update", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same check with no UI, reporting any exception (offline, bad JSON, unparsable
    ''' version) as no update; a successful parse still refreshes the Latest properties.
    ''' </summary>
    Public Async Function CheckSilently(AppName As String, CurrentVersion As String) As Task(Of Boolean)
        Try
            Return Await CheckForUpdateAsync(AppName, CurrentVersion)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The manifest name comes from AppName; GetProperty throws if Version, SetupUrl or
    ''' ReleaseNotes is absent, and the Version constructor throws on text such as 2.1-beta, so
    ''' callers must catch.
    ''' </summary>
    Private Async Function CheckForUpdateAsync(AppName As String, CurrentVersion As String) As Task(Of Boolean)
        Dim url As String = $"https://updates.example/Updates/{AppName}.json"
        Dim json As String = Await Client.GetStringAsync(url)

        Using doc As JsonDocument = JsonDocument.Parse(json)
            Dim root As JsonElement = doc.RootElement

            LatestVersion = root.GetProperty("Version").GetString()
            LatestSetupUrl = root.GetProperty("SetupUrl").GetString()
            LatestReleaseNotes = root.GetProperty("ReleaseNotes").GetString()
        End Using

        ' Version compares part by part, so 2.10 beats 2.9, and 1.2.0 counts as newer than 1.2
        ' because a missing part compares as -1.
        Dim Latest As New Version(LatestVersion)
        Dim Current As New Version(CurrentVersion)

        Return Latest > Current
    End Function
End Module
''' <summary>
''' Static helpers for ECDSA P-256 signatures over SHA-256, with keys and signatures passed around
''' as base64 text.
''' </summary>
Public NotInheritable Class UpdateSigning
    Public Const SignatureEnding As String = ".sig"

    Private Sub New()
    End Sub

    Public Shared Function SignatureAddress(Of_ As Uri) As Uri
        If Of_ Is Nothing Then Return Nothing

        Dim AtPath As String = Of_.GetLeftPart(UriPartial.Path) & SignatureEnding

        Dim asUri As Uri = Nothing
        If Uri.TryCreate(AtPath, UriKind.Absolute, asUri) Then Return asUri

        Return Nothing
    End Function

    ''' <summary>
    ''' The key text must decode to exactly 64 bytes, the 32-byte X then 32-byte Y of a P-256 point
    ''' with no prefix or wrapping; any other length or bad base64 yields Nothing.
    ''' </summary>
    Public Shared Function KeyFrom(PublicKey As String) As ECDsa
        Try
            Dim blob() As Byte = Convert.FromBase64String((If(PublicKey, "")).Trim())
            If blob.Length <> 64 Then Return Nothing

            Dim P As New ECParameters()
            P.Curve = ECCurve.NamedCurves.nistP256
            P.Q.X = blob.Take(32).ToArray()
            P.Q.Y = blob.Skip(32).ToArray()

            ' ECDsa.Create is not there under Mono, so the key is BouncyCastle's.
            Return New P256Ecdsa(P)
        Catch ex As Exception

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes X followed by Y in base64, the same layout KeyFrom reads, so PublicKeyText followed
    ''' by KeyFrom gives back the public key.
    ''' </summary>
    Public Shared Function PublicKeyText(Key As ECDsa) As String
        Dim P As ECParameters = Key.ExportParameters(False)

        Return Convert.ToBase64String(P.Q.X.Concat(P.Q.Y).ToArray())
    End Function

    ''' <summary>
    ''' Verify accepts only a signature that decodes to 64 bytes, the fixed r-then-s layout for
    ''' P-256.
    ''' </summary>
    Public Shared Function Sign(Content() As Byte, Key As ECDsa) As String

        Return Convert.ToBase64String(
            Key.SignData(Content, HashAlgorithmName.SHA256))
    End Function

    ''' <summary>
    ''' Every failure returns False instead of throwing: missing content, blank or non-base64 text,
    ''' a wrong length, an unusable key or an error during verification.
    ''' </summary>
    Public Shared Function Verify(Content() As Byte, SignatureText As String,
                                  PublicKey As String) As Boolean
        Try
            ' The Trim below lets a signature file end with a newline.
            If Content Is Nothing OrElse String.IsNullOrWhiteSpace(SignatureText) Then Return False

            Dim signature() As Byte = Convert.FromBase64String(SignatureText.Trim())
            If signature.Length <> 64 Then Return False

            ' The key is built for this one check and disposed when it ends.
            Using Key As ECDsa = KeyFrom(PublicKey)
                If Key Is Nothing Then Return False

                Return Key.VerifyData(Content, signature, HashAlgorithmName.SHA256)
            End Using
        Catch ex As Exception

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Signature files hold base64, so the downloaded bytes are read as ASCII text and passed to
    ''' the text overload.
    ''' </summary>
    Public Shared Function Verify(Content() As Byte, SignatureFile() As Byte,
                                  PublicKey As String) As Boolean
        If SignatureFile Is Nothing Then Return False

        Return Verify(Content, Encoding.ASCII.GetString(SignatureFile), PublicKey)
    End Function
End Class
Public NotInheritable Class AlbumArt
    ''' <summary>
    ''' The order sets priority: a folder with both folder.jpg and cover.png yields cover.png.
    ''' </summary>
    Private Shared ReadOnly Wanted As String() = {
        "cover", "folder", "albumart", "front", "album"}

    Private Shared ReadOnly Pictures As String() = {
        ".jpg", ".jpeg", ".png", ".bmp", ".gif", ".webp", ".tif", ".tiff"}

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Falls back to any picture in the folder, while Named returns only a picture with one of the
    ''' Wanted names.
    ''' </summary>
    Public Shared Function In_(FolderPath As String) As String

        Return Pick(FolderPath, True)
    End Function

    Public Shared Function Named(FolderPath As String) As String

        Return Pick(FolderPath, False)
    End Function

    ''' <summary>
    ''' Prefers an embedded FrontCover picture, otherwise the first embedded one; a missing file, no
    ''' pictures, empty data or any read error gives Nothing.
    ''' </summary>
    Public Shared Function InTags(FullPath As String) As Image
        If String.IsNullOrEmpty(FullPath) Then Return Nothing

        Try
            If Not File.Exists(FullPath) Then Return Nothing

            Using TagFile As TagLib.File = TagLib.File.Create(FullPath)
                Dim Pictures As TagLib.IPicture() = TagFile.Tag.Pictures
                If Pictures Is Nothing OrElse Pictures.Length = 0 Then Return Nothing

                Dim Chosen As TagLib.IPicture =
                    Pictures.FirstOrDefault(Function(P) P.Type = TagLib.PictureType.FrontCover)
                If Chosen Is Nothing Then Chosen = Pictures(0)

                Dim ImageBytes() As Byte = Chosen.Data.Data
                If ImageBytes Is Nothing OrElse ImageBytes.Length = 0 Then Return Nothing

                Using StreamIn As New MemoryStream(ImageBytes)
                    Using Loaded As Image = Image.FromStream(StreamIn)

                        ' Image.FromStream needs its stream kept open while the image lives, so
                        ' the picture is copied into a new Bitmap before the stream and the loaded
                        ' image are disposed.
                        Return New Bitmap(Loaded)
                    End Using
                End Using
            End Using
        Catch ex As Exception

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Every miss gives "" rather than Nothing, errors included.
    ''' </summary>
    Private Shared Function Pick(FolderPath As String, AnyPicture As Boolean) As String
        Try
            If String.IsNullOrWhiteSpace(FolderPath) OrElse Not Directory.Exists(FolderPath) Then Return ""

            ' Only the folder's own files are examined, matched on the lowercased extension, so
            ' Cover.JPG qualifies.
            Dim Picture As New List(Of String)(
                Directory.EnumerateFiles(FolderPath).
                          Where(Function(P) Pictures.Contains(Path.GetExtension(P).ToLowerInvariant())))

            If Picture.Count = 0 Then Return ""

            For Each Name As String In Wanted
                Dim FindWantedName As String = Name
                Dim Match As String = Picture.
                    FirstOrDefault(Function(P) String.Equals(Path.GetFileNameWithoutExtension(P),
                                                             FindWantedName, StringComparison.OrdinalIgnoreCase))
                If Match IsNot Nothing Then Return Match
            Next

            If Not AnyPicture Then Return ""

            ' The fallback is the alphabetically first picture ignoring case, e.g. b.png before
            ' Scan1.jpg.
            Return Picture.OrderBy(Function(P) P, StringComparer.CurrentCultureIgnoreCase).First()
        Catch ex As Exception

            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Stops at the first music file among the folder's own files; subfolders are not searched.
    ''' </summary>
    Public Shared Function HoldsMusic(FolderPath As String) As Boolean

        If String.IsNullOrWhiteSpace(FolderPath) Then Return False

        Try
            If Not Directory.Exists(FolderPath) Then Return False

            For Each FilePath As String In Directory.EnumerateFiles(FolderPath)
                If IsMusic(FilePath) Then Return True
            Next

            Return False
        Catch ex As Exception

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sorted by full path ignoring case; a missing or unreadable folder gives an empty list.
    ''' </summary>
    Public Shared Function MusicIn(FolderPath As String) As List(Of String)
        Try
            If Not Directory.Exists(FolderPath) Then Return New List(Of String)

            Return Directory.EnumerateFiles(FolderPath).
                         Where(Function(P) IsMusic(P)).
                         OrderBy(Function(P) P, StringComparer.CurrentCultureIgnoreCase).
                         ToList()
        Catch ex As Exception

            Return New List(Of String)
        End Try
    End Function

    ''' <summary>
    ''' Descends only when a folder holds no music itself: with Deep 2, a folder holding only CD1
    ''' and CD2 subfolders collects both discs, while a folder with even one track returns just its
    ''' own.
    ''' </summary>
    Public Shared Function MusicUnder(FolderPath As String, Optional Deep As Integer = 2,
                                      Optional Most As Integer = 500) As List(Of String)
        Dim Tracks As List(Of String) = MusicIn(FolderPath)
        If Tracks.Count > 0 OrElse Deep <= 0 OrElse Most <= 0 Then Return Tracks

        Dim Found As New List(Of String)
        Try
            Dim Subfolder As List(Of String) = Directory.EnumerateDirectories(FolderPath).
                OrderBy(Function(P) P,
                        StringComparer.CurrentCultureIgnoreCase).ToList()
            For Each IsSubfolder As String In Subfolder
                Found.AddRange(MusicUnder(IsSubfolder, Deep - 1, Most - Found.Count))

                If Found.Count >= Most Then Exit For
            Next
        Catch ex As Exception
        End Try

        ' For example, 530 collected tracks are cut to the first 500.
        If Found.Count > Most Then Found.RemoveRange(Most, Found.Count - Most)

        Return Found
    End Function

    ''' <summary>
    ''' Classification is left to FileKinds.KindOf, and any exception counts as not music.
    ''' </summary>
    Public Shared Function IsMusic(FullPath As String) As Boolean

        Try
            Return FileKinds.KindOf(FullPath, False) = FileKind.Music
        Catch ex As Exception

            Return False
        End Try
    End Function
End Class
