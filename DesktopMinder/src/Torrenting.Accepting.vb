Imports MonoTorrent

Partial Public NotInheritable Class Torrenting

    '''------------------------------------------------------------------------------------------------
    ''' <summary>Accepts</summary>
    ''' 
    ''' <param name="Folder">The download folder Accept is wanted for.</param>
    ''' <param name="Owner">The Control the waiting cursor and dialogs answer to: the form that asked.</param>
    '''     
    ''' <returns>What Accept reports: what happened and why</returns>
    ''' 
    ''' <remarks>
    ''' This gets rid of the BitTorrent stuff, leaving a normal folder.
    ''' </remarks>
    '''     
    '''------------------------------------------------------------------------------------------------
    Public Shared Async Function AcceptAsync(ByVal Folder As String, ByVal Owner As Control) As Task(Of AcceptResult)

        Dim ThisAccept As New AcceptResult   '  What it reports.
        Dim WithForm As Control = Nothing    '  What the cursor and the dialogs answer to.
        Try
            ' A control not on a form answers for itself. A missing or disposed owner leaves
            ' WithForm as Nothing.
            If Owner IsNot Nothing AndAlso Not Owner.IsDisposed Then WithForm = If(Owner.FindForm, Owner) Else WithForm = Nothing
        Catch
        End Try

        If String.IsNullOrWhiteSpace(Folder) Then
            ThisAccept.Why = "There is no folder to accept."
            Return ThisAccept
        End If
        ' The folder is normalised before it becomes the key in Accepting and Pending, so every
        ' lookup uses the same form of it.
        Folder = Normal(Folder)

        '  Only one Accept at a time is let work on a given folder: letting go of the files and
        '  deleting them are not things that are safe to do twice to the same folder at once.

        Dim FolderName As String = IO.Path.GetFileName(Folder)   '  What the folder reports.
        ThisAccept.Folder = Folder
        ' This check stays outside the Try. The Finally removes the folder from Accepting, so a
        ' second Accept turned away here must not reach it, or it would free the entry the first
        ' one still holds.
        SyncLock Accepting
            If Not Accepting.Add(Folder) Then
                ThisAccept.Why = $"{FolderName} is being accepted already."
                Say(ThisAccept.Why, True)
                Return ThisAccept
            End If
        End SyncLock

        Dim IsAgain As Boolean = False    '  The files were not whole after letting go: start the download again afterwards.
        Waiting(WithForm, True)
        Try

            '  Is this a download folder?
            If Not TorrentFolder.IsDownloadFolder(Folder) Then
                ThisAccept.Why = "This is not a Download folder."
                Say($"Did not accept {FolderName}: {ThisAccept.Why}", True)
                Return ThisAccept
            End If

            Dim TorrentFacts As TorrentFolder.Facts = TorrentFolder.Read(Folder)
            Dim Recipe As String = TorrentFolder.RecipeOf(Folder)   '  The torrent file it came in as.

            ' An empty recipe skips the read entirely. The file is parsed on a worker thread so
            ' the form stays responsive.
            Dim Saved As Torrent = If(Recipe = "", Nothing, Await Task.Run(Function() Torrenting.Recipe(Recipe)))
            If Saved Is Nothing Then
                ThisAccept.Why = "The torrent file in it cannot be read, so there is no telling which files are which."
                Say($"Did not accept {FolderName}: {ThisAccept.Why}", True)
                Return ThisAccept
            End If

            Dim Renaming As Boolean
            SyncLock Lock
                Renaming = Pending.ContainsKey(Folder)
            End SyncLock
            If Renaming Then
                ThisAccept.Why = "A rename of it is not finished yet. Try again in a moment."
                Say($"Did not accept {FolderName}: {ThisAccept.Why}", True)
                Return ThisAccept
            End If

            '  The parts to let go of: whatever is not wanted.
            Dim NotWanted As HashSet(Of Integer) = SkippedOf(Folder)

            '  The names the files were given in the folder, by their place in the torrent.
            Dim Names As Dictionary(Of Integer, String) = TorrentFolder.ReadNames(Folder)

            ' The Count check is needed because All on an empty range is True. Without it, a
            ' torrent with no files would be reported as having nothing wanted.
            If Saved.Files.Count > 0 AndAlso Enumerable.Range(0, Saved.Files.Count).All(Function(I) NotWanted.Contains(I)) Then
                ThisAccept.Why = NothingWanted
                Say($"Did not accept {FolderName}: {ThisAccept.Why}", True)
                Return ThisAccept
            End If

            ' This first check stops an incomplete folder before the engine is asked to let go. A
            ' download that is still running is then left alone.
            Dim WhyNot As String = WhyNotWhole(Folder, Saved, NotWanted, Names)
            If WhyNot <> "" Then
                ThisAccept.Why = WhyNot
                Say($"Did not accept {FolderName}: {ThisAccept.Why}", True)
                Return ThisAccept
            End If
            '  Let go of everything that is not wanted.
            Say($"Accepting {FolderName}: letting go of the files...", False)
            Dim LetGoReason As String = Await LetGoForAcceptAsync(Folder)
            If LetGoReason <> "" Then
                ThisAccept.Why = $"The download engine would not let go of it ({LetGoReason})."
                Say($"Did not accept {FolderName}: {ThisAccept.Why}", True)
                Return ThisAccept
            End If

            '  Make sure the files are still whole now that they have been let go of.
            WhyNot = WhyNotWhole(Folder, Saved, NotWanted, Names)
            If WhyNot <> "" Then
                ThisAccept.Why = WhyNot
                ' This is the only failure that sets IsAgain. Every earlier return happens before
                ' the engine lets go, so the download is still running then.
                IsAgain = True
                Say($"Did not accept {FolderName}: {ThisAccept.Why}", True)
                Return ThisAccept
            End If

            '  Delete the unwanted files
            Dim ToDelete As List(Of Integer) = NotWanted.Where(Function(I) I >= 0 AndAlso I < Saved.Files.Count).OrderBy(Function(I) I).ToList
            Dim DonePieces As Integer = 0

            For Each NotWantedPiece As Integer In ToDelete

                DonePieces += 1

                Say($"Accepting {FolderName}: deleting the files you unchecked ({DonePieces.ToString} of {ToDelete.Count.ToString})...", False)

                '  The file can be where the folder's own names put it, or where the torrent puts it.
                Dim Places As List(Of String) = New List(Of String) From {
                    TorrentFolder.PlaceOf(Folder, Saved.Files(NotWantedPiece).Path, NotWantedPiece, Names),
                    TorrentFolder.PlaceOf(Folder, Saved.Files(NotWantedPiece).Path, NotWantedPiece, Nothing)}.Distinct(StringComparer.OrdinalIgnoreCase).ToList

                Dim Deleted As Boolean = False
                For Each Place As String In Places

                    '  A file not finished can still be on the disc with an unfinished download name.
                    For Each Candidate As String In {Place, Place & ".!mt"}

                        Dim WasDeleted As Boolean = False
                        Dim Trouble As String = Await Task.Run(Function() TryDelete(Candidate, WasDeleted))
                        '  Cannot delete the file.
                        If Trouble <> "" Then
                            ThisAccept.Why = $"{Trouble} The folder is still a download: choose Accept Downloads again once that is free."
                            Say($"Did not accept {FolderName}: {ThisAccept.Why}", True)
                            Return ThisAccept
                        End If
                        If WasDeleted Then Deleted = True

                    Next

                Next

                ' A torrent file counts once, even when it was removed under more than one name or
                ' place.
                If Deleted Then ThisAccept.Deleted += 1

            Next

            '  Now that the only files to let go of are gone, delete the torrent file.
            Say($"Accepting {FolderName}: removing the torrent file...", False)
            Dim TorrentFile As String = IO.Path.Combine(Folder, "Download.dm")
            Dim File_Gone As String = Await Task.Run(Function() TryDelete(TorrentFile))
            ' The resume data is only touched once the torrent file is gone. If that fails, both
            ' are left as they were.
            If File_Gone = "" Then
                '  Delete the resume data too, or the torrent would be resumed the next time.
                For Each ResumeFile As String In {TorrentFolder.ResumeFileOf(Folder) & ".tmp", TorrentFolder.ResumeFileOf(Folder)}
                    Dim ResumeDeleted As Boolean = False
                    File_Gone = Await Task.Run(Function() TryDelete(ResumeFile, ResumeDeleted))
                    If File_Gone <> "" Then Exit For    '  The file is locked.
                Next
            End If
            If File_Gone <> "" Then
                ThisAccept.Why = $"{File_Gone} The folder is still a download: choose Accept Downloads again once that is free."
                Say($"Did not accept {FolderName}: {ThisAccept.Why}", True)
                Return ThisAccept
            End If

            Dim PreviousNames As New List(Of String) From {Recipe}
            ' The shortcut is stored relative to the folder. The recipe is already a full path.
            If TorrentFacts.Shortcut <> "" Then PreviousNames.Add(IO.Path.Combine(Folder, TorrentFacts.Shortcut))
            For Each Name As String In PreviousNames
                Dim NameDeleted As Boolean = False
                Dim FileGone As String = Await Task.Run(Function() TryDelete(Name, NameDeleted))  '  If it cannot get deleted, say why.
                If FileGone <> "" Then
                    ThisAccept.Why = $"{FileGone} The folder is still a download: choose Accept Downloads again once that is free."
                    Say($"Did not accept {FolderName}: {ThisAccept.Why}", True)
                    Return ThisAccept
                End If
            Next
            Say($"Accepting {FolderName}: making it an ordinary folder...", False)
            Dim Unpinned As Boolean = False
            ' Removing the folder marker comes last. Any failure before this leaves the folder
            ' still marked as a download, as the messages say.
            Dim Gone As String = Await Task.Run(Function() TryDelete(IO.Path.Combine(Folder, TorrentFolder.NoteName), Unpinned))
            If Gone <> "" Then
                ThisAccept.Why = Gone
                Say($"Did not accept {FolderName}: {ThisAccept.Why}", True)
                Return ThisAccept
            End If
            ' The remembered facts and names are dropped only after the marker is gone.
            TorrentFolder.Forget(Folder)
            Forget(Folder)
            DocumentFaces.Refreshed(Folder)   '  This folder changed.

            ThisAccept.Accepted = True
            ' For example, Deleted = 1 gives ", and 1 unchecked file was deleted."
            Say($"Accepted {FolderName}: it is an ordinary folder now{If(ThisAccept.Deleted > 0, $", and {ThisAccept.Deleted.ToString} unchecked {If(ThisAccept.Deleted = 1, "file was", "files were")} deleted.", ".")}", True)
            Return ThisAccept

        Catch Bad As Exception
            ThisAccept.Why = Bad.Message
            Say($"Did not accept {FolderName}: {Bad.Message}", True)
            Return ThisAccept
        Finally
            SyncLock Accepting
                ' The folder is freed here, and the cursor reset, before any restart of the
                ' download.
                Accepting.Remove(Folder)
            End SyncLock
            Waiting(WithForm, False)
            If IsAgain Then
                Try
                    StartAsync(Folder, False) '  Start the download again: its files were not whole.
                Catch Ignored As Exception
                End Try
            End If
        End Try

    End Function

End Class
