Imports System.IO
Imports FenreVel
Imports NAudio.Wave

' Rules about the recordings in a folder: what counts as one, how a raw recording is looked at and made into a project beside it,
' and how a take is named there.

Public NotInheritable Class AudioFolder

   ' <summary>The file beside a project that holds the recording with the effects applied to it.</summary>
   Public Const BuildName As String = "Build.flac"

   ' <summary>The sub folder that the takes of a recording live in.</summary>
   Public Const RecordingsName As String = "Recordings"

   ' <summary>Testing: break the conversion of a recording into a project at this step; 0 breaks none.</summary>
   Public Shared Property Breaking As Integer = 0

   ''' <summary>
   ''' Only shared members are used; no instance is ever made.
   ''' </summary>
   Private Sub New()
   End Sub

   ' <summary>True when Name could be a recording.</summary>
   Public Shared Function IsAudioName(Name As String) As Boolean
      Try
         If String.IsNullOrWhiteSpace(Name) Then Return False
         Return FileKinds.KindOf(Name, False) = FileKind.Audio AndAlso Not MidiRender.IsMidi(Name)     ' A MIDI file's audio is a render, not a recording
      Catch e As Exception
         Return False
      End Try
   End Function

   ' <summary>The instructions file of the project in Folder: the one with the project when it is there, else the single other .xml
   ' file that is not set aside as accepted. Empty when there is none, or more than one.</summary>
   Public Shared Function InstructionsOf(Folder As String) As String
      Try
         ' A file still with the project is the trusted one. A file set aside as accepted is never taken.
         Const SetAsideSuffix As String = " (accepted).xml"
         Dim WithTheProject_ As String = AudioProjectFile.PathFor(Folder)
         ' The project's own file wins even when other .xml files sit beside it.
         If File.Exists(WithTheProject_) Then Return WithTheProject_
         Dim Found_ As String = ""
         For Each Name_ As String In Directory.EnumerateFiles(Folder, "*.xml")
            ' The suffix is matched ignoring case, so " (Accepted).XML" is passed over too.
            If Name_.EndsWith(SetAsideSuffix, StringComparison.OrdinalIgnoreCase) Then Continue For
            ' A second candidate makes the answer empty rather than picking one. The order of
            ' EnumerateFiles is not fixed, so a pick would be arbitrary. For example, "a.xml"
            ' and "b.xml" together give "".
            If Found_ <> "" Then Return ""

            Found_ = Name_
         Next Name_
         Return Found_
      Catch e As Exception
         Return ""
      End Try
   End Function

   ' <summary>The full path of the original recording that Folder holds the project for, or empty when there is no recording there.</summary>
   Public Shared Function OriginalOf(Folder As String) As String
      Try
         Dim Name_ As String = ProjectFolders.FileNameOf(Folder)
         If Name_ = "" Then Return ""

         Dim Original_ As String = ProjectFolders.SourcePath(Folder, Name_)
         ' The path named for the source may no longer exist, and that counts as no recording.
         Return If(Original_ <> "" AndAlso File.Exists(Original_), Original_, "")
      Catch e As Exception
         Return ""
      End Try
   End Function

   ' <summary>The file to play for Folder's recording: the build beside the project when it is not empty, else the original recording
   ' when it holds sound, else empty when there is nothing.</summary>
   Public Shared Function PlayableOf(Folder As String) As String
      Try

         ' The build is the source with everything said about it applied, so it is played first when it is there and not empty.
         Dim Build_ As String = Path.Combine(Folder, BuildName)
         ' A zero-length build is passed over, so the original is played instead.
         If File.Exists(Build_) AndAlso New FileInfo(Build_).Length > 0 Then Return Build_

         Dim Original_ As String = OriginalOf(Folder)
         If Original_ <> "" AndAlso HoldsSound(Original_) Then Return Original_

      Catch e As Exception
      End Try
      ' A failure anywhere gives empty, the same as having nothing to play.
      Return ""
   End Function

   ' <summary>True when there may be sound in the file FullPath: an empty file, or a small flac whose header says it has no samples,
   ' holds none.</summary>
   Public Shared Function HoldsSound(FullPath As String) As Boolean
      Try
         Dim Length_ As Long = New FileInfo(FullPath).Length
         If Length_ = 0 Then Return False

         If String.Equals(Path.GetExtension(FullPath), ".flac", StringComparison.OrdinalIgnoreCase) Then
            Dim Header_ As FlacHeader.Info = FlacHeader.Read(FullPath)
            ' In FLAC, a total of 0 samples in the stream info can also mean the count is
            ' unknown. So only a file under 64 KiB (65536 bytes) is taken as empty; a larger
            ' one may still hold sound.
            If Header_ IsNot Nothing AndAlso Header_.Samples = 0 AndAlso Length_ < 65536 Then Return False
         End If
         Return True
      Catch e As Exception
         ' A missing or unreadable file counts as holding no sound.
         Return False
      End Try
   End Function

   ' <summary>The project that the recording FullPath would be given, which is not yet made: nothing is written. The project has the
   ' recording's sample rate and channels, one clip of the whole recording, and the recording's own tags.
   ' When there is none, Why says why.</summary>
   Public Shared Function Describe(FullPath As String, ByRef Why As String) As AudioProject
      Why = ""
      Try
         If String.IsNullOrWhiteSpace(FullPath) OrElse Not File.Exists(FullPath) Then Why = "There is no recording to look at." : Return Nothing
         Dim Name_ As String = Path.GetFileName(FullPath)
         If Not IsAudioName(Name_) Then Why = Name_ & " is not a recording." : Return Nothing

         If Not HoldsSound(FullPath) Then
            ' There is no sound to read: a blank project is given, with the header's rate and channels when it says them.
            Dim Header_ As FlacHeader.Info = FlacHeader.Read(FullPath)
            ' Without a header rate, as for a non-flac file, the blank project is 48000 Hz
            ' stereo.
            Return If(Header_ IsNot Nothing AndAlso Header_.Rate > 0, AudioProject.Blank(Header_.Rate, Header_.Channels), AudioProject.Blank(48000, 2))
         End If

         Using Take_ As WaveStream = AudioReaders.Open(FullPath)
            Dim Rate_ As Integer = Take_.WaveFormat.SampleRate, Channels_ As Integer = Take_.WaveFormat.Channels
            ' This counts sample frames, which is bytes divided by the bytes per frame. For
            ' example, 4,800,000 bytes of 16-bit stereo (BlockAlign 4) is 1,200,000 frames, or
            ' 25 s at 48000 Hz. Max(1, ...) keeps a BlockAlign of 0 from dividing by zero.
            Dim Samples_ As Long = Take_.Length \ Math.Max(1, Take_.WaveFormat.BlockAlign)

            ' The recording is the project's one source, and one clip plays all of it from the start.
            Dim Source_ As New AudioSource("a1", Name_, Samples_, Rate_, Channels_)

            ' The clip's "a1" must match the source's id for the clip to play that source.
            Dim Pass_ As New AudioProject(Rate_, Channels_, {Source_}, {New AudioClip("a1", 0, Samples_, 1, 1)}, 1)

            ' The tags the recording holds, other than gain, are set over the project's own.
            Dim Asked As New List(Of KeyValuePair(Of String, String))
            For Each One_ As KeyValuePair(Of String, String) In TagFields.Read(FullPath)
               ' Gain tags and tags with an empty value are left out.
               If Not TagClipboard.IsGain(One_.Key) AndAlso One_.Value <> "" Then Asked.Add(One_)
            Next One_

            ' With no tags to add, the project is returned unchanged.
            Return If(Asked.Count = 0, Pass_, Pass_.WithScript(Pass_.Script.WithTags(Asked)))
         End Using
      Catch e As Exception
         Why = "Cannot read " & Path.GetFileName(FullPath) & ": " & e.Message
         Return Nothing
      End Try
   End Function

   ' <summary>Make a recording into a project beside it: a new project folder holding a copy of the recording as its source and the
   ' project file, described now unless Prepared is given. The folder is made under a temporary name and renamed when it is finished.
   ' If it cannot be done all of it is undone, and why is given; empty when it is done.</summary>
   Public Shared Function Convert(FullPath As String, Prepared As AudioProject) As String
      ' This is declared outside the Try so that the Catch can remove whatever was made.
      Dim Unfinished_ As String = ""                                  ' The project that is being made.
      Try
         If String.IsNullOrWhiteSpace(FullPath) Then Return "There is no recording to make a project of."

         ' A trailing separator is trimmed so that GetFileName gives the name. For example,
         ' "C:\a\take.wav\" gives "take.wav", not "".
         FullPath = FullPath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
         Dim Name_ As String = Path.GetFileName(FullPath)

         If Directory.Exists(FullPath) Then Return Name_ & " is a folder, not a recording."
         If Not File.Exists(FullPath) Then Return Name_ & " is not there."
         If Not IsAudioName(Name_) Then Return Name_ & " is not a recording."

         Dim Project_ As String = ProjectFolders.ProjectOf(FullPath)                   ' Where the recording's project will be.
         If Project_ = "" Then Return "There is no recording to make a project of."

         ' An existing project, or a file with its name, is never overwritten or merged into.
         If Directory.Exists(Project_) OrElse File.Exists(Project_) Then Return Name_ & " has a project beside it already (" & Path.GetFileName(Project_) & "), which is not taken over."

         ' What the project will say about the recording is found out before a thing is made.
         If Prepared Is Nothing Then
            Dim Why_ As String = ""
            Prepared = Describe(FullPath, Why_)
            If Prepared Is Nothing Then Return Why_
         End If

         Unfinished_ = ProjectFolders.MakingPath(FullPath)
         ' A project that failed before is not in the way of the project being made again.
         If Directory.Exists(Unfinished_) Then Directory.Delete(Unfinished_, True)
         ' A folder under the temporary name is cleared, but a file under that name stops the
         ' conversion rather than being deleted.
         If File.Exists(Unfinished_) Then Return "There is already something called " & Path.GetFileName(Unfinished_) & " here, which is the name the project is given while it is made."

         ' Each Broken call sits between two steps; with Breaking at 0 none of them throws.
         Broken(1)
         Directory.CreateDirectory(Unfinished_)                                 ' The recording is copied, not moved, so that it stays as it was if this fails.
         Broken(2)
         File.Copy(FullPath, Path.Combine(Unfinished_, Name_))

         Broken(3)
         ' The project file's name inside the temporary folder is taken from the final project,
         ' so after the move it lands at AudioProjectFile.PathFor(Project_).
         Dim Wrote_ As String = AudioProjectFile.Write(Prepared, Path.Combine(Unfinished_, Path.GetFileName(AudioProjectFile.PathFor(Project_))))
         ' Write reports failure as text; throwing sends it to the Catch, which undoes the
         ' work.
         If Wrote_ <> "" Then Throw New IOException(Wrote_)
         Broken(4)                                                                  ' The project folder is finished here.
         ' The move is the last step. Until it runs, nothing exists under the project's name,
         ' so a failure never leaves a half-made project there.
         Directory.Move(Unfinished_, Project_)
         Document_AudioProject.Forget(Project_)
         Return ""
      Catch e As Exception
         ' The half made project is removed, so the recording is as it was.
         Dim Why_ As String = e.Message
         Dim Undone_ As String = ""
         Try
            ' Only the temporary folder is removed. The recording itself was copied, never
            ' moved, so it is untouched.
            If Unfinished_ <> "" AndAlso Directory.Exists(Unfinished_) Then Directory.Delete(Unfinished_, True)
         Catch Ex_ As Exception
            ' A failure to clean up is added to the message instead of being thrown, so the
            ' first reason is still reported.
            Undone_ = " (" & Path.GetFileName(Unfinished_) & ", which was being made, could not be removed: " & Ex_.Message & ")"
         End Try
         Return "The recording was not made into a project, and is as it was: " & Why_ & Undone_
      End Try
   End Function

   ' <summary>Make an empty recording's project named Project, with the given rate and channels. It is made under a temporary name
   ' and renamed when it is finished; if it fails, what was made is removed and the error is thrown.</summary>
   Public Shared Sub MakeBlank(Project As String, Optional Rate As Integer = 48000, Optional Channels As Integer = 2)
      Project = Project.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
      If Not ProjectFolders.IsAudioProjectName(Project) Then Throw New IOException(Path.GetFileName(Project) & " is not the name of a recording's project.")
      If Directory.Exists(Project) OrElse File.Exists(Project) Then Throw New IOException(Path.GetFileName(Project) & " is there already.")

      ' The temporary name is the project's name with ".dmtmp" added.
      Dim Unfinished_ As String = Project & ".dmtmp"
      Try
         ' A temporary folder left over from an earlier failure is cleared first.
         If Directory.Exists(Unfinished_) Then Directory.Delete(Unfinished_, True)
         Directory.CreateDirectory(Unfinished_)
         Dim Wrote_ As String = AudioProjectFile.Write(AudioProject.Blank(Rate, Channels), Path.Combine(Unfinished_, Path.GetFileName(AudioProjectFile.PathFor(Project))))
         If Wrote_ <> "" Then Throw New IOException(Wrote_)
         Directory.Move(Unfinished_, Project)
         Document_AudioProject.Forget(Project)
      Catch e As Exception
         Try
            ' Errors while cleaning up are swallowed, so the rethrow below carries the original
            ' error.
            If Directory.Exists(Unfinished_) Then Directory.Delete(Unfinished_, True)
         Catch Ex_ As Exception
         End Try
         Throw
      End Try
   End Sub

   ' <summary>Throw at the step of conversion that Breaking names, to test that a failed conversion is undone. Breaking = 0 breaks none.</summary>
   Private Shared Sub Broken(Step_ As Integer)
      ' The step number is formatted with the invariant culture so the message reads the same
      ' everywhere.
      If Breaking = Step_ Then Throw New IOException("Broken at step " & Step_.ToString(Globalization.CultureInfo.InvariantCulture) & " to see that it recovers.")
   End Sub

   ' <summary>Bring the project in Folder in step with its recording: an instructions file not yet with the project is moved there, and
   ' when the recording was called WasCalled before, the recording, its accepted instructions, the project's sources and the note are
   ' renamed for the name it has now. Empty when done, else why not.</summary>
   Public Shared Function CatchUp(Folder As String, WasCalled As String) As String
      Try
         Folder = Folder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
         Dim Now_ As String = ProjectFolders.FileNameOf(Folder)         ' The recording's name now.
         ' A folder whose recording name cannot be found has nothing to catch up, and this
         ' counts as done.
         If Now_ = "" Then Return ""

         Dim Words_ As String = InstructionsOf(Folder)
         Dim WithTheProject_ As String = AudioProjectFile.PathFor(Folder)
         ' Instructions not yet with the project are moved there.
         If Words_ <> "" AndAlso Not String.Equals(Words_, WithTheProject_, StringComparison.OrdinalIgnoreCase) AndAlso Not File.Exists(WithTheProject_) Then File.Move(Words_, WithTheProject_)
         ' A change only in letter case is not treated as a rename.
         If Not String.IsNullOrEmpty(WasCalled) AndAlso Not String.Equals(WasCalled, Now_, StringComparison.OrdinalIgnoreCase) Then
            ' The recording had another name before: everything said of it under the old name takes the new one.
            Dim OldRecording_ As String = Path.Combine(Folder, WasCalled)
            Dim NewRecording_ As String = Path.Combine(Folder, Now_)
            ' A file already under the new name is left as it is, and the old one stays.
            If File.Exists(OldRecording_) AndAlso Not File.Exists(NewRecording_) Then File.Move(OldRecording_, NewRecording_)

            ' The accepted instructions set aside under the old name.
            Dim OldWords_ As String = Path.Combine(Folder, WasCalled & " (accepted).xml")
            Dim NewWords_ As String = ProjectFolders.AcceptedInstructionsPath(Folder)
            If File.Exists(OldWords_) AndAlso Not File.Exists(NewWords_) Then File.Move(OldWords_, NewWords_)

            ' The sources that the project and the accepted instructions name.
            Named(AudioProjectFile.PathFor(Folder), WasCalled, Now_)
            Named(NewWords_, WasCalled, Now_)

            ' The note's file line.
            Renoted(ProjectFolders.AcceptedNotePath(Folder), Now_)
         End If
         Document_AudioProject.Forget(Folder)
         Return ""
      Catch e As Exception
         ' Errors come back as text. Steps already done before the error are not undone.
         Return e.Message
      End Try
   End Function

   ' <summary>Rename the sources called WasCalled in the project file InstructionsFile to Now_, keeping the file's time. A file that is
   ' missing, unreadable or read-only is left alone.</summary>
   Private Shared Sub Named(InstructionsFile As String, WasCalled As String, Now_ As String)
      If Not File.Exists(InstructionsFile) Then Return
      Dim Project_ As AudioProjectFile.Reading = AudioProjectFile.Read(InstructionsFile)
      ' An unreadable or read-only project file is skipped without an error.
      If Project_.Project Is Nothing OrElse Project_.IsReadOnly Then Return
      Dim Changed_ As Boolean = False
      Dim Renamed_ As New List(Of AudioSource)
      For Each Source_ As AudioSource In Project_.Project.Sources
         ' Source names are matched ignoring case.
         If String.Equals(Source_.Name, WasCalled, StringComparison.OrdinalIgnoreCase) Then Renamed_.Add(Source_.WithName(Now_)) : Changed_ = True Else Renamed_.Add(Source_)
      Next Source_
      ' Nothing is written when no source matched, so the file and its time stay untouched.
      If Not Changed_ Then Return
      ' The time is read before the rewrite and set back afterwards, so the rename does not
      ' change the file's last write time.
      Dim AsOf_ As DateTime = File.GetLastWriteTimeUtc(InstructionsFile)
      Dim Wrote_ As String = AudioProjectFile.Write(Project_.Project.WithSources(Renamed_), InstructionsFile)
      ' If the write fails, this throws and the time is not restored; CatchUp returns the
      ' message.
      If Wrote_ <> "" Then Throw New IOException(Wrote_)
      File.SetLastWriteTimeUtc(InstructionsFile, AsOf_)
   End Sub

   ' <summary>Set the "File=" lines of the note to Now_, keeping the note's time.</summary>
   Private Shared Sub Renoted(Note As String, Now_ As String)
      If Not File.Exists(Note) Then Return
      Dim AsOf_ As DateTime = File.GetLastWriteTimeUtc(Note)
      Dim Lines_ As String() = File.ReadAllLines(Note)
      Dim Renamed_ As Boolean = False
      For Line_ As Integer = 0 To Lines_.Length - 1
         ' Every "File=" line is replaced as a whole line; the prefix is matched ignoring case
         ' and written back as "File=".
         If Lines_(Line_).StartsWith("File=", StringComparison.OrdinalIgnoreCase) Then Lines_(Line_) = "File=" & Now_ : Renamed_ = True
      Next Line_
      ' The note is rewritten only when a line changed, and its time is then set back.
      If Renamed_ Then File.WriteAllLines(Note, Lines_) : File.SetLastWriteTimeUtc(Note, AsOf_)
   End Sub

   ' <summary>The Recordings folder of the project in Folder, made where it is not already there.</summary>
   Public Shared Function RecordingsOf(Folder As String) As String
      Dim RecordingsFolder_ As String = Path.Combine(Folder, RecordingsName)
      ' CreateDirectory does nothing when the folder is already there.
      Directory.CreateDirectory(RecordingsFolder_)
      Return RecordingsFolder_
   End Function

   ' <summary>The path for the next take: the first "Recording n.wav" in the Recordings folder that is not there yet.</summary>
   Public Shared Function NextTake(Folder As String) As String
      Dim RecordingsFolder_ As String = RecordingsOf(Folder)
      Dim Next_ As Integer = 1
      ' The first free number is used, so gaps are filled. With "Recording 1" and "Recording 3"
      ' present, this gives "Recording 2". The name is not reserved, so two calls before either
      ' file is made return the same path.
      While File.Exists(Path.Combine(RecordingsFolder_, "Recording " & Next_ & ".wav"))
         Next_ += 1
      End While
      Return Path.Combine(RecordingsFolder_, "Recording " & Next_ & ".wav")
   End Function

End Class
