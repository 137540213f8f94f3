Imports System.Reflection

Public Class ClipBasic
    Inherits StretchItem
    Implements IHasProperties

    ''' <summary>
    ''' Starts empty, and the setter turns Nothing into Empty.
    ''' </summary>
    Private _Carries As ChannelSet = ChannelSet.Empty
    ''' <summary>What this clip carries. Empty is a silent caption; a clip
    ''' only fits on a layer that carries everything it has, by kind. Never
    ''' null.</summary>
    Public Property Carries() As ChannelSet
        Get
            Return _Carries
        End Get
        Set
            _Carries = If(Value, ChannelSet.Empty)
        End Set
    End Property

    ''' <summary>The clip's sound channels.</summary>
    Public Property Channels() As Integer
        Get
            Return _Carries.Count(ChannelKind.Sound)
        End Get
        Set
            ' Only the sound count changes, and negatives become 0 through With.
            _Carries = _Carries.With(ChannelKind.Sound, Value)
        End Set
    End Property

    ''' <summary>Whether the clip carries a picture. Setting True gives a
    ''' picture if it has none; setting False drops the picture.</summary>
    Public Property Picture() As Boolean
        Get
            Return _Carries.Has(ChannelKind.Picture)
        End Get
        Set
            ' True keeps an existing count, so 3 pictures stay 3, and gives 1 when there are none.
            _Carries = _Carries.With(ChannelKind.Picture, If(Value, Math.Max(1, _Carries.Count(ChannelKind.Picture)), 0))
        End Set
    End Property

    Public Sub New(NewStart As Double, NewFinish As Double,
                   Optional NewText As String = "", Optional NewChannels As Integer = 0)
        MyBase.New(NewStart, NewFinish, NewText)
        ' Set through the property so the sound count lands in Carries after the base has set up
        ' the span.
        Channels = Math.Max(0, NewChannels)
    End Sub

    ''' <summary>False when no clip type opens a file like this one.</summary>
    Public Shared Function CanCreateFrom(FilePath As String) As Boolean
        Return ClipRegistry.ClipTypeFor(FilePath) IsNot Nothing
    End Function

    ''' <summary>The clip a file makes, by the clip type whose Takes accepts
    ''' it, or Nothing when it makes none.</summary>
    Public Shared Function CreateFrom(FilePath As String) As ClipBasic
        ' A file no type takes, and a file whose Make throws, both give Nothing, so callers cannot
        ' tell them apart.
        Dim ClipType As Type = ClipRegistry.ClipTypeFor(FilePath)
        If ClipType Is Nothing Then Return Nothing
        Try
            Return ClipRegistry.MakeClip(ClipType, FilePath)
        Catch Ex As Exception
            Return Nothing
        End Try
    End Function

    ' A clip describes itself: its name and its editable properties.
    Public Overridable ReadOnly Property PropertiesTitle() As String _
        Implements IHasProperties.PropertiesTitle
        Get
            Return If(Text <> "", Text, "Clip")
        End Get
    End Property

    ''' <summary>The clip's editable properties.</summary>
    Public Overridable Function Properties() As IReadOnlyList(Of PropertyEntry) _
        Implements IHasProperties.Properties
        ' Each setter returns "" on success or a message to show. Carries is passed no setter.
        Return New List(Of PropertyEntry) From {
            New PropertyEntry("Clip", "Name", Text, PropertyKind.Text, AddressOf SetName),
            New PropertyEntry("Clip", "Start", ShowTime(Start), PropertyKind.Time, AddressOf SetStart),
            New PropertyEntry("Clip", "Length", ShowTime(Length), PropertyKind.Time, AddressOf SetLength),
            New PropertyEntry("Clip", "Finish", ShowTime(Finish), PropertyKind.Time, AddressOf SetFinish),
            New PropertyEntry("Clip", "Carries", CarriesWords(), PropertyKind.Text, Nothing)}
    End Function

    ''' <summary>What this clip carries, in words, for the Carries row.</summary>
    Protected Function CarriesWords() As String
        Return _Carries.ToString()
    End Function

    ''' <summary>
    ''' Without a LayerBasic owner, times show to the millisecond.
    ''' </summary>
    Private Function ShowTime(Seconds As Double) As String
        Dim Time As LayerBasic = TryCast(Owner, LayerBasic)
        If Time IsNot Nothing Then Return Time.ShowTime(Seconds)
        Return LayerBasic.TimeText(Seconds, 0.001)
    End Function

    Private Function FrameRate() As Double
        Dim Time As LayerBasic = TryCast(Owner, LayerBasic)
        If Time IsNot Nothing Then Return Time.View.FrameRate
        ' Without a LayerBasic owner, frame counts in typed times are read at 30 per second.
        Return 30
    End Function

    Private Function SetName(Value As String) As String
        Text = If(Value, "").Trim()
        If Owner IsNot Nothing Then Owner.Invalidate()
        Return ""
    End Function

    Private Function SetStart(Value As String) As String
        Dim Seconds As Double
        If Not LayerBasic.TryParseTime(Value, Seconds, FrameRate()) Then Return "That is not a time. Try 1:30 or 90.5."
        ' Keeps the length: start 2 with length 3 moved to 5 finishes at 8.
        Return Place(Seconds, Seconds + Length)
    End Function

    Private Function SetLength(Value As String) As String
        Dim Seconds As Double
        If Not LayerBasic.TryParseTime(Value, Seconds, FrameRate()) Then Return "That is not a time. Try 1:30 or 90.5."
        ' Keeps the start, so only the finish moves.
        Return Place(Start, Start + Seconds)
    End Function

    Private Function SetFinish(Value As String) As String
        Dim Seconds As Double
        If Not LayerBasic.TryParseTime(Value, Seconds, FrameRate()) Then Return "That is not a time. Try 1:30 or 90.5."
        ' Keeps the start, so the length changes instead.
        Return Place(Start, Seconds)
    End Function

    ''' <summary>
    ''' Without an owner, the span is applied as given. With one, the owner decides and its message
    ''' is returned.
    ''' </summary>
    Private Function Place(NewStart As Double, NewFinish As Double) As String
        If Owner Is Nothing Then
            Start = NewStart
            Finish = NewFinish
            Return ""
        End If
        Return Owner.TryChange(Me, NewStart, NewFinish)
    End Function
End Class

''' <summary>
''' Tags a clip type with the file kinds its Takes accepts.
''' </summary>
<AttributeUsage(AttributeTargets.Class, AllowMultiple:=True)>
Public NotInheritable Class ClipForAttribute
    Inherits Attribute

    Private _Kind As FileKind
    Public ReadOnly Property Kind() As FileKind
        Get
            Return _Kind
        End Get
    End Property

    Public Sub New(NewKind As FileKind)
        _Kind = NewKind
    End Sub
End Class

''' <summary>
''' Tags a layer type with the clip type it shows.
''' </summary>
<AttributeUsage(AttributeTargets.Class, AllowMultiple:=True)>
Public NotInheritable Class LayerForAttribute
    Inherits Attribute

    Private _ClipType As Type
    Public ReadOnly Property ClipType() As Type
        Get
            Return _ClipType
        End Get
    End Property

    Public Sub New(NewClipType As Type)
        _ClipType = NewClipType
    End Sub
End Class

''' <summary>
''' Finds, by their attributes, which clip type a file opens into and which
''' layer type shows a clip type.
''' </summary>
Friend NotInheritable Class ClipRegistry
    ''' <summary>
    ''' Built on first use and then reused for the life of the process.
    ''' </summary>
    Private Shared Types As List(Of Type)

    Private Sub New()
    End Sub

    Private Shared Function All() As List(Of Type)
        If Types Is Nothing Then
            Dim Found As Type()
            Try
                ' Types that fail to load come back as Nothing and are dropped, so the rest can
                ' still be registered.
                Found = GetType(ClipBasic).Assembly.GetTypes()
            Catch Ex As Reflection.ReflectionTypeLoadException
                Found = Ex.Types. _
                    Where(Function(One As Type) One IsNot Nothing). _
                    ToArray()
            End Try
            ' IsSubclassOf leaves out ClipBasic and LayerBasic themselves, so the basic layer is
            ' reached only as the fallback in LayerTypeFor.
            Types = Found. _
                Where(Function(One As Type) Not One.IsAbstract AndAlso
                    (One.IsSubclassOf(GetType(ClipBasic)) OrElse
                     One.IsSubclassOf(GetType(LayerBasic)))). _
                ToList()
        End If
        Return Types
    End Function

    ''' <summary>The clip type a file opens into, or Nothing when none is
    ''' for this file; its Takes decides the exact kind.</summary>
    Public Shared Function ClipTypeFor(FilePath As String) As Type
        Dim FileKind As FileKind = FileKinds.KindOf(FilePath, False)
        If FileKind = FileKind.Unknown Then Return Nothing
        ' When several types claim the same file kind, the first one in assembly order whose Takes
        ' accepts the file wins.
        For Each One As Type In All()
            If One.IsSubclassOf(GetType(ClipBasic)) AndAlso
               One.GetCustomAttributes(Of ClipForAttribute)(False).Any(Function(A As ClipForAttribute) A.Kind = FileKind) Then
                Dim Takes As Reflection.MethodInfo =
                    One.GetMethod("Takes", Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static,
                    Nothing, {GetType(String)}, Nothing)
                ' A type with no public shared Takes(String) accepts every file of its kind.
                If Takes Is Nothing OrElse CBool(Takes.Invoke(Nothing, {FilePath})) Then Return One
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>The layer type tagged for the clip type, or the basic
    ''' layer.</summary>
    Public Shared Function LayerTypeFor(ClipType As Type) As Type
        For Each One As Type In All()
            If One.IsSubclassOf(GetType(LayerBasic)) AndAlso
               One.GetCustomAttributes(Of LayerForAttribute)(False).Any(Function(A As LayerForAttribute) A.ClipType Is ClipType) Then
                Return One
            End If
        Next
        Return GetType(LayerBasic)
    End Function

    ''' <summary>A clip of the type made from one file: the type's shared
    ''' Make.</summary>
    Public Shared Function MakeClip(ClipType As Type, FilePath As String) As ClipBasic
        Dim MakeMethod As Reflection.MethodInfo =
            ClipType.GetMethod("Make", Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static,
            Nothing, {GetType(String)}, Nothing)
        ' No public shared Make(String) gives Nothing, and so does a result that is not a
        ' ClipBasic.
        If MakeMethod Is Nothing Then Return Nothing
        Return TryCast(MakeMethod.Invoke(Nothing, {FilePath}), ClipBasic)
    End Function
End Class

''' <summary>
''' What a fold's section events hand out: the section, and as Key the
''' section's tag.
''' </summary>
Public Class SectionEventArgs
    Inherits EventArgs

    Private _Section As FoldSection
    Public ReadOnly Property Section() As FoldSection
        Get
            Return _Section
        End Get
    End Property

    Public ReadOnly Property Key() As String
        Get
            Return CStr(_Section.Tag)
        End Get
    End Property

    Public Sub New(NewSection As FoldSection)
        _Section = NewSection
    End Sub
End Class
