''' <summary>
''' Keeps torrent folders closed: a torrent folder, and any folder below it, holds only its
''' torrent's files, so other files are refused there.
''' </summary>
Public NotInheritable Class ClosedFolders

    ''' <summary>
    ''' The words shown when a torrent folder refuses.
    ''' </summary>
    Public Const Words As String = "A torrent folder holds only its torrent's files. Choose Accept Downloads first."

    ''' <summary>
    ''' Whether torrent folders are kept closed. Default YES.
    ''' </summary>
    Public Shared Property Enforced As Boolean = True

    ' Answer per folder and when it was found -- so we do not go to the disk each time we are asked within a moment.
    Private Shared ReadOnly Kept As New Dictionary(Of String, KeyValuePair(Of Boolean, Long))(System.StringComparer.OrdinalIgnoreCase)
    Private Const Moment As Long = 2000

    ''' <summary>YES if <paramref name="Folder"/> is a torrent folder or lies below one.</summary>
    Public Shared Function Closed(Folder As String) As Boolean
        If Not Enforced OrElse String.IsNullOrWhiteSpace(Folder) Then Return False
        ' Trailing separators are trimmed (a drive root keeps one) and keys ignore case, so
        ' "D:\T\" and "d:\t" share one kept answer.
        Dim key As String = Folder.TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar)
        If key.Length < Folder.Length AndAlso key.EndsWith(System.IO.Path.VolumeSeparatorChar) Then key &= System.IO.Path.DirectorySeparatorChar
        Dim at As Long = FenreVel.Net48.TickCount64
        SyncLock Kept
            Dim remembered As KeyValuePair(Of Boolean, Long)
            ' An answer is reused for under 2000 ms of TickCount64. Asked at 10000 and again
            ' at 11500 uses the kept answer; at 12000 the disk is asked again.
            If Kept.TryGetValue(key, remembered) AndAlso at - remembered.Value < Moment Then Return remembered.Key
        End SyncLock
        ' The lock is not held during the disk walk, so two callers may both walk; the later
        ' store wins.
        Dim shut As Boolean = False
        Try
            Dim here As String = System.IO.Path.GetFullPath(key)
            Dim steps As Integer = 0
            ' Walks at most 64 levels up, stopping at the root once GetDirectoryName gives
            ' nothing.
            Do Until String.IsNullOrEmpty(here) OrElse steps >= 64
                If TorrentFolder.IsDownloadFolder(here) Then shut = True : Exit Do
                here = System.IO.Path.GetDirectoryName(here) : steps += 1
            Loop
        Catch ex As Exception
            ' Any failure while walking counts the folder as open, not closed.
            shut = False
        End Try
        SyncLock Kept
            ' Past 4096 entries the whole store is wiped, not trimmed.
            If Kept.Count > 4096 Then Kept.Clear()
            Kept(key) = New KeyValuePair(Of Boolean, Long)(shut, at)
        End SyncLock
        Return shut
    End Function

    ''' <summary>Forgets every kept answer, so the next ask goes to the disk.</summary>
    Public Shared Sub Forget()
        SyncLock Kept
            Kept.Clear()
        End SyncLock
    End Sub

    ''' <summary>WHY <paramref name="Load"/> may not come into <paramref name="Folder"/>: <see cref="Words"/> when the folder is closed and the load holds anything but torrent files and magnet files; "" when it may.</summary>
    Public Shared Function WhyNot(Folder As String, Load As Handover) As String
        If Not Closed(Folder) Then Return ""
        ' A missing load, or one with HasButterflies set, is refused outright.
        If Load Is Nothing OrElse Load.HasButterflies Then Return Words
        For Each File As String In Load.Files()
            ' One file that is neither a torrent file nor has a magnet refuses the whole load.
            ' An empty load comes in.
            If Not TorrentFolder.IsTorrentFile(File) AndAlso TorrentFolder.MagnetOf(File) = "" Then Return Words
        Next
        Return ""
    End Function

    ''' <summary>WHY nothing new may be made in <paramref name="Folder"/>: <see cref="Words"/> when it is closed, else "".</summary>
    Public Shared Function WhyNotNew(Folder As String) As String
        If Not Closed(Folder) Then Return ""
        Return Words
    End Function

    ''' <summary>A grayed New item for a closed folder, telling why in its tooltip.</summary>
    Public Shared Function GrayedNew() As ToolStripMenuItem
        Dim Item As New ToolStripMenuItem("New") With {.Enabled = False}
        Item.ToolTipText = Words
        Return Item
    End Function

End Class
