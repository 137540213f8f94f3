''' <summary>
''' The source whose keys are file paths on disc — the recording tagger's
''' world.  Owns only the paths; every operation forwards to TagFields,
''' and so does the vocabulary and everything it has to say about a cover.
''' </summary>
Public NotInheritable Class FileTagSource
    Inherits TagSource

    Private ReadOnly Paths As IReadOnlyList(Of String)
    Private Failed As Exception

    Public Sub New(NewPaths As IEnumerable(Of String))
        ' A null argument gives an empty list, and null or empty paths are dropped, so Keys and
        ' Caption see only usable paths; for example {"a.mp3", "", Nothing} keeps just "a.mp3".
        Paths = If(NewPaths, Array.Empty(Of String)).
                Where(Function(P) Not String.IsNullOrEmpty(P)).ToList()
    End Sub

    Public Overrides ReadOnly Property Keys As IReadOnlyList(Of String)
        Get
            Return Paths
        End Get
    End Property

    Public Overrides ReadOnly Property Caption As String
        Get
            ' One path shows its bare file name; any other count shows the number, so an empty
            ' source reads "0 recordings".
            Return If(Paths.Count = 1, IO.Path.GetFileName(Paths(0)), Paths.Count & " recordings")
        End Get
    End Property

    Public Overrides Function Merged() As List(Of TagFields.Field)
        Return TagFields.Merged(Paths)
    End Function

    Public Overrides Function Read(Key As String) As Dictionary(Of String, String)
        Return TagFields.Read(Key)
    End Function

    Public Overrides Function Write(Key As String, Fields As IEnumerable(Of KeyValuePair(Of String, String))) As Boolean
        Dim E As Exception = Nothing
        Dim Ok = TagFields.Write(Key, Fields, E)
        ' Each Write overwrites Failed: success clears it and failure keeps the exception
        ' TagFields handed back, so LastFailure describes only the latest Write.
        Failed = If(Ok, Nothing, E)
        Return Ok
    End Function

    Public Overrides ReadOnly Property LastFailure As Exception
        Get
            Return Failed
        End Get
    End Property

    Public Overrides Function CoverOf(Key As String) As TagFields.Cover
        Return TagFields.CoverOf(Key)
    End Function

    Public Overrides Function SetCover(Key As String, Data As Byte(), Mime As String) As Boolean
        Return TagFields.SetCover(Key, Data, Mime)
    End Function

    Public Overrides Function RemoveCover(Key As String) As Boolean
        Return TagFields.RemoveCover(Key)
    End Function

    Public Overrides ReadOnly Property GuessesFromNames As Boolean
        Get
            ' Files answer true, so the name-guessing reset is offered.
            Return True
        End Get
    End Property

    Public Overrides Function FolderOf(Key As String) As String
        ' Any exception from GetDirectoryName becomes "", the same "moot" answer the base class
        ' gives.
        Try
            Return IO.Path.GetDirectoryName(Key)
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Class
