Option Explicit On
Option Strict On

Imports System.IO
Imports FenreVel
Imports MonoTorrent
Imports MonoTorrent.Client
Imports MonoTorrent.Trackers

Partial Public NotInheritable Class Torrenting

  ''' <summary>
  ''' Waits until the torrent's contents are known or the token is cancelled, and gives False on
  ''' cancelling without waiting for the lookup to finish.
  ''' </summary>
  Private Shared Async Function ArrivedAsync(Manager As TorrentManager, Token As Threading.CancellationToken) As Task(Of Boolean)

    Dim W = Manager.WaitForMetadataAsync(Token)
    Dim Cancel As New TaskCompletionSource(Of Boolean)
    Dim Registration = Token.Register(Sub() Cancel.SetResult(False))

    Try
      If Await Task.WhenAny(W, Cancel.Task).ConfigureAwait(False) Is Cancel.Task Then
        Return False
      End If
    Finally
      Registration.Dispose()
    End Try

    ' W has already finished here, so awaiting it again only passes on any exception it ended
    ' with.
    Await W.ConfigureAwait(False)

    Return Manager.HasMetadata

  End Function

  'downloading, not waiting, with the file's own name coming in and the things it found figured out already if it has, so that finding things out does not happen twice over
  Public Shared Async Function DownloadAsync(Source As String,
                                             Owner As Control,
                                             Optional Found As Torrent = Nothing,
                                             Optional FoundBytes As Byte() = Nothing,
                                             Optional Unwanted As IEnumerable(Of Integer) = Nothing) As Task(Of DownloadResult)

    Dim Result = New DownloadResult
    Dim FromName = Path.GetFileName(If(Source, ""))
    Dim Folder, Command As String, Cover As Control = Nothing

    Try

      ' The whole form is covered when one is found, otherwise the owner alone; a failure here
      ' just leaves nothing covered.
      Cover = If(Owner IsNot Nothing AndAlso Not Owner.IsDisposed, If(Owner.FindForm(), Owner), Nothing)

    Catch

    End Try

    Dim Held = HeldWhy()

    ' This returns before Waiting, so there is no cover to take off again.
    If Held <> "" Then

      ListenForNetwork()
      Result.Why = Held
      Say(Held, True)
      Return Result

    End If

    ' The Finally at the end always takes this cover off, early returns included.
    Waiting(Cover, True)
    Try

      Folder = TorrentFolder.FolderOf(Source)

      If Folder <> "" Then

        Command = Normal(Folder)

        ' BeginCommand keeps one folder from being started twice at once, and EndCommand frees it
        ' only when it was taken.
        If BeginCommand(Command, "started", "") Then

          '                         starting an old download back up

          Try

            Say($"Starting {Path.GetFileName(Folder)}...", False)

            Result.Why = Await StartAsync(Folder, True)

            If Result.Why = "" Then

              Result.Folder = Folder
              Say($"Downloading {Path.GetFileName(Folder)}.", True)

            Else

              Say($"Did not start {Path.GetFileName(Folder)}: {Result.Why}", True)

            End If

          Finally

            EndCommand(Command)

          End Try

        Else

          '                       starting an old download back up is not possible right now

          Result.Why = $"{Path.GetFileName(Folder)} is being started already."

        End If

        ' A folder already set up always ends here, so the checks on the source file below never
        ' apply to it.
        Return Result

      End If

      If String.IsNullOrWhiteSpace(Source) OrElse Not File.Exists(Source) Then

        Result.Why = "That file is not there any more."
        Say($"Did not download {FromName}: {Result.Why}", True)
        Return Result

      End If

      Dim StartFolder = Path.GetDirectoryName(Path.GetFullPath(Source))

      If Not ShellFiles.CanModify(StartFolder) Then

        Result.Why = "The folder it is in cannot be written to, so there is no place beside it to put the download."
        Say($"Did not download {FromName}: {Result.Why}", True)
        Return Result

      End If

      Dim ToTorrent As Torrent = Nothing, FoundAlready() As Byte = Nothing
      Dim FromMagnet = TorrentFolder.MagnetOf(Source)

      If TorrentFolder.IsTorrentFile(Source) Then

        '           getting it out of a torrent where it already is

        Say($"Reading {FromName}...", False)

        ToTorrent = Await Task.Run(Function() TorrentFolder.TorrentFile(Source))

        If ToTorrent Is Nothing Then Result.Why = "It is not a torrent file this program can read."

      ElseIf FromMagnet <> "" Then

        '             finding what is in a torrent that is not where it is, but in a magnet link

        If Found IsNot Nothing AndAlso FoundBytes IsNot Nothing Then '                                    what is in it was found out before, so it is not found out again

          ToTorrent = Found
          FoundAlready = FoundBytes

        Else

          Say($"Finding out what is in {FromName}...", False)
          With Await FindOutAsync(FromMagnet, Threading.CancellationToken.None)
            ToTorrent = .Key
            FoundAlready = .Value
          End With

        End If

        ' The network can go while looking, so the held reason is asked again and beats the
        ' general one.
        If ToTorrent Is Nothing Then Result.Why = If(HeldWhy() <> "", HeldWhy(), "Nobody answered with what is in it, so there is nothing to download yet. Try again when it has more people sharing it.")

      Else

        Result.Why = "It is neither a torrent file nor a magnet link."

      End If

      ' Indexes past the last file and repeats are dropped, so the count can be measured against
      ' the files: with 3 files, {0, 1, 1, 2, 5} becomes {0, 1, 2}, which is 3, so nothing is
      ' wanted.
      Dim Wanted = If(Unwanted Is Nothing, New List(Of Integer), Unwanted.Where(Function(I) ToTorrent Is Nothing OrElse I < ToTorrent.Files.Count).Distinct.ToList)

      If Result.Why = "" AndAlso ToTorrent IsNot Nothing AndAlso ToTorrent.Files.Count > 0 AndAlso Wanted.Count >= ToTorrent.Files.Count Then Result.Why = NothingWanted

      If Result.Why <> "" Then

        Say($"Did not download {FromName}: {Result.Why}", True)
        Return Result

      End If

      '                          where the download comes into

      Dim WantToFolder = TorrentFolder.FreeFolder(StartFolder, ToTorrent.Name)
      Say($"Making the folder {Path.GetFileName(WantToFolder)}...", False)

      Dim Want As New TorrentFolder.Facts With {.Name = ToTorrent.Name, .FilesAtOnce = Limits.FilesAtOnce}

      Try

        Directory.CreateDirectory(WantToFolder)
        Dim Inside = Path.Combine(WantToFolder, FromName)
        File.Move(Source, Inside)
        FileChanges.Relocated(Source, Inside)

        ' A magnet link stays in as the shortcut, and the found bytes are written out as a torrent
        ' file to be the recipe.
        If FromMagnet <> "" Then

          Want.Shortcut = FromName
          Want.Recipe = TorrentFolder.SafeName(ToTorrent.Name) & ".torrent"
          File.WriteAllBytes(Path.Combine(WantToFolder, Want.Recipe), FileBytes(ToTorrent, FoundAlready))

        Else

          Want.Recipe = FromName

        End If

        If Not TorrentFolder.Write(WantToFolder, Want) Then Throw New IOException("The folder's note about itself could not be written.")
        If Wanted.Count > 0 AndAlso Not TorrentFolder.WriteSkipped(WantToFolder, Wanted) Then Throw New IOException("The folder's note about itself could not be written.")

      Catch FolderEx As Exception

        ' This puts things back as they were: the file goes back only if nothing has taken its old
        ' place, and the folder goes only if it holds nothing but the note.
        Try

          Dim Inside = Path.Combine(WantToFolder, FromName)
          If File.Exists(Inside) AndAlso Not File.Exists(Source) Then
            File.Move(Inside, Source)
            FileChanges.Relocated(Inside, Source)
          End If

          ' Anything that does not end in Download.dm keeps the folder from being deleted.
          If Directory.Exists(WantToFolder) AndAlso Not Directory.EnumerateFileSystemEntries(WantToFolder).Any(Function(E) Not E.EndsWith("Download.dm")) Then Directory.Delete(WantToFolder, True)

        Catch

        End Try

        Result.Why = $"The folder could not be made: {FolderEx.Message}"
        Say($"Did not download {FromName}: {Result.Why}", True)
        Return Result

      End Try

      ' This is set before starting, so the caller has the folder even when starting fails.
      Result.Folder = WantToFolder
      DocumentFaces.Refreshed(WantToFolder)

      Dim CommandResult = Await StartAsync(WantToFolder, False)

      If CommandResult = "" Then

        Say($"Downloading {Path.GetFileName(WantToFolder)}.", True)

      Else

        Result.Why = CommandResult
        Say($"Made {Path.GetFileName(WantToFolder)} but did not start it: {CommandResult}", True)

      End If

      Return Result

    Catch Ex As Exception

      Result.Why = Ex.Message
      Say($"Did not download {FromName}: {Ex.Message}", True)
      Return Result

    Finally

      Waiting(Cover, False)

    End Try

  End Function

End Class
