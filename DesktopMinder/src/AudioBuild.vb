Imports System.IO
Imports System.Security.Cryptography
Imports System.Threading
Imports FenreVel

Public NotInheritable Class AudioBuild

    Private Const HashName As String = "Build.hash"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' What a built file is built from, without its tags. So when somebody
    ''' is tagging something up, rebuilding every time a word of it is
    ''' changed is not asked of you.
    ''' </summary>
    Public Shared Function HashOf(Project As AudioProject) As String
        Using Hasher = SHA1.Create()
            ' The tags are emptied before hashing, so editing tags gives the same hash and needs
            ' no rebuild.
            Return FenreVel.Net48.ToHexString(Hasher.ComputeHash(AudioProjectFile.Bytes(Project.WithScript(Project.Script.WithTags(Array.Empty(Of KeyValuePair(Of String, String)))))))
        End Using
    End Function

    ''' <summary>
    ''' Whether the built file in Folder is at least as up to date as what
    ''' is in Project. Built from the same thing it was the last time, that is.
    ''' </summary>
    Public Shared Function IsCurrent(Folder As String, Project As AudioProject) As Boolean
        Try
            Dim Built = Path.Combine(Folder, AudioFolder.BuildName)
            Dim Hashed = Path.Combine(Folder, HashName)
            ' Both the build and its hash have to be there, or it is rebuilt.
            If Not File.Exists(Built) OrElse Not File.Exists(Hashed) Then Return False
            ' Trim drops a trailing newline. The hex is compared ignoring case.
            Return String.Equals(File.ReadAllText(Hashed).Trim,
                                 HashOf(Project), StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Why cannot anything be made of Project. Empty when it can, which
    ''' means it has length and the tool to make it is here.
    ''' </summary>
    Public Shared Function WhyNot(Project As AudioProject) As String
        If Project Is Nothing OrElse Project.Length = 0 Then Return "There is nothing on the layer yet."
        If Not VideoConvert.Ready Then Return "Needs " & VideoConvert.Missing
        Return ""
    End Function

    ''' <summary>
    ''' Reads what is built of Project off of the readable sources it is
    ''' made of, and writes it into the file at Target as it is to hold.
    ''' Stops if Cancel is cancelled, which is when what it should be is given.
    ''' </summary>
    Private Shared Sub Rendered(Project As AudioProject, Located As Func(Of AudioSource, String), Target As String, Cancel As CancellationToken)
        Using Reading As New LayerReader(Project, Located, 0)
            Using Writer As New NAudio.Wave.WaveFileWriter(Target, Reading.WaveFormat)
                ' Half a second of samples across all channels. At 44100 Hz stereo, 22050 × 2 =
                ' 44100 samples, with an odd rate rounded down.
                Dim Buffer((Project.Rate \ 2) * Project.Channels - 1) As Single
                While Not Cancel.IsCancellationRequested
                    Dim Count = Reading.Read(Buffer, 0, Buffer.Length)
                    If Count <= 0 Then Exit While
                    Writer.WriteSamples(Buffer, 0, Count)
                End While
            End Using
        End Using
        ' Thrown after both readers and writers are closed, so the wav is released before
        ' MakeAsync turns this into "Stopped." and deletes it.
        Cancel.ThrowIfCancellationRequested()
    End Sub

    ''' <summary>
    ''' Builds the file in Folder from Project, by reading what is built of
    ''' it off of the readable sources it is made of with LayerReader and
    ''' writing that out to a wav, which ffmpeg then makes into a lossless flac.
    ''' 
    ''' A wav, not a flac written through NAudio, so the tags and
    ''' all the stuff flac has of its own are still what ffmpeg puts on it. Which
    ''' it does not do with mp3, which is why that is not what this makes.
    ''' </summary>
    ''' <returns>Why it was not built, if it was not, and nothing if it was.</returns>
    Public Shared Async Function MakeAsync(Project As AudioProject, Located As Func(Of AudioSource, String), Folder As String, Cancel As CancellationToken) As Task(Of String)
        Dim Why = WhyNot(Project)
        If Why <> "" Then Return Why
        ' A new GUID on every call, so two builds at once never share a temporary wav.
        Dim Extracted = Path.Combine(Path.GetTempPath, "DesktopMinder-build-" & Guid.NewGuid.ToString("N") & ".wav")
        ' Staged next to Build.flac, so the existing build is replaced only once ffmpeg has
        ' finished without error.
        Dim StagedAt = Path.Combine(Folder, "Build.part.flac")
        Try
            Await Task.Run(Sub() Rendered(Project, Located, Extracted, Cancel), Cancel)
            ' s32 samples with 24 bits per raw sample gives a 24-bit flac. The run is stopped
            ' after 30 minutes.
            Dim Result = Await FfmpegPipe.RunAsync(VideoConvert.Tool,
                                      {"-hide_banner", "-nostdin", "-loglevel", "error", "-y", "-i", Extracted,
                                       "-vn", "-c:a", "flac", "-sample_fmt", "s32", "-bits_per_raw_sample", "24",
                                       "-compression_level", "5", "-f", "flac", StagedAt},
                                      Cancel, TimeSpan.FromMinutes(30), ProcessPriorityClass.Normal)
            If Cancel.IsCancellationRequested Then Return "Stopped."
            If Not Result.Succeeded Then Return "The recording could not be made" & If(Result.Messages <> "", ": " & Result.Messages.Trim, ".")
            Dim BuildPath = Path.Combine(Folder, AudioFolder.BuildName)
            ' Overwrites the previous build.
            FenreVel.Net48.MoveFile(StagedAt, BuildPath, True)
            ' Written last, so the new hash is only there once the new Build.flac is in place.
            File.WriteAllText(Path.Combine(Folder, HashName), HashOf(Project))
            Return ""
        Catch ex As OperationCanceledException
            Return "Stopped."
        Catch ex As Exception
            Return "The recording could not be made: " & ex.Message
        Finally
            ' Failures here are ignored, so cleanup never replaces the result already returned.
            Try
                If File.Exists(Extracted) Then File.Delete(Extracted)
                If File.Exists(StagedAt) Then File.Delete(StagedAt)
            Catch ex As Exception
            End Try
        End Try
    End Function
End Class
