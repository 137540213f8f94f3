Public NotInheritable Class Planner

    Public Const SampleRate As Integer = 48000
    Public Const UsualSpanSeconds As Integer = 30

    Private Shared ReadOnly Unity As Instant = New Instant(1, 1)

    Private Sub New()
    End Sub

#Region "Stretch and the plan"

    ''' <summary>
    '''  How fast a moment plays: a moment timed in frames runs at its clip's rate against the film's,
    '''  so a half-rate recording plays twice as long; one within a hundredth of the film's rate plays
    '''  at one, and any other moment at its own speed. The stretch is found here, not stored, so
    '''  editing the film's rate reshapes everything.
    ''' </summary>
    Public Shared Function StretchOf(ByVal Project As VideoProject, ByVal Moment As VideoMoment) As Instant
        If Moment.Timing <> MomentTiming.Frames Then Return Unity
        Dim Clip As VideoAsset = Project.AssetById(Moment.Asset)
        ' A missing clip or a rate at or below zero plays at one, which also keeps the division
        ' from a zero film rate.
        If Clip Is Nothing OrElse Clip.Rate <= Instant.Zero OrElse Project.Rate <= Instant.Zero Then Return Unity
        ' Clip rate over film rate: a 30 clip in a 25 film gives 6/5, so five units of source
        ' cover six on the film.
        Dim Stretch As Instant = Clip.Rate / Project.Rate
        Dim Gap As Instant = If(Stretch > Unity, Stretch - Unity, Unity - Stretch)
        ' Rates within a hundredth of each other play at one: a 29.97 clip in a 30 film gives
        ' 0.999 and is not stretched.
        If Gap < New Instant(1, 100) Then Return Unity
        Return Stretch
    End Function

    ''' <summary>  Where a moment ends on the film, given how long it plays.  </summary>
    Public Shared Function EndOf(ByVal Moment As VideoMoment, ByVal Stretch As Instant) As Instant
        Return Moment.Start + (Moment.Out - Moment.In) * Stretch
    End Function

    ''' <summary>
    '''  The first frame a moment owns: frame n covers half-open time [n/rate, (n+1)/rate), and a moment
    '''  owns every frame that begins at or after its start and before its end. At a shared cut the
    '''  later moment begins where the earlier ends, so no frame is owned twice.
    ''' </summary>
    Public Shared Function FirstFrame(ByVal Moment As VideoMoment, ByVal Rate As Instant) As Long
        ' A start of 1/10 second at 25 frames a second is 2.5 frames, so frame 3 is the first.
        ' Frame 2 began earlier and is not this moment's.
        Return (Moment.Start * Rate).Ceiling()
    End Function

    ''' <summary>  The exclusive end frame: the first the moment no longer owns.  </summary>
    Public Shared Function EndFrame(ByVal Moment As VideoMoment, ByVal Stretch As Instant, ByVal Rate As Instant) As Long
        ' An end exactly on a frame border, say 2.0, gives 2. The next moment's FirstFrame gives 2
        ' as well, so at a shared cut the later moment alone gets frame 2.
        Return (EndOf(Moment, Stretch) * Rate).Ceiling()
    End Function

    ''' <summary>  The film frame at which an instant of a moment's source comes on screen, rounded as one total.  </summary>
    Public Shared Function PlaceOf(ByVal Moment As VideoMoment, ByVal Stretch As Instant, ByVal Rate As Instant,
                                   ByVal Source As Instant) As Long
        ' Everything is multiplied out before a single rounding, so the errors of separate
        ' roundings cannot add up to a frame.
        Return ((Moment.Start + (Source - Moment.In) * Stretch) * Rate).Rounded()
    End Function

    ''' <summary>
    '''  The one frame of the source on screen at a film frame, or -1 for none: the latest frame whose
    '''  place has come by, since a frame holds until the next begins, given the places of each frame in
    '''  the source. A variable-rate clip is so read through the places recorded rather than an
    '''  effective rate. The renderer and the preview both call it, so the two can never disagree. The
    '''  places are held in sorted order, so the choice is found by search.
    ''' </summary>
    Public Shared Function FrameShown(ByVal Moment As VideoMoment, ByVal Stretch As Instant, ByVal Rate As Instant,
                                      ByVal N As Long, ByVal Frames As IReadOnlyList(Of Instant)) As Integer
        If Frames Is Nothing OrElse Frames.Count = 0 Then Return -1
        If N < FirstFrame(Moment, Rate) OrElse N >= EndFrame(Moment, Stretch, Rate) Then Return -1
        Dim Low As Integer = 0
        Dim High As Integer = Frames.Count - 1
        Dim Found As Integer = -1
        ' Frames must be in ascending order. The search keeps the last index whose place is at or
        ' before N, and leaves -1 when even the first frame's place is later.
        While Low <= High
            Dim Mid As Integer = (Low + High) \ 2
            If PlaceOf(Moment, Stretch, Rate, Frames(Mid)) <= N Then
                Found = Mid
                Low = Mid + 1
            Else
                High = Mid - 1
            End If
        End While
        Return Found
    End Function

#End Region

#Region "Edits the plan"

    ''' <summary>  The source instant a film frame shows a moment at: the inverse of its mapping, rounded as one total. Public for the previewer.  </summary>
    Public Shared Function SplitInstant(ByVal Moment As VideoMoment, ByVal Stretch As Instant,
                                        ByVal Rate As Instant, ByVal At As Long) As Instant
        ' Film time At / Rate, less the moment's start, undone by the stretch and added to its In.
        ' With Start 2, In 10, stretch 1 and rate 25, frame 75 falls at source 11.
        Return Moment.In + (New Instant(At, 1) / Rate - Moment.Start) / Stretch
    End Function

    ''' <summary>
    '''  Cuts a moment in two at a film frame, both halves half-open runs of frames over the same
    '''  source. The cut is found in time and rounded as one total, so not one frame is lost or shown
    '''  twice; a cut at or before its first frame or at or past its end is refused with an
    '''  explanation. The first half ends at the cut, the second begins there under a fresh id.
    ''' </summary>
    Public Shared Function Split(ByVal Project As VideoProject, ByVal MomentId As String, ByVal At As Long,
                                  ByRef Why As String) As VideoProject
        Return Split(Project, MomentId, At, Project.NextId("m"), Why)
    End Function

    ''' <summary>  The same cut, its second half held under an id the owner chose.  </summary>
    Public Shared Function Split(ByVal Project As VideoProject, ByVal MomentId As String, ByVal At As Long,
                                 ByVal NewId As String, ByRef Why As String) As VideoProject
        ' Cleared first, so a returned project always comes with empty text.
        Why = ""
        ' The new id is checked first, so a taken id is refused even where the cut itself would
        ' also fail.
        If Project.MomentById(NewId) IsNot Nothing Then
            Why = "There is already a moment " & NewId & "."
            Return Nothing
        End If
        Dim Moment As VideoMoment = Project.MomentById(MomentId)
        If Moment Is Nothing Then
            Why = "There is no such moment."
            Return Nothing
        End If
        Dim Stretch As Instant = StretchOf(Project, Moment)
        ' A cut at the first frame would leave the first half empty, and one at the end frame the
        ' second. Both are refused, so each half holds at least one frame.
        If At <= FirstFrame(Moment, Project.Rate) Then
            Why = "This is where it begins."
            Return Nothing
        End If
        If At >= EndFrame(Moment, Stretch, Project.Rate) Then
            Why = "This is past its end."
            Return Nothing
        End If
        Dim Cut As Instant = SplitInstant(Moment, Stretch, Project.Rate, At)
        Dim First As VideoMoment = Moment.Changed(Nothing, Cut, Nothing, Nothing)
        ' The second half starts on the film at exactly At / Rate, so its first frame is At. That
        ' is also the end frame of the first half, whose source now stops at the cut, so each
        ' frame goes to one half only.
        Dim Rest As VideoMoment = Moment.Copied(NewId).Changed(Cut, Nothing, New Instant(At, 1) / Project.Rate, Nothing)
        Return Project.WithMomentReplaced(MomentId, {First, Rest})
    End Function

#End Region

#Region "What film stands at a moment"

    ''' <summary>
    '''  One picture showing at a frame: the layer and its place in the stack, the moment, the frame of
    '''  the source shown at it (-1 when no frames were given), and where on the screen it is drawn.
    ''' </summary>
    Public NotInheritable Class Shown
        Public Property Layer As VideoLayer
        Public Property Depth As Integer
        Public Property Moment As VideoMoment
        Public Property Frame As Integer
        Public Property Area As Rectangle
    End Class

    ''' <summary>
    '''  The pictures that stand at a film frame, one for each shown layer at most: the first picture
    '''  moment whose run covers the frame, and for a moving picture the one frame whose place has come
    '''  by. The stack is listed from the first layer to the last.
    ''' </summary>
    Public Shared Function Showing(ByVal Project As VideoProject, ByVal N As Long,
                                    ByVal FramesOf As Func(Of VideoAsset, IReadOnlyList(Of Instant))) As List(Of Shown)
        Dim Shows As New List(Of Shown)()
        For Depth As Integer = 0 To Project.Layers.Count - 1
            Dim Layer As VideoLayer = Project.Layers(Depth)
            If Not Project.Takes(Layer) Then Continue For
            For Each Moment As VideoMoment In Layer.Moments
                If Not Moment.Picture Then Continue For
                Dim Stretch As Instant = StretchOf(Project, Moment)
                If N < FirstFrame(Moment, Project.Rate) OrElse N >= EndFrame(Moment, Stretch, Project.Rate) Then Continue For
                Dim Clip As VideoAsset = Project.AssetById(Moment.Asset)
                ' With no clip or no way to list its frames, the moment is still shown, with Frame
                ' left at -1.
                Dim Held As IReadOnlyList(Of Instant) = If(Clip Is Nothing OrElse FramesOf Is Nothing,
                                                           Nothing, FramesOf(Clip))
                Dim What As Integer = -1
                If Held IsNot Nothing Then
                    What = FrameShown(Moment, Stretch, Project.Rate, N, Held)
                    ' Frames were given but none has come by yet, so the layer's next moment is
                    ' tried instead.
                    If What < 0 Then Continue For
                End If
                Shows.Add(New Shown With {.Layer = Layer, .Depth = Depth, .Moment = Moment, .Frame = What,
                                          .Area = Fitted(Project, Clip)})
                ' Only the first covering picture moment of a layer is shown.
                Exit For
            Next Moment
        Next Depth
        Return Shows
    End Function

    ''' <summary>
    '''  The picture showing at a point of the screen: the first in the stack, the topmost layer, whose
    '''  rectangle holds the point. A point beyond every rectangle has nothing.
    ''' </summary>
    Public Shared Function Seen(ByVal Stack As IEnumerable(Of Shown), ByVal At As Point) As Shown
        ' This relies on the stack listing the top layer first, as Showing does from layer 0.
        Return Stack.FirstOrDefault(Function(One As Shown) One.Area.Contains(At))
    End Function

    ''' <summary>
    '''  Where a clip is drawn on the canvas: as large as fits with its proportions kept, centred, its
    '''  size and place even numbers of pixels. A clip of unknown size fills the whole canvas.
    ''' </summary>
    Public Shared Function Fitted(ByVal Project As VideoProject, ByVal Asset As VideoAsset) As Rectangle
        Dim Width As Integer = Project.Width
        Dim Height As Integer = Project.Height
        If Asset Is Nothing OrElse Asset.Width <= 0 OrElse Asset.Height <= 0 Then Return New Rectangle(0, 0, Width, Height)
        Dim Shown As Integer
        Dim ShownHigh As Integer
        ' The proportions are compared by cross-multiplying in Long so large sizes cannot
        ' overflow. A clip at least as wide as the canvas fills its width, a narrower one its
        ' height. A 640x480 clip on 1920x1080 is shown 1440 by 1080 at x 240.
        If CLng(Asset.Width) * CLng(Height) >= CLng(Asset.Height) * CLng(Width) Then
            Shown = Width
            ShownHigh = Even(New Instant(CLng(Width) * CLng(Asset.Height), Asset.Width))
        Else
            ShownHigh = Height
            Shown = Even(New Instant(CLng(Height) * CLng(Asset.Width), Asset.Height))
        End If
        ' Kept within the canvas and never below 2 pixels, however thin the clip.
        Shown = Math.Max(2, Math.Min(Shown, Width))
        ShownHigh = Math.Max(2, Math.Min(ShownHigh, Height))
        ' And Not 1 clears the lowest bit, rounding each centred offset down to an even pixel.
        Return New Rectangle(((Width - Shown) \ 2) And Not 1, ((Height - ShownHigh) \ 2) And Not 1, Shown, ShownHigh)
    End Function

    Private Shared Function Even(ByVal Value As Instant) As Integer
        ' Halved, rounded and doubled to give the nearest even count, so 1437.6 becomes 1438.
        Return CInt(2 * (Value / New Instant(2, 1)).Rounded())
    End Function

#End Region

#Region "The recipe and its spans"

    ''' <summary>
    '''  The length of the film in film frames: the latest end frame of any picture or sound moment on a
    '''  shown layer, its end being exclusive in a half-open mapping.
    ''' </summary>
    Public Shared Function FrameCount(ByVal Project As VideoProject) As Long
        ' A film with no picture or sound on a shown layer has zero frames and so no spans.
        Dim Count As Long = 0
        For Each Layer As VideoLayer In Project.Layers
            If Not Project.Takes(Layer) Then Continue For
            For Each Moment As VideoMoment In Layer.Moments
                If Moment.Picture OrElse Moment.Sound Then Count = Math.Max(Count, EndFrame(Moment, StretchOf(Project, Moment), Project.Rate))
            Next Moment
        Next Layer
        Return Count
    End Function

    ''' <summary>
    '''  The whole of picture and sound, in film order, divided into spans of film frames: the length is
    '''  a film-frame total, and so is every border between two neighbours, so joined spans show every
    '''  frame exactly once. Every span is written down before one of its frames is made, and the
    '''  recipe's hash covers the words alone.
    ''' </summary>
    Public Shared Function Recipe(ByVal Project As VideoProject, Optional ByVal SpanFrames As Long = 0,
                                  Optional ByVal MostSources As Integer = 6) As RenderRecipe
        Dim Made As New RenderRecipe()
        Made.Width = Project.Width
        Made.Height = Project.Height
        Made.Rate = Project.Rate
        Made.Background = Project.Background
        Made.FrameCount = FrameCount(Project)
        For Depth As Integer = 0 To Project.Layers.Count - 1
            Dim Layer As VideoLayer = Project.Layers(Depth)
            If Not Project.Takes(Layer) Then Continue For
            AddLane(Project, Layer, Depth, True, Made.Pieces, Made.Missing)
            AddLane(Project, Layer, Depth, False, Made.Pieces, Made.Missing)
        Next Depth
        ' Sorted once all lanes are in, so the order of the calls above does not decide the order
        ' of pieces.
        Made.Pieces.Sort(Function(A As RenderPiece, B As RenderPiece) Ordered(A, B))
        Dim Unit As Long = SpanUnit(Project.Rate)
        Dim SpanLength As Long = If(SpanFrames <= 0, (New Instant(UsualSpanSeconds, 1) * Project.Rate).Floor(), SpanFrames)
        ' Rounded up to whole units so every border between spans falls on a whole sample. At
        ' 30000/1001 the usual 30 seconds floor to 899 frames and become 900.
        SpanLength = Math.Max(Unit, ((SpanLength + Unit - 1) \ Unit) * Unit)
        Dim Start As Long = 0
        While Start < Made.FrameCount
            ' The last span takes whatever frames remain, which need not be a whole number of
            ' units.
            Spanned(Made, Start, Math.Min(SpanLength, Made.FrameCount - Start), Unit, Math.Max(1, MostSources))
            Start += SpanLength
        End While
        Dim Words As New Text.StringBuilder()
        ' The heading is part of the hashed words, so changing it changes every recipe hash.
        Words.Append("Desktop Minder film 1").Append(vbLf)
        Words.Append(Canvas(Made)).Append(vbLf)
        ' The invariant culture keeps the numbers, and so the hash, alike on any machine.
        Words.Append("Frames ").Append(Made.FrameCount.ToString(Globalization.CultureInfo.InvariantCulture)).Append(vbLf)
        ' The tags are part of the words, so the hash changes when the naming does.
        For Each Pair As KeyValuePair(Of String, String) In Project.Tags
            Words.Append("Tag ").Append(Pair.Key).Append("=").Append(Quoted(Pair.Value)).Append(vbLf)
        Next Pair
        For Each Piece As RenderPiece In Made.Pieces
            Words.Append(Piece.Said(Piece.Start, Piece.Ends)).Append(vbLf)
        Next Piece
        Made.Text = Words.ToString()
        Made.Hash = Hashed(Made.Text)
        Return Made
    End Function

    ''' <summary>
    '''  The sound of the shown layers alone, in film order; a missing source is noted in the given
    '''  list, as the recipe does.
    ''' </summary>
    Public Shared Function SoundPieces(ByVal Project As VideoProject, ByVal Missing As List(Of String)) As List(Of RenderPiece)
        Dim Pieces As New List(Of RenderPiece)()
        For Depth As Integer = 0 To Project.Layers.Count - 1
            Dim Layer As VideoLayer = Project.Layers(Depth)
            If Not Project.Takes(Layer) Then Continue For
            AddLane(Project, Layer, Depth, False, Pieces, Missing)
        Next Depth
        Pieces.Sort(Function(A As RenderPiece, B As RenderPiece) Ordered(A, B))
        Return Pieces
    End Function

    ''' <summary>
    '''  The pieces of one lane of a layer, picture or sound: its moments in film order, a moment whose
    '''  source is missing noted once in the list of missing, and moments that continue one another
    '''  joined into one piece.
    ''' </summary>
    Private Shared Sub AddLane(ByVal Project As VideoProject, ByVal Layer As VideoLayer, ByVal Depth As Integer,
                               ByVal IsPicture As Boolean, ByVal Pieces As List(Of RenderPiece), ByVal Missing As List(Of String))
        Dim Held As RenderPiece = Nothing
        ' Sorted by film start, so a moment that continues the held piece comes right after it.
        For Each Moment As VideoMoment In From One In Layer.Moments
                                          Where If(IsPicture, One.Picture, One.Sound) Order By One.Start
            Dim Clip As VideoAsset = Project.AssetById(Moment.Asset)
            If Clip Is Nothing Then
                ' The moment is left out of the pieces. Its source is listed once, however many
                ' moments use it.
                If Not Missing.Contains(Moment.Asset) Then Missing.Add(Moment.Asset)
                Continue For
            End If
            Dim Stretch As Instant = StretchOf(Project, Moment)
            ' Two moments of one source that run on end to end at one stretch are one piece. Pictures
            ' join whatever the curve; sound joins only where both volumes are flat.
            If Held IsNot Nothing AndAlso Held.Asset.Id = Clip.Id AndAlso Held.Stretch = Stretch _
               AndAlso Held.Out = Moment.In AndAlso Held.Ends = Moment.Start Then
                ' A joined piece keeps the held piece's volume, so sound joins only where neither
                ' curve changes anything.
                If IsPicture OrElse (Held.Volume.IsFlat AndAlso Moment.Volume.IsFlat) Then
                    ' Only the source end grows; the held piece keeps its start and In.
                    Held.Out = Moment.Out
                    Continue For
                End If
            End If
            If Held IsNot Nothing Then Pieces.Add(Held)
            Held = New RenderPiece With {.Picture = IsPicture, .Depth = Depth, .Asset = Clip, .In = Moment.In,
                                         .Out = Moment.Out, .Start = Moment.Start, .Stretch = Stretch,
                                         .Area = If(IsPicture, Fitted(Project, Clip), Nothing),
                                         .Volume = If(IsPicture, VolumeCurve.Flat, Moment.Volume),
                                         .LayerGain = If(IsPicture, 1.0R, Layer.Volume), .Pan = If(IsPicture, 0.0R, Layer.Pan)}
        Next Moment
        If Held IsNot Nothing Then Pieces.Add(Held)
    End Sub

    ''' <summary>  The fewest film frames that last a whole number of samples.  </summary>
    Public Shared Function SpanUnit(ByVal Rate As Instant) As Long
        ' The samples in one film frame, 48000 / Rate, as a fraction whose denominator is the
        ' fewest frames that hold whole samples. At 30000/1001 a frame holds 8008/5 samples, so
        ' the unit is 5 frames; at 25 it is 1.
        Return (New Instant(SampleRate, 1) / Rate).Denominator
    End Function

    ''' <summary>
    '''  Measures one span of a recipe: the pieces reaching it, their runs within it, and its words. A
    '''  span that would draw on more sources than is wanted and is longer than one unit is cut in two,
    '''  never below one unit.
    ''' </summary>
    Private Shared Sub Spanned(ByVal Made As RenderRecipe, ByVal First As Long, ByVal Count As Long,
                               ByVal Unit As Long, ByVal MostSources As Integer)
        Dim Hits As List(Of RenderPiece) = (From Piece As RenderPiece In Made.Pieces
                                             Where Piece.Reaches(Made.Rate, First, First + Count)).ToList()
        ' A span is split only while it is longer than one unit, so a single unit with too many
        ' sources stays whole.
        If Hits.Count > MostSources AndAlso Count > Unit Then
            ' Half the span rounded down to whole units, never under one. Count exceeds a unit, so
            ' the second half keeps at least one frame. 900 frames in units of 5 split as 450 and
            ' 450.
            Dim Bigger As Long = Math.Max(Unit, (Count \ 2 \ Unit) * Unit)
            Spanned(Made, First, Bigger, Unit, MostSources)
            Spanned(Made, First + Bigger, Count - Bigger, Unit, MostSources)
            Return
        End If
        Dim Span As New RenderSpan() With {.First = First, .Count = Count}
        Span.Pieces.AddRange(Hits)
        Dim SoundFrom As Instant = New Instant(First, 1) / Made.Rate
        Dim SoundEnds As Instant = New Instant(First + Count, 1) / Made.Rate
        Dim Words As New Text.StringBuilder()
        Words.Append("Span ").Append(First.ToString(Globalization.CultureInfo.InvariantCulture)).Append(" ").Append(Count.ToString(Globalization.CultureInfo.InvariantCulture)).Append(vbLf)
        Words.Append(Canvas(Made)).Append(vbLf)
        For Each Piece As RenderPiece In Hits
            ' Each piece is written clipped to the span's own time, so a span's words cover only
            ' what falls inside it, plus the canvas.
            Words.Append(Piece.Said(Max(Piece.Start, SoundFrom), Min(Piece.Ends, SoundEnds))).Append(vbLf)
        Next Piece
        Span.Text = Words.ToString()
        Span.Hash = Hashed(Span.Text)
        Made.Spans.Add(Span)
    End Sub

    ''' <summary>
    '''  The one order of pieces: pictures before sound, pictures bottom-most first, sound by layer,
    '''  then first come first; the order that makes joined spans show the same frame in the same place.
    ''' </summary>
    Private Shared Function Ordered(ByVal A As RenderPiece, ByVal B As RenderPiece) As Integer
        If A.Picture <> B.Picture Then Return If(A.Picture, -1, 1)
        ' Pictures run from the deepest layer to layer 0, so layer 0 is drawn last and lies on
        ' top; sound runs from layer 0 upward.
        If A.Depth <> B.Depth Then Return If(A.Picture, B.Depth.CompareTo(A.Depth), A.Depth.CompareTo(B.Depth))
        Return A.Start.CompareTo(B.Start)
    End Function

    ''' <summary>  The canvas's words: size, rate, background.  </summary>
    Private Shared Function Canvas(ByVal Made As RenderRecipe) As String
        Dim Colour As Color = Made.Background
        Return "Canvas " & Made.Width.ToString(Globalization.CultureInfo.InvariantCulture) & "x" & Made.Height.ToString(Globalization.CultureInfo.InvariantCulture) &
               " rate=" & Made.Rate.ToString() & " background=#" & Colour.R.ToString("X2") & Colour.G.ToString("X2") & Colour.B.ToString("X2")
    End Function

#End Region

#Region "Words and small numbers"

    ''' <summary>  Words in quotes, a backslash and an inner quote escaped with a backslash.  </summary>
    Friend Shared Function Quoted(ByVal Words As String) As String
        ' Backslashes are doubled before quotes are escaped; otherwise the backslash added before
        ' a quote would be doubled too. a"b\ becomes "a\"b\\", and Nothing becomes "".
        Return """" & (If(Words, "")).Replace("\", "\\").Replace("""", "\""") & """"
    End Function

    ''' <summary>  The SHA-256 of the text's UTF-8 bytes, in lower-case hexadecimal.  </summary>
    Friend Shared Function Hashed(ByVal Text As String) As String
        ' ToHexString writes upper case, so it is lowered here.
        Return FenreVel.Net48.ToHexString(FenreVel.Net48.Sha256Data(System.Text.Encoding.UTF8.GetBytes(Text))).ToLowerInvariant()
    End Function

    Friend Shared Function Max(ByVal A As Instant, ByVal B As Instant) As Instant
        Return If(A > B, A, B)
    End Function

    Friend Shared Function Min(ByVal A As Instant, ByVal B As Instant) As Instant
        Return If(A < B, A, B)
    End Function

#End Region

End Class
