Imports System.IO

''' <summary>Manages the files written beside a picture being changed — a backup and the updated file — writing them safely,
''' swapping the updated file into place, naming backups, and sending a file to the recycle bin.</summary>
Friend NotInheritable Class SideFile
    Private Sub New() : End Sub

    ''' <summary>Writes Bytes fully and flushed to Side, beside the file being changed. On failure the partial file is deleted and
    ''' the error message returned, so the original is never overwritten by a save that did not complete.</summary>
    Public Shared Function Written(Side As String, Bytes As Byte()) As String
        Try
            'FileShare.None: no other process touches the file while it is written.
            Using The_Side As New FileStream(Side, FileMode.Create, FileAccess.Write, FileShare.None)
                The_Side.Write(Bytes, 0, Bytes.Length)
                'Flushed to disk before the original is touched, so the file survives a power failure.
                The_Side.Flush(flushToDisk:=True)
            End Using
            ' "" means success; callers treat any other text as the error.
            Return ""
        Catch Oops As Exception
            ' The partial file is removed so a failed save leaves nothing half-written beside the
            ' original.
            Tidy(Side)
            Return Oops.Message
        End Try
    End Function

    ''' <summary>Puts Side in place as FullPath, replacing the file already there. When that fails and the original remains,
    ''' Side is deleted; when no original remains, Side is kept beside where the file was. Returns the error message, "" on success.</summary>
    Public Shared Function Swapped(Side As String, FullPath As String, What As String) As String
        Try
            'Replace swaps the updated file into the target — whole or not at all.
            If File.Exists(FullPath) Then File.Replace(Side, FullPath, Nothing, ignoreMetadataErrors:=True) : Return ""
        Catch
        End Try
        Try
            'No original to replace, or the replace failed — move the updated file into place.
            FenreVel.Net48.MoveFile(Side, FullPath, True)
            Return ""
        Catch Oops As Exception
            'A remaining original is left alone and the updated file removed; with no original, the updated file is kept.
            If File.Exists(FullPath) Then
                Tidy(Side) : Return What & " could not be put in place: " & Oops.Message
            End If
            Return What & " could not be put in place, and is saved as " & Path.GetFileName(Side) & " beside where it was: " & Oops.Message
        End Try
    End Function

    ''' <summary>The name for a backup beside the file, "file.ext" -> "file (before changes).ext", the next free one
    ''' "file (before changes 2).ext" and so on, so an earlier backup is never overwritten.</summary>
    Public Shared Function BackupName(FullPath As String) As String
        Dim Dir = Path.GetDirectoryName(FullPath)
        Dim Name = Path.GetFileNameWithoutExtension(FullPath)
        Dim Ext = Path.GetExtension(FullPath)
        Dim Side = Path.Combine(Dir, Name & " (before changes)" & Ext)
        ' The numbering starts at 2. Example: with "a (before changes).jpg" present, the result is
        ' "a (before changes 2).jpg".
        Dim Taken = 2
        While File.Exists(Side)
            Side = Path.Combine(Dir, Name & " (before changes " & Taken & ")" & Ext)
            Taken += 1
        End While
        Return Side
    End Function

    ''' <summary>When PictureFile.Binned allows it, sends FullPath to the recycle bin; True when the file is then gone.</summary>
    Public Shared Function Binned(FullPath As String) As Boolean
        If Not PictureFile.Binned(FullPath) Then Return False
        Try
            ' OnlyErrorDialogs may show a dialog on failure, so this can block on user input.
            FenreVel.ToRecycleBin(FullPath)
            ' Success is judged by whether the file is gone, not by the call returning.
            Return Not File.Exists(FullPath)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Deletes the leftover Side, if it exists; errors are ignored.</summary>
    Public Shared Sub Tidy(Side As String)
        Try
            If File.Exists(Side) Then File.Delete(Side)
        Catch
        End Try
    End Sub

End Class
