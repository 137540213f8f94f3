Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography

' Inspects the archive in full before we unpack it. Unpacks into a
' folder of our choosing, every file laid inside it under the path the
' list wrote, refusing any that would break out. While it unpacks it
' meets each length and each SHA-256 the list wrote, and each file gets
' the write time the list gives it
Public NotInheritable Class ZipVetting

    Private Sub New()
    End Sub

    Public Shared Function Inspect(ByVal ZipPath As String,
        ByVal Component As ListedComponent) As String
        ' A description of what is unsafe in the zip that holds what the
        ' component holds, or "" when it is well made and fits its list.
        ' Never throws.
        Try
            ' The names and lengths from the list, laid out by name so
            ' each found in the zip can meet its entry
            Dim Files As New Dictionary(Of String, ListedFile)(StringComparer.Ordinal)
            ' A path listed twice keeps its last entry and counts once.
            For Each File As ListedFile In Component.Files
                Files(File.Path) = File
            Next
            Using Pack As ZipArchive = ZipFile.OpenRead(ZipPath)
                ' The same names in the zip as in the list, no less, no
                ' more
                If Pack.Entries.Count <> Files.Count Then
                    Return Component.Name & " holds " & Pack.Entries.Count &
                        " entries and the list says " & Files.Count
                End If
                Dim Named As New HashSet(Of String)(StringComparer.Ordinal)
                For Each Entry As ZipArchiveEntry In Pack.Entries
                    Dim Path As String = Entry.FullName
                    ' Zip folder entries end in a slash; none is accepted, so every entry is a
                    ' file.
                    If Path.EndsWith("/", StringComparison.Ordinal) Then
                        Return "a folder entry, " & Path
                    End If
                    ' Any answer other than "" is the reason this path is refused.
                    Dim Bad As String = ComponentList.Unsafe(Path)
                    If Bad <> "" Then Return Bad
                    Dim Wanted As ListedFile = Nothing
                    If Not Files.TryGetValue(Path, Wanted) Then
                        Return Path & ", which the list does not name for " & Component.Name
                    End If
                    If Not Named.Add(Path) Then
                        Return Path & " twice"
                    End If
                    ' The length set down, so what we unpack is the size
                    ' that was vetted
                    If Entry.Length <> Wanted.Size Then
                        Return Path & " is " & Entry.Length &
                            " bytes and the list says " & Wanted.Size
                    End If
                Next
            End Using
            Return ""
        Catch Ex As InvalidDataException
            Return "the zip for " & Component.Name & " is damaged"
        Catch Ex As Exception
            Return "the zip for " & Component.Name & " could not be read: " &
                Ex.Message
        End Try
    End Function

    Public Shared Function Extract(ByVal ZipPath As String,
        ByVal Component As ListedComponent, ByVal Folder As String) As String
        ' "" when all was unpacked, else why unpacking failed; anything
        ' partly written is the folder to throw away. Never throws.
        ' Unpacks as it is read, counting and taking the hash as it goes,
        ' so the bytes made are the bytes hashed
        Try
            ' Base ends in exactly one separator, so a sibling such as C:\App2\x fails the
            ' prefix test against C:\App\.
            Dim Base As String = Path.GetFullPath(Folder).TrimEnd(
                Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Using Pack As ZipArchive = ZipFile.OpenRead(ZipPath)
                For Each File As ListedFile In Component.Files
                    ' Entries are fetched by exact name, in list order, so only listed files
                    ' are ever unpacked.
                    Dim Entry As ZipArchiveEntry = Pack.GetEntry(File.Path)
                    If Entry Is Nothing Then
                        Return File.Path & " is not in the zip"
                    End If
                    ' GetFullPath resolves any .. segments, so the prefix test sees where the
                    ' file really lands.
                    Dim Dest As String = Path.GetFullPath(File.UnderFolder(Folder))
                    If Not Dest.StartsWith(Base, StringComparison.OrdinalIgnoreCase) Then
                        Return File.Path & " would land outside the folder"
                    End If
                    Directory.CreateDirectory(Path.GetDirectoryName(Dest))
                    Dim Written As Long = 0
                    Using Hasher As IncrementalHash = IncrementalHash.CreateHash(
                        HashAlgorithmName.SHA256)
                        ' CreateNew throws if the file already exists; the Catch below turns
                        ' that into a failure instead of an overwrite.
                        Using Source As Stream = Entry.Open(),
                            Out As New FileStream(Dest, FileMode.CreateNew,
                            FileAccess.Write, FileShare.None, 81920)
                            Dim Bytes(81919) As Byte
                            Do
                                Dim R As Integer = Source.Read(Bytes, 0, Bytes.Length)
                                If R = 0 Then Exit Do
                                Written += R
                                ' The check comes before the write, so no byte past the listed
                                ' size reaches disk.
                                If Written > File.Size Then
                                    Return File.Path & " is bigger than the list says"
                                End If
                                ' Whatever counts is what gets hashed, so a
                                ' stream longer than the declared size does
                                ' not fool us
                                Hasher.AppendData(Bytes, 0, R)
                                Out.Write(Bytes, 0, R)
                            Loop
                        End Using
                        ' A stream that ends early is only caught here, after the loop.
                        If Written <> File.Size Then
                            Return File.Path & " is smaller than the list says"
                        End If
                        ' The computed hex is lowercased, so a listed hash must be lowercase
                        ' to match.
                        If BitConverter.ToString(Hasher.GetHashAndReset()).Replace("-", "").ToLowerInvariant() <>
                            File.Sha256 Then
                            Return File.Path & " does not match its SHA-256 in the list"
                        End If
                    End Using
                    ' Set after the streams close, so the last flush cannot move the write
                    ' time again.
                    IO.File.SetLastWriteTimeUtc(Dest, File.Written)
                Next
            End Using
            Return ""
        Catch Ex As Exception
            Return "unpacking " & Component.Name & " failed: " & Ex.Message
        End Try
    End Function

End Class
