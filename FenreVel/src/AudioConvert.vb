Option Strict On

''' <summary>
''' Converts a recording into another kind with ffmpeg (found by VideoConvert): the kinds it
''' writes, each with its levels of quality, and the recordings it can read.
''' </summary>
Public NotInheritable Class AudioConvert

    ''' <summary>
    ''' All members are Shared, and no instance is made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' One level of quality of a kind, with the converter's words for it.
    ''' </summary>
    Public NotInheritable Class Level
        Public ReadOnly Property Caption As String
        Public ReadOnly Property Arguments As String()

        Public Sub New(NewCaption As String, ParamArray NewArguments As String())
            Caption = NewCaption
            Arguments = NewArguments
        End Sub

        Public Overrides Function ToString() As String
            Return Caption
        End Function
    End Class

    ''' <summary>
    ''' A kind of recording that can be written: its name, its extension, whether it loses
    ''' anything, and its levels, the usual one among them.
    ''' </summary>
    Public NotInheritable Class Kind
        Public ReadOnly Property Caption As String
        Public ReadOnly Property Extension As String
        Public ReadOnly Property Lossy As Boolean
        Public ReadOnly Property Levels As IReadOnlyList(Of Level)
        Public ReadOnly Property Default_ As Level

        Public Sub New(NewCaption As String, NewExtension As String, NewLossy As Boolean, Usual As Integer, ParamArray NewLevels As Level())
            Caption = NewCaption
            Extension = NewExtension
            Lossy = NewLossy
            Levels = NewLevels
            Default_ = NewLevels(Usual)
        End Sub

        Public Overrides Function ToString() As String
            Return Caption
        End Function
    End Class

    ''' <summary>
    ''' The kinds that can be written, in the order they are offered.
    ''' </summary>
    Public Shared ReadOnly Property Kinds As IReadOnlyList(Of Kind) = {
        New Kind("MP3", ".mp3", True, 1,
                 New Level("Best (VBR V0, about 245 kbps)", "-c:a", "libmp3lame", "-q:a", "0"),
                 New Level("High (VBR V2, about 190 kbps)", "-c:a", "libmp3lame", "-q:a", "2"),
                 New Level("320 kbps", "-c:a", "libmp3lame", "-b:a", "320k"),
                 New Level("192 kbps", "-c:a", "libmp3lame", "-b:a", "192k"),
                 New Level("128 kbps", "-c:a", "libmp3lame", "-b:a", "128k")),
        New Kind("FLAC", ".flac", False, 1,
                 New Level("Fastest", "-c:a", "flac", "-compression_level", "0"),
                 New Level("Usual", "-c:a", "flac", "-compression_level", "5"),
                 New Level("Smallest", "-c:a", "flac", "-compression_level", "8")),
        New Kind("WAV", ".wav", False, 0,
                 New Level("16-bit", "-c:a", "pcm_s16le"),
                 New Level("24-bit", "-c:a", "pcm_s24le")),
        New Kind("Ogg Vorbis", ".ogg", True, 1,
                 New Level("Good (q 4)", "-c:a", "libvorbis", "-q:a", "4"),
                 New Level("High (q 6)", "-c:a", "libvorbis", "-q:a", "6"),
                 New Level("Best (q 9)", "-c:a", "libvorbis", "-q:a", "9")),
        New Kind("Opus", ".opus", True, 1,
                 New Level("96 kbps", "-c:a", "libopus", "-b:a", "96k"),
                 New Level("128 kbps", "-c:a", "libopus", "-b:a", "128k"),
                 New Level("192 kbps", "-c:a", "libopus", "-b:a", "192k")),
        New Kind("M4A (AAC)", ".m4a", True, 1,
                 New Level("128 kbps", "-c:a", "aac", "-b:a", "128k"),
                 New Level("192 kbps", "-c:a", "aac", "-b:a", "192k"),
                 New Level("256 kbps", "-c:a", "aac", "-b:a", "256k"))}

    ' Recordings that are read though not written.
    Private Shared ReadOnly AlsoRead As String() = {".oga", ".aac", ".wma", ".wv", ".aif", ".aiff", ".ape", ".mka", ".mp2", ".ac3"}

    ''' <summary>The kind a file is by its extension, else Nothing.</summary>
    Public Shared Function KindOf(FullPath As String) As Kind
        If String.IsNullOrEmpty(FullPath) Then Return Nothing
        Dim Extension = IO.Path.GetExtension(FullPath)
        Return Kinds.FirstOrDefault(Function(K) String.Equals(K.Extension, Extension, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>Whether the file is a recording the converter reads.</summary>
    Public Shared Function CanRead(FullPath As String) As Boolean
        If KindOf(FullPath) IsNot Nothing Then Return True
        Return AlsoRead.Contains(IO.Path.GetExtension(If(FullPath, "")).ToLowerInvariant())
    End Function

    ''' <summary>The file beside the recording, of the same name, as the kind.</summary>
    Public Shared Function Beside(FullPath As String, Into As Kind) As String
        Return IO.Path.ChangeExtension(FullPath, Into.Extension)
    End Function

    ''' <summary>True when the converter is found.</summary>
    Public Shared ReadOnly Property Ready As Boolean
        Get
            Return VideoConvert.Ready
        End Get
    End Property

    ''' <summary>What is not found yet, for a "Needs ..." note.</summary>
    Public Shared ReadOnly Property Missing As String
        Get
            Return VideoConvert.Missing
        End Get
    End Property

    ''' <summary>What the converter said of the last conversion that failed, else "".</summary>
    Public Shared Property LastComplaint As String = ""

    ''' <summary>
    ''' Writes the recording at FullPath into Target as the kind, at the level (Nothing for the
    ''' kind's usual one), and tells whether it was done. Target is only replaced once the
    ''' whole new file is there, so a recording may be written onto itself.
    ''' </summary>
    Public Shared Function Convert(FullPath As String, Target As String, Into As Kind, How As Level) As Boolean
        If Into Is Nothing OrElse Not IO.File.Exists(FullPath) Then Return False
        If Not Ready Then LastComplaint = "Needs " & Missing : Return False
        If How Is Nothing Then How = Into.Default_
        ' The part keeps the kind's extension, so the converter knows what to write.
        Dim Part = IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetFullPath(Target)),
                                   "~" & IO.Path.GetFileNameWithoutExtension(Target) & ".part" & Into.Extension)
        Try
            Dim psi As New ProcessStartInfo(VideoConvert.Tool) With {.UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
            ' The sound alone is taken, with the tags of the source.
            For Each Argument In {"-y", "-hide_banner", "-nostdin", "-loglevel", "error", "-i", FullPath, "-vn", "-map_metadata", "0"}.Concat(How.Arguments).Concat({Part})
                psi.ArgumentList.Add(Argument)
            Next
            Dim Said As String
            Using proc = Process.Start(psi)
                Dim Out = proc.StandardOutput.ReadToEndAsync()
                Dim Err = proc.StandardError.ReadToEndAsync()
                If Not proc.WaitForExit(30 * 60 * 1000) Then
                    Try : proc.Kill() : Catch : End Try
                    LastComplaint = "The converter took too long."
                    Return False
                End If
                Said = If(Err.Wait(1000), Err.Result, "").Trim()
                If proc.ExitCode <> 0 OrElse Not IO.File.Exists(Part) Then
                    ' The converter's last line says why.
                    LastComplaint = Said.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).LastOrDefault()
                    If LastComplaint Is Nothing Then LastComplaint = ""
                    Return False
                End If
            End Using
            Net48.MoveFile(Part, Target, True)
            Return True
        Catch ex As Exception
            LastComplaint = ex.Message
            Return False
        Finally
            Try : If IO.File.Exists(Part) Then IO.File.Delete(Part)
            Catch : End Try
        End Try
    End Function

End Class
