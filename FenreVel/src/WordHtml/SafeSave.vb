' Saves an edited package so that the target file changes only when the result opens and validates
' no worse than before. Commit drives the sequence: Write builds a temporary zip beside the
' target, Problems validates it against Office 2019 rules, and the list is compared with a
' baseline of the source's own problems. If nothing new appears, MakeBackup copies the original
' when it is being overwritten, and then the temporary file is swapped in. Any failure deletes the
' temporary file and returns a failed WordWriteResult.
Imports System.IO
Imports DocumentFormat.OpenXml.Validation
Imports System.Text.RegularExpressions

Namespace WordHtml
Friend NotInheritable Class SafeSave
    Private Sub New()
    End Sub
    Public Shared Sub Write(source As DocxPackage, output As Dictionary(Of String, Byte()), tempPath As String)
        Using fs As New FileStream(tempPath, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
            Using zip As New IO.Compression.ZipArchive(fs, IO.Compression.ZipArchiveMode.Create)
                For Each name As String In source.Names
                    Dim bytes As Byte() = Nothing
                    ' Parts present in output replace the source bytes, and all other parts are
                    ' copied unchanged, keeping the source's entry order.
                    If Not output.TryGetValue(name, bytes) Then bytes = source.Bytes(name)
                    AddEntry(zip, name, bytes)
                Next
                For Each kv As KeyValuePair(Of String, Byte()) In output
                    ' Parts that exist only in output are appended after the original ones; a
                    ' case-insensitive match against source names keeps them from being written
                    ' twice.
                    If Not source.Names.Contains(kv.Key, StringComparer.OrdinalIgnoreCase) Then
                        AddEntry(zip, kv.Key, kv.Value)
                    End If
                Next
            End Using
        End Using
    End Sub
    Private Shared Sub AddEntry(zip As IO.Compression.ZipArchive, name As String, bytes As Byte())
        Using entryStream As Stream = zip.CreateEntry(name, IO.Compression.CompressionLevel.Optimal).Open()
            entryStream.Write(bytes, 0, bytes.Length)
        End Using
    End Sub
    ''' <summary>
    ''' Any exception while opening or validating becomes one "cannot be opened" entry, so callers
    ''' get a list instead of an exception.
    ''' </summary>
    Public Shared Function Problems(stream As Stream) As List(Of String)
        Dim list As New List(Of String)
        Try
            Using word As DocumentFormat.OpenXml.Packaging.WordprocessingDocument = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Open(stream, False)
                Dim validator As New OpenXmlValidator(DocumentFormat.OpenXml.FileFormatVersions.Office2019)
                For Each e As ValidationErrorInfo In validator.Validate(word)
                    list.Add(e.Description)
                Next
            End Using
        Catch ex As Exception
            list.Add("cannot be opened: " & ex.Message)
        End Try
        Return list
    End Function
    Public Shared Function Problems(path As String) As List(Of String)
        Using stream As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Return Problems(stream)
        End Using
    End Function
    Public Shared Function MakeBackup(path As String, folder As String) As String
        ' Returns "" when there is no backup folder or no file to copy; Commit passes this through
        ' as the backup path.
        If String.IsNullOrEmpty(folder) OrElse Not File.Exists(path) Then Return ""
        Directory.CreateDirectory(folder)
        Dim baseName As String = IO.Path.GetFileNameWithoutExtension(path)
        Dim extension As String = IO.Path.GetExtension(path)
        Dim stamp As DateTime = DateTime.Now
        Dim dest As String = IO.Path.Combine(folder, baseName & " (" & stamp.ToString("yyyyMMdd-HHmmss") & ")" & extension)

        ' Stamps have one-second resolution, so a taken name moves the stamp forward a second at a
        ' time until a free name is found.
        While File.Exists(dest)
            stamp = stamp.AddSeconds(1)
            dest = IO.Path.Combine(folder, baseName & " (" & stamp.ToString("yyyyMMdd-HHmmss") & ")" & extension)
        End While

        File.Copy(path, dest, False)

        ' Prune the folder to the ten newest backups of the same naming
        Try
            Dim allowed As Regex = WordBackups.Pattern(baseName, extension)

            ' Newest files by creation time come first, so Skip(10) leaves only the older matches
            ' for deletion; pruning errors are ignored so the backup path is still returned.
            Dim over As List(Of String) = Directory.GetFiles(folder).Where(
                Function(f) allowed.IsMatch(IO.Path.GetFileName(f))
            ).OrderByDescending(Function(f) File.GetCreationTimeUtc(f)).Skip(10).ToList

            For Each f As String In over
                File.Delete(f)
            Next
        Catch
        End Try

        Return dest
    End Function
    Public Shared Function Commit(source As DocxPackage, output As Dictionary(Of String, Byte()), target As String, backupFolder As String, baseline As HashSet(Of String)) As WordWriteResult
        ' The temporary file sits in the target's own directory, named with "~", the target name
        ' and 8 hex characters of a GUID, so the later replace or move stays inside one directory.
        Dim temp As String = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(target)), "~" & Path.GetFileName(target) & "." & Guid.NewGuid().ToString("N").Substring(0, 8) & ".tmp")
        Try
            Write(source, output, temp)
            '... Use the precomputed baseline snapshot
            If baseline Is Nothing Then baseline = New HashSet(Of String)(Problems(New MemoryStream(source.RawBytes)))
            '... Only trouble the result adds gets caught
            Dim added As List(Of String) = Problems(temp).Where(Function(p) Not baseline.Contains(p)).Distinct.ToList
            If added.Count > 0 Then
                File.Delete(temp)
                Return New WordWriteResult(False, "The new file did not pass the check and was not saved (" & added.Count & " problem" & If(added.Count = 1, "", "s") & "): " & added(0), False, "")
            End If
            '... Back up the original before this save overwrites it (same file over itself)
            Dim backupPath As String = ""
            Dim replacing As Boolean = File.Exists(target)
            ' The backup is made only when the target exists and resolves to the same full path as
            ' the source, compared case-insensitively.
            If replacing AndAlso String.Equals(Path.GetFullPath(target), Path.GetFullPath(source.Path), StringComparison.OrdinalIgnoreCase) Then backupPath = MakeBackup(target, backupFolder)
            If replacing Then
                ' Atomically replace the original file (the original is kept if it fails)
                File.Replace(temp, target, Nothing)
            Else
                ' A target that does not exist yet receives the temporary file by a plain move.
                File.Move(temp, target)
            End If
            Return New WordWriteResult(True, "", False, backupPath)
        Catch ex As Exception
            ' Errors during cleanup are ignored so the returned message carries the original
            ' failure.
            Try
                If File.Exists(temp) Then File.Delete(temp)
            Catch
            End Try
            Return New WordWriteResult(False, "Saving failed and the original was left as it was: " & ex.Message, False, "")
        End Try
    End Function


End Class
End Namespace
