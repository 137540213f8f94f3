' Wraps a common VideoProject script as a sound project. The constructors build the script through
' Scripted, which turns each layer's clips into moments. Each moment is placed at the running
' total of clip lengths, and silent clips leave only a gap. Layers and Sources read the script
' back lazily, once per instance, through ClipsOf and DerivedSources. Every With method builds a
' new script and passes it to WithScript, so an instance never changes and its cached views never
' go stale.
Imports System.Globalization
Imports System.Collections.ObjectModel

''' <summary>A sound project, as the common <see cref="VideoProject"/> script carries
''' it: the script's sound rate and channels are the project's own.
''' <para>
''' The rig is the script's layers and moments; the takes are its individual sounds,
''' one moment with one file behind them. A blank between what is heard is a gap no
''' moment fills, read back as a silent clip.
''' </para>
''' <para>
''' <see cref="Format"/> carries what the project is forced to: a project read in a
''' newer format than <see cref="KnownFormat"/> keeps that format when it saves.
''' </para></summary>
Public NotInheritable Class AudioProject

    Public Const KnownFormat As Integer = 4

    Public Const Silence As String = ""

    Public ReadOnly Property Script As VideoProject

    ''' <summary>
    ''' Made must not be Nothing. A script with no layers gets one default-named layer, so
    ''' Layers(0), read by Clips, always exists.
    ''' </summary>
    Public Sub New(Made As VideoProject)

        Dim Kept As VideoProject = Made

        If Kept.Layers.Count = 0 Then

            Kept = Kept.WithLayers({New VideoLayer("l1", Nothing, Nothing).WithName(AudioLayer.DefaultName(0))})
        End If
        Script = Kept
        ' The script field is set first, because both lazy readers read it the first time they are
        ' asked.
        _Layers = New Lazy(Of IReadOnlyList(Of AudioLayer))(AddressOf DerivedLayers)
        _Sources = New Lazy(Of IReadOnlyList(Of AudioSource))(AddressOf DerivedSources)
    End Sub

    ''' <summary>
    ''' The clips become a single layer at volume 1 and pan 0, neither excluded nor included.
    ''' </summary>
    Public Sub New(NewRate As Integer, NewChannels As Integer, NewSources As IEnumerable(Of AudioSource),
                   NewClips As IEnumerable(Of AudioClip), Optional NewFormat As Integer = 1)

        Me.New(NewRate, NewChannels, NewSources,
               {New AudioLayer(AudioLayer.DefaultName(0), NewClips, 1, 0, False, False)}, NewFormat)
    End Sub

    Public Sub New(NewRate As Integer, NewChannels As Integer, NewSources As IEnumerable(Of AudioSource),
                   NewLayers As IEnumerable(Of AudioLayer), NewFormat As Integer)

        ' Rate is clamped to at least 1, and any channel count above 1 becomes 2, so 6 channels
        ' give stereo and 0 gives mono.
        Me.New(Scripted(Math.Max(1, NewRate), If(NewChannels <= 1, 1, 2), NewSources, NewLayers, NewFormat))
    End Sub

    Private Shared Function AssetOf(One As AudioSource) As VideoAsset

        Dim Per As Integer = Math.Max(1, One.Rate)

        ' The asset's length is the source's frame count at the source's own rate, with a step of
        ' one frame.
        Return New VideoAsset(One.Id, One.Name, 0, New Instant(One.Frames, Per), New Instant(1, Per), Instant.Zero, 0, 0, Nothing).WithSound(One.Rate, One.Channels)
    End Function

    Private Shared Function Scripted(Rate As Integer, Channels As Integer, Sources As IEnumerable(Of AudioSource),
                                     Layers As IEnumerable(Of AudioLayer), Optional Format As Integer = 1) As VideoProject

        Dim Made As VideoProject = VideoProject.Blank("").WithSound(False, Rate, Channels).
            WithBuildName(AudioFolder.BuildName)

        ' A format is recorded only above KnownFormat: 6 is kept, while 3 falls back to the
        ' default of a blank script.
        If Format > AudioProject.KnownFormat Then Made = Made.WithFormatRead(Format)
        Made = Made.WithAssets(If(Sources, Array.Empty(Of AudioSource)()).Select(AddressOf AssetOf))

        Dim Rows As New List(Of VideoLayer)
        Dim Number As Integer = 0
        ' Nothing entries are skipped, and an empty result gets one default layer, so the script
        ' always has at least one row.
        Dim Kept As List(Of AudioLayer) = If(Layers, Array.Empty(Of AudioLayer)()).Where(Function(T) T IsNot Nothing).ToList

        If Kept.Count = 0 Then Kept.Add(New AudioLayer(AudioLayer.DefaultName(0), Nothing, 1, 0, False, False))

        For Level As Integer = 0 To Kept.Count - 1

            Dim One As AudioLayer = Kept(Level)
            Dim Bits As New List(Of VideoMoment)
            Dim At As Long = 0

            ' A silent clip makes no moment but still advances At. That is how a gap arises: clips
            ' of 100, silence 50 and 30 give moments placed at 0 and 150.
            For Each Clip As AudioClip In One.Clips

                If Not Clip.IsSilence Then

                    Number += 1
                    ' Moment ids run m1, m2 and so on across all layers. Source start and finish
                    ' are expressed at the project Rate, and At is the place on the layer.
                    Bits.Add(New VideoMoment("m" & Number.ToString(CultureInfo.InvariantCulture),
                                             Clip.SourceId,
                                             New Instant(Clip.Start, Rate),
                                             New Instant(Clip.Start + Clip.Length, Rate),
                                             New Instant(At, Rate), False, True, MomentTiming.Rate, Nothing).
                                             WithVolume(Clip.AsCurve(Rate)))
                End If
                At += Clip.Length
            Next
            ' Layer ids follow position, so the first row is l1.
            Rows.Add(New VideoLayer("l" & (Level + 1).ToString(CultureInfo.InvariantCulture), Bits, Nothing) _
                .WithName(One.Name).WithMix(One.Volume, One.Pan).WithExclusion(One.Excluded, One.Included))
        Next

        Return Made.WithLayers(Rows)
    End Function

    ''' <summary>The sources beneath the moments, one per asset — the project's own
    ''' reading of the script, kept once.</summary>
    Private ReadOnly _Sources As Lazy(Of IReadOnlyList(Of AudioSource))

    Private Function DerivedSources() As IReadOnlyList(Of AudioSource)

        Dim Kept As New List(Of AudioSource)

        For Each One In _Script.Assets

            ' Falls back to the script's sound rate and channels where the asset carries none.
            ' Frames are the asset length times the rate, rounded.
            Dim Per As Integer = If(One.SampleRate > 0, One.SampleRate, _Script.SoundRate)

            Kept.Add(New AudioSource(One.Id, One.Name, (One.Length * New Instant(Per, 1)).Rounded,
                                     Per, If(One.Channels > 0, One.Channels, _Script.SoundChannels)))
        Next

        Return New ReadOnlyCollection(Of AudioSource)(Kept)
    End Function

    Private ReadOnly _Layers As Lazy(Of IReadOnlyList(Of AudioLayer))

    Private Function DerivedLayers() As IReadOnlyList(Of AudioLayer)

        Dim Kept As New List(Of AudioLayer)

        For Level As Integer = 0 To _Script.Layers.Count - 1

            Dim Row As VideoLayer = _Script.Layers(Level)

            ' A layer with an empty name is shown under the default name for its position.
            Kept.Add(New AudioLayer(If(Row.Name = Silence, AudioLayer.DefaultName(Level), Row.Name),
                                    ClipsOf(Row), Row.Volume, Row.Pan, Row.Excluded, Row.Included))
        Next

        Return New ReadOnlyCollection(Of AudioLayer)(Kept)
    End Function

    Private Function ClipsOf(Row As VideoLayer) As List(Of AudioClip)

        Dim Kept As New List(Of AudioClip)
        Dim At As Long = 0

        ' Moments are walked in Start order. At marks the end of what has been laid so far.
        For Each Bit In Row.Moments.OrderBy(Function(M) M.Start)

            Dim AtMoment As Long = SoundOps.StartOf(_Script, Bit)
            Dim InMoment As Long = SoundOps.LengthOf(_Script, Bit)

            ' Moments of zero or negative length are skipped.
            If InMoment <= 0 Then Continue For

            ' Overlaps are cut at the front. With At = 100, a moment at 80 of length 30 becomes
            ' 100 of length 10, while one at 80 of length 15 is dropped entirely.
            If AtMoment < At Then

                If AtMoment + InMoment <= At Then Continue For
                InMoment -= At - AtMoment
                AtMoment = At
            End If
            ' The space between the previous end and this moment becomes a silent clip with an
            ' empty source id.
            If AtMoment > At Then Kept.Add(New AudioClip("", 0, AtMoment - At, 1, 1))
            Kept.Add(AudioClip.OfMoment(_Script, Bit, InMoment))
            At = AtMoment + InMoment
        Next

        Return Kept
    End Function

    Public ReadOnly Property Format As Integer
        Get
            ' Both branches give KnownFormat, so the result is never below it: a script format of
            ' 2 reports 4, while 6 reports 6.
            Return Math.Max(_Script.Format, If(_Script.NeedsNewerFormat, AudioProject.KnownFormat, AudioProject.KnownFormat))
        End Get
    End Property

    Public ReadOnly Property Rate As Integer
        Get
            Return _Script.SoundRate
        End Get
    End Property

    Public ReadOnly Property Channels As Integer
        Get
            Return _Script.SoundChannels
        End Get
    End Property

    ''' <summary>The sources beneath, one take apiece.</summary>
    Public ReadOnly Property Sources As IReadOnlyList(Of AudioSource)
        Get
            Return _Sources.Value
        End Get
    End Property

    ''' <summary>The rig, one row a layer above the next.</summary>
    Public ReadOnly Property Layers As IReadOnlyList(Of AudioLayer)
        Get
            Return _Layers.Value
        End Get
    End Property

    ''' <summary>The first layer's clips — the project with one layer; with more, read
    ''' <see cref="Layers"/> and <see cref="WithLayerClips"/> instead.</summary>
    Public ReadOnly Property Clips As IReadOnlyList(Of AudioClip)
        Get
            ' Layers(0) always exists because the constructor guarantees at least one layer.
            Return Layers(0).Clips
        End Get
    End Property

    Public Shared Function Blank(Rate As Integer, Channels As Integer) As AudioProject

        Return New AudioProject(Rate, Channels, Nothing, {New AudioLayer(AudioLayer.DefaultName(0), Nothing, 1, 0, False, False)}, 1)
    End Function

    Public ReadOnly Property Length As Long
        Get
            Return SoundOps.Length(_Script)
        End Get
    End Property

    Public Function LayerLength(Layer As Integer) As Long

        Return SoundOps.LayerLength(_Script, Layer)
    End Function

    Public ReadOnly Property HasSound As Boolean
        Get
            ' Silent clips make no moments, so a project holding only silences reports no sound.
            Return _Script.Layers.Any(Function(L) L.Moments.Count > 0)
        End Get
    End Property

    ''' <summary>Whether a layer's sound is heard, as the script takes it.</summary>
    Public Function IsHeard(Layer As Integer) As Boolean

        ' An out-of-range index gives False rather than an exception.
        Return Layer >= 0 AndAlso Layer < _Script.Layers.Count AndAlso _Script.Takes(_Script.Layers(Layer))
    End Function

    Public Function SourceOf(Id As String) As AudioSource

        ' Ids match without regard to case, and the first match wins. Nothing is returned when no
        ' source matches.
        For Each One In Sources
            If String.Equals(One.Id, Id, StringComparison.OrdinalIgnoreCase) Then

                Return One
            End If
        Next

        Return Nothing
    End Function

    Public Function NextSourceId() As String

        Dim Largest As Integer = 0

        For Each One In _Script.Assets

            Dim Number As Integer

            ' Only ids made of "a" and an integer count. With a3, a10 and b7 present, the result
            ' is a11, and with no such ids it is a1.
            If One.Id.Length > 1 AndAlso One.Id(0) = "a"c AndAlso Integer.TryParse(One.Id.Substring(1), Number) Then

                Largest = Math.Max(Largest, Number)
            End If
        Next

        Return "a" & (Largest + 1).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The project carried by <paramref name="Made"/>, that script taken
    ''' whole; the same script is the same project.</summary>
    Public Function WithScript(Made As VideoProject) As AudioProject

        ' Returning Me for the same script keeps the already computed Layers and Sources.
        If ReferenceEquals(Made, _Script) Then Return Me

        Return New AudioProject(Made)
    End Function

    Public Function WithClips(NewClips As IEnumerable(Of AudioClip)) As AudioProject

        Return WithLayerClips(0, NewClips)
    End Function

    Public Function WithLayerClips(Layer As Integer, NewClips As IEnumerable(Of AudioClip)) As AudioProject

        ' Layer must be in range here, because Layers(Layer) is read before WithLayer's own range
        ' check.
        Return WithLayer(Layer, Layers(Layer).WithClips(NewClips))
    End Function

    Public Function WithLayer(Layer As Integer, NewLayer As AudioLayer) As AudioProject

        ' An out-of-range index returns the project unchanged.
        If Layer < 0 OrElse Layer >= Layers.Count Then Return Me

        Dim AudioRow As VideoLayer = _Script.Layers(Layer)

        ' Moments are rebuilt only when the clip list differs item by item by reference. A change
        ' only to name or mix keeps the existing moments and their ids.
        If Not SameClips(Layers(Layer).Clips, NewLayer.Clips) Then

            ' Scripting the single new layer on its own just turns its clips into moments,
            ' numbered from m1.
            Dim Projected As VideoProject = Scripted(Rate, Channels, Nothing, {NewLayer})
            ' The next id is taken with this layer's moments cleared, so ids the replaced moments
            ' held may be reused. If NextId gives m7, the new moments become m7, m8 and so on.
            Dim NextMoment As Integer = Integer.Parse(_Script.WithLayers(_Script.Layers.Select(
                Function(L) If(L.Id = AudioRow.Id, L.WithMoments(Nothing), L))).NextId("m").
                Substring(1), CultureInfo.InvariantCulture)
            Dim Numbered As New List(Of VideoMoment)

            For Each Bit In Projected.Layers(0).Moments

                Numbered.Add(Bit.Copied("m" & NextMoment.ToString(CultureInfo.InvariantCulture)))
                NextMoment += 1
            Next
            AudioRow = AudioRow.WithMoments(Numbered)
        End If
        ' Name, mix and exclusion are always taken from the new layer, whether or not its clips
        ' changed.
        AudioRow = AudioRow.WithName(NewLayer.Name).WithMix(NewLayer.Volume, NewLayer.Pan).
            WithExclusion(NewLayer.Excluded, NewLayer.Included)

        Dim Rows As New List(Of VideoLayer)(_Script.Layers)

        Rows(Layer) = AudioRow

        Return WithScript(_Script.WithLayers(Rows))
    End Function

    Private Shared Function SameClips(A As IReadOnlyList(Of AudioClip), B As IReadOnlyList(Of AudioClip)) As Boolean

        ' Equal content held in new clip objects counts as different, so the moments are rebuilt.
        If A.Count <> B.Count Then Return False

        For At As Integer = 0 To A.Count - 1

            If Not ReferenceEquals(A(At), B(At)) Then Return False
        Next

        Return True
    End Function

    Public Function WithLayers(NewLayers As IEnumerable(Of AudioLayer)) As AudioProject

        ' All layers are rescripted, so every moment is renumbered from m1 and layer ids follow
        ' position again. Only the layers are taken over, and the current assets stay.
        Dim Made As VideoProject = Scripted(Rate, Channels, Sources, NewLayers)

        Return WithScript(_Script.WithLayers(Made.Layers))
    End Function

    Public Function WithNewLayer() As AudioProject

        Dim Kept As New List(Of VideoLayer)(_Script.Layers)

        ' The new layer is appended last, with a fresh id and the default name for its index.
        Kept.Add(New VideoLayer(_Script.NextId("l"), Nothing, Nothing).WithName(AudioLayer.DefaultName(Kept.Count)))

        Return WithScript(_Script.WithLayers(Kept))
    End Function

    Public Function WithLayerMoved(Layer As Integer, Up As Boolean) As AudioProject

        ' Up means toward the lower index. A move past either end returns the project unchanged.
        Dim Other As Integer = If(Up, Layer - 1, Layer + 1)

        If Layer < 0 OrElse Layer >= Layers.Count OrElse Other < 0 OrElse Other >= Layers.Count Then Return Me

        Dim Kept As New List(Of VideoLayer)(_Script.Layers)
        Dim Moved As VideoLayer = Kept(Layer)

        Kept(Layer) = Kept(Other)
        Kept(Other) = Moved

        For At As Integer = 0 To Kept.Count - 1
            ' A row with an empty name takes the name it showed before the swap, so a default name
            ' moves with its layer instead of being recomputed for its new position.
            If Kept(At).Name = AudioProject.Silence Then Kept(At) = Kept(At).WithName(Layers(If(At = Layer, Other, If(At = Other, Layer, At))).Name)
        Next

        Return WithScript(_Script.WithLayers(Kept))
    End Function

    Public Function WithoutLayer(Layer As Integer) As AudioProject

        ' The last remaining layer is never removed.
        If Layers.Count <= 1 OrElse Layer < 0 OrElse Layer >= Layers.Count Then Return Me

        Dim Kept As New List(Of VideoLayer)(_Script.Layers)

        Kept.RemoveAt(Layer)

        Return WithScript(_Script.WithLayers(Kept))
    End Function

    ''' <summary>The sources beneath renamed or re-detailed — the script lays down the
    ''' detail; an asset whose detail is unchanged is kept as it stands.</summary>
    Public Function WithSources(NewSources As IEnumerable(Of AudioSource)) As AudioProject

        Dim Laid As New List(Of VideoAsset)

        ' Laid holds only the sources passed in. An asset is looked up by the same id to decide
        ' whether it can stay.
        For Each One In If(NewSources, Array.Empty(Of AudioSource)())

            Dim Already As VideoAsset = _Script.AssetById(One.Id)
            Dim SoundImage As VideoAsset = AssetOf(One)

            ' An asset whose name, length, rate and channels all match is kept as the same object,
            ' with its other details intact.
            If Already IsNot Nothing AndAlso Already.Name = SoundImage.Name AndAlso
               Already.Length = SoundImage.Length AndAlso Already.SampleRate = SoundImage.SampleRate AndAlso
               Already.Channels = SoundImage.Channels Then

                Laid.Add(Already)
            Else

                ' A changed asset keeps its stored Size but takes the new name, length and sound
                ' details.
                Laid.Add(If(Already Is Nothing, SoundImage, Already.WithFile(SoundImage.Name, Already.Size, SoundImage.Length).WithSound(SoundImage.SampleRate, SoundImage.Channels)))
            End If
        Next

        Return WithScript(_Script.WithAssets(Laid))
    End Function

    ''' <summary>The same project carrying a different shape — the common sampling rate
    ''' and channel configuration, the rig kept.</summary>
    Public Function WithShape(NewRate As Integer, NewChannels As Integer) As AudioProject

        ' Only the script's sound rate and channels change, and the layers' moments are left as
        ' they are.
        Return WithScript(_Script.WithSound(False, NewRate, NewChannels))
    End Function

    ''' <summary>A format to save in — nothing: every project saves in the format it
    ''' was read in.</summary>
    Public Function WithFormat(NewFormat As Integer) As AudioProject

        ' The argument is ignored, and the project itself is returned.
        Return Me
    End Function
End Class
