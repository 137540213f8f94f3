Imports FenreVel

''' <summary>
''' Accepting the changes to a recording: the final recording is made
''' from the sound of the layer, with the tags and the cover of the old
''' recording and the measure of the loudness, and put in the place of
''' the recording.
''' </summary>
Public NotInheritable Class AudioPublish

    ' Passed on to Publishing.Breaking while the final recording is put
    ' in place. Zero keeps the wait Publishing has.
    Public Shared Property Breaking As Integer = 0

    ' How many runs have Publishing.Breaking set now, and the value it had
    ' before the first of them set it.
    Private Shared ReadOnly Overriding As New Object
    Private Shared Overriders As Integer = 0
    Private Shared Saved As Integer = 0

    ' The projects whose changes are being accepted now.
    Private Shared ReadOnly Doing As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The folder with the slash at the end taken off, so that the
    ''' lock of the actions does not fail for that reason. Empty stays
    ''' empty.
    ''' </summary>
    Private Shared Function Plain(Folder As String) As String

        ' For example, "C:\Music\Song\" and "C:\Music\Song" both become "C:\Music\Song", and
        ' Doing ignores case, so both spellings share one entry. Nothing becomes "".
        Return If(Folder, "").TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)

    End Function

    ''' <summary>
    ''' True while this recording's changes are being accepted.
    ''' </summary>
    Public Shared Function IsPublishing(Folder As String) As Boolean

        SyncLock Doing
            Return Doing.Contains(Plain(Folder))
        End SyncLock

    End Function

    ''' <summary>
    ''' The kind of the recording that belongs to the project, which the
    ''' final recording is written as.
    ''' </summary>
    Public Shared Function KindOf(Folder As String) As AudioConvert.Kind

        Return AudioConvert.KindOf(ProjectFolders.FileOf(Plain(Folder)))

    End Function

    ''' <summary>
    ''' The reason the recording can not have its changes accepted at this
    ''' moment, or "" when it can.
    ''' </summary>
    Public Shared Function WhyNot(Folder As String) As String

        Try

            Folder = Plain(Folder)
            ' The cheaper checks come first. IsPublishing is last, so a folder that is not a
            ' project reports that rather than being busy.
            If String.IsNullOrWhiteSpace(Folder) OrElse Not IO.Directory.Exists(Folder) Then Return "The recording's project is not there."
            If Not Document_AudioProject.ClaimsFolder(Folder) Then Return "That is not an audio project."
            If Not VideoConvert.Ready Then Return "Needs " & VideoConvert.Missing
            If KindOf(Folder) Is Nothing Then Return "A recording called " & ProjectFolders.FileNameOf(Folder) & " cannot be written by this program."
            If IsPublishing(Folder) Then Return "Its changes are being accepted now."

        Catch ex As Exception
            Return ex.Message
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' The reason the recording can not have its changes accepted at this
    ''' moment, with its instructions read as well. The project read from
    ''' the instructions comes back in Project when the accepting is
    ''' possible, Nothing if it is not.
    ''' </summary>
    Public Shared Function WhyNotYet(Folder As String, ByRef Project As AudioProject) As String

        Project = Nothing

        Dim Why = WhyNot(Folder)
        If Why <> "" Then Return Why

        Try

            Dim Reading = AudioProjectFile.Read(AudioFolder.InstructionsOf(Plain(Folder)))
            ' A project that cannot be read, or is read-only, gives the reason from the
            ' reading itself.
            If Reading.Project Is Nothing Then Return Reading.Why
            If Reading.IsReadOnly Then Return Reading.Why
            If Not Reading.Project.HasSound Then Return "There is nothing on the layer to accept yet."
            Project = Reading.Project

        Catch ex As Exception
            Return ex.Message
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' The words asked before an accepting is done, which can not be
    ''' undone: the name of the recording, where the final recording goes
    ''' and what becomes of the recording as it is now.
    ''' </summary>
    Public Shared Function Question(Folder As String) As String

        Dim Name = ProjectFolders.FileNameOf(Plain(Folder))
        Dim Wanted = KindOf(Folder)
        Dim Recording = ProjectFolders.FileOf(Plain(Folder))

        Dim Words = "Accept the changes to """ & Name & """?" & vbCrLf & vbCrLf &
            "Desktop Minder will make the final recording, " & Name & ", at full quality, and put it where " &
            If(IO.File.Exists(Recording),
                "the recording is now. The recording as it is now " &
                If(Publishing.Binless(Recording), "is deleted for good (this drive has no Recycle Bin). ", "goes to the Recycle Bin. "),
                "the project is. ") &
            Publishing.ChoiceOfProject(Folder, "recording")

        ' Wanted can be Nothing here, since Question does not check WhyNot first.
        If Wanted IsNot Nothing AndAlso Wanted.Lossy Then
            Words &= vbCrLf & vbCrLf & "A " & Wanted.Caption & " keeps less of the sound than the project has. Keep the project if that is not what is wanted: it has the sound whole."
        End If

        Return Words

    End Function

    ''' <summary>
    ''' Passes the words on to the report, if there is one. A report that
    ''' fails does not stop the accepting.
    ''' </summary>
    Private Shared Sub Tell(Report As Action(Of String), Words As String)

        ' Exceptions from the report are swallowed, so a failing report never stops the
        ' accepting.
        Try
            If Report IsNot Nothing Then Report.Invoke(Words)
        Catch ex As Exception
        End Try

    End Sub

    Public NotInheritable Class Result
        ''' <summary>
        ''' If the changes have been accepted, and so the recording is the
        ''' changed sound.
        ''' </summary>
        Public Property Published As Boolean = False
        ''' <summary>
        ''' Why the changes were not accepted, or "".
        ''' </summary>
        Public Property Why As String = ""
        ''' <summary>
        ''' What putting the recording in place had to tell, or "".
        ''' </summary>
        Public Property Note As String = ""
    End Class

    ''' <summary>
    ''' Accepts the changes to the recording, after asking. Reports while
    ''' the final recording is made. While it runs the project is marked
    ''' in Doing, so that its changes are not accepted twice at once.
    ''' </summary>
    Public Shared Async Function RunAsync(Owner As IWin32Window, Folder As String, Report As Action(Of String)) As Task(Of Result)

        Dim Said As New Result

        Try

            Folder = Plain(Folder)
            Dim Project As AudioProject = Nothing
            Said.Why = WhyNotYet(Folder, Project)
            If Said.Why <> "" Then Return Said

            ' When the user declines, the result has Published False and Why "", which tells a
            ' refusal apart from a failure.
            If Not Publishing.ConsentProject(Owner, Folder, Question(Folder)) Then Return Said

            ' WhyNot only saw the folder free before the dialog. Two runs can both get past
            ' it, so only one that adds the folder here goes on.
            SyncLock Doing
                If Not Doing.Add(Folder) Then
                    Said.Why = "Its changes are being accepted now."
                    Return Said
                End If
            End SyncLock

            Try
                ' Said goes along so that Replaced can set Note.
                Said.Why = Await Made(Folder, Project, Report, Said)
                Said.Published = (Said.Why = "")
            Finally
                ' Removed in Finally, so a run that throws does not leave the project marked
                ' as being accepted.
                SyncLock Doing
                    Doing.Remove(Folder)
                End SyncLock
            End Try

        Catch ex As Exception
            Said.Published = False
            Said.Why = "The changes to the recording could not be accepted: " & ex.Message
        End Try

        Return Said

    End Function

    ''' <summary>
    ''' Makes the sound of the layer if it is not current, makes the final
    ''' recording from it next to the project, and puts it in place.
    ''' </summary>
    Private Shared Async Function Made(Folder As String, Project As AudioProject, Report As Action(Of String), Said As Result) As Task(Of String)

        ' The hash is taken from the instructions read before the build. Replaced reads them
        ' again and compares, so edits made during a long build stop the replacing.
        Dim Hash = AudioBuild.HashOf(Project)
        Dim Wanted = KindOf(Folder)
        Dim Staged = ProjectFolders.StagingPath(Folder)
        Dim Sources As Func(Of AudioSource, String) = Function(One As AudioSource) ProjectFolders.SourcePath(Folder, One.Name)

        Using Held As New Busy(False)

            Try

                ' A staged file left by an earlier run is removed first, so only a file made
                ' by this run can be put in place.
                If IO.File.Exists(Staged) Then IO.File.Delete(Staged)

                If Not AudioBuild.IsCurrent(Folder, Project) Then
                    Tell(Report, "Accepting changes... getting the sound ready")
                    Dim Wrong = Await AudioBuild.MakeAsync(Project, Sources, Folder, Threading.CancellationToken.None)
                    If Wrong <> "" Then Return Wrong
                End If

                Tell(Report, "Accepting changes... making the final recording")
                ' Staging blocks on the loudness task with GetResult, so it runs on a pool
                ' thread rather than the UI thread.
                Dim StagingWrong = Await Task.Run(Function() Staging(Folder, Staged, Wanted, Project))
                If StagingWrong <> "" Then
                    Discard(Staged)
                    Return StagingWrong
                End If

            Catch ex As Exception
                Discard(Staged)
                Return "The changes to the recording could not be accepted: " & ex.Message
            End Try

        End Using

        Tell(Report, "Accepting changes... putting it in place")
        Using Held As New Busy(False)
            Return Await Replaced(Folder, Hash, Staged, Report, Said)
        End Using

    End Function

    ''' <summary>
    ''' Writes the final recording to Staged from the sound of the layer:
    ''' the tags and the cover carried over, in the kind that is wanted,
    ''' with the measure of the loudness when the project has a target.
    ''' "" when it is made, otherwise why not.
    ''' </summary>
    Private Shared Function Staging(Folder As String, Staged As String, Wanted As AudioConvert.Kind, Project As AudioProject) As String

        ' Each run gets its own GUID folder, so runs for different projects never share work
        ' files. It is deleted in Finally whatever the outcome.
        Dim Work = IO.Path.Combine(IO.Path.GetTempPath(), "Desktop Minder", "Publish", Guid.NewGuid().ToString("N"))

        Try

            IO.Directory.CreateDirectory(Work)
            ' Tags are written to this copy, so Build.flac in the project stays as it was
            ' built.
            Dim Flac = IO.Path.Combine(Work, IO.Path.GetFileNameWithoutExtension(ProjectFolders.FileNameOf(Plain(Folder))) & ".flac")
            Dim Build = IO.Path.Combine(Folder, AudioFolder.BuildName)
            If Not IO.File.Exists(Build) Then Return "The recording has not been made yet."
            IO.File.Copy(Build, Flac, True)

            Dim Wrong = Carried(AudioFolder.OriginalOf(Folder), Flac, Project)
            If Wrong <> "" Then Return Wrong

            If Wanted.Extension = ".flac" Then
                IO.File.Copy(Flac, Staged, True)
            Else
                ' Lossy kinds pass no level. Lossless kinds take the last entry of Levels, and
                ' an empty Levels throws here, which ends up in the message below.
                Dim Level As AudioConvert.Level = If(Wanted.Lossy, Nothing, Wanted.Levels(Wanted.Levels.Count - 1))
                ' Cleared so that a complaint left from an earlier conversion is not added to
                ' this failure.
                AudioConvert.LastComplaint = ""
                If Not AudioConvert.Convert(Flac, Staged, Wanted, Level) Then
                    Return "The recording could not be written as " & Wanted.Caption & "." & If(AudioConvert.LastComplaint <> "", " " & AudioConvert.LastComplaint, "")
                End If
            End If

            Dim Target = Loudness.TargetOf(Project?.Script.Tags)
            ' A NaN target means the project asks for no loudness. When Loudness is not ready,
            ' the recording is still made, without loudness tags.
            If Not Double.IsNaN(Target) AndAlso Loudness.Ready Then
                Dim Tags = Loudness.TagsForAsync(Staged, Target, Threading.CancellationToken.None).GetAwaiter().GetResult()
                ' With a target and Loudness ready, a failure to measure or to write stops the
                ' accepting before anything is replaced.
                If Tags Is Nothing OrElse Not TagFields.Write(Staged, Tags) Then
                    Return "The loudness could not be written on the final recording, so nothing was replaced."
                End If
            End If

            IO.File.SetAttributes(Staged, IO.File.GetAttributes(Staged) Or IO.FileAttributes.Hidden)
            Return ""

        Catch ex As Exception
            Return "The final recording could not be made: " & ex.Message
        Finally
            Try
                If IO.Directory.Exists(Work) Then IO.Directory.Delete(Work, True)
            Catch ex As Exception
            End Try
        End Try

    End Function

    ''' <summary>
    ''' Puts the tags on the final recording, those of the project when it
    ''' has any and otherwise those of the original, never the gain, and
    ''' the cover of the original. "" when done, otherwise why not.
    ''' </summary>
    Private Shared Function Carried(Original As String, Target As String, Project As AudioProject) As String

        Try

            Dim Tags As New List(Of KeyValuePair(Of String, String))

            ' The project's tags win whenever it has any, even when all of them are gain or
            ' empty. For example, a project with only a gain tag writes no tags, and the
            ' original's tags are not used.
            If Project IsNot Nothing AndAlso Project.Script.Tags.Count > 0 Then
                For Each Tag In Project.Script.Tags
                    ' Empty values from the project are skipped. Tags from the original are
                    ' copied as they are.
                    If Not TagClipboard.IsGain(Tag.Key) AndAlso Tag.Value <> "" Then Tags.Add(Tag)
                Next
            ElseIf Original <> "" Then
                For Each Tag In TagFields.Read(Original)
                    If Not TagClipboard.IsGain(Tag.Key) Then Tags.Add(Tag)
                Next
            End If

            If Tags.Count > 0 AndAlso Not TagFields.Write(Target, Tags) Then
                Return "The tags could not be put on the final recording, so nothing was replaced."
            End If

            ' Without an original there is no cover to carry. The project's tags were still
            ' written above.
            If Original = "" Then Return ""

            Dim Cover = TagFields.CoverOf(Original)
            ' A cover with no data is skipped, not treated as a failure.
            If Cover IsNot Nothing AndAlso Cover.Data IsNot Nothing AndAlso Cover.Data.Length > 0 AndAlso Not TagFields.SetCover(Target, Cover.Data, Cover.Mime) Then
                Return "The cover could not be put on the final recording, so nothing was replaced."
            End If

        Catch ex As Exception
            Return "The tags could not be put on the final recording, so nothing was replaced: " & ex.Message
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Puts the final recording in place of the recording, when the
    ''' instructions are still the ones it was made from, and tells the
    ''' file changes that follow.
    ''' </summary>
    Private Shared Async Function Replaced(Folder As String, Hash As String, Staged As String, Report As Action(Of String), Said As Result) As Task(Of String)

        Dim File = ProjectFolders.FileOf(Folder)
        Dim There = IO.File.Exists(File)

        Try

            ' After these calls, every exit tells FileChanges what became of the paths: Told
            ' on failure, Kept, Relocated or Removed on success.
            FileChanges.LettingGo(File)
            FileChanges.LettingGo(Folder)

            If Not SameInstructions(Folder, Hash) Then
                Told(File, Folder, There)
                Discard(Staged)
                Return "The recording was changed while it was being made, so nothing was replaced. Accept the changes again."
            End If

            ' Publishing.Breaking is shared, so the value it had before the first run set it
            ' is put back in Finally by the last run to finish, even when PutInPlaceAsync
            ' throws. A Breaking of zero leaves it alone.
            Dim Was = False
            Dim Asked As (String, String)
            Try
                If Breaking <> 0 Then
                    SyncLock Overriding
                        If Overriders = 0 Then Saved = Publishing.Breaking
                        Overriders += 1
                        Was = True
                        Publishing.Breaking = Breaking
                    End SyncLock
                End If
                Asked = Await Publishing.PutInPlaceAsync(Folder, Staged, Report, "Accepting changes")
            Finally
                If Was Then
                    SyncLock Overriding
                        Overriders -= 1
                        If Overriders = 0 Then Publishing.Breaking = Saved
                    End SyncLock
                End If
            End Try

            If Asked.Item1 <> "" Then
                Told(File, Folder, There)
                ' When the message names the staged path, the staged file is kept so that it
                ' is still there where the message points.
                If Not Asked.Item1.Contains(Staged) Then Discard(Staged)
                Return Asked.Item1
            End If
            Said.Note = Asked.Item2

            Document_AudioProject.Forget(Folder)
            ' When the recording was not there before, the final recording is new where the
            ' project was, so it is told as relocated from the folder.
            If There Then
                FileChanges.Kept(File)
            Else
                FileChanges.Relocated(Folder, File)
            End If
            ' Whether the project folder is still there depends on what PutInPlaceAsync did
            ' with it.
            If IO.Directory.Exists(Folder) Then
                FileChanges.Kept(Folder)
            Else
                FileChanges.Removed(Folder)
            End If

            Return ""

        Catch ex As Exception
            ' A failure in Told is swallowed so that the first exception's message is the one
            ' returned.
            Try
                Told(File, Folder, There)
            Catch ex2 As Exception
            End Try
            Return "The changes to the recording could not be accepted: " & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' The recording, if it was there, and the project are told as kept.
    ''' </summary>
    Private Shared Sub Told(Finished As String, Folder As String, Had As Boolean)

        If Had Then FileChanges.Kept(Finished)
        FileChanges.Kept(Folder)

    End Sub

    ''' <summary>
    ''' If the instructions of the recording still have the hash the final
    ''' recording was made from. What can not be read is not the same.
    ''' </summary>
    Private Shared Function SameInstructions(Folder As String, Hash As String) As Boolean

        Try
            Dim Reading = AudioProjectFile.Read(AudioFolder.InstructionsOf(Folder))
            ' Hashes are compared ignoring case. A project that cannot be read counts as
            ' changed.
            Return Reading.Project IsNot Nothing AndAlso String.Equals(AudioBuild.HashOf(Reading.Project), Hash, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes the staged recording if it is there; a failure is ignored.
    ''' </summary>
    Private Shared Sub Discard(Staged As String)

        Try
            If IO.File.Exists(Staged) Then IO.File.Delete(Staged)
        Catch ex As Exception
        End Try

    End Sub

End Class
