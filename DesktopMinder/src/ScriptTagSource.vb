''' <summary>
''' A source whose one key is spoken by a script.  VLC tells the Tagger
''' what the film on the screen is called, lays the tags it already carries
''' behind it, and receives what the Tagger writes back — the Tagger is the
''' adapter here, so this source owns only the one-key list and the two
''' calls.  The reader and the writer ride along as delegates handed in by
''' the caller.
''' </summary>
Public NotInheritable Class ScriptTagSource
    Inherits TagSource

    ''' <summary>The fields of a recording — the music vocabulary.</summary>
    Public Shared ReadOnly ForRecordings As String() = TagFields.ForMusic

    ''' <summary>The fields of a film.</summary>
    Public Shared ReadOnly ForFilms As String() =
        {"TITLE", "DIRECTOR", "ARTIST", "ALBUM", "TRACK", "YEAR", "GENRE",
         "COMMENT", "DESCRIPTION", "COPYRIGHT"}

    ''' <summary>What a film's boxes call by what they are — ALBUM is the
    ''' series, TRACK is the episode.</summary>
    Public Shared ReadOnly FilmLabels As IReadOnlyDictionary(Of String, String) =
        New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From
        {{"ALBUM", "SERIES"}, {"TRACK", "EPISODE"}}

    Private ReadOnly Said As String
    Private ReadOnly Offered As IReadOnlyList(Of String)
    Private ReadOnly Words As IReadOnlyDictionary(Of String, String)
    Private ReadOnly Reading As Func(Of Dictionary(Of String, String))
    Private ReadOnly Writing As Func(Of IEnumerable(Of KeyValuePair(Of String, String)), Boolean)

    Public Sub New(Name As String,
                   OfferedFields As IEnumerable(Of String),
                   Labels As IReadOnlyDictionary(Of String, String),
                   Current As Func(Of Dictionary(Of String, String)),
                   Put As Func(Of IEnumerable(Of KeyValuePair(Of String, String)), Boolean))
        Said = Name
        ' Taken as a copy, so the offered order is fixed at construction; a Nothing list throws
        ' here.
        Offered = OfferedFields.ToList()
        ' Labels may be Nothing, and Label then shows every name unchanged.
        Words = Labels
        Reading = Current
        Writing = Put
    End Sub

    Public Overrides ReadOnly Property Keys As IReadOnlyList(Of String)
        Get
            ' Always exactly one key, the spoken name, in a new array each call.
            Return New String() {Said}
        End Get
    End Property

    Public Overrides ReadOnly Property Caption As String
        Get
            Return Said
        End Get
    End Property

    Public Overrides Function Merged() As List(Of TagFields.Field)
        ' the merge carries every field the key carries — the film's bare
        ' keys too — and the offered vocabulary beside them, in offered order,
        ' the user's hidden ones excepted
        Dim Carried = Reading()
        Dim Order As New List(Of String)(Offered)
        For Each K In Carried.Keys
            ' The hidden test applies only to the extra carried keys. Every offered field is shown
            ' even when it is hidden.
            If Not TagFields.Hidden(K) AndAlso
                    Not Order.Contains(K, StringComparer.OrdinalIgnoreCase) Then
                Order.Add(K)
            End If
        Next
        Dim Out As New List(Of TagFields.Field)
        For Each N In Order
            Dim Field As New TagFields.Field With {.Name = N}
            Dim V = ""
            ' A miss leaves V as Nothing, and so does a carried Nothing. The If below turns both
            ' into "", so every row holds exactly one value.
            Carried.TryGetValue(N, V)
            Field.Values.Add(If(V, ""))
            Out.Add(Field)
        Next
        Return Out
    End Function

    Public Overrides Function Read(Key As String) As Dictionary(Of String, String)
        ' The key is ignored, since there is only one and the reader delegate takes no key.
        Return Reading()
    End Function

    Public Overrides Function Write(Key As String, Fields As IEnumerable(Of KeyValuePair(Of String, String))) As Boolean
        ' The writer's answer is passed back as is. LastFailure stays Nothing here, so a false
        ' from it carries no reason.
        Return Writing(Fields)
    End Function

    Public Overrides ReadOnly Property HasCover As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Function Label(Name As String) As String
        Dim Word As String = Nothing
        ' The lookup follows the dictionary's own comparer, so with FilmLabels "album" also reads
        ' "SERIES".
        If Words IsNot Nothing AndAlso Words.TryGetValue(Name, Word) Then Return Word
        Return Name
    End Function
End Class
