Imports System.Globalization
Imports System.IO
Imports System.Numerics
Imports System.Text
Imports System.Text.Json
Imports System.Threading

''' <summary>
''' Turns a video project into the film a player shows: a timed picture track, a timed
''' sound track, and the recipe that produced them.
''' </summary>
''' <remarks>
''' The timeline is cut into spans, each made by its own ffmpeg run into a file of its
''' own in a work folder; the spans are then joined into the film, which is tagged with
''' the recipe it was made from and put in place of the old one.
''' </remarks>
Public NotInheritable Class FilmRender

    ''' <summary>The renderer's own version number, written into the recipe of each film it makes.</summary>
    Public Const Renderer As Integer = 1

    ''' <summary>The file in a work folder that names the film the folder belongs to.</summary>
    Public Const OwnerFile As String = "Owner.dmowner"

    ''' <summary>Whether the hardware encoder works in this session, worked out once.</summary>
    Private Shared Hardware As Task(Of Boolean)

    ''' <summary>The version of ffmpeg, read once.</summary>
    Private Shared Version_ As Task(Of String)

    ''' <summary>
    ''' This is changed only through Interlocked and read through Volatile, because spans are
    ''' built from worker threads.
    ''' </summary>
    Private Shared _FastSpans As Integer = 0

    ''' <summary>The project's tag names and the names they are written under in the film.</summary>
    Friend Shared ReadOnly TagNames As String(,) = {{"Title", "TITLE"}, {"Director", "DIRECTOR"}, {"Artist", "ARTIST"}, {"Series", "ALBUM"}, {"Episode", "TRACK"}, {"Year", "YEAR"}, {"Genre", "GENRE"}}

    ''' <summary>Guards the shared tasks.</summary>
    Private Shared ReadOnly Gate As New Object

    ''' <summary>The sound encoder arguments for a recording's file type; Nothing when the type cannot be written.</summary>
    Private Shared Function SoundEncoding(Target As String) As String()
        Select Case Path.GetExtension(Target).ToLowerInvariant()
            Case ".flac"
                Return {"-c:a", "flac", "-sample_fmt", "s32", "-bits_per_raw_sample", "24", "-f", "flac"}
            Case ".wav"
                Return {"-c:a", "pcm_s24le", "-f", "wav"}
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>The ffmpeg arguments that write a planned recording; the graph goes on the command line when no graph file is given.</summary>
    Private Shared Function SoundArguments(Plan As SoundPlan, Target As String, GraphFile As String, Optional FromFile As String = "-/filter_complex") As List(Of String)
        Dim Specifics As New List(Of String) From {"-hide_banner", "-nostdin", "-nostats", "-v", "error", "-y", "-copyts"}

        Specifics.AddRange(Plan.Inputs)
        ' An inline graph loses its line feeds, because the graph is built with one line feed
        ' after each chain.
        If GraphFile = "" Then
            Specifics.AddRange({"-filter_complex", Plan.Graph.Replace(vbLf, "")})
        Else
            ' The "-/" prefix makes ffmpeg read the option's value from the named file.
            Specifics.AddRange({FromFile, GraphFile})
        End If
        Specifics.AddRange({"-map", "[a]"})
        ' PlanSoundAsync refuses other file types first, so an encoding is always found here.
        Specifics.AddRange(SoundEncoding(Target))
        Specifics.Add(Target)

        Return Specifics
    End Function

    ''' <summary>The command line that writes a planned recording, as it would be typed.</summary>
    Private Shared Function CommandOf(Plan As SoundPlan, Target As String) As String
        Dim Text As New StringBuilder()

        ' Only the tool's file name is shown, since this line is for reading, not for running.
        Text.Append(Quoted_(Path.GetFileName(FenreVel.VideoConvert.Tool)))
        ' An empty graph file puts the graph on the command line.
        For Each Argument As String In SoundArguments(Plan, Target, "")
            Text.Append(" ").Append(Quoted_(Argument))
        Next

        Return Text.ToString()
    End Function

    ''' <summary>An argument in quotes when it needs them.</summary>
    Private Shared Function Quoted_(Argument As String) As String
        ' An empty argument, or one holding a space, quote or filtergraph punctuation, is
        ' quoted. For example, amix=inputs=2 becomes "amix=inputs=2".
        If Argument <> "" AndAlso Argument.IndexOfAny({" "c, """"c, "["c, "]"c, "|"c, ";"c, "&"c, "("c, ")"c, "*"c, ","c, "="c}) < 0 Then Return Argument

        ' Inner quotes are escaped with a backslash.
        Return """" & Argument.Replace("""", "\""") & """"
    End Function

    ''' <summary>
    ''' The class has only shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' How many spans were made from one full-screen picture without the background
    ''' beneath it since this session began.
    ''' </summary>
    Public Shared ReadOnly Property FastSpans As Integer
        Get
            Return Volatile.Read(_FastSpans)
        End Get
    End Property

    ''' <summary>Moves a made film to the side of the work folder, ready to be put in place later.</summary>
    Private Shared Function Held(Plan As Staging, Said As Outcome) As String
        ' Sources are checked first, so a film made from files that have since changed is
        ' never held.
        Dim Change As String = ChangedSource(Plan)

        If Change <> "" Then
            Said.Changed = True
            ' Tidy also deletes the made film, whose name carries ".part", but keeps the spans
            ' for a later run.
            Tidy(Plan.Work, Plan.Kept, False)
            Return Change
        End If

        Try
            Dim Ready As String = Path.Combine(Plan.Work, "Ready" & Path.GetExtension(Plan.Target))

            ' File.Move without overwrite throws when the destination exists, so an older held
            ' film is removed first.
            If File.Exists(Ready) Then File.Delete(Ready)
            File.Move(Plan.Staged, Ready)
            Plan.Staged = Ready
            ' A film bound for another drive is copied beside the target now, hidden, so
            ' putting it in place later is a rename on that drive.
            If Not SameDrive(Ready, Plan.Target) Then
                Plan.Beside = Plan.Target & ".part"
                File.Copy(Ready, Plan.Beside, True)
                File.SetAttributes(Plan.Beside, File.GetAttributes(Plan.Beside) Or FileAttributes.Hidden)
            End If
        Catch Ex As Exception
            Tidy(Plan.Work, Plan.Kept, False)
            Return Ex.Message
        End Try

        ' The staging is handed back only when holding succeeded.
        Said.Staging = Plan
        Return ""
    End Function

    ''' <summary>Which source changed since the film was made from it, when one did.</summary>
    Private Shared Function ChangedSource(Plan As Staging) As String
        For Each Pair As KeyValuePair(Of String, String) In Plan.Stamps
            ' A source that can no longer be read stamps as empty, so it counts as changed
            ' unless its first stamp was empty too.
            If StampOf(Pair.Key) <> Pair.Value Then Return Path.GetFileName(Pair.Key) & " changed while the film was being made."
        Next

        Return ""
    End Function

    ''' <summary>Puts a held film in place of the old one, unless a source has changed or the old film was not made here.</summary>
    Public Shared Function Install(Plan As Staging, ByRef Changed As Boolean) As String
        Changed = False

        If Plan Is Nothing OrElse Not File.Exists(Plan.Staged) Then Return "The new film is gone."

        Dim Change As String = ChangedSource(Plan)

        If Change <> "" Then
            Changed = True
            Discard(Plan)
            Return Change
        End If
        ' Only a film that carries a recipe is replaced. A file made by other means is left
        ' alone and the new film is thrown away.
        If File.Exists(Plan.Target) AndAlso TagFields.Recipe(Plan.Target) = "" Then
            Discard(Plan)
            Return Path.GetFileName(Plan.Target) & " was not made by Desktop Minder, so it is left as it is."
        End If

        Dim Result As String = SwappedIn(Plan.Staged, Plan.Target, Plan.Beside)

        ' Whatever the swap gave, the work folder is emptied except for its owner file and the
        ' kept spans.
        Tidy(Plan.Work, Plan.Kept, False)
        Return Result
    End Function

    ''' <summary>Throws a held film away.</summary>
    Public Shared Sub Discard(Plan As Staging)
        If Plan IsNot Nothing Then
            SideFile.Tidy(Plan.Staged)
            If Plan.Beside <> "" Then SideFile.Tidy(Plan.Beside)
            Tidy(Plan.Work, Plan.Kept, False)
        End If
    End Sub

    ''' <summary>Reports progress, from 0 to 1, to whoever asked for it.</summary>
    Private Shared Sub Told(Wanted As Options, Fraction As Double)
        Try
            ' The fraction is clamped to 0–1, and a failing callback is ignored so it cannot
            ' stop a render.
            Wanted.Progress?.Invoke(Math.Min(1, Math.Max(0, Fraction)))
        Catch
        End Try
    End Sub

    ''' <summary>Which source changed since a held film was made from it; empty when none did.</summary>
    Public Shared Function ChangedSince(Plan As Staging) As String
        If Plan Is Nothing Then Return ""

        Return ChangedSource(Plan)
    End Function

    ''' <summary>The file, on the target's drive, that is ready to be moved into the target's place.</summary>
    Public Shared Function ReadyToPlace(Plan As Staging, ByRef Ready As String) As String
        Ready = ""

        Try
            If Plan Is Nothing OrElse Not File.Exists(Plan.Staged) Then Return "The new film is gone."

            ' A copy made earlier beside the target is reused. A new copy is recorded in
            ' Beside so a later call finds it.
            If Plan.Beside <> "" AndAlso File.Exists(Plan.Beside) Then
                Ready = Plan.Beside
            ElseIf Not SameDrive(Plan.Staged, Plan.Target) Then
                Ready = Plan.Target & ".part"
                File.Copy(Plan.Staged, Ready, True)
                File.SetAttributes(Ready, File.GetAttributes(Ready) Or FileAttributes.Hidden)
                Plan.Beside = Ready
            Else
                Ready = Plan.Staged
            End If
        Catch Ex As Exception
            Ready = ""
            Return Ex.Message
        End Try

        Return ""
    End Function

    ''' <summary>Clears away what is left of a held film once it has been put in place.</summary>
    Public Shared Sub Placed(Plan As Staging)
        If Plan IsNot Nothing Then
            SideFile.Tidy(Plan.Staged)
            If Plan.Beside <> "" Then SideFile.Tidy(Plan.Beside)
            Try
                ' Unlike Tidy, this removes the whole work folder, including its spans and
                ' owner file.
                If Plan.Work <> "" AndAlso Directory.Exists(Plan.Work) Then Directory.Delete(Plan.Work, True)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>The work folder of a film under a given work root.</summary>
    Public Shared Function WorkFolderOf(WorkRoot As String, Target As String) As String
        ' A Nothing root is treated as empty and gives the default root.
        Return WorkFolder(New Options With {.WorkRoot = If(WorkRoot, "")}, Target)
    End Function

    ''' <summary>How the picture track is encoded; either trades time for quality.</summary>
    Public Enum Quality
        ''' <summary>Fast and small: usable while the video is still being worked on.</summary>
        Build

        ''' <summary>Slow and as good as the bitrate allows: for a film that is going to be shared.</summary>
        Publish
    End Enum

    ''' <summary>A recording of the project's sound alone, planned and ready to be written.</summary>
    Public NotInheritable Class SoundPlan
        ''' <summary>What could not be planned, when it could not.</summary>
        Public Property Why As String = ""

        ''' <summary>True when the planning was stopped.</summary>
        Public Property Canceled As Boolean

        ''' <summary>The input arguments of the sources.</summary>
        Public ReadOnly Property Inputs As New List(Of String)

        ''' <summary>The filtergraph that mixes the sound.</summary>
        Public Property Graph As String = ""

        ''' <summary>How long the recording lasts.</summary>
        Public Property Seconds As Double

        ''' <summary>The change stamps of the sources read.</summary>
        Public ReadOnly Property Stamps As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>The command line that writes the recording.</summary>
        Public Property Command As String = ""
    End Class

    ''' <summary>How a render is wanted.</summary>
    Public NotInheritable Class Options
        ''' <summary>How the picture track is made: a Build for something visible soon, or a Publish for a film that is going to be shared.</summary>
        Public Property Quality As Quality = FilmRender.Quality.Build

        ''' <summary>Frames to a span, handed to the planner.</summary>
        Public Property SpanFrames As Long = 0

        ''' <summary>How many sources to a span at the most.</summary>
        Public Property MostSources As Integer = 6

        ''' <summary>The folder work folders are kept in; empty uses the user's local application data.</summary>
        Public Property WorkRoot As String = ""

        ''' <summary>The priority the ffmpeg runs are given.</summary>
        Public Property Priority As ProcessPriorityClass = ProcessPriorityClass.BelowNormal

        ''' <summary>Asked whenever a run is about to start, for the priority to give it; <see cref="Priority"/> is used when this is not set.</summary>
        Public Property PriorityNow As Func(Of ProcessPriorityClass) = Nothing

        ''' <summary>True to stop with the film made and held, so that it is put in place later.</summary>
        Public Property Hold As Boolean = False

        ''' <summary>True to let a span that shows one full-screen picture go without the background beneath it.</summary>
        Public Property FastPath As Boolean = True

        ''' <summary>The film whose tags are carried into the film this call makes; empty to carry those of the target.</summary>
        Public Property CarryFrom As String = ""

        ''' <summary>Told the share of the work done so far, from 0 to 1.</summary>
        Public Property Progress As Action(Of Double) = Nothing

        ''' <summary>The priority to give a run that is about to start.</summary>
        ''' <remarks>
        ''' The answer to <see cref="PriorityNow"/> when it is set, and
        ''' <see cref="Priority"/> otherwise.
        ''' </remarks>
        Friend Function Level() As ProcessPriorityClass
            ' PriorityNow is read once into a local, so a change between the test and the call
            ' cannot leave Nothing to invoke.
            Dim Said As Func(Of ProcessPriorityClass) = PriorityNow

            If Said IsNot Nothing Then Return Said()
            Return Priority
        End Function

    End Class

    ''' <summary>What a render has to say about its work.</summary>
    Public NotInheritable Class Outcome
        ''' <summary>True when a new film replaced the old.</summary>
        Public Property Made As Boolean

        ''' <summary>True when the film was already made from this recipe, and nothing was done.</summary>
        Public Property UpToDate As Boolean

        ''' <summary>True when the call was stopped.</summary>
        Public Property Canceled As Boolean

        ''' <summary>What could not be done, when it could not.</summary>
        Public Property Why As String = ""

        ''' <summary>The film in question.</summary>
        Public Property Film As String = ""

        ''' <summary>The recipe's identifier, when one was read.</summary>
        Public Property Recipe As String = ""

        ''' <summary>The picture encoder that did the work.</summary>
        Public Property Encoder As String = ""

        ''' <summary>The spans made.</summary>
        Public Property SpansMade As Integer

        ''' <summary>The spans found already made and kept.</summary>
        Public Property SpansKept As Integer

        ''' <summary>The film ready to be put in place, when <see cref="Options.Hold"/> was set; put in place by <see cref="Install"/>.</summary>
        Public Property Staging As Staging

        ''' <summary>True when a source changed while the film was being made.</summary>
        Public Property Changed As Boolean
    End Class

    ''' <summary>A made film and what is needed to put it in place.</summary>
    Public NotInheritable Class Staging
        ''' <summary>The made film.</summary>
        Public Property Staged As String = ""

        ''' <summary>A copy of the film beside the target, when the target is on another drive.</summary>
        Public Property Beside As String = ""

        ''' <summary>Where the film goes.</summary>
        Public Property Target As String = ""

        ''' <summary>The work folder.</summary>
        Public Property Work As String = ""

        ''' <summary>The spans to keep in the work folder.</summary>
        Public Property Kept As List(Of String) = New List(Of String)

        ''' <summary>The change stamps of the sources the film was made from.</summary>
        Public Property Stamps As Dictionary(Of String, String) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    End Class

    ''' <summary>Facts about a source file, read once.</summary>
    Public NotInheritable Class SourceFacts
        ''' <summary>True when the file carries pictures played as video, not as a still cover.</summary>
        Public Property HasPicture As Boolean

        ''' <summary>True when the file carries sound.</summary>
        Public Property HasSound As Boolean

        ''' <summary>The time base of the file's pictures.</summary>
        Public Property TimeBase As Instant = New Instant(1, 1)

        ''' <summary>The pictures' frame rate.</summary>
        Public Property Rate As Instant = Instant.Zero

        ''' <summary>The picture's shown width, after its sample aspect ratio and any quarter turn.</summary>
        Public Property Width As Integer

        ''' <summary>The shown height.</summary>
        Public Property Height As Integer

        ''' <summary>How many channels the file's sound carries.</summary>
        Public Property Channels As Integer

        ''' <summary>Where the file begins, in its own time.</summary>
        Public Property Start As Instant = Instant.Zero

        ''' <summary>Where it ends, in its own time.</summary>
        Public Property Ends As Instant = Instant.Zero

        ''' <summary>True when the picture is high dynamic range, so that it is tone-mapped.</summary>
        Public Property Hdr As Boolean

        ''' <summary>The file's size.</summary>
        Public Property Size As Long

        ''' <summary>The facts as an asset of a video.</summary>
        Public Function AsAsset(Id As String, Name As String) As VideoAsset
            Return New VideoAsset(Id, Name, Size, Ends - Start, TimeBase, Rate, Width, Height, Nothing)
        End Function
    End Class

    ''' <summary>One source file whose facts are settled.</summary>
    Private NotInheritable Class Source
        Public FullPath As String = ""
        Public Facts As SourceFacts
        ''' <summary>The file's change stamp when it was read.</summary>
        Public Stamp As String = ""
    End Class

    ''' <summary>Turns the video into a film, saying how it was done.</summary>
    ''' <remarks>
    ''' Spans already made with the same recipe and settings are kept; the film is made
    ''' under another name in the work folder, tagged with its recipe, and then put in
    ''' place, or held when that is asked for.
    ''' </remarks>
    Public Shared Async Function RenderAsync(Project As VideoProject, VideoFolder As String, Target As String, Wanted As Options, Cancel As CancellationToken) As Task(Of Outcome)
        Dim Said As Outcome

        If Wanted Is Nothing Then Wanted = New Options()

        Said = New Outcome With {.Film = Target}
        If Not FenreVel.VideoConvert.Ready Then
            Said.Why = "Needs " & FenreVel.VideoConvert.Missing
            Return Said
        End If

        Dim Formula As RenderRecipe = Planner.Recipe(Project, Wanted.SpanFrames, Wanted.MostSources)

        Said.Recipe = Formula.Hash
        If Formula.Missing.Count > 0 Then
            Said.Why = "A moment uses an asset the video does not list (" & Formula.Missing(0) & ")."
            Return Said
        End If
        If Formula.FrameCount = 0 Then
            Said.Why = "Nothing to watch yet."
            Return Said
        End If

        'A film made from this recipe already, at this quality, is left as it is.
        If Wanted.Quality <> Quality.Publish AndAlso File.Exists(Target) Then
            Dim Already As String = TagFields.Recipe(Target)

            ' A film without a recipe is never replaced. For a Publish this same check happens
            ' later, in Install.
            If Already = "" Then
                Said.Why = Path.GetFileName(Target) & " was not made by Desktop Minder, so it is left as it is."
                Return Said
            End If
            If Part(Already, "Recipe") = Formula.Hash AndAlso Part(Already, "Quality") = Wanted.Quality.ToString() Then
                Said.UpToDate = True
                Return Said
            End If
        End If

        'Each of the film's files is asked about once, in the order of the timeline.
        Dim Sources As New Dictionary(Of String, Source)

        For Each Piece As RenderPiece In Formula.Pieces

            If Sources.ContainsKey(Piece.Asset.Id) Then Continue For

            Dim Full As String = SourcePathOf(VideoFolder, Piece.Asset)

            If Full = "" OrElse Not File.Exists(Full) Then
                Said.Why = "Cannot find " & Piece.Asset.Name

                Return Said
            End If
            ' A source that is the target itself would be overwritten by the film it feeds.
            If String.Equals(Path.GetFullPath(Full), Path.GetFullPath(Target), StringComparison.OrdinalIgnoreCase) Then
                Said.Why = "A video never uses its own film."

                Return Said
            End If

            Dim These As SourceFacts = Await ProbeAsync(Full, Cancel).ConfigureAwait(False)

            If Cancel.IsCancellationRequested Then Return Stopped(Said)
            If These Is Nothing Then
                Said.Why = "Cannot read " & Piece.Asset.Name

                Return Said
            End If
            ' Every piece of this asset must end within the source's end plus 1/10 s. For
            ' example, a source ending at 12.0 s accepts pieces out to 12.1 s.
            If Formula.Pieces.Where(Function(One As RenderPiece) One.Asset.Id = Piece.Asset.Id).Max(Function(One As RenderPiece) One.Out) > These.Ends + New Instant(1, 10) Then
                Said.Why = Piece.Asset.Name & " has become shorter than the video needs."

                Return Said
            End If

            ' The stamp is taken now and compared again just before the film is put in place.
            Sources(Piece.Asset.Id) = New Source With {
                .FullPath = Full, .Facts = These,
                .Stamp = StampOf(Full)
            }
        Next

        Dim WorkDir As String = WorkFolder(Wanted, Target)
        Try
            Directory.CreateDirectory(WorkDir)
            'The work folder names the film it belongs to.
            Dim Telling As String = Path.Combine(WorkDir, OwnerFile)


            ' The owner file is written only when it is absent or names another film.
            If Not File.Exists(Telling) OrElse File.ReadAllText(Telling) <> Target Then
                File.WriteAllText(Telling, Target, New UTF8Encoding(False))
            End If
        Catch Ex As Exception
            Said.Why = "Could not update: " & Ex.Message

            Return Said
        End Try

        Dim SpanFile As New List(Of String)
        Dim Failure As String = ""

        For Attempt As Integer = 1 To 2
            ' The encoder is asked again on each attempt. After HardwareRefused, EncoderAsync
            ' answers libx264, so the second attempt uses software.
            Dim Encoder As String = Await EncoderAsync(Wanted.Quality).ConfigureAwait(False)

            Said.Encoder = Encoder
            ' The counts and the file list are reset, so the numbers reported belong to the
            ' attempt that finished.
            Said.SpansMade = 0
            Said.SpansKept = 0
            SpanFile.Clear()
            Failure = ""

            Dim Reported As Integer = 0
            For Each Piece As RenderSpan In Formula.Spans
                ' The span's file name hashes the span together with the renderer, quality and
                ' encoder arguments. Any change to these gives new names, so spans made
                ' another way are never reused, and Tidy later removes them.
                Dim Part_ As String = Path.Combine(WorkDir, "Span " & Planner.Hashed(Piece.Hash & "|" & Settings(Wanted.Quality, Encoder, Formula.Rate)).Substring(0, 24) & ".mov")

                SpanFile.Add(Part_)
                ' An existing span is complete, because SpanAsync writes under a ".part" name
                ' and moves the file only once ffmpeg has succeeded.
                If File.Exists(Part_) Then
                    Said.SpansKept += 1
                    Reported += 1
                    ' The denominator counts one more than the spans, which leaves the last
                    ' share for the join. For example, with 4 spans each step is 0.2.
                    Told(Wanted, Reported / (Formula.Spans.Count + 1))
                    Continue For
                End If

                Failure = Await SpanAsync(Formula, Piece, Sources, Wanted.Quality, Encoder, Part_, Cancel, Wanted).ConfigureAwait(False)

                ' A stop removes partial files only, so the spans already made are reused by
                ' the next run.
                If Cancel.IsCancellationRequested Then Return Stopped(Said, WorkDir)
                If Failure <> "" Then Exit For

                Said.SpansMade += 1
                Reported += 1
                Told(Wanted, Reported / (Formula.Spans.Count + 1))
            Next

            'A span the hardware encoder could not make is tried once more with the
            'software encoder; any other failure is where the work stops.
            If Failure <> "" Then
                ' Only a first attempt with the hardware encoder is retried. Any other failure
                ' ends the render, and the finished spans are kept.
                If Encoder = "h264_qsv" AndAlso Attempt = 1 Then
                    HardwareRefused()
                Else
                    Said.Why = "Could not update: " & Failure
                    Tidy(WorkDir, SpanFile, False)

                    Return Said
                End If
            Else
                Exit For
            End If
        Next

        'The spans are joined under a name of the work folder, not the film's own.
        Dim Staged As String
        ' The ".part" in the name makes Tidy treat the joined film as partial. The target's
        ' extension is kept so JoinAsync picks its flags by it.
        Staged = Path.Combine(WorkDir, "Film.part" & Path.GetExtension(Target))

        Failure = Await JoinAsync(SpanFile, WorkDir, Staged, Formula, Cancel, Wanted).ConfigureAwait(False)
        If Cancel.IsCancellationRequested Then Return Stopped(Said, WorkDir)
        If Failure <> "" Then
            Said.Why = "Could not update: " & Failure
            Tidy(WorkDir, SpanFile, False)

            Return Said
        End If

        Told(Wanted, 1)

        Dim Version As String
        Version = Await FfmpegVersionAsync().ConfigureAwait(False)

        Dim Recipe_ As String
        ' Part reads this "Name=value; …" form back, and the quality check above relies on the
        ' "Recipe" and "Quality" fields.
        Recipe_ = Tagged(Project, Staged, Target, Wanted.CarryFrom, "Recipe=" & Formula.Hash & "; Quality=" & Wanted.Quality.ToString() & "; Renderer=" & Renderer.ToString(CultureInfo.InvariantCulture) & "; Ffmpeg=" & Version & "; Encoder=" & Said.Encoder)
        If Recipe_ <> "" Then
            Said.Why = "Could not update: " & Recipe_
            Tidy(WorkDir, SpanFile, False)

            Return Said
        End If

        'One more look for a stop before the film is set down.
        If Cancel.IsCancellationRequested Then Return Stopped(Said, WorkDir)

        Dim Ready As New Staging With {.Staged = Staged, .Target = Target, .Work = WorkDir, .Kept = SpanFile}

        'The film is put in place only if its sources are unchanged since they were read.
        For Each Pair As KeyValuePair(Of String, Source) In Sources
            Ready.Stamps(Pair.Value.FullPath) = Pair.Value.Stamp
        Next
        If Wanted.Hold Then
            Dim Holding As String = Held(Ready, Said)

            If Holding <> "" Then Said.Why = "Could not update: " & Holding
            Return Said
        End If

        Dim Result As String = Install(Ready, Said.Changed)

        If Result <> "" Then
            ' A changed source is reported in its own words, with no "Could not update" before
            ' it.
            Said.Why = If(Said.Changed, Result, "Could not update: " & Result)
            Return Said
        End If

        Said.Made = True
        Return Said
    End Function

    ''' <summary>Turns one span of the recipe into a file of its own, by way of the filtergraph and the chosen encoder.</summary>
    Private Shared Async Function SpanAsync(Recipe As RenderRecipe, Span As RenderSpan, Sources As Dictionary(Of String, Source), Kind As Quality, Encoder As String, Final As String, Cancel As CancellationToken, Wanted As Options) As Task(Of String)
        Dim Inputs As New List(Of String)
        Dim Graph As String

        Try
            Graph = GraphOf(Recipe, Span, Sources, Inputs, Wanted.FastPath)
        Catch Ex As Exception
            Return Ex.Message
        End Try

        'The filtergraph is given its own file, and the span is written under a
        'working name until it is complete.
        Dim GraphFile As String = Final & ".graph"
        Dim Working As String = Final & ".part"

        Try
            File.WriteAllText(GraphFile, Graph, New UTF8Encoding(False))
        Catch Ex As Exception
            Return Ex.Message
        End Try

        Dim Specifics As New List(Of String) From {
            "-hide_banner", "-nostdin", "-nostats", "-v", "error", "-y",
            "-copyts"}

        Specifics.AddRange(Inputs)

        Specifics.AddRange({Await GraphOptionAsync(), GraphFile, "-map", "[v]", "-map", "[a]"})

        Specifics.AddRange(EncoderArguments(Kind, Encoder, Recipe.Rate))
        ' Span sound is kept as PCM and encoded to AAC only once, at the join, so no lossy
        ' sound encoding is repeated at each span boundary. fps_mode passthrough keeps the
        ' graph's own timestamps.
        Specifics.AddRange({"-c:a", "pcm_s16le",
                "-video_track_timescale", Timescale(Recipe.Rate).ToString(CultureInfo.InvariantCulture),
                "-fps_mode", "passthrough",
                "-f", "mov", Working})

        ' The timeout grows with the span's length. For example, a 10 s span gets 600 + 300 =
        ' 900 s.
        Dim Stays As Double = (New Instant(Span.Count, 1) / Recipe.Rate).Seconds

        Dim Run As FfmpegPipe.Result = Await FfmpegPipe.RunAsync(FenreVel.VideoConvert.Tool, Specifics, Cancel,
             TimeSpan.FromSeconds(600 + 30 * Stays), Wanted.Level(), True).ConfigureAwait(False)

        Try : File.Delete(GraphFile) : Catch : End Try

        If Run.Canceled OrElse Cancel.IsCancellationRequested Then
            SideFile.Tidy(Working)

            Return "Stopped."
        End If
        If Not Run.Succeeded OrElse Not File.Exists(Working) Then
            SideFile.Tidy(Working)

            Return Complaint(Run)
        End If

        Try
            FenreVel.Net48.MoveFile(Working, Final, True)
        Catch Ex As Exception
            SideFile.Tidy(Working)

            Return Ex.Message
        End Try

        Return ""
    End Function

    ''' <summary>Plans a recording of the project's sound alone.</summary>
    Public Shared Async Function PlanSoundAsync(Project As VideoProject, ProjectFolder As String, Target As String, Cancel As CancellationToken) As Task(Of SoundPlan)
        Dim Plan As New SoundPlan()

        If Not FenreVel.VideoConvert.Ready Then
            Plan.Why = "Needs " & FenreVel.VideoConvert.Missing
            Return Plan
        End If
        If SoundEncoding(Target) Is Nothing Then
            Plan.Why = "A recording called " & Path.GetFileName(Target) & " cannot be written here."
            Return Plan
        End If

        Dim Unlisted As New List(Of String)
        Dim Pieces As List(Of RenderPiece) = Planner.SoundPieces(Project, Unlisted)

        If Unlisted.Count > 0 Then
            Plan.Why = "A moment uses an asset the script does not list (" & Unlisted(0) & ")."
            Return Plan
        End If
        If Pieces.Count = 0 Then
            Plan.Why = "Nothing to hear yet."
            Return Plan
        End If

        Dim Sources As New Dictionary(Of String, Source)

        For Each Piece As RenderPiece In Pieces

            If Sources.ContainsKey(Piece.Asset.Id) Then Continue For

            Dim Full As String = SourcePathOf(ProjectFolder, Piece.Asset)

            If Full = "" OrElse Not File.Exists(Full) Then
                Plan.Why = "Cannot find " & Piece.Asset.Name
                Return Plan
            End If
            If String.Equals(Path.GetFullPath(Full), Path.GetFullPath(Target), StringComparison.OrdinalIgnoreCase) Then
                Plan.Why = "A recording never uses itself."
                Return Plan
            End If

            Dim These As SourceFacts = Await ProbeAsync(Full, Cancel).ConfigureAwait(False)

            If Cancel.IsCancellationRequested Then
                Plan.Canceled = True
                Plan.Why = "Stopped."
                Return Plan
            End If
            If These Is Nothing Then
                Plan.Why = "Cannot read " & Piece.Asset.Name
                Return Plan
            End If
            If Pieces.Where(Function(One As RenderPiece) One.Asset.Id = Piece.Asset.Id).Max(Function(One As RenderPiece) One.Out) > These.Ends + New Instant(1, 10) Then
                Plan.Why = Piece.Asset.Name & " has become shorter than the script needs."
                Return Plan
            End If

            Sources(Piece.Asset.Id) = New Source With {.FullPath = Full, .Facts = These, .Stamp = StampOf(Full)}
            Plan.Stamps(Full) = Sources(Piece.Asset.Id).Stamp
        Next

        Dim Length As Instant = Instant.Zero

        For Each One As RenderPiece In Pieces
            If One.Ends > Length Then Length = One.Ends
        Next

        Plan.Seconds = Length.Seconds

        ' The silence is rounded up to whole samples. For example, 2.5 s is 120000 samples.
        Dim HushMoments As Long = (Length * New Instant(48000, 1)).Ceiling()
        Dim Text As New StringBuilder()

        Text.Append("anullsrc=r=").Append(48000).Append(":cl=stereo,atrim=end_sample=").Append(HushMoments).Append("[hush];").Append(vbLf)

        Dim Heard As New List(Of String)
        Dim Given As Integer = 0

        For Each Piece As RenderPiece In Pieces
            Dim From As Source = Sources(Piece.Asset.Id)

            If From.Facts.HasSound Then
                Dim Mark As Instant = Piece.SourceAt(Piece.Start)
                Dim After As Instant = Piece.SourceAt(Piece.Ends)
                Dim Index As Integer = Opened(Plan.Inputs, From, Mark)

                Given += 1
                ' A zero start makes each delay count from the start of the recording.
                Text.Append(SoundChain(Piece, From.Facts, Index, Piece.Start, Piece.Ends, Mark, After, Instant.Zero, Given)).Append(";").Append(vbLf)
                Heard.Add("s" & Given)
            End If
        Next

        If Heard.Count = 0 Then
            Plan.Why = "Nothing to hear yet: none of the assets has any sound."
            Return Plan
        End If

        Text.Append("[hush]")
        For Each One As String In Heard
            Text.Append("[").Append(One).Append("]")
        Next
        ' The silence comes first and duration=first makes it set the length. normalize=0
        ' keeps each input's level instead of dividing it by the number of inputs.
        Text.Append("amix=inputs=").Append(Heard.Count + 1).Append(":duration=first:normalize=0")
        ' A mono project averages the two mixed channels.
        If Project.SoundChannels = 1 Then Text.Append(",pan=mono|c0=0.5*c0+0.5*c1")
        ' Resampling happens only when the project's rate is not the 48000 the mix is made at.
        If Project.SoundRate <> 48000 Then Text.Append(",aresample=").Append(Project.SoundRate)
        Text.Append("[a]")

        Plan.Graph = Text.ToString()
        Plan.Command = CommandOf(Plan, Target)

        Return Plan
    End Function

    ''' <summary>Sets the spans down as one film, with its sound encoded once.</summary>
    Private Shared Async Function JoinAsync(Spans As List(Of String), Work As String, Staged As String, Recipe As RenderRecipe, Cancel As CancellationToken, Wanted As Options) As Task(Of String)
        Dim Listing As String = Path.Combine(Work, "Spans.txt")

        Try
            ' Each single quote is written as '\'' so a path survives the concat list's
            ' quoting. -safe 0 lets the list hold absolute paths.
            File.WriteAllLines(Listing, Spans.Select(Function(One As String) "file '" & One.Replace("'", "'\''") & "'"), New UTF8Encoding(False))
        Catch Ex As Exception

            Return Ex.Message
        End Try

        Dim Specifics As New List(Of String) From {
            "-hide_banner", "-nostdin", "-nostats", "-v", "error", "-y",
            "-f", "concat", "-safe", "0", "-i", Listing,
            "-map", "0:v:0", "-map", "0:a:0",
            "-c:v", "copy", "-c:a", "aac", "-b:a", "192k"}
        Select Case Path.GetExtension(Staged).ToLowerInvariant()
            Case ".mp4", ".m4v", ".mov"
                ' +faststart moves the index to the front of MP4-family files.
                Specifics.AddRange({"-movflags", "+faststart"})
        End Select
        Specifics.Add(Staged)

        ' The timeout grows with the film's length: 600 s plus twice its seconds.
        Dim Stays As Double = (New Instant(Recipe.FrameCount, 1) / Recipe.Rate).Seconds

        Dim Run As FfmpegPipe.Result = Await FfmpegPipe.RunAsync(FenreVel.VideoConvert.Tool, Specifics, Cancel,
             TimeSpan.FromSeconds(600 + 2 * Stays), Wanted.Level(), True).ConfigureAwait(False)

        If Run.Canceled OrElse Cancel.IsCancellationRequested Then
            SideFile.Tidy(Staged)

            Return "Stopped."
        End If
        If Not Run.Succeeded OrElse Not File.Exists(Staged) Then
            SideFile.Tidy(Staged)

            Return Complaint(Run)
        End If

        Return ""
    End Function

    ''' <summary>The picture encoder for a quality: libx264 for a publish, otherwise the hardware encoder when it works in this session.</summary>
    Public Shared Async Function EncoderAsync(Kind As Quality) As Task(Of String)
        If Kind = Quality.Publish Then Return "libx264"

        Dim Check As Task(Of Boolean)

        SyncLock Gate
            ' The probe starts once under the lock, and every caller awaits the same task.
            If Hardware Is Nothing Then Hardware = HardwareWorksAsync()

            Check = Hardware
        End SyncLock

        Dim Works As Boolean = Await Check.ConfigureAwait(False)

        Return If(Works, "h264_qsv", "libx264")
    End Function

    ''' <summary>True when the hardware encoder can encode a few frames of a small test picture.</summary>
    Private Shared Async Function HardwareWorksAsync() As Task(Of Boolean)
        Dim Said As FfmpegPipe.Result = Await FfmpegPipe.RunAsync(FenreVel.VideoConvert.Tool, {
                "-hide_banner", "-nostdin", "-v", "error",
                "-f", "lavfi", "-i", "color=c=black:s=320x240:r=30",
                "-frames:v", "10",
                "-c:v", "h264_qsv", "-global_quality", "23",
                "-f", "null", "-"}, CancellationToken.None, TimeSpan.FromSeconds(30), ProcessPriorityClass.Normal, True).ConfigureAwait(False)

        Return Said.Succeeded
    End Function

    ''' <summary>The version of ffmpeg, read once per session.</summary>
    Private Shared Function FfmpegVersionAsync() As Task(Of String)
        SyncLock Gate
            ' The version is read once and shared by every render in the session.
            If Version_ Is Nothing Then Version_ = VersionReadAsync()

            Return Version_
        End SyncLock
    End Function

    ''' <summary>The option that reads a filtergraph from a file: "-/filter_complex" from ffmpeg 7 on,
    ''' "-filter_complex_script" in the ffmpeg before it (Debian 12 has 5.1).</summary>
    Private Shared Async Function GraphOptionAsync() As Task(Of String)
        Dim Major As Integer
        Dim Version As String = Await FfmpegVersionAsync().ConfigureAwait(False)
        Return If(Integer.TryParse(Version.Split("."c, "-"c)(0), Major) AndAlso Major < 7, "-filter_complex_script", "-/filter_complex")
    End Function

    ''' <summary>Reads the version of ffmpeg from its own first line.</summary>
    Private Shared Async Function VersionReadAsync() As Task(Of String)
        Dim Output As FfmpegPipe.Result = Await FfmpegPipe.RunAsync(FenreVel.VideoConvert.Tool, {"-hide_banner", "-version"}, CancellationToken.None, TimeSpan.FromSeconds(30), ProcessPriorityClass.Normal).ConfigureAwait(False)
        Dim Opening As String() = If(Encoding.UTF8.GetString(Output.Output).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault(), "").Split(" "c)

        ' The version is the third word of the first line, but only when that line starts with
        ' "ffmpeg". Any other output gives "unknown".
        Return If(Opening.Length >= 3 AndAlso Opening(0) = "ffmpeg", Opening(2), "unknown")
    End Function

    ''' <summary>Tells whether a file carries pictures, sound, both or neither, with their facts.</summary>
    Public Shared Async Function ProbeAsync(FullPath As String, Cancel As CancellationToken) As Task(Of SourceFacts)
        If Not FenreVel.VideoConvert.Ready OrElse Not File.Exists(FullPath) Then Return Nothing

        Dim Ran As FfmpegPipe.Result = Await FfmpegPipe.RunAsync(FenreVel.VideoConvert.Prober,
             {"-v", "error", "-show_entries", "stream=index,codec_type,time_base,r_frame_rate,width,height,sample_aspect_ratio,channels,color_transfer:stream_disposition=attached_pic:stream_side_data=rotation:format=start_time,duration",
              "-of", "json", FullPath}, Cancel, TimeSpan.FromSeconds(30), ProcessPriorityClass.Normal).ConfigureAwait(False)

        If Not Ran.Succeeded Then Return Nothing

        Try
            ' A missing start_time or duration counts as zero.
            Dim Facts As New SourceFacts With {.Size = New FileInfo(FullPath).Length}

            Using Whole As JsonDocument = JsonDocument.Parse(Ran.Output)
                Dim Head As JsonElement

                If Whole.RootElement.TryGetProperty("format", Head) Then
                    Facts.Start = TimeOf(Head, "start_time", Instant.Zero)
                    Facts.Ends = Facts.Start + TimeOf(Head, "duration", Instant.Zero)
                End If

                Dim Streams As JsonElement

                If Whole.RootElement.TryGetProperty("streams", Streams) Then
                    For Each Stream As JsonElement In Streams.EnumerateArray()
                        Select Case WordsOf(Stream, "codec_type")
                            Case "video"
                                ' Only the first video stream that is not a cover picture is
                                ' used.
                                If Not Facts.HasPicture AndAlso Not IsCover(Stream) Then
                                    Facts.HasPicture = True
                                    Facts.TimeBase = TimeOf(Stream, "time_base", New Instant(1, 1))
                                    Facts.Rate = TimeOf(Stream, "r_frame_rate", Instant.Zero)
                                    ' PQ and HLG transfers mark HDR.
                                    Facts.Hdr = {"smpte2084", "arib-std-b67"}.Contains(WordsOf(Stream, "color_transfer"))
                                    Shown(Stream, Facts)
                                End If
                            Case "audio"
                                ' Only the first audio stream is used. A missing channel count
                                ' leaves 0, which SoundChain treats as not mono.
                                If Not Facts.HasSound Then
                                    Facts.HasSound = True
                                    Dim AudioChannels As JsonElement

                                    If Stream.TryGetProperty("channels", AudioChannels) AndAlso AudioChannels.ValueKind = JsonValueKind.Number Then Facts.Channels = AudioChannels.GetInt32()
                                End If

                        End Select
                    Next
                End If
            End Using

            Return Facts
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>Writes a recording of the project's sound alone in place of the target.</summary>
    Public Shared Async Function RenderSoundAsync(Project As VideoProject, ProjectFolder As String, Target As String, Cancel As CancellationToken) As Task(Of Outcome)
        Dim Said As New Outcome With {.Film = Target}
        Dim Plan As SoundPlan = Await PlanSoundAsync(Project, ProjectFolder, Target, Cancel).ConfigureAwait(False)

        If Plan.Why <> "" Then
            Said.Canceled = Plan.Canceled
            Said.Why = Plan.Why
            Return Said
        End If

        Dim GraphFile As String = Target & ".graph"
        ' The working name keeps the target's extension, so SoundEncoding picks the same
        ' encoder for it.
        Dim Working As String = Target & ".part" & Path.GetExtension(Target)

        Try
            File.WriteAllText(GraphFile, Plan.Graph, New UTF8Encoding(False))
        Catch Ex As Exception
            Said.Why = Ex.Message
            Return Said
        End Try

        ' The timeout grows with length. For example, a 60 s recording gets 600 + 240 = 840 s.
        Dim Run As FfmpegPipe.Result = Await FfmpegPipe.RunAsync(FenreVel.VideoConvert.Tool, SoundArguments(Plan, Working, GraphFile, Await GraphOptionAsync()), Cancel,
             TimeSpan.FromSeconds(600 + 4 * Plan.Seconds), ProcessPriorityClass.Normal, True).ConfigureAwait(False)

        Try : File.Delete(GraphFile) : Catch : End Try

        If Run.Canceled OrElse Cancel.IsCancellationRequested Then
            SideFile.Tidy(Working)
            Said.Canceled = True
            Said.Why = "Stopped."
            Return Said
        End If
        If Not Run.Succeeded OrElse Not File.Exists(Working) Then
            SideFile.Tidy(Working)
            Said.Why = Complaint(Run)
            Return Said
        End If

        ' Sources are checked after writing and before replacing, so a recording of files that
        ' changed meanwhile is never put in place.
        For Each Pair As KeyValuePair(Of String, String) In Plan.Stamps
            If StampOf(Pair.Key) <> Pair.Value Then
                SideFile.Tidy(Working)
                Said.Why = Path.GetFileName(Pair.Key) & " changed while the recording was being made."
                Return Said
            End If
        Next

        Try
            FenreVel.Net48.MoveFile(Working, Target, True)
        Catch Ex As Exception
            SideFile.Tidy(Working)
            Said.Why = Ex.Message
            Return Said
        End Try

        Said.Made = True
        Return Said
    End Function

    ''' <summary>The filtergraph of one span: a background, the pictures laid over it, and the sound mixed over silence.</summary>
    Private Shared Function GraphOf(Recipe As RenderRecipe, Span As RenderSpan, Sources As Dictionary(Of String, Source), Inputs As List(Of String), Optional FastPath As Boolean = True) As String
        Dim Rate As Instant = Recipe.Rate
        ' The span's bounds in seconds, with the end exclusive. For example, frame 300 at 30/1
        ' is 10 s.
        Dim SpanT0 As Instant = New Instant(Span.First, 1) / Rate
        Dim Ends As Instant = New Instant(Span.First + Span.Count, 1) / Rate
        Dim FrameRate As String = Rate.Numerator.ToString(CultureInfo.InvariantCulture) & "/" & Rate.Denominator.ToString(CultureInfo.InvariantCulture)

        'When one full-screen picture is everything the span shows, no background is made.
        Dim Background As Drawing.Color = Recipe.Background
        Dim Lone As RenderPiece = If(FastPath, LonePicture(Recipe, Span, Sources), Nothing)

        ' This counts graphs, not finished spans. A span whose graph is built again on the
        ' second, software attempt is counted twice.
        If Lone IsNot Nothing Then Interlocked.Increment(_FastSpans)


        Dim Text As New StringBuilder()

        If Lone Is Nothing Then
            Text.Append("color=c=0x").Append(Background.R.ToString("X2")).Append(Background.G.ToString("X2")).Append(Background.B.ToString("X2"))
            Text.Append(":s=").Append(Recipe.Width).Append("x").Append(Recipe.Height).Append(":r=").Append(FrameRate)
            ' trim end_frame makes the background exactly Count frames long, and that length
            ' bounds the span's picture.
            Text.Append(",trim=end_frame=").Append(Span.Count).Append(",format=yuv420p[base];").Append(vbLf)
        End If

        'The silence is exactly as long as the span.
        Dim Silence As Instant = New Instant(Span.Count, 1) / Rate * New Instant(48000, 1)
        Dim HushMoments As Long = Silence.Rounded()

        Text.Append("anullsrc=r=").Append(48000).Append(":cl=stereo,atrim=end_sample=").Append(HushMoments).Append("[hush];").Append(vbLf)

        ' On the fast path no base exists yet. The lone picture's own label becomes the
        ' current one, and since LonePicture allows only one picture piece, no overlay ever
        ' reads the empty label.
        Dim Current As String = If(Lone Is Nothing, "base", "")
        Dim Heard As New List(Of String)
        Dim Given As Integer = 0

        For Each Piece As RenderPiece In Span.Pieces
            Dim Piece_ As RenderPiece = Piece
            Dim At As Instant = Planner.Max(Piece_.Start, SpanT0)
            Dim Till As Instant = Planner.Min(Piece_.Ends, Ends)

            ' A piece that does not overlap this span gets no chain at all.
            If Till <= At Then Continue For

            Dim From As Source = Sources(Piece_.Asset.Id)
            ' A piece asking for pictures or sound from a file that has none is skipped rather
            ' than reported.
            If Piece_.Picture AndAlso Not From.Facts.HasPicture Then Continue For
            If Not Piece_.Picture AndAlso Not From.Facts.HasSound Then Continue For

            Dim Mark As Instant = Piece_.SourceAt(At)
            Dim After As Instant = Piece_.SourceAt(Till)
            Dim Index As Integer = Opened(Inputs, From, Mark)

            ' One counter numbers picture and sound labels alike, so the p, o and s labels
            ' never clash.
            Given += 1

            If Piece_.Picture Then
                Text.Append(PictureChain(Piece_, From.Facts, Index, Rate, FrameRate, Span, SpanT0, After, Given)).Append(";").Append(vbLf)

                If Piece_ Is Lone Then
                    Current = "p" & Given
                Else
                    ' Overlays stack in the order of Span.Pieces, so a later piece lies on
                    ' top. eof_action=pass lets what is beneath show once the piece's frames
                    ' run out.
                    Text.Append("[").Append(Current).Append("][p").Append(Given).Append("]overlay=x=").Append(Piece_.Area.X).Append(":y=").Append(Piece_.Area.Y)
                    Text.Append(":eof_action=pass[o").Append(Given).Append("];").Append(vbLf)
                    Current = "o" & Given
                End If
            Else
                Text.Append(SoundChain(Piece_, From.Facts, Index, At, Till, Mark, After, SpanT0, Given)).Append(";").Append(vbLf)
                Heard.Add("s" & Given)
            End If
        Next

        Text.Append("[").Append(Current).Append("]null[v];").Append(vbLf)

        If Heard.Count = 0 Then
            ' A span with no sound still gets a silent track, because every span file must
            ' carry an audio stream for the join to map 0:a:0.
            Text.Append("[hush]anull[a]")
        Else
            Text.Append("[hush]")
            For Each One As String In Heard
                Text.Append("[").Append(One).Append("]")
            Next
            Text.Append("amix=inputs=").Append(Heard.Count + 1).Append(":duration=first:normalize=0[a]")
        End If

        Return Text.ToString()
    End Function

    ''' <summary>The one picture a span shows, when it fills the whole screen for the whole span; otherwise Nothing.</summary>
    Private Shared Function LonePicture(Recipe As RenderRecipe, Span As RenderSpan, Sources As Dictionary(Of String, Source)) As RenderPiece
        Dim Found As RenderPiece = Nothing

        For Each Piece As RenderPiece In Span.Pieces
            If Piece.Picture Then
                If Found IsNot Nothing Then Return Nothing

                Found = Piece
            End If
        Next
        If Found Is Nothing Then Return Nothing

        Dim From As Source = Nothing

        If Not Sources.TryGetValue(Found.Asset.Id, From) OrElse Not From.Facts.HasPicture Then Return Nothing

        'The picture covers the whole screen,
        Dim Area As Rectangle = Found.Area

        If Area.X <> 0 OrElse Area.Y <> 0 OrElse Area.Width <> Recipe.Width OrElse Area.Height <> Recipe.Height Then Return Nothing

        'and every frame of the span.
        If Found.FirstFrame(Recipe.Rate) > Span.First OrElse Found.EndFrame(Recipe.Rate) < Span.First + Span.Count Then Return Nothing

        Return Found
    End Function

    ''' <summary>Adds a source to the inputs, sought to a little before the time needed, and returns its index.</summary>
    Private Shared Function Opened(Inputs As List(Of String), Known As Source, Needed As Instant) As Integer
        ' The input is opened this far ahead of the needed time so decoding has settled by
        ' then. Transport streams get 8 s. For example, a piece needed at 40 s of an .mts file
        ' opens at 32 s.
        Dim Settles As Instant = New Instant(1, 1)
        Dim Extension As String = Path.GetExtension(Known.FullPath).ToLowerInvariant()

        If Extension = ".ts" OrElse Extension = ".mts" OrElse Extension = ".m2ts" OrElse Extension = ".tsv" Then Settles = New Instant(8, 1)

        ' The new input's zero-based index is the number of "-i" already added. Each piece
        ' gets an input of its own, even from the same file, because each has its own seek
        ' point.
        Dim Given As Integer = Inputs.Where(Function(One As String) One = "-i").Count()
        Dim SeekAt As Instant = Needed - Settles

        ' With -seek_timestamp 1 the -ss value is an actual timestamp in the file's own time
        ' and is not offset by the file's start time, which matches Start and the piece times.
        ' When the seek point falls at or before the start, the file is simply read from its
        ' beginning.
        If SeekAt > Known.Facts.Start Then Inputs.AddRange({"-seek_timestamp", "1", "-ss", SeekAt.ForCommandLine()})
        ' -noaccurate_seek keeps the frames decoded between the keyframe and the seek point.
        ' The graph's own trims, which work in source time because of -copyts, make the exact
        ' cut.
        Inputs.AddRange({"-noaccurate_seek", "-i", Known.FullPath})

        Return Given
    End Function

    ''' <summary>The chain of filters that times, scales and places one picture.</summary>
    Private Shared Function PictureChain(Piece As RenderPiece, Facts As SourceFacts, Index As Integer, Rate As Instant, RateSaid As String, Span As RenderSpan, T0 As Instant, Finishes As Instant, Count As Integer) As String
        Dim OnScreen As Instant = Piece.Start - T0
        ' The clock must hold the time base, the in-point, the stretch and the shift as whole
        ' ticks; otherwise the setpts expression below would round and pictures would drift
        ' off their frames.
        Dim Tick As Long = TickFor(Facts.TimeBase, Piece.Stretch, Piece.In, OnScreen)
        Dim ThisRate As Instant = New Instant(Tick, 1)
        Dim CutAt As Instant = Piece.In * ThisRate
        Dim Delay As Instant = OnScreen * ThisRate
        ' Head and Tail are the piece's first and end frames counted from the span's first
        ' frame, clipped to the span. For example, with a span of frames 300 to 389 and a
        ' piece covering frames 280 to 349, Head is 0 and Tail is 50.
        Dim Head As Long = Math.Max(Piece.FirstFrame(Rate), Span.First) - Span.First
        Dim Tail As Long = Math.Min(Piece.EndFrame(Rate), Span.First + Span.Count) - Span.First
        Dim Graph As New StringBuilder()
        Graph.Append("[").Append(Index).Append(":v]")
        ' Reading stops 2 s past the last source time needed, which leaves fps and tpad enough
        ' frames near the end.
        Graph.Append("trim=end=").Append((Finishes + New Instant(2, 1)).ForCommandLine()).Append(",")
        Graph.Append("settb=1/").Append(Tick).Append(",")
        ' With -copyts the timestamps stay in tick units of the source's own time, so the
        ' expression is (PTS − In) × Stretch + OnScreen, all in whole ticks. For example, with
        ' tick 30, In = 2 s and a piece starting 1 s into the span, CutAt is 60 and Delay is
        ' 30, so source tick 60 lands at span tick 30.
        Graph.Append("setpts=(PTS-").Append(CutAt.Numerator).Append(")*").Append(Piece.Stretch.Numerator).Append("/").Append(Piece.Stretch.Denominator)
        Graph.Append("+(").Append(Delay.Numerator).Append("),")
        ' fps sets the time base to one frame, so the start_pts and end_pts of the following
        ' trim are frame numbers.
        Graph.Append("fps=fps=").Append(RateSaid).Append(":round=near,")
        ' The last frame is cloned for 2 s, so a piece whose source ends just short of Tail
        ' still fills its frames.
        Graph.Append("tpad=stop_mode=clone:stop_duration=2,")
        Graph.Append("trim=start_pts=").Append(Head).Append(":end_pts=").Append(Tail).Append(",")
        'A high dynamic range picture is tone-mapped into the standard range.
        If Facts.Hdr Then Graph.Append("zscale=t=linear:npl=100,format=gbrpf32le,zscale=p=bt709,tonemap=tonemap=hable:desat=0,zscale=t=bt709:m=bt709:r=tv,")
        ' setsar=1 and yuv420p make every picture match the background, so overlay and concat
        ' see square pixels in a single format.
        Graph.Append("scale=").Append(Piece.Area.Width).Append(":").Append(Piece.Area.Height).Append(":flags=bicubic,setsar=1,format=yuv420p")
        Graph.Append("[p").Append(Count).Append("]")

        Return Graph.ToString()
    End Function

    ''' <summary>The chain of filters that cuts, stretches, mixes and places one piece of sound.</summary>
    Private Shared Function SoundChain(Piece As RenderPiece, Facts As SourceFacts, Index As Integer, From As Instant, Till As Instant, Begins As Instant, Finishes As Instant, T0 As Instant, Count As Integer) As String
        Dim Rate As Instant = New Instant(48000, 1)
        Dim Text As New StringBuilder()
        Text.Append("[").Append(Index).Append(":a]aresample=").Append(48000).Append(",")

        If Facts.Channels = 1 Then Text.Append("pan=stereo|c0=c0|c1=c0,")

        Text.Append("aformat=sample_fmts=fltp:sample_rates=").Append(48000).Append(":channel_layouts=stereo,")
        ' The trim points are in source samples, because aresample leaves the time base at
        ' 1/48000 and -copyts keeps source time. For example, Begins = 12.5 s gives start_pts
        ' = 600000.
        Text.Append("atrim=start_pts=").Append((Begins * Rate).Rounded()).Append(":end_pts=").Append((Finishes * Rate).Rounded()).Append(",")
        Text.Append("asetpts=PTS-STARTPTS,")

        'A stretched piece has its tempo changed, in halvings where atempo needs them.
        If Piece.Stretch <> New Instant(1, 1) Then
            ' atempo takes the inverse of the stretch. A factor below 0.5 is split into 0.5
            ' steps. For example, stretch 3 gives shrink 1/3, which becomes atempo=0.5
            ' followed by atempo=0.666666667.
            Dim Shrink As Instant = New Instant(1, 1) / Piece.Stretch, Half As Instant = New Instant(1, 2)

            Do While Shrink < Half
                Text.Append("atempo=0.5,")
                Shrink = Shrink / Half
            Loop
            Text.Append("atempo=").Append(Shrink.Seconds.ToString("0.#########", CultureInfo.InvariantCulture)).Append(",")
        End If

        ' The stretched sound is cut to exactly the piece's share of the span: (Till − From) ×
        ' 48000 samples.
        Text.Append("atrim=end_sample=").Append(((Till - From) * Rate).Rounded()).Append(",")
        Text.Append(Mixing(Piece, From))

        ' The "S" suffix makes the delay a count of samples, and all=1 applies it to every
        ' channel. For example, a piece starting 2 s into the span is delayed by 96000
        ' samples.
        Text.Append("adelay=delays=").Append(((From - T0) * Rate).Rounded()).Append("S:all=1")
        Text.Append("[s").Append(Count).Append("]")

        Return Text.ToString()
    End Function

    ''' <summary>The filters for a piece's pan and volume.</summary>
    Friend Shared Function Mixing(Piece As RenderPiece, From As Instant) As String
        Dim Text As New StringBuilder()
        Dim Flat As Double

        If Piece.Pan <> 0 Then
            ' Positive pan lowers the left channel and negative pan the right. For example,
            ' pan 0.5 gives left 0.5 and right 1, and pan −1 gives left 1 and right 0.
            Dim LeftGain As Double = Math.Min(1, 1 - Piece.Pan), RightGain As Double = Math.Min(1, 1 + Piece.Pan)

            Text.Append("pan=stereo|c0=").Append(Level(LeftGain)).Append("*c0|c1=").Append(Level(RightGain)).Append("*c1,")
        End If
        ' A constant volume is folded into one gain, with no filter at all when the gain is 1.
        If Piece.Volume.IsConstant(Flat) Then
            Dim Gain As Double = Flat * Piece.LayerGain

            If Gain <> 1 Then Text.Append("volume=").Append(Level(Gain)).Append(",")
        Else
            ' The volume expression is built from the offset at which this cut starts within
            ' the piece.
            Text.Append("aeval=val(ch)*").Append(Level(Piece.LayerGain)).Append("*(").Append(Piece.Volume.Expression(From - Piece.Start)).Append("):c=same,")
        End If

        Return Text.ToString()
    End Function

    ''' <summary>A number as ffmpeg reads it.</summary>
    Private Shared Function Level(Value As Double) As String
        ' The invariant culture keeps "." as the decimal mark in every locale. For example,
        ' 0.5 is written "0.5" and 1 is written "1".
        Return Value.ToString("0.##########", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The smallest clock per second in which all the given times are whole ticks.</summary>
    Private Shared Function TickFor(TimeBase As Instant, Stretch As Instant, [In] As Instant, Shift As Instant) As Long
        ' The least common multiple of the denominators. For example, time base 1/90000 with
        ' In = 1/7 s gives 630000. BigInteger keeps the intermediate products from overflowing
        ' before the range check.
        Dim Tick As BigInteger = BigInteger.One

        For Each Term As Instant In {TimeBase, TimeBase * Stretch, [In], [In] * Stretch, Shift}
            Dim Part As BigInteger = New BigInteger(Term.Denominator)

            Tick = Tick / BigInteger.GreatestCommonDivisor(Tick, Part) * Part
        Next
        ' SpanAsync catches this and reports it as the span's failure.
        If Tick > Integer.MaxValue Then Throw New InvalidOperationException("A moment's times cannot be placed exactly in a clock ffmpeg accepts.")

        Return CType(Tick, Long)
    End Function

    ''' <summary>A film's clock per second: the frame rate's numerator, times ten until it has at least five figures.</summary>
    Private Shared Function Timescale(Rate As Instant) As Long
        Dim Base As Long = Rate.Numerator

        ' For example, 30 becomes 30000, 25 becomes 25000, and 24000 stays as it is.
        Do While Base < 10000
            Base = Base * 10
        Loop

        Return Base
    End Function

    ''' <summary>The command-line arguments that encode the pictures with the encoder said.</summary>
    Private Shared Function EncoderArguments(Kind As Quality, Encoder As String, Rate As Instant) As String()
        ' A keyframe every two seconds, and at least every frame. For example, 30/1 gives 60.
        Dim Gop As String = Math.Max(1L, (New Instant(2, 1) * Rate).Rounded()).ToString(CultureInfo.InvariantCulture)

        ' The same hardware arguments serve both qualities, but EncoderAsync hands the
        ' hardware encoder only to a Build.
        If Encoder = "h264_qsv" Then Return {"-c:v", "h264_qsv", "-global_quality", "23", "-g", Gop}
        If Kind = Quality.Publish Then Return {"-c:v", "libx264", "-preset", "medium", "-crf", "18", "-pix_fmt", "yuv420p", "-g", Gop}

        Return {"-c:v", "libx264", "-preset", "veryfast", "-crf", "20", "-pix_fmt", "yuv420p", "-g", Gop}
    End Function

    ''' <summary>The settings a span is made with, part of its file name.</summary>
    Private Shared Function Settings(Kind As Quality, Encoder As String, Rate As Instant) As String
        Return Renderer.ToString(CultureInfo.InvariantCulture) & " " & Kind.ToString() & " " & String.Join(" ", EncoderArguments(Kind, Encoder, Rate))
    End Function

    ''' <summary>Writes the tags and the recipe into a made film; empty when they were written.</summary>
    Private Shared Function Tagged(Project As VideoProject, Staged As String, Target As String, CarryFrom As String, RecipeValue As String) As String
        Dim Carried As New List(Of KeyValuePair(Of String, String))

        'Fields the project sets itself are not carried over from the old film.
        Dim Dropped As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Index As Integer = 0 To TagNames.GetLength(0) - 1
            Dropped.Add(TagNames(Index, 1))
        Next
        ' These two fields are never carried into a new film.
        Dropped.Add("LASTWATCHED")
        Dropped.Add("RESUMEPOINT")

        'The project's own upper-case fields are written as they are.
        Dim OwnFields As New List(Of KeyValuePair(Of String, String))

        For Each Field In Project.Tags
            Dim Known As Boolean = False

            For Index As Integer = 0 To TagNames.GetLength(0) - 1
                If String.Equals(TagNames(Index, 0), Field.Key, StringComparison.OrdinalIgnoreCase) Then Known = True
            Next
            ' Only an upper-case key that is not one of the known fields, with a non-blank
            ' value, is written. It also goes into Dropped, so the project's value wins over
            ' the old film's.
            If Not Known AndAlso Field.Key = Field.Key.ToUpperInvariant() AndAlso Not String.IsNullOrWhiteSpace(Field.Value) Then
                Dropped.Add(Field.Key)
                OwnFields.Add(New KeyValuePair(Of String, String)(Field.Key, Field.Value.Trim()))
            End If
        Next

        'The other fields are carried from the film asked for, or from the old film.
        Dim From As String = If(CarryFrom <> "", CarryFrom, If(File.Exists(Target), Target, ""))

        ' A file that FrameStack reports as cloud-only is not read.
        If From <> "" AndAlso File.Exists(From) AndAlso Not FrameStack.IsCloudOnly(From) Then
            For Each Field In TagFields.Read(From)
                If Not Dropped.Contains(Field.Key) Then Carried.Add(Field)
            Next
        End If

        For Index As Integer = 0 To TagNames.GetLength(0) - 1

            Dim Value As String = Project.Tag(TagNames(Index, 0)).Trim()

            If Value = "" Then
                Continue For
            ElseIf TagNames(Index, 1) = "TRACK" OrElse TagNames(Index, 1) = "YEAR" Then
                Dim AsNumber As UInteger
                If Not UInteger.TryParse(Value, AsNumber) Then
                    Continue For
                End If
            End If

            Carried.Add(New KeyValuePair(Of String, String)(TagNames(Index, 1), Value))
        Next

        ' The order is carried fields, then known fields, then the project's own upper-case
        ' fields.
        Carried.AddRange(OwnFields)
        If Carried.Count > 0 AndAlso Not TagFields.Write(Staged, Carried) Then Return "The film's tags could not be written."

        If Not TagFields.WriteRecipe(Staged, RecipeValue) Then Return "The film's recipe could not be written."
        ' The recipe is read back, so a write that did not hold is caught before the film is
        ' placed.
        If TagFields.Recipe(Staged) <> RecipeValue Then Return "The film's recipe did not stay written."

        Return ""
    End Function

    ''' <summary>Puts a film in place of the target, by way of a copy on the target's drive when needed.</summary>
    Private Shared Function SwappedIn(Staged As String, Target As String, Optional Beside As String = "") As String
        Try
            Dim Ready As String = Staged

            If Beside <> "" AndAlso File.Exists(Beside) Then
                Ready = Beside
            ElseIf Not SameDrive(Staged, Target) Then
                ' A copy across drives is made first, so the final step is a replace or move
                ' on the target's drive.
                Ready = Target & ".part"
                File.Copy(Staged, Ready, True)
                File.SetAttributes(Ready, File.GetAttributes(Ready) Or FileAttributes.Hidden)
            End If
            If File.Exists(Target) Then
                ' File.Replace is called with no backup file, and metadata errors are ignored.
                File.Replace(Ready, Target, Nothing, True)
            Else
                File.Move(Ready, Target)
            End If
            ' The copy beside the target was hidden, and the placed film must not stay hidden.
            If (File.GetAttributes(Target) And FileAttributes.Hidden) = FileAttributes.Hidden Then File.SetAttributes(Target, File.GetAttributes(Target) And Not FileAttributes.Hidden)

            SideFile.Tidy(Staged)

            FilmMemory.Cleared(Target)

            Return ""
        Catch Ex As Exception
            ' On failure both the copy beside the target and the made film are removed.
            SideFile.Tidy(Target & ".part")
            SideFile.Tidy(Staged)

            If TypeOf Ex Is IOException AndAlso Ex.Message.IndexOf("being used by another process", StringComparison.OrdinalIgnoreCase) >= 0 Then Return Path.GetFileName(Target) & " is open in another program, so the new film could not be put in place. It is tried again at the next put-down."

            Return Ex.Message
        End Try
    End Function

    ''' <summary>True when two paths are on the same drive.</summary>
    Private Shared Function SameDrive(A As String, B As String) As Boolean
        ' Path roots are compared, so a UNC share root counts as a drive of its own.
        Return String.Equals(Path.GetPathRoot(Path.GetFullPath(A)), Path.GetPathRoot(Path.GetFullPath(B)), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>The identifier of the recipe a film was made from; empty when it has none.</summary>
    Public Shared Function RecipeOf(Film As String) As String
        Return Part(TagFields.Recipe(Film), "Recipe")
    End Function

    ''' <summary>The full path of an asset's file; empty when a reference to it cannot be resolved.</summary>
    Public Shared Function SourcePathOf(VideoFolder As String, Asset As VideoAsset) As String
        Dim Full As String = If(ProjectFolders.IsProjectName(VideoFolder), ProjectFolders.SourcePath(VideoFolder, Asset.Name), "")
        If Full = "" Then Full = Path.Combine(VideoFolder, Asset.Name)

        ' An asset name that is a reference is resolved. One that cannot be resolved gives an
        ' empty path.
        If Reference.Names(Asset.Name) Then
            Try
                Dim Found As Reference.Resolution = Reference.Resolve(Full, True, True, Nothing)

                Return If(Found.Found AndAlso File.Exists(Found.Path), Found.Path, "")
            Catch
                Return ""
            End Try
        End If

        Return Full
    End Function

    ''' <summary>The value of a named field in a recipe.</summary>
    Private Shared Function Part(Tagged As String, Name As String) As String
        For Each Field As String In (If(Tagged, "")).Split(";"c)

            ' Field names match case-sensitively. For example, "Recipe=ab; Quality=Build" with
            ' "Quality" gives "Build".
            If Field.Trim().StartsWith(Name & "=", StringComparison.Ordinal) Then Return Field.Trim().Substring(Name.Length + 1)
        Next

        Return ""
    End Function

    ''' <summary>Reports the call as stopped, clearing away partial files.</summary>
    Private Shared Function Stopped(Said As Outcome, Optional Work As String = "") As Outcome
        Said.Canceled = True
        Said.Why = "Stopped."
        ' Only partial files go, so finished spans stay for a later run.
        If Work <> "" Then Tidy(Work, Nothing, True)

        Return Said
    End Function

    ''' <summary>The work folder of a film.</summary>
    Private Shared Function WorkFolder(Wanted As Options, Target As String) As String
        ' The target's lower-cased full path is hashed, so the same film always gets the same
        ' folder whatever its case.
        Return Path.Combine(If(String.IsNullOrEmpty(Wanted.WorkRoot), Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Desktop Minder", "Renders"), Wanted.WorkRoot),
        Planner.Hashed(Path.GetFullPath(Target).ToLowerInvariant()).Substring(0, 16))
    End Function

    ''' <summary>Empties a work folder, except for its owner file and the spans to keep.</summary>
    Private Shared Sub Tidy(Work As String, Keep As List(Of String), Optional OnlyParts As Boolean = False)
        Try
            For Each FilePath As String In Directory.GetFiles(Work)
                If String.Equals(Path.GetFileName(FilePath), OwnerFile, StringComparison.OrdinalIgnoreCase) Then Continue For

                ' Partial files are anything with ".part" in its name, graph files and the
                ' join listing.
                Dim [Partial] As Boolean = Path.GetFileName(FilePath).IndexOf(".part", StringComparison.OrdinalIgnoreCase) >= 0 OrElse FilePath.EndsWith(".graph", StringComparison.OrdinalIgnoreCase) OrElse FilePath.EndsWith(".txt", StringComparison.OrdinalIgnoreCase)

                If OnlyParts AndAlso Not [Partial] Then Continue For
                'The spans to keep are left alone.
                If Not [Partial] AndAlso Keep IsNot Nothing AndAlso Keep.Contains(FilePath, StringComparer.OrdinalIgnoreCase) Then Continue For

                ' A file that cannot be deleted is left for a later tidy.
                Try : File.Delete(FilePath) : Catch : End Try
            Next
        Catch
        End Try
    End Sub

    ''' <summary>A file's change stamp: its size and its last write time.</summary>
    Private Shared Function StampOf(FullPath As String) As String
        Try
            Dim Information As FileInfo = New FileInfo(FullPath)

            ' The stamp is empty when the file cannot be read.
            Return Information.Length.ToString(CultureInfo.InvariantCulture) & "|" & Information.LastWriteTimeUtc.Ticks.ToString(CultureInfo.InvariantCulture)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>The width and height a picture is shown at, after its sample aspect ratio and any quarter turn.</summary>
    Private Shared Sub Shown(Stream As JsonElement, Facts As SourceFacts)
        Dim EyeWidth As Integer = NumberOf(Stream, "width")
        Dim FaceHeight As Integer = NumberOf(Stream, "height")
        Dim Relation As String = WordsOf(Stream, "sample_aspect_ratio"), Separator As Integer = Relation.IndexOf(":"c), Left As Integer, Right As Integer

        ' Width is scaled by the sample aspect ratio. For example, 720 × 480 at 32:27 is shown
        ' 853 wide.
        If Separator > 0 AndAlso Integer.TryParse(Relation.Substring(0, Separator), Left) AndAlso Integer.TryParse(Relation.Substring(Separator + 1), Right) AndAlso Left > 0 AndAlso Right > 0 Then EyeWidth = CInt(New Instant(EyeWidth * CType(Left, Long), Right).Rounded())

        Dim Turn As Boolean = False, Gone As JsonElement

        If Stream.TryGetProperty("side_data_list", Gone) AndAlso Gone.ValueKind = JsonValueKind.Array Then
            For Each Entry As JsonElement In Gone.EnumerateArray()
                Dim Degrees As JsonElement

                ' A rotation of ±90 or ±270 swaps width and height. When several entries
                ' exist, the last one wins.
                If Entry.TryGetProperty("rotation", Degrees) AndAlso Degrees.ValueKind = JsonValueKind.Number Then Turn = Math.Abs(Degrees.GetDouble()) Mod 180 = 90
            Next
        End If

        Facts.Width = If(Turn, FaceHeight, EyeWidth)
        Facts.Height = If(Turn, EyeWidth, FaceHeight)
    End Sub

    ''' <summary>True when a video stream is an attached cover picture.</summary>
    Private Shared Function IsCover(Stream As JsonElement) As Boolean
        Dim Tags As JsonElement, AsCover As JsonElement

        Return Stream.TryGetProperty("disposition", Tags) AndAlso Tags.TryGetProperty("attached_pic", AsCover) AndAlso AsCover.ValueKind = JsonValueKind.Number AndAlso AsCover.GetInt32() = 1
    End Function

    ''' <summary>A text property; empty when there is none.</summary>
    Private Shared Function WordsOf(Where As JsonElement, Name As String) As String
        Dim Found As JsonElement

        Return If(Where.TryGetProperty(Name, Found) AndAlso Found.ValueKind = JsonValueKind.String, Found.GetString(), "")
    End Function

    ''' <summary>A whole-number property; 0 when there is none.</summary>
    Private Shared Function NumberOf(Where As JsonElement, Name As String) As Integer
        Dim Found As JsonElement

        Return If(Where.TryGetProperty(Name, Found) AndAlso Found.ValueKind = JsonValueKind.Number, Found.GetInt32(), 0)
    End Function

    ''' <summary>A time property; the value given when there is none.</summary>
    Private Shared Function TimeOf(Where As JsonElement, Name As String, Otherwise As Instant) As Instant
        Dim Raw As String = WordsOf(Where, Name), Value As Instant = Nothing

        Return If(Instant.TryParse(Raw, Value), Value, Otherwise)
    End Function

    ''' <summary>The last line ffmpeg complained with, or its exit code.</summary>
    Private Shared Function Complaint(Run As FfmpegPipe.Result) As String
        Dim Lines As String() = (If(Run.Messages, "").Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries))

        ' With no message, the exit code is reported. Otherwise the last non-empty line is.
        If Lines.Length = 0 Then Return "ffmpeg stopped (" & Run.ExitCode.ToString(CultureInfo.InvariantCulture) & ")."

        Return Lines(Lines.Length - 1).Trim()
    End Function

    ''' <summary>Remembers that the hardware encoder is not to be used in this session.</summary>
    Private Shared Sub HardwareRefused()
        SyncLock Gate
            ' A finished false task replaces the probe, so later calls never try the hardware
            ' again.
            Hardware = Task.FromResult(False)
        End SyncLock
    End Sub

End Class
