''' <summary>
''' A sound clip made from a recording file, found through its ClipFor tag when ClipRegistry looks
''' for a clip type for a Music-kind file. FromFile opens the file once, sets the clip's span and
''' source length to the file's full duration, and takes the sound channels and sample rate from the
''' file's format. The Peaks waveform is built lazily from SourcePath, SourceRate and Channels on
''' first read. Properties adds Sound and Source rows to the base rows, and SetSpeed resizes the
''' clip through the owner's TryChange so that the clip still covers the same amount of source.
''' </summary>
<ClipFor(FileKind.Music)>
Public Class ClipAudio
    Inherits ClipBasic

    ''' <summary>
    ''' ClipRegistry finds this by reflection as a public shared method taking one String; if it
    ''' could not be found, the registry would accept every Music-kind file for this type.
    ''' </summary>
    Public Shared Function Takes(FilePath As String) As Boolean
        Return FileKinds.IsRecording(FilePath)
    End Function

    ''' <summary>
    ''' ClipRegistry.MakeClip calls this by reflection and places the clip at time 0; if opening the
    ''' file throws, ClipBasic.CreateFrom returns Nothing.
    ''' </summary>
    Public Shared Function Make(FilePath As String) As ClipBasic
        Return FromFile(FilePath, 0)
    End Function

    ''' <summary>
    ''' Stays Nothing until Peaks is first read with a non-empty SourcePath.
    ''' </summary>
    Private _Peaks As PeakSet

    Private _SourcePath As String
    Public Property SourcePath() As String
        Get
            Return _SourcePath
        End Get
        Set
            _SourcePath = Value
        End Set
    End Property

    Private _SourceStart As Double
    Public Property SourceStart() As Double
        Get
            Return _SourceStart
        End Get
        Set
            _SourceStart = Value
        End Set
    End Property

    Private _SourceLength As Double
    Public Property SourceLength() As Double
        Get
            Return _SourceLength
        End Get
        Set
            _SourceLength = Value
        End Set
    End Property

    Private _SourceRate As Integer
    Public Property SourceRate() As Integer
        Get
            Return _SourceRate
        End Get
        Set
            _SourceRate = Value
        End Set
    End Property

    Private _PeaksBegin As Double
    Public Property PeaksBegin() As Double
        Get
            Return _PeaksBegin
        End Get
        Set
            _PeaksBegin = Value
        End Set
    End Property

    Private _Gain As Double
    Public Property Gain() As Double
        Get
            Return _Gain
        End Get
        Set
            _Gain = Value
        End Set
    End Property

    Private _Speed As Double
    Public Property Speed() As Double
        Get
            Return _Speed
        End Get
        Set
            _Speed = Value
        End Set
    End Property

    Private _KeepPitch As Boolean
    Public Property KeepPitch() As Boolean
        Get
            Return _KeepPitch
        End Get
        Set
            _KeepPitch = Value
        End Set
    End Property

    Friend LastStart As Double
    Friend Stretching As Boolean
    Friend DragKeepPitch As Boolean
    Friend DragSpan As Double

    Public Sub New(NewStart As Double, NewFinish As Double,
                   Optional NewText As String = "", Optional NewChannels As Integer = 2)
        MyBase.New(NewStart, NewFinish, NewText, NewChannels)
        SourcePath = ""
        ' Kept only until FromFile replaces it with the file's own rate.
        SourceRate = 44100
        ' Unity: nothing changes.
        Gain = 1.0
        Speed = 1.0
        KeepPitch = True
        Fill = Color.FromArgb(52, 96, 150)
        LastStart = NewStart
    End Sub

    ' A clip made from a file carries the whole file as its source.
    Public Shared Function FromFile(FullPath As String, At As Double) As ClipAudio
        Using Reader As NAudio.Wave.WaveStream = AudioReaders.Open(FullPath)
            ' Clip length and SourceLength are the same, so at speed 1 the clip plays the whole
            ' file exactly once.
            Dim Span As Double = Reader.TotalTime.TotalSeconds
            ' The file's channel count becomes the sound count in Carries through the base
            ' constructor; the reader is disposed only after the clip has been built.
            Return New ClipAudio(At, At + Span, System.IO.Path.GetFileName(FullPath), Reader.WaveFormat.Channels) With {
                .SourcePath = FullPath,
                .SourceLength = Span,
                .SourceRate = Reader.WaveFormat.SampleRate}
        End Using
    End Function

    ''' <summary>This clip's waveform, computed once from its source and kept
    ''' for the clip's life. Overridable so that a derived clip can supply
    ''' its own waveform.</summary>
    Public Overridable ReadOnly Property Peaks() As PeakSet
        Get
            ' With no source path, this stays Nothing and is tried again on each read; at least
            ' one channel is always asked for.
            If _Peaks Is Nothing AndAlso SourcePath <> "" Then _
                _Peaks = AudioPeaks.Of(SourcePath, SourceRate, Math.Max(1, Channels))
            Return _Peaks
        End Get
    End Property

    Public Overrides Function Properties() As IReadOnlyList(Of PropertyEntry)
        Dim List As New List(Of PropertyEntry)(MyBase.Properties())
        List.Add(New PropertyEntry("Sound", "Speed", Speed.ToString("0.###", Globalization.CultureInfo.InvariantCulture),
            PropertyKind.Number, AddressOf SetSpeed))
        List.Add(New PropertyEntry("Sound", "Keep pitch", If(KeepPitch, "Yes", "No"),
            PropertyKind.YesNo, AddressOf SetKeepPitch))
        List.Add(New PropertyEntry("Source", "File", System.IO.Path.GetFileName(SourcePath),
            PropertyKind.Text, Nothing))
        List.Add(New PropertyEntry("Source", "Starts at", LayerBasic.TimeText(SourceStart, 0.001),
            PropertyKind.Time, Nothing))
        List.Add(New PropertyEntry("Source", "File length", LayerBasic.TimeText(SourceLength, 0.001),
            PropertyKind.Time, Nothing))
        Return List
    End Function

    ' A new speed keeps the start and stretches the span to cover the same
    ' stretch of source.
    Private Function SetSpeed(Value As String) As String
        Dim Number As Double
        If Not Double.TryParse(Value, Globalization.NumberStyles.Float,
            Globalization.CultureInfo.InvariantCulture, Number) OrElse Number <= 0 Then
            Return "Speed is a number above 0: 1 is as recorded, 2 is twice as fast."
        End If
        ' Example: a 10 s clip at speed 1 covers 10 s of source; setting speed 2 gives NewFinish =
        ' Start + 10 / 2, so the clip becomes 5 s long.
        Dim SourceSpan As Double = Length * Speed
        Dim NewFinish As Double = Start + SourceSpan / Number
        ' A non-empty reply is a refusal message, and Speed is then left unchanged; the owner
        ' applies an accepted change itself, so Finish is set here only when there is no owner.
        Dim Says As String = If(Owner Is Nothing, "", Owner.TryChange(Me, Start, NewFinish))
        If Says <> "" Then Return Says
        If Owner Is Nothing Then Finish = NewFinish
        Speed = Number
        Return ""
    End Function

    Private Function SetKeepPitch(Value As String) As String
        Dim Words As String = If(Value, "").Trim().ToLowerInvariant()
        ' Any other word, including an empty one, turns pitch keeping off, so this setter never
        ' rejects its input.
        KeepPitch = Words = "yes" OrElse Words = "true" OrElse Words = "on" OrElse Words = "1"
        If Owner IsNot Nothing Then Owner.Invalidate()
        Return ""
    End Function
End Class
