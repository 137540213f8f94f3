Option Strict On
Imports System.IO

''' <summary>
''' The stretched and chopped sound of a clip whose speed is not 1: the stretch of its source it
''' covers, made faster or slower (keeping its pitch or not) by the converter, into a file kept
''' in the Folder and named for the clip's source and timing. A clip at speed 1 plays its source
''' straight and needs none.
''' </summary>
Public NotInheritable Class ClipRender

    Private Sub New()
    End Sub

    ''' <summary>Where the stretched sounds are kept.</summary>
    Public Shared ReadOnly Property Folder As String =
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Norbenia", "Desktop Minder", "Stretched")

    ''' <summary>Whether the clip plays from a stretched sound rather than its source.</summary>
    Public Shared Function NeedsRender(Clip As ClipAudio) As Boolean
        Return Math.Abs(Clip.Speed - 1.0) > 0.0001
    End Function

    ''' <summary>Whether the clip can play now: it needs no stretched sound, or it is made.</summary>
    Public Shared Function IsReady(Clip As ClipAudio) As Boolean
        Return Not NeedsRender(Clip) OrElse File.Exists(PathFor(Clip))
    End Function

    ''' <summary>The file of the clip's stretched sound, named for its source (and the time that
    ''' was written), where it starts, how much it covers, its speed and whether it keeps pitch.</summary>
    Public Shared Function PathFor(Clip As ClipAudio) As String
        Dim Written As Long = 0
        Try : Written = File.GetLastWriteTimeUtc(Clip.SourcePath).Ticks : Catch : End Try
        Dim Key = String.Join("|", Clip.SourcePath.ToLowerInvariant(), Written.ToString(Globalization.CultureInfo.InvariantCulture),
                              Clip.SourceStart.ToString("R", Globalization.CultureInfo.InvariantCulture),
                              Covered(Clip).ToString("R", Globalization.CultureInfo.InvariantCulture),
                              Clip.Speed.ToString("R", Globalization.CultureInfo.InvariantCulture), Clip.KeepPitch.ToString())
        Using Hash = System.Security.Cryptography.SHA1.Create()
            Dim Print = BitConverter.ToString(Hash.ComputeHash(System.Text.Encoding.UTF8.GetBytes(Key))).Replace("-", "")
            Return Path.Combine(Folder, Path.GetFileNameWithoutExtension(Clip.SourcePath) & " " & Print.Substring(0, 16) & ".wav")
        End Using
    End Function

    ' The seconds of source the clip covers at its speed.
    Private Shared Function Covered(Clip As ClipAudio) As Double
        Return (Clip.Finish - Clip.Start) * Clip.Speed
    End Function

    ''' <summary>Makes the clip's stretched sound; "" when it is made, else why not.</summary>
    Public Shared Function MakeAsync(Clip As ClipAudio) As Task(Of String)
        Return Task.Run(Function() Make(Clip))
    End Function

    Private Shared Function Make(Clip As ClipAudio) As String
        If Not VideoConvert.Ready Then Return "Needs " & VideoConvert.Missing
        If Not File.Exists(Clip.SourcePath) Then Return "Its file is not there."
        Dim Target = PathFor(Clip)
        Dim Part = Target & ".part.wav"
        Try
            Directory.CreateDirectory(Folder)
            Dim Invariant = Globalization.CultureInfo.InvariantCulture
            Dim Filter As String
            If Clip.KeepPitch Then
                ' atempo takes 0.5 to 2 at a time, so a larger change is made in steps.
                Dim Steps As New List(Of String), Left = Clip.Speed
                Do While Left > 2.0 : Steps.Add("atempo=2.0") : Left /= 2.0 : Loop
                Do While Left < 0.5 : Steps.Add("atempo=0.5") : Left /= 0.5 : Loop
                Steps.Add("atempo=" & Left.ToString("0.######", Invariant))
                Filter = String.Join(",", Steps)
            Else
                ' Played at another rate, the pitch moves with the speed.
                Filter = "asetrate=" & CInt(Clip.SourceRate * Clip.Speed).ToString(Invariant) & ",aresample=" & Clip.SourceRate.ToString(Invariant)
            End If
            Dim psi As New ProcessStartInfo(VideoConvert.Tool) With {.UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
            For Each Argument In {"-y", "-hide_banner", "-nostdin", "-loglevel", "error",
                                  "-ss", Clip.SourceStart.ToString("0.######", Invariant), "-t", Covered(Clip).ToString("0.######", Invariant),
                                  "-i", Clip.SourcePath, "-vn", "-af", Filter, "-c:a", "pcm_s16le", Part}
                psi.ArgumentList.Add(Argument)
            Next
            Using proc = Process.Start(psi)
                Dim Out = proc.StandardOutput.ReadToEndAsync()
                Dim Err = proc.StandardError.ReadToEndAsync()
                proc.WaitForExit()
                If proc.ExitCode <> 0 OrElse Not File.Exists(Part) Then
                    Dim Said = Err.Result.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).LastOrDefault()
                    Return If(Said, "The converter could not make it.")
                End If
            End Using
            Net48.MoveFile(Part, Target, True)
            Return ""
        Catch ex As Exception
            Return ex.Message
        Finally
            Try : If File.Exists(Part) Then File.Delete(Part)
            Catch : End Try
        End Try
    End Function

End Class
