''' <summary>One film: its tags, its frame size, the rate it plays at, its background,
''' its name and the name of the video it builds, the assets it keeps and its layers
''' of moments. A <see cref="VideoProject"/> is immutable: an edit builds a new one.</summary>
Public NotInheritable Class VideoProject

    Public Const UsualWidth As Integer = 1920
    Public Const UsualHeight As Integer = 1080

    Private _Format As Integer = 1
    Private _Tags As ObjectModel.ReadOnlyCollection(Of KeyValuePair(Of String, String))
    Private _Width As Integer = UsualWidth
    Private _Height As Integer = UsualHeight
    Private _FrameSetBy As String = ""
    ''' <summary>
    ''' Plays at 30 frames a second unless set otherwise.
    ''' </summary>
    Private _Rate As Instant = New Instant(30, 1)
    Private _RateSetBy As String = ""
    ''' <summary>
    ''' New films time their moments against the film's rate.
    ''' </summary>
    Private _OtherRates As MomentTiming = MomentTiming.Rate
    Private _Background As Drawing.Color = Drawing.Color.Black
    Private _FilmName As String = ""
    Private _BuildName As String = "Build.mp4"
    Private _Assets As ObjectModel.ReadOnlyCollection(Of VideoAsset)
    Private _Layers As ObjectModel.ReadOnlyCollection(Of VideoLayer)
    Private _SoundRate As Integer = 48000
    Private _SoundChannels As Integer = 2
    Private _HasPicture As Boolean = True
    Private _Kept As XElement

    Private Sub New()
        ' These start empty, so a film made through Blank never holds Nothing in its
        ' collections.
        _Tags = New ObjectModel.ReadOnlyCollection(Of KeyValuePair(Of String, String))(New List(Of KeyValuePair(Of String, String)))
        _Assets = New ObjectModel.ReadOnlyCollection(Of VideoAsset)(New List(Of VideoAsset))
        _Layers = New ObjectModel.ReadOnlyCollection(Of VideoLayer)(New List(Of VideoLayer))
    End Sub

    ''' <summary>The film with no content: a name, the usual stage, and one empty layer.</summary>
    Public Shared Function Blank(ByVal FilmName As String) As VideoProject
        ' One layer "l1" gives a new film somewhere to put moments, and NextId("l") then
        ' yields "l2".
        Dim Result As New VideoProject With {._FilmName = If(FilmName, "")}
        Result._Layers = New ObjectModel.ReadOnlyCollection(Of VideoLayer)(
        New VideoLayer() {New VideoLayer("l1", Nothing, Nothing)})
        Return Result
    End Function

    ''' <summary>The film put together from what the file said. The Kept is what is
    ''' not read, kept to be written again.</summary>
    Friend Shared Function Assembled(ByVal Format As Integer,
                                     ByVal Tags As IEnumerable(Of KeyValuePair(Of String, String)),
                                     ByVal Width As Integer, ByVal Height As Integer,
                                     ByVal FrameSetBy As String,
                                     ByVal Rate As Instant, ByVal RateSetBy As String,
                                     ByVal OtherRates As MomentTiming,
                                     ByVal Background As Drawing.Color,
                                     ByVal FilmName As String, ByVal BuildName As String,
                                     ByVal Assets As IEnumerable(Of VideoAsset),
                                     ByVal Layers As IEnumerable(Of VideoLayer),
                                     ByVal Kept As XElement) As VideoProject
        ' ToList copies each sequence, so later changes to the caller's sequences do not reach
        ' the film. The sound fields are not taken here and stay at their defaults. A null
        ' build name falls back to "Build.mp4", but a blank one is kept, unlike WithBuildName.
        Return New VideoProject With {._Format = Format,
            ._Tags = New ObjectModel.ReadOnlyCollection(Of KeyValuePair(Of String, String))(Tags.ToList),
            ._Width = Width, ._Height = Height, ._FrameSetBy = If(FrameSetBy, ""),
            ._Rate = Rate, ._RateSetBy = If(RateSetBy, ""), ._OtherRates = OtherRates,
            ._Background = Background,
            ._FilmName = If(FilmName, ""), ._BuildName = If(BuildName, "Build.mp4"),
            ._Assets = New ObjectModel.ReadOnlyCollection(Of VideoAsset)(Assets.ToList),
            ._Layers = New ObjectModel.ReadOnlyCollection(Of VideoLayer)(Layers.ToList),
            ._Kept = Kept}
    End Function

    ''' <summary>The version of the file format the film was read from.</summary>
    Public ReadOnly Property Format As Integer
        Get
            Return _Format
        End Get
    End Property

    ''' <summary>The tags the film keeps, each a name and a value.</summary>
    Public ReadOnly Property Tags As ObjectModel.ReadOnlyCollection(Of KeyValuePair(Of String, String))
        Get
            Return _Tags
        End Get
    End Property

    ''' <summary>The value of the tag this one names, empty if it isn't there.</summary>
    Public Function Tag(ByVal Name As String) As String
        ' The first match wins when duplicate names exist.
        For Each Row In _Tags
            If String.Equals(Row.Key, Name, StringComparison.OrdinalIgnoreCase) Then
                ' A tag stored with a null value reads as empty.
                Return If(Row.Value, "")
            End If
        Next
        Return ""
    End Function

    ''' <summary>The width of the frame.</summary>
    Public ReadOnly Property Width As Integer
        Get
            Return _Width
        End Get
    End Property

    ''' <summary>The height of the frame.</summary>
    Public ReadOnly Property Height As Integer
        Get
            Return _Height
        End Get
    End Property

    ''' <summary>Whoever set the size of the frame.</summary>
    Public ReadOnly Property FrameSetBy As String
        Get
            Return _FrameSetBy
        End Get
    End Property

    ''' <summary>The rate the film plays at.</summary>
    Public ReadOnly Property Rate As Instant
        Get
            Return _Rate
        End Get
    End Property

    ''' <summary>Whoever set the rate of the film.</summary>
    Public ReadOnly Property RateSetBy As String
        Get
            Return _RateSetBy
        End Get
    End Property

    ''' <summary>How a moment's timing falls: against the film's rate, or against the frames.</summary>
    Public ReadOnly Property OtherRates As MomentTiming
        Get
            Return _OtherRates
        End Get
    End Property

    ''' <summary>The colour shown where nothing is.</summary>
    Public ReadOnly Property Background As Drawing.Color
        Get
            Return _Background
        End Get
    End Property

    ''' <summary>The name of the film.</summary>
    Public ReadOnly Property FilmName As String
        Get
            Return _FilmName
        End Get
    End Property

    ''' <summary>The name of the video file the film builds.</summary>
    Public ReadOnly Property BuildName As String
        Get
            Return _BuildName
        End Get
    End Property

    ''' <summary>The assets the film keeps.</summary>
    Public ReadOnly Property Assets As ObjectModel.ReadOnlyCollection(Of VideoAsset)
        Get
            Return _Assets
        End Get
    End Property

    ''' <summary>The layers the film keeps, each a row of moments.</summary>
    Public ReadOnly Property Layers As ObjectModel.ReadOnlyCollection(Of VideoLayer)
        Get
            Return _Layers
        End Get
    End Property

    ''' <summary>What this is not told about, kept as it was read.</summary>
    Friend ReadOnly Property Kept As XElement
        Get
            Return _Kept
        End Get
    End Property

    Public ReadOnly Property HasPicture As Boolean
        Get
            Return _HasPicture
        End Get
    End Property

    Public ReadOnly Property SoundRate As Integer
        Get
            Return _SoundRate
        End Get
    End Property

    Public ReadOnly Property SoundChannels As Integer
        Get
            Return _SoundChannels
        End Get
    End Property

    Public ReadOnly Property AnyIncluded As Boolean
        Get
            ' Scans every layer on each call, and Takes calls it once per layer.
            Return _Layers.Any(Function(One) One.Included)
        End Get
    End Property

    ''' <summary>
    ''' Whether one layer takes part depends on every layer, through AnyIncluded.
    ''' </summary>
    Public Function Takes(ByVal Layer As VideoLayer) As Boolean
        Return FenreVel.LayerRule.TakesPart(Layer.Excluded, Layer.Included, AnyIncluded)
    End Function

    ''' <summary>
    ''' Anything other than picture on, 48000 and 2 channels needs the newer format, and so does
    ''' any mixed layer or any moment whose volume is not flat. The field defaults match those
    ''' values, so a blank film does not need it.
    ''' </summary>
    Public ReadOnly Property NeedsNewerFormat As Boolean
        Get
            If Not _HasPicture OrElse _SoundRate <> 48000 OrElse _SoundChannels <> 2 Then
                Return True
            End If
            Return _Layers.Any(Function(Row) Row.IsMixed OrElse Row.Moments.Any(Function(One) Not One.Volume.IsFlat))
        End Get
    End Property

    ''' <summary>
    ''' The sound rate is held to at least 1, and the channel count falls to 1 or 2. With no
    ''' picture, the film rate becomes the sound rate, so 44100 gives a rate of 44100/1.
    ''' RateSetBy is left as it was.
    ''' </summary>
    Public Function WithSound(ByVal NewHasPicture As Boolean, ByVal NewRate As Integer, ByVal NewChannels As Integer) As VideoProject
        Dim Result = Copy()
        Result._HasPicture = NewHasPicture
        Result._SoundRate = Math.Max(1, NewRate)
        Result._SoundChannels = If(NewChannels <= 1, 1, 2)
        If Not NewHasPicture Then
            Result._Rate = New Instant(Result._SoundRate, 1)
        End If
        Return Result
    End Function

    Public Function AssetById(ByVal Id As String) As VideoAsset
        ' Gives the first asset with this id, or Nothing.
        Return _Assets.FirstOrDefault(Function(One) One.Id = Id)
    End Function

    ''' <summary>
    ''' Searches layers in order and then moments in order, returning the first match or
    ''' Nothing.
    ''' </summary>
    Public Function MomentById(ByVal Id As String) As VideoMoment
        For Each Row In _Layers
            For Each One In Row.Moments
                If One.Id = Id Then Return One
            Next
        Next
        Return Nothing
    End Function

    Public ReadOnly Property HasMoments As Boolean
        Get
            Return _Layers.Any(Function(Row) Row.Moments.Count > 0)
        End Get
    End Property

    ''' <summary>
    ''' Looks through asset ids, layer ids and moment ids together and returns one above the
    ''' highest number that follows the prefix. For example, prefix "m" with ids "m3", "m10" and
    ''' "mx" gives "m11". Ids whose rest does not parse as a Long are passed over, and with no
    ''' match the result is the prefix and "1".
    ''' </summary>
    Public Function NextId(ByVal Prefix As String) As String
        Dim Highest As Long = 0
        Dim Ids As New List(Of String)
        Ids.AddRange(_Assets.Select(Function(One) One.Id))
        For Each Row In _Layers
            Ids.Add(Row.Id)
            Ids.AddRange(Row.Moments.Select(Function(One) One.Id))
        Next
        For Each Existing In Ids
            Dim Number As Long
            If Existing.StartsWith(Prefix, StringComparison.Ordinal) AndAlso
                Long.TryParse(Existing.Substring(Prefix.Length), Number) AndAlso Number > Highest Then
                Highest = Number
            End If
        Next
        Return Prefix & (Highest + 1).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy, so the new film shares the original's collections
    ''' and Kept element. Every With method starts here and then replaces only the fields it
    ''' changes, so all other fields carry over untouched.
    ''' </summary>
    Private Function Copy() As VideoProject
        Return DirectCast(MemberwiseClone(), VideoProject)
    End Function

    Public Function WithTags(ByVal NewTags As IEnumerable(Of KeyValuePair(Of String, String))) As VideoProject
        Dim Result = Copy()
        Result._Tags = New ObjectModel.ReadOnlyCollection(Of KeyValuePair(Of String, String))(NewTags.ToList)
        Return Result
    End Function

    ''' <summary>
    ''' Names match without regard to case, and a matched tag keeps its first spelling and its
    ''' place. A null or empty value removes every matching tag. A new name goes at the end.
    ''' </summary>
    Public Function WithTag(ByVal Name As String, ByVal Value As String) As VideoProject
        Dim NewTags As New List(Of KeyValuePair(Of String, String))
        Dim Found As Boolean = False
        For Each Row In _Tags
            If String.Equals(Row.Key, Name, StringComparison.OrdinalIgnoreCase) Then
                If Not String.IsNullOrEmpty(Value) Then
                    ' Duplicate rows under one name each take the new value, so duplicates
                    ' stay duplicated.
                    NewTags.Add(New KeyValuePair(Of String, String)(Row.Key, Value))
                End If
                Found = True
            Else
                NewTags.Add(Row)
            End If
        Next
        If Not Found AndAlso Not String.IsNullOrEmpty(Value) Then
            NewTags.Add(New KeyValuePair(Of String, String)(Name, Value))
        End If
        Return WithTags(NewTags)
    End Function

    Friend Function WithFormatRead(ByVal NewFormat As Integer) As VideoProject
        Dim Result = Copy()
        Result._Format = NewFormat
        Return Result
    End Function

    Public Function WithBuildName(ByVal NewName As String) As VideoProject
        Dim Result = Copy()
        ' Null, empty or whitespace names all fall back to "Build.mp4".
        Result._BuildName = If(String.IsNullOrWhiteSpace(NewName), "Build.mp4", NewName)
        Return Result
    End Function

    Public Function WithFilmName(ByVal NewName As String) As VideoProject
        Dim Result = Copy()
        Result._FilmName = If(NewName, "")
        Return Result
    End Function

    Public Function WithFrame(ByVal NewWidth As Integer, ByVal NewHeight As Integer, ByVal SetBy As String) As VideoProject
        Dim Result = Copy()
        Result._Width = NewWidth
        Result._Height = NewHeight
        ' A null SetBy is stored as "".
        Result._FrameSetBy = If(SetBy, "")
        Return Result
    End Function

    Public Function WithRate(ByVal NewRate As Instant, ByVal SetBy As String) As VideoProject
        Dim Result = Copy()
        Result._Rate = NewRate
        Result._RateSetBy = If(SetBy, "")
        Return Result
    End Function

    Public Function WithOtherRates(ByVal NewOtherRates As MomentTiming) As VideoProject
        Dim Result = Copy()
        Result._OtherRates = NewOtherRates
        Return Result
    End Function

    Public Function WithBackground(ByVal NewBackground As Drawing.Color) As VideoProject
        Dim Result = Copy()
        Result._Background = NewBackground
        Return Result
    End Function

    Public Function WithAssets(ByVal NewAssets As IEnumerable(Of VideoAsset)) As VideoProject
        Dim Result = Copy()
        Result._Assets = New ObjectModel.ReadOnlyCollection(Of VideoAsset)(NewAssets.ToList)
        Return Result
    End Function

    Public Function WithLayers(ByVal NewLayers As IEnumerable(Of VideoLayer)) As VideoProject
        Dim Result = Copy()
        Result._Layers = New ObjectModel.ReadOnlyCollection(Of VideoLayer)(NewLayers.ToList)
        Return Result
    End Function

    ''' <summary>
    ''' Every moment with this id, in any layer, is replaced in place by the whole replacement
    ''' sequence. An empty sequence deletes it. Layers without the id are reused as they are,
    ''' and a film with no match still comes back as a new record.
    ''' </summary>
    Public Function WithMomentReplaced(ByVal Id As String, ByVal Replacements As IEnumerable(Of VideoMoment)) As VideoProject
        Dim NewLayers As New List(Of VideoLayer)
        For Each Row In _Layers
            If Row.Moments.Any(Function(One) One.Id = Id) Then
                Dim NewMoments As New List(Of VideoMoment)
                For Each Moment In Row.Moments
                    If Moment.Id = Id Then
                        ' If the id occurs more than once, the replacements are enumerated and
                        ' inserted again at each occurrence.
                        NewMoments.AddRange(Replacements)
                    Else
                        NewMoments.Add(Moment)
                    End If
                Next
                ' Only the layer that held the id is rebuilt.
                NewLayers.Add(Row.WithMoments(NewMoments))
            Else
                NewLayers.Add(Row)
            End If
        Next
        Return WithLayers(NewLayers)
    End Function

    ''' <summary>The moment with this id replaced by the moments named; naming none deletes it.</summary>
    Public Function WithMomentReplaced(ByVal Id As String, ByVal ParamArray Replacements() As VideoMoment) As VideoProject
        Return WithMomentReplaced(Id, DirectCast(Replacements, IEnumerable(Of VideoMoment)))
    End Function

End Class

''' <summary>One edit on the film: a step that goes from one state of the film to
''' another, or says it cannot.</summary>
Public MustInherit Class VideoStep
    Implements IEditStep(Of VideoProject)

    ''' <summary>
    ''' Returns Lost, with a message, when the film does not hold the values the step expects.
    ''' Otherwise it returns Made with the new film.
    ''' </summary>
    Public MustOverride Function Apply(ByVal Before As VideoProject) As EditResult(Of VideoProject) Implements IEditStep(Of VideoProject).Apply

    ''' <summary>What the step does, told for a person.</summary>
    Public MustOverride ReadOnly Property Summary As String Implements IEditStep(Of VideoProject).Summary

    ''' <summary>The text quoted, or "nothing" where it is empty.</summary>
    Protected Shared Function Said(ByVal Text As String) As String
        ' Text is quoted as it is, and null or empty text reads as the unquoted word nothing.
        Return If(String.IsNullOrEmpty(Text), "nothing", """" & Text & """")
    End Function

End Class

''' <summary>The rates a film can play at: the ones a person picks from, the
''' rate each name stands for, and the name each rate is shown by.</summary>
Public NotInheritable Class FrameRates

    Private Shared _Choices() As String = {"23.976", "24", "25", "29.97", "30",
    "50", "59.94", "60"}

    Private Sub New()
    End Sub

    ''' <summary>The rates a person can set a film at, by name.</summary>
    Public Shared ReadOnly Property Choices As String()
        Get
            Return _Choices
        End Get
    End Property

    ''' <summary>The rate a name stands for; zero, if no rate has it.</summary>
    Public Shared Function Of_(ByVal Choice As String) As Instant
        ' The name must match one of these exactly after trimming, so "29.970" is not
        ' recognised and returns Instant.Zero.
        Select Case (If(Choice, "")).Trim
            Case "23.976"
                ' The NTSC-style rates are kept as exact fractions over 1001 rather than as
                ' rounded decimals.
                Return New Instant(24000, 1001)
            Case "24"
                Return New Instant(24, 1)
            Case "25"
                Return New Instant(25, 1)
            Case "29.97"
                Return New Instant(30000, 1001)
            Case "30"
                Return New Instant(30, 1)
            Case "50"
                Return New Instant(50, 1)
            Case "59.94"
                Return New Instant(60000, 1001)
            Case "60"
                Return New Instant(60, 1)
            Case Else
                Return Instant.Zero
        End Select
    End Function

    ''' <summary>The name a rate is told by; for a rate not named, the rate as a number.</summary>
    Public Shared Function Named(ByVal Rate As Instant) As String
        ' The first choice whose rate is equal to the given one names it.
        For Each RateName In Choices
            If Of_(RateName) = Rate Then Return RateName
        Next
        ' A rate not among the choices is shown as its Seconds rounded to three places, in
        ' invariant culture, with trailing zeros dropped.
        Return Math.Round(Rate.Seconds, 3).ToString("0.###",
        Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Sets the video of the session to play at the rate named, as a step that can be
    ''' undone; "" when it is set or already so, otherwise why not.</summary>
    Public Shared Function Choose(ByVal Session As VideoEditSession, ByVal Typed As String) As String
        If Session Is Nothing Then Return "The video is not open for editing."
        Dim Rate As Instant = Of_(Typed)
        If Rate <= Instant.Zero Then Return "There is no such frame rate."
        If Rate = Session.Project.Rate Then Return ""
        Return Session.Take(New RateStep(Session.Project.Rate, Rate), Nothing)
    End Function

    ''' <summary>Sets how the video of the session times moments of other frame rates, by the
    ''' name chosen, as a step that can be undone; "" when it is set or already so, otherwise
    ''' why not.</summary>
    Public Shared Function ChooseTiming(ByVal Session As VideoEditSession, ByVal Typed As String) As String
        If Session Is Nothing Then Return "The video is not open for editing."
        Dim Timing As MomentTiming? = TimingOf(Typed)
        If Not Timing.HasValue Then Return "There is no such choice."
        If Timing.Value = Session.Project.OtherRates Then Return ""
        Return Session.Take(New OtherRatesStep(Session.Project.OtherRates, Timing.Value), Nothing)
    End Function

    ''' <summary>The name a moment timing is told by.</summary>
    Public Shared Function TimingName(ByVal Timing As MomentTiming) As String
        ' Every value other than Frames is named as the rate.
        Return If(Timing = MomentTiming.Frames, "Respect the frames", "Respect the rate")
    End Function

    ''' <summary>The moment timing a name tells of.</summary>
    Public Shared Function TimingOf(ByVal Name As String) As MomentTiming?
        Select Case (If(Name, "")).Trim
            Case "Respect the rate"
                Return MomentTiming.Rate
            Case "Respect the frames"
                Return MomentTiming.Frames
            Case Else
                ' An unknown name gives Nothing, so a caller can tell it apart from a real
                ' timing.
                Return Nothing
        End Select
    End Function

End Class

''' <summary>Put a tag on the film, with the value it had and the value it has now.</summary>
Public NotInheritable Class TagStep
    Inherits VideoStep

    Public ReadOnly Property Name As String
    Public ReadOnly Property From As String
    Public ReadOnly Property To_ As String

    ''' <summary>
    ''' Null values become "" so they compare equal to what Tag returns for a missing tag.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal From As String, ByVal To_ As String)
        Me._Name = Name
        Me._From = If(From, "")
        Me._To_ = If(To_, "")
    End Sub

    Public Overrides ReadOnly Property Summary As String
        Get
            Return If(To_ = "", Name & " cleared", Name & " set to " & Said(To_))
        End Get
    End Property

    ''' <summary>
    ''' Tag returns "" both when the tag is missing and when it is empty, so either state
    ''' matches an empty From.
    ''' </summary>
    Public Overrides Function Apply(ByVal Before As VideoProject) As EditResult(Of VideoProject)
        If Before.Tag(Name) <> From Then Return EditResult(Of VideoProject).Lost(
        "The " & Name & " was expected to be " & Said(From) & ", and it is " &
        Said(Before.Tag(Name)) & ".")
        ' An empty To_ makes WithTag remove the tag.
        Return EditResult(Of VideoProject).Made(Before.WithTag(Name, To_))
    End Function

End Class

''' <summary>Set the size of the frame, from the size it had to a new one.</summary>
Public NotInheritable Class SizeStep
    Inherits VideoStep

    Public ReadOnly Property FromWidth As Integer
    Public ReadOnly Property FromHeight As Integer
    Public ReadOnly Property ToWidth As Integer
    Public ReadOnly Property ToHeight As Integer

    Public Sub New(ByVal FromWidth As Integer, ByVal FromHeight As Integer,
                   ByVal ToWidth As Integer, ByVal ToHeight As Integer)
        Me._FromWidth = FromWidth
        Me._FromHeight = FromHeight
        Me._ToWidth = ToWidth
        Me._ToHeight = ToHeight
    End Sub

    Public Overrides ReadOnly Property Summary As String
        Get
            Return "Size set to " & ToWidth.ToString(Globalization.CultureInfo.InvariantCulture) &
                " x " & ToHeight.ToString(Globalization.CultureInfo.InvariantCulture)
        End Get
    End Property

    ''' <summary>
    ''' Both dimensions must match before anything changes.
    ''' </summary>
    Public Overrides Function Apply(ByVal Before As VideoProject) As EditResult(Of VideoProject)
        If Before.Width <> FromWidth OrElse Before.Height <> FromHeight Then
            Return EditResult(Of VideoProject).Lost(
            "The size was expected to be " & FromWidth.ToString(Globalization.CultureInfo.InvariantCulture) & " x " &
            FromHeight.ToString(Globalization.CultureInfo.InvariantCulture) & ", and it is " &
            Before.Width.ToString(Globalization.CultureInfo.InvariantCulture) & " x " &
            Before.Height.ToString(Globalization.CultureInfo.InvariantCulture) & ".")
        End If
        ' FrameSetBy becomes "You", replacing whoever set the size before.
        Return EditResult(Of VideoProject).Made(Before.WithFrame(ToWidth, ToHeight, "You"))
    End Function

End Class
