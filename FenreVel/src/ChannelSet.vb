''' <summary>
''' What a clip carries: a number of channels of each kind. A clip fits on a
''' layer that carries every kind it has channels of.
''' </summary>
Public NotInheritable Class ChannelSet
    Implements IEquatable(Of ChannelSet)

    ''' <summary>
    ''' Indexed by the ChannelKind value itself, so the kinds must be numbered 0 to the number of
    ''' kinds minus 1 for every lookup to land in the array.
    ''' </summary>
    Private ReadOnly Counts As Integer()
    ''' <summary>
    ''' GetValues returns the kinds sorted by value, so Kinds, Words and KindsWords always list
    ''' kinds in that order.
    ''' </summary>
    Private Shared ReadOnly AllKinds As ChannelKind() = CType([Enum].GetValues(GetType(ChannelKind)), ChannelKind())

    ''' <summary>No channels at all.</summary>
    Public Shared ReadOnly Empty As ChannelSet = New ChannelSet(New Integer(AllKinds.Length - 1) {})

    ''' <summary>
    ''' The array is never written after this, and With works on a copy, so one instance such as
    ''' Empty can be shared freely.
    ''' </summary>
    Private Sub New(NewCounts As Integer())
        Counts = NewCounts
    End Sub

    ''' <summary>Pictures and sound channels (and subtitles when any).</summary>
    Public Shared Function [Of](Pictures As Integer, Sounds As Integer,
        Optional Subtitles As Integer = 0) As ChannelSet
        Return Empty.With(ChannelKind.Picture, Pictures) _
            .With(ChannelKind.Sound, Sounds) _
            .With(ChannelKind.Subtitles, Subtitles)
    End Function

    ''' <summary>The same channels with one kind set to an exact count.</summary>
    Public Function [With](Kind As ChannelKind, Count As Integer) As ChannelSet
        ' Negative counts become 0, and an unchanged count returns this same instance, so
        ' With(Sound, -2) on a set with no sound gives back the set itself.
        Dim NewCount As Integer = Math.Max(0, Count)
        If Counts(Kind) = NewCount Then Return Me
        Dim NewCounts As Integer() = DirectCast(Counts.Clone(), Integer())
        NewCounts(Kind) = NewCount
        Return New ChannelSet(NewCounts)
    End Function

    ''' <summary>How many channels of this kind.</summary>
    Public Function Count(Kind As ChannelKind) As Integer
        Return Counts(Kind)
    End Function

    ''' <summary>Whether there are any channels of this kind at all.</summary>
    Public Function Has(Kind As ChannelKind) As Boolean
        Return Counts(Kind) > 0
    End Function

    ''' <summary>Kinds that have channels, in the order of the kinds.</summary>
    Public ReadOnly Property Kinds() As IReadOnlyList(Of ChannelKind)
        Get
            Return AllKinds.Where(Function(Kind As ChannelKind) Counts(Kind) > 0).ToArray()
        End Get
    End Property

    ''' <summary>Nothing at all: the clip has no media channels.</summary>
    Public ReadOnly Property IsEmpty() As Boolean
        Get
            Return Counts.All(Function(One As Integer) One = 0)
        End Get
    End Property

    ''' <summary>All the channels together.</summary>
    Public ReadOnly Property Total() As Integer
        Get
            Return Counts.Sum()
        End Get
    End Property

    ''' <summary>Whether this clip is allowed on a layer carrying Layer: no
    ''' kind it has channels of, that the layer lacks. With no layer, only
    ''' an empty clip fits.</summary>
    Public Function FitsIn(Layer As ChannelSet) As Boolean
        ' With no layer, only a set with no channels fits.
        If Layer Is Nothing Then Return IsEmpty
        For Each Kind As ChannelKind In AllKinds
            If Counts(Kind) > 0 AndAlso Layer.Counts(Kind) = 0 Then Return False
        Next
        Return True
    End Function

    ''' <summary>Whether this set and Other carry at least one of the same
    ''' kind of channel.</summary>
    Public Function SharesKindWith(Other As ChannelSet) As Boolean
        If Other Is Nothing Then Return False
        For Each Kind As ChannelKind In AllKinds
            If Counts(Kind) > 0 AndAlso Other.Counts(Kind) > 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>Whether this set and Other carry the same kinds: pictures
    ''' with pictures and sound with sounds.</summary>
    Public Function SameKinds(Other As ChannelSet) As Boolean
        ' Only the presence of each kind is compared, so 2 sound channels and 6 sound channels
        ' count as the same kinds.
        If Other Is Nothing Then Return IsEmpty
        For Each Kind As ChannelKind In AllKinds
            If (Counts(Kind) > 0) <> (Other.Counts(Kind) > 0) Then Return False
        Next
        Return True
    End Function

    ''' <summary>The channels of a kind as plain words: pictures and
    ''' subtitles stay a number ("3 pictures"), sound is named by the
    ''' layer's channel name.</summary>
    Public Shared Function KindWords(Kind As ChannelKind, Number As Integer) As String
        ' Zero or a negative number gives an empty string.
        If Number <= 0 Then Return ""
        Select Case Kind
            Case ChannelKind.Picture
                Return If(Number = 1, "Picture", Number.ToString(Globalization.CultureInfo.InvariantCulture) & " pictures")
            Case ChannelKind.Sound
                Return LayerBasic.ChannelName(Number)
            Case Else
                Return If(Number = 1, "Subtitles", Number.ToString(Globalization.CultureInfo.InvariantCulture) & " subtitles")
        End Select
    End Function

    Public Function Words(Optional Between As String = ", ") As String
        Return String.Join(Between, AllKinds. _
            Where(Function(Kind As ChannelKind) Counts(Kind) > 0). _
            Select(Function(Kind As ChannelKind) KindWords(Kind, Counts(Kind))))
    End Function

    ''' <summary>The kinds with channels, as one lowercase word for a file
    ''' extension: "sound", "picture-only", "picture-and-sound".</summary>
    Public Function KindsWords() As String
        ' The names are the lowercased kind names, so a lone sound kind stays "sound" and only a
        ' lone picture gets "-only".
        Dim Names As List(Of String) = _
            Kinds.Select(Function(Kind As ChannelKind) Kind.ToString.ToLowerInvariant).ToList()
        If Names.Count = 0 Then Return "empty"
        If Names.Count = 1 AndAlso Names(0) = "picture" Then Return "picture-only"
        Return String.Join("-and-", Names)
    End Function

    Public Overrides Function ToString() As String
        Dim Text As String = Words()
        Return If(Text = "", "Nothing", Text)
    End Function

    Public Overloads Function Equals(Other As ChannelSet) As Boolean _
        Implements IEquatable(Of ChannelSet).Equals
        If Other Is Nothing Then Return False
        Return Counts.SequenceEqual(Other.Counts)
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Return Equals(TryCast(obj, ChannelSet))
    End Function

    ''' <summary>
    ''' Built from the same counts, in the same order, that Equals compares. For counts 1, 2, 0:
    ''' 17*31+1 = 528, then 528*31+2 = 16370, then 16370*31+0 = 507470.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Dim Hash As Integer = 17
        For Each Count As Integer In Counts
            Hash = Hash * 31 + Count
        Next
        Return Hash
    End Function

    ''' <summary>
    ''' Two Nothings are equal, and Nothing never equals a set.
    ''' </summary>
    Public Shared Operator =(A As ChannelSet, B As ChannelSet) As Boolean
        If A Is Nothing Then Return B Is Nothing
        Return A.Equals(B)
    End Operator

    Public Shared Operator <>(A As ChannelSet, B As ChannelSet) As Boolean
        Return Not (A = B)
    End Operator
End Class
