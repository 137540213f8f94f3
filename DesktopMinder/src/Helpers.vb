Imports FenreVel

''' <summary> <para> Programs outside this one that it uses, listed
''' in one place: what they unlock, where to get them, and how to
''' tell whether the copy on this computer can do what is needed.
''' Fetched copies go in their own Shelf folder under
''' %LocalAppData%\Norbenia\Helpers instead of beside the program, so
''' that an update of the program leaves them alone. </para> </summary>
Public NotInheritable Class Helpers

    ''' <summary>
    ''' Every member is Shared, so no instance is made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary> <para> How far a program on this computer can do
    ''' what is asked of it. </para> </summary>
    Public Enum Standing
        ' Not on this computer.
        Absent
        ' On the computer, but cannot do all of it.
        Partly
        ' On the computer, and can.
        Able
    End Enum

    ''' <summary> <para> What an examination found: Absent if the
    ''' program is not on this computer, Partly if it is there but
    ''' lacks something, Able if it does what is needed. </para> </summary>
    Public NotInheritable Class Verdict

        ''' <summary>
        ''' Absent is the default, so a bare New Verdict(), as used for an unknown Key or a
        ''' Nothing result, reads as not on this computer.
        ''' </summary>
        Public Property How As Standing = Standing.Absent

        ' Where the program was found, and what it says it is
        ' called.
        Public Property Where As String = ""
        Public Property Called As String = ""

        ' What the examination found missing, in words that follow
        ' "but it", and what more it turned up that does not count
        ' against it.
        Public Property Lacking As String = ""
        Public Property Also As String = ""

        ''' <summary> <para> The Standing of this program reported
        ''' as a sentence. </para> </summary>
        Public ReadOnly Property Says As String
            Get
                Select Case How
                    Case Standing.Absent
                        Return "Not on this computer."
                    Case Standing.Partly
                        ' Lacking is written to follow "but it" and carries its own ending.
                        ' For example: "Version 7.1, at C:\Tools\ffmpeg.exe -- but it cannot
                        ' shift pitch (it was built without Rubber Band)".
                        Return If(Called = "", "Found at ", Called & ", at ") & Where & " -- but it " & Lacking
                    Case Else
                        ' Also is joined with a comma and the sentence is closed here. For
                        ' example: "FluidSynth 2.3, at C:\Tools\fluidsynth.exe, with the
                        ' voices of voices.sf2."
                        Return If(Called = "", "Found at ", Called & ", at ") &
                            Where & If(Also = "", "", ", " & Also) & "."
                End Select
            End Get
        End Property

    End Class

    ''' <summary> <para> A program this program can make use of.
    ''' </para> </summary>
    Public NotInheritable Class Helper

        ' A word that does not change, such as "ffmpeg".
        Public Property Key As String = ""

        ' What the user reads, such as "PowerToys Image Resizer".
        Public Property Name As String = ""

        ' In plain words, what the program unlocks.
        Public Property Unlocks As String = ""

        ' What this program's file is called.
        Public Property Exe As String = ""

        ' A note for the user about getting the program.
        Public Property Note As String = ""

        ' Says whether this program can be fetched at all, or
        ' otherwise only noted.
        Public Property Fetchable As Boolean = False

        ' The page where the program can be had.
        Public Property Page As String = ""

        ' Whether the user may choose a copy of their own.
        Public Property Choosable As Boolean = False

        ''' <summary> <para> Says what the copy at the given path
        ''' can and cannot do. </para> </summary>
        Public Property Examine As Func(Of String, Threading.CancellationToken, Threading.Tasks.Task(Of Verdict)) = Nothing

        ''' <summary> <para> Gives where the program is found.
        ''' </para> </summary>
        Public Property Locate As Func(Of String) = Nothing

        ''' <summary> <para> Gives another file the program depends
        ''' on, whose change also calls for examining it again.
        ''' </para> </summary>
        Public Property Context As Func(Of String) = Nothing

    End Class

#Region "The Helpers"

    ' The Helpers: programs which the program invokes by their files.
    Public Shared ReadOnly Known As New List(Of Helper) From {
        New Helper With {
        .Key = "ffmpeg",
        .Name = "ffmpeg",
        .Unlocks = "pitch shifting, loudness normalizing, video and audio rendering, converting films and recordings",
        .Exe = "ffmpeg.exe",
        .Note = "Get fetches the Windows build from FFmpeg-Builds, " &
            "which is the one that can shift pitch; it is about 90 MB, " &
            "and goes in your own folder rather than Desktop Minder's, " &
            "so an update to the program leaves it alone. " &
            "A build without Rubber Band does everything else perfectly well.",
        .Fetchable = True,
        .Choosable = True,
        .Examine = AddressOf ExamineFfmpeg,
        .Locate = Function() VideoConvert.Tool
    },
    New Helper With {
        .Key = "mkvtoolnix",
        .Name = "MKVToolNix",
        .Unlocks = "changing the tags of .mkv films (Title, Album, Year and the rest) without rewriting the film",
        .Exe = "mkvpropedit.exe",
        .Note = "Get fetches mkvpropedit and mkvextract from mkvtoolnix.download " &
            "(about 100 MB to download, 45 MB kept) into your own folder. " &
            "Free software under the GNU GPL v2; its COPYING.txt is kept beside it.",
        .Fetchable = True,
        .Choosable = True,
        .Examine = AddressOf ExamineMkvToolNix,
        .Locate = Function() MkvToolNix.PropEdit(),
        .Context = Function() MkvToolNix.Extract()
    },
    New Helper With {
        .Key = "fluidsynth",
        .Name = "FluidSynth",
        .Unlocks = "playing and rendering a MIDI score",
        .Exe = "fluidsynth.exe",
        .Note = "It also needs a General MIDI soundfont (a .sf2 file) beside it, " &
            "which is why there is no Get: the voices are a matter of taste, and " &
            "the one you choose is the one your scores will sound like. " &
            "MuseScore General is the set Robin chose by ear.",
        .Choosable = True,
        .Examine = AddressOf ExamineFluidSynth,
        .Locate = Function() MidiRender.Synth,
        .Context = Function() MidiRender.SoundFont
    },
    New Helper With {
        .Key = "imageresizer",
        .Name = "PowerToys Image Resizer",
        .Unlocks = "Resize on a selection of pictures",
        .Note = "Part of Microsoft PowerToys, which installs itself; " &
            "Desktop Minder only hands it the pictures. " &
            "Nothing else in the program needs it.",
        .Examine = AddressOf ExamineResizer,
        .Locate = Function() ImageResizer.Tool
    },
    New Helper With {
        .Key = HostTools.WebDeployKey,
        .Name = "Web Deploy",
        .Unlocks = "Upload to Host: sending pages, pictures and style sheets of a website to its web host",
        .Exe = HostTools.WebDeployExe,
        .Note = "Microsoft's free Web Deploy (msdeploy.exe), which is how Visual Studio sends a site too. " &
            "It installs itself and wants an administrator once; Desktop Minder only runs it. " &
            "Choose the Web Deploy 4.0 installer (about 6 MB).",
        .Page = "https://www.iis.net/downloads/microsoft/web-deploy",
        .Choosable = True,
        .Examine = AddressOf HostTools.ExamineWebDeploy,
        .Locate = Function() HostTools.WebDeploy()
    },
    New Helper With {
        .Key = HostTools.MsBuildKey,
        .Name = "MSBuild with web tools",
        .Unlocks = "Upload Site with Code: building a website's code and sending it all, as Visual Studio's Publish does",
        .Exe = HostTools.MsBuildExe,
        .Note = "Comes with Visual Studio or its free Build Tools, with the " &
            """ASP.NET and web development"" part ticked; only a site's code needs it, " &
            "pages and pictures do not. " &
            "Microsoft's licence for Visual Studio is theirs to give, so nothing here installs it.",
        .Page = "https://visualstudio.microsoft.com/downloads/",
        .Choosable = True,
        .Examine = AddressOf HostTools.ExamineMsBuild,
        .Locate = Function() HostTools.MsBuild()
    }}

    ''' <summary> <para> The Helper with the given Key, or Nothing.
    ''' </para> </summary>
    Public Shared Function Named(Key As String) As Helper
        ' The match ignores case, and an unknown Key gives Nothing.
        Return Known.FirstOrDefault(
            Function(H) String.Equals(H.Key, Key, StringComparison.OrdinalIgnoreCase))
    End Function

#End Region

#Region "Settings and available functionality"

    ''' <summary> <para> The folder where fetched Helpers are kept,
    ''' apart from the program's own folder. </para> </summary>
    Public Shared Property Shelf As String =
        IO.Path.Combine(Environment.GetFolderPath(
        Environment.SpecialFolder.LocalApplicationData), "Norbenia", "Helpers")

    ''' <summary> <para> Where one Helper is put on the Shelf.
    ''' </para> </summary>
    Public Shared Function ShelfFor(Key As String) As String
        ' A Nothing Key gives the Shelf folder itself.
        Return IO.Path.Combine(Shelf, If(Key, ""))
    End Function

    ''' <summary> <para> The copy of a Helper's file to use: the
    ''' one the user has chosen, else the one on the Shelf, else
    ''' an empty string. </para> </summary>
    Public Shared Function Chosen(FileName As String) As String
        Try
            Dim match As Helper = Known.FirstOrDefault(
                Function(x) String.Equals(x.Exe, FileName, StringComparison.OrdinalIgnoreCase))

            ' True when the file asked for is not the Helper's own Exe but one that sits
            ' beside it in the same folder.
            Dim SwitchFileName As Boolean = False
            ' ffprobe sits beside ffmpeg.exe in the same build, so
            ' look for it where ffmpeg is.
            If match Is Nothing AndAlso
               String.Equals(FileName, "ffprobe.exe", StringComparison.OrdinalIgnoreCase) Then
                match = Named("ffmpeg")
                SwitchFileName = True
            End If
            ' mkvextract sits beside mkvpropedit.exe.
            If match Is Nothing AndAlso
               String.Equals(FileName, "mkvextract.exe", StringComparison.OrdinalIgnoreCase) Then
                match = Named("mkvtoolnix")
                SwitchFileName = True
            End If
            If match Is Nothing Then Return ""

            ' The location the user has chosen.
            Dim ConfigFile As String = Preferences.HelperPath(match.Key)
            ' The chosen path names the Helper's own file, so for a sibling only the file name
            ' is swapped. For example, C:\Tools\ffmpeg.exe becomes C:\Tools\ffprobe.exe.
            If ConfigFile <> "" Then If SwitchFileName Then ConfigFile = IO.Path.Combine(IO.Path.GetDirectoryName(ConfigFile), FileName)
            ' A chosen path whose file no longer exists is passed over for the Shelf copy
            ' rather than returned.
            If ConfigFile <> "" AndAlso IO.File.Exists(ConfigFile) Then Return ConfigFile

            ' The copy that has been brought to the Shelf.
            Dim DownloadFile As String = IO.Path.Combine(ShelfFor(match.Key), FileName)
            If IO.File.Exists(DownloadFile) Then Return DownloadFile
        Catch ex As Exception
        End Try
        ' Any failure along the way, including one from Preferences, gives the same empty
        ' string as finding nothing.
        Return ""
    End Function

    ''' <summary> <para> Lets the library's tools ask this class
    ''' which copy of a program to use. </para> </summary>
    Public Shared Sub Wire()
        ' Each hook is set before that tool is told to forget or look again, so its next
        ' lookup goes through Chosen.
        VideoConvert.Preferred = AddressOf Chosen
        VideoConvert.Forget()
        MidiRender.Preferred = AddressOf Chosen
        MidiRender.LookAgain()
    End Sub

    '--------------------------------------------------------------------
    ' What a program can do is remembered, because it costs running
    ' the program to find out.
    '--------------------------------------------------------------------

    ' What was last learned of each program, under its Key, with the
    ' fingerprint of the files it was learned from.
    Private Shared ReadOnly Answers As Dictionary(Of String, Tuple(Of String, Verdict)) _
            = New Dictionary(Of String, Tuple(Of String, Verdict))(StringComparer.OrdinalIgnoreCase)

    ''' <summary> <para> Hands back what was last learned of the
    ''' program, or Nothing if nothing has been learned of it yet.
    ''' </para> </summary>
    Public Shared Function Last(Key As String) As Verdict
        ' LookAsync stores answers from pool threads, because of ConfigureAwait(False) and
        ' Task.Run, so every touch of Answers takes this lock.
        SyncLock Answers
            Dim _Said As Tuple(Of String, Verdict) = Nothing
            ' A Nothing Key is read as "", which matches no Helper's Key.
            If Answers.TryGetValue(If(Key, ""), _Said) Then Return _Said.Item2
        End SyncLock
        Return Nothing
    End Function

    ''' <summary> <para> Forgets what was last learned of the
    ''' program, or of all of them when no Key is given. </para> </summary>
    Public Shared Sub Forget(Optional Key As String = "")
        SyncLock Answers
            ' In Visual Basic, Nothing = "" is True, so Forget(Nothing) clears every answer
            ' rather than reaching Remove.
            If Key = "" Then
                Answers.Clear()
            Else
                Answers.Remove(Key)
            End If
        End SyncLock
        ' This is called whatever the Key, not only for ffmpeg.
        VideoConvert.Forget()
        If Key = "" OrElse String.Equals(Key, "fluidsynth", StringComparison.OrdinalIgnoreCase) _
            Then MidiRender.LookAgain()
        If Key = "" OrElse String.Equals(Key, "mkvtoolnix", StringComparison.OrdinalIgnoreCase) _
            Then MkvToolNix.LookAgain()
    End Sub

    '--------------------------------------------------------------------
    ' Locating a program: what the program says and where it sits are
    ' pinned together, so that a program moved, replaced or updated is
    ' not trusted by a memory of its past.
    '--------------------------------------------------------------------

    ''' <summary> <para> Names a file by its path, size and date,
    ''' so that the same file gives the same name, and one replaced
    ''' or updated gives another. </para> </summary>
    Private Shared Function Fingerprint(Where As String) As String
        ' Every lookup with no location shares this mark, so the stored Absent is reused until
        ' Locate starts returning a path.
        If Where = "" Then Return "none"
        Try
            Dim A As New IO.FileInfo(Where)
            ' The "gone:" prefix keeps a missing file's mark apart from any mark of a real
            ' file. When the file later appears, the mark changes and the program is examined
            ' again.
            If Not A.Exists Then Return "gone:" & Where
            Return Where.ToLowerInvariant & "|" & A.Length & "|" & A.LastWriteTimeUtc.Ticks
        Catch ex As Exception
        End Try
        ' When the file cannot be read, the mark rests on the path alone, so changes to the
        ' file go unseen until the path changes or Forget is called.
        Return Where.ToLowerInvariant & "|?"
    End Function

    ''' <summary> <para> Finds the program and says what it can do,
    ''' examining it again only when its files have changed since
    ''' the last time. </para> </summary>
    Public Shared Async Function LookAsync(Key As String, Optional Cancel As Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of Verdict)
        Dim H As Helper = Named(Key)
        If H Is Nothing Then Return New Verdict()

        Dim Where As String = ""
        Try
            If H.Locate IsNot Nothing Then Where = If(H.Locate.Invoke(), "")
        Catch ex As Exception
        End Try

        Dim Mark As String = Fingerprint(Where)
        Try
            ' The Context file's fingerprint is joined on, so a changed mkvextract or
            ' soundfont also forces a fresh examination. With no mkvextract, for example, the
            ' mark ends in "|none".
            If H.Context IsNot Nothing Then Mark = Mark & "|" & Fingerprint(If(H.Context.Invoke(), ""))
        Catch ex As Exception
        End Try

        SyncLock Answers
            Dim Kept As Tuple(Of String, Verdict) = Nothing
            ' The very Verdict object stored here is handed back, so every caller shares it,
            ' and a change made by one is seen by the others.
            If Answers.TryGetValue(H.Key, Kept) AndAlso Kept.Item1 = Mark Then Return Kept.Item2
        End SyncLock

        Dim Said As Verdict
        Try
            ' Any exception, including a missing Examine or a cancelled run, becomes Absent.
            ' That Absent verdict is then stored like any other, unless the run was cancelled.
            Said = Await H.Examine.Invoke(Where, Cancel).ConfigureAwait(False)
        Catch ex As Exception
            Said = New Verdict With {.How = Standing.Absent}
        End Try
        If Said Is Nothing Then Said = New Verdict()
        ' Where is stamped here and not by the Examine functions, so every verdict, even an
        ' Absent one, carries the path that was located.
        Said.Where = Where

        SyncLock Answers
            ' Absent verdicts are stored too, so a missing program is not run for again until
            ' its fingerprint changes. A cancelled run says nothing of the program, so its
            ' verdict is handed back but not stored, and the next call examines again. The lock
            ' is not held across the examination, so two calls made at once may both examine;
            ' the later one replaces the earlier.
            If Not Cancel.IsCancellationRequested Then Answers(H.Key) = Tuple.Create(Mark, Said)
        End SyncLock
        Return Said
    End Function

    '--------------------------------------------------------------------
    ' Why a feature cannot be used, in a sentence for the user, or an
    ' empty string when it can.
    '--------------------------------------------------------------------

    Public Shared Function WhyNoPitchAsync(Optional Cancel As Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of String)
        Return WhyNoRubberBandAsync("Shifting the pitch", "shift pitch", Cancel)
    End Function

    ''' <summary>
    ''' Doing opens the sentence and Does follows "cannot", as in ("Shifting the pitch", "shift
    ''' pitch").
    ''' </summary>
    Public Shared Async Function WhyNoRubberBandAsync(Doing As String, Does As String, Optional Cancel As Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of String)
        Dim Said As Verdict = Await LookAsync("ffmpeg", Cancel).ConfigureAwait(False)
        Select Case Said.How
            Case Standing.Absent
                Return Doing & " needs ffmpeg, which is not on this computer. Settings, Helpers will fetch it for you."
            Case Standing.Partly
                Return "This copy of ffmpeg cannot " & Does & ": it was built without Rubber Band, which is the part that does it. Settings, Helpers will fetch a build that can, and leave this one where it is."
            Case Else
                Return ""
        End Select
    End Function

    Public Shared Function WhyNoMkvToolNix() As String
        Dim Said As Verdict = Last("mkvtoolnix")
        ' Unlike LookAsync, this compares only the path, not the fingerprint. The lookup runs
        ' on a pool thread, and the calling thread waits for it, up to the 15-second limit of
        ' the version run.
        If Said Is Nothing OrElse Said.Where <> MkvToolNix.PropEdit() Then
            Said = Threading.Tasks.Task.Run(Function() LookAsync("mkvtoolnix", Nothing)).GetAwaiter().GetResult()
        End If
        Return WhyNoMkvToolNixFrom(Said)
    End Function

    Public Shared Async Function WhyNoMkvToolNixAsync(Optional Cancel As Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of String)
        Dim Said As Verdict = Await LookAsync("mkvtoolnix", Cancel).ConfigureAwait(False)
        Return WhyNoMkvToolNixFrom(Said)
    End Function

    Private Shared Function WhyNoMkvToolNixFrom(Said As Verdict) As String
        Select Case Said.How
            Case Standing.Absent
                Return "Changing the tags of an .mkv film needs MKVToolNix, which is not on this computer. Settings, Helpers will fetch it for you."
            Case Standing.Partly
                Return "This copy of MKVToolNix has no mkvextract.exe beside it, which is what keeps a film's other tags when its tags are changed. Settings, Helpers will fetch a whole one, and leave this one where it is."
            Case Else
                Return ""
        End Select
    End Function

    '--------------------------------------------------------------------
    ' Examining each program.
    '--------------------------------------------------------------------

    ''' <summary> <para> The ffmpeg filter that shifts pitch.
    ''' </para> </summary>
    Public Const PitchFilter As String = "rubberband"

    Public Shared Async Function ExamineFfmpeg(Where As String, Cancel As Threading.CancellationToken) As Threading.Tasks.Task(Of Verdict)
        If Where = "" OrElse Not IO.File.Exists(Where) Then
            Return New Verdict With {.How = Standing.Absent}
        End If
        Dim Outcome As FfmpegPipe.Result = Await FfmpegPipe.RunAsync(Where, New String() {"-hide_banner", "-filters"}, Cancel,
            TimeSpan.FromSeconds(15), Diagnostics.ProcessPriorityClass.BelowNormal).ConfigureAwait(False)
        ' The output and the messages are searched together, so the filter name counts
        ' wherever it was printed.
        Dim Page As String = Text.Encoding.UTF8.GetString(If(Outcome.Output, Array.Empty(Of Byte)())) & vbLf & Outcome.Messages
        ' Only a failed run that printed nothing counts as Absent. A failed run that printed
        ' something is still read for filters.
        If Not Outcome.Succeeded AndAlso Page.Trim() = "" Then
            Return New Verdict With {.How = Standing.Absent}
        End If
        ' The version comes from a second run of the same file, with its own 15-second limit.
        Return ReadFilters(Page, Await VersionFromAsync(Where, Cancel).ConfigureAwait(False))
    End Function

    ''' <summary> <para> Reads the list of filters an ffmpeg prints,
    ''' and says whether it can shift pitch. </para> </summary>
    Public Shared Function ReadFilters(Page As String, Called As String) As Verdict
        ' The verdict starts Able, and only a missing pitch filter lowers it. So Partly from
        ' ffmpeg always means no Rubber Band, which is what WhyNoRubberBandAsync assumes.
        Dim Said As New Verdict With {.Called = If(Called, ""), .How = Standing.Able}
        ' Whole-word matching means that a longer name such as "rubberbands" or "rubberband_x"
        ' does not count.
        If Not HasWord(If(Page, ""), PitchFilter) Then
            Said.How = Standing.Partly
            Said.Lacking = "cannot shift pitch (it was built without Rubber Band)"
        End If
        Return Said
    End Function

    ' Whether the word stands in the page as a whole word.
    Private Shared Function HasWord(Page As String, Word As String) As Boolean
        Dim At As Integer = 0
        Do
            At = Page.IndexOf(Word, At, StringComparison.OrdinalIgnoreCase)
            If At < 0 Then Return False
            Dim Before As Char = If(At = 0, " "c, Page(At - 1))
            Dim AfterAt As Integer = At + Word.Length
            Dim After As Char = If(AfterAt >= Page.Length, " "c, Page(AfterAt))
            ' The underscore counts as part of a word, and either end of the page counts as a
            ' space.
            If Not Char.IsLetterOrDigit(Before) AndAlso Before <> "_"c AndAlso
               Not Char.IsLetterOrDigit(After) AndAlso After <> "_"c Then Return True
            ' The search goes on past this occurrence, so a later whole-word match can still
            ' be found.
            At = AfterAt
        Loop
    End Function

    ' The version an ffmpeg reports, such as "Version 7.1", or an
    ' empty string.
    Private Shared Async Function VersionFromAsync(Where As String, Cancel As Threading.CancellationToken) As Threading.Tasks.Task(Of String)
        Try
            Dim Outcome As FfmpegPipe.Result = Await FfmpegPipe.RunAsync(Where, New String() {"-hide_banner", "-version"}, Cancel,
                TimeSpan.FromSeconds(15), Diagnostics.ProcessPriorityClass.BelowNormal).ConfigureAwait(False)
            ' This is the first non-empty line, taking the output before the messages.
            Dim First As String = (Text.Encoding.UTF8.GetString(If(Outcome.Output, Array.Empty(Of Byte)())) & vbLf & Outcome.Messages).
                Split(New String() {vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault()
            If First Is Nothing Then Return ""
            Dim Words As String() = First.Trim().Split({" "c}, StringSplitOptions.None)
            ' The comparison is case-sensitive and expects "ffmpeg version 7.1 ...", which
            ' gives "Version 7.1". Any other first line gives an empty name.
            If Words.Length >= 3 AndAlso Words(0) = "ffmpeg" AndAlso Words(1) = "version" Then Return "Version " & Words(2)
        Catch ex As Exception
        End Try
        Return ""
    End Function

    Public Shared Async Function ExamineMkvToolNix(Where As String, Cancel As Threading.CancellationToken) As Threading.Tasks.Task(Of Verdict)
        If Where = "" OrElse Not IO.File.Exists(Where) Then
            Return New Verdict With {.How = Standing.Absent}
        End If
        Dim Outcome As MkvToolNix.Ran = Await MkvToolNix.RunAsync(Where, New String() {"--version"}, TimeSpan.FromSeconds(15), Cancel).ConfigureAwait(False)
        Dim Version As String = MkvToolNix.ParseVersion(If(Outcome.Output, "").Split(New String() {vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault())
        ' A timeout, a non-zero exit or an unreadable version all count as Absent, not Partly.
        If Outcome.TimedOut OrElse Outcome.ExitCode <> 0 OrElse Version = "" Then
            Return New Verdict With {.How = Standing.Absent}
        End If
        Dim Said As New Verdict With {.Called = "Version " & Version, .How = Standing.Able}
        ' mkvextract.exe must be in the same folder as mkvpropedit.exe, which is where Chosen
        ' looks for it too.
        If ProgramIn(IO.Path.GetDirectoryName(Where), "mkvextract.exe") = "" Then
            Said.How = Standing.Partly
            Said.Lacking = "has no mkvextract.exe beside it, which is what keeps a film's other tags when its tags are changed"
        End If
        Return Said
    End Function

    Private Shared Function ExamineFluidSynth(Where As String, Cancel As Threading.CancellationToken) As Threading.Tasks.Task(Of Verdict)
        If Where = "" OrElse Not IO.File.Exists(Where) Then
            Return Threading.Tasks.Task.FromResult(New Verdict With {.How = Standing.Absent})
        End If
        ' Cancel is not passed to this work.
        Return Threading.Tasks.Task.Run(Function()
                                            Dim S As New Verdict With {.How = Standing.Able}
                                            ' A failure here keeps whatever S held by then:
                                            ' Able, or Partly if the soundfont check had already
                                            ' lowered it.
                                            Try
                                                Dim Version As String = MidiRender.Version
                                                If Version <> "" Then S.Called = "FluidSynth " & Version
                                                Dim SoundFont As String = MidiRender.SoundFont
                                                If SoundFont = "" Then
                                                    S.How = Standing.Partly
                                                    Dim _Folder As String = Desktop_General.SoundfontsFolder(False)
                                                    S.Lacking = "has no General MIDI soundfont (.sf2); none in " &
                                                        If(_Folder = "", "", _Folder & " or ") & "the other usual places"
                                                Else
                                                    S.Also = "with the voices of " & IO.Path.GetFileName(SoundFont)
                                                End If
                                            Catch ex As Exception
                                            End Try
                                            Return S
                                        End Function)
    End Function

    Private Shared Function ExamineResizer(Where As String, Cancel As Threading.CancellationToken) As Threading.Tasks.Task(Of Verdict)
        If Where = "" OrElse Not IO.File.Exists(Where) Then
            Return Threading.Tasks.Task.FromResult(New Verdict With {.How = Standing.Absent})
        End If
        ' Presence alone counts as Able; nothing is run.
        Return Threading.Tasks.Task.FromResult(New Verdict With {.How = Standing.Able})
    End Function

#End Region

End Class
