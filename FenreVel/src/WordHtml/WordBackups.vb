Imports System.IO
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace WordHtml
''' <summary>One saved version of a document. FullName is the file's path in the backup
''' store, and Taken is when it was taken.</summary>
Public NotInheritable Class WordBackup
    Public ReadOnly Property FullName As String
    Public ReadOnly Property Taken As Date
    ''' <summary>How large the saved file is, in bytes, for the minder to show.</summary>
    Public ReadOnly Property Size As Long
    Friend Sub New(path As String, takenAt As Date, length As Long)
        _FullName = path
        _Taken = takenAt
        _Size = length
    End Sub
End Class

''' <summary>
''' The saved versions of a Word document. A version is never written into; it is made and
''' set out for the minder.
''' 
''' The names are the same that SafeSave keeps: the file name, with a time in round brackets
''' in front of its extension, and the minder's folder is where they sit. So one folder is the
''' whole record of a document's versions.
''' </summary>
Public NotInheritable Class WordBackups
    ''' <summary>The most versions a document keeps.</summary>
    Public Const Kept As Integer = 10

    ''' <summary>
    ''' Only shared members, so no instance is made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>When set, the folder the versions go to in place of the default one.</summary>
    Public Shared Property FolderOverride As String = ""

    ''' <summary>The minder's folder that the versions are saved into.</summary>
    Public Shared ReadOnly Property Folder As String
        Get
            If FolderOverride <> "" Then Return FolderOverride
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "Norbenia", "Desktop Minder", "Backups", "Word")
        End Get
    End Property

    ''' <summary>The pattern of the names in the minder's folder: a time in round brackets put
    ''' in after the stem and before the extension.</summary>
    Friend Shared Function Pattern(stem As String, ext As String) As Regex
        ' The stem and extension are escaped, so dots and brackets in a file name match literally.
        ' A name matches only with a space, then 8 digits, '-' and 6 digits in round brackets,
        ' directly before the extension.
        Return New Regex("^" & Regex.Escape(stem) & " \((\d{8}-\d{6})\)" & Regex.Escape(ext) & "$",
            RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
    End Function

    ''' <summary>The versions that belong to the document at this path, newest first.</summary>
    Public Shared Function ListFor(documentPath As String) As List(Of WordBackup)
        Dim found As New List(Of WordBackup)
        Try
            If Not Directory.Exists(Folder) Then Return found
            Dim stem As String = Path.GetFileNameWithoutExtension(documentPath)
            Dim ext As String = Path.GetExtension(documentPath)
            Dim re As Regex = Pattern(stem, ext)
            ' Only the file name is compared, so documents with the same name in different folders
            ' share one set of versions.
            For Each f As String In Directory.GetFiles(Folder)
                Dim m As Match = re.Match(Path.GetFileName(f))
                If m.Success Then
                    Dim stamp As Date
                    ' The pattern accepts digits that are not a real time, such as month 13. Those
                    ' fall back to the file's creation time.
                    If Not Date.TryParseExact(m.Groups(1).Value, "yyyyMMdd-HHmmss",
                            CultureInfo.InvariantCulture, DateTimeStyles.None, stamp) Then _
                        stamp = File.GetCreationTime(f)
                    found.Add(New WordBackup(f, stamp, New FileInfo(f).Length))
                End If
            Next
        Catch ex As Exception
            ' A folder that cannot be read is as a folder with nothing in it.
        End Try
        Return found.OrderByDescending(Function(b) b.Taken).ToList()
    End Function

    ''' <summary>Sets an earlier version down as the document. The current document is backed
    ''' up first, the same way a save does, so stepping back loses nothing.</summary>
    Public Shared Function Restore(documentPath As String, version As WordBackup) As WordWriteResult
        ' The temporary file sits next to the document so that File.Replace works on one volume.
        ' The 8 random hex characters keep two restores apart.
        Dim temp As String = Path.Combine(Path.GetDirectoryName(documentPath),
            "~" & Path.GetFileName(documentPath) & "." & Guid.NewGuid().ToString("N").Substring(0, 8) & ".tmp")
        Try
            If version Is Nothing OrElse Not File.Exists(version.FullName) Then _
                Return New WordWriteResult(False, "That copy is no longer there.", False, "")
            ' The current document is backed up before anything is overwritten. If this step
            ' throws, the document has not been touched.
            Dim made As String = SafeSave.MakeBackup(documentPath, Folder)
            File.Copy(version.FullName, temp, True)
            ' File.Replace throws when the document itself is missing, so a deleted document
            ' cannot be restored this way.
            File.Replace(temp, documentPath, Nothing)
            Return New WordWriteResult(True, "", False, made)
        Catch ex As Exception
            Try
                ' Any leftover temporary copy is removed. An error while removing it is ignored so
                ' that the first error is the one reported.
                If File.Exists(temp) Then File.Delete(temp)
            Catch
            End Try
            Return New WordWriteResult(False, "The earlier version could not be put back, " &
                "and the document was left as it was: " & ex.Message, False, "")
        End Try
    End Function
End Class
End Namespace
