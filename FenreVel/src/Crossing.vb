''' <summary>
''' The player's Auto choice of whether one track may fade into the next. Speech, and music
''' meant to be heard whole, never fades; neither does one track of an album into the next of
''' the same album, which may run on without a break.
''' </summary>
Public NotInheritable Class Crossing

    Private Sub New()
    End Sub

    ' Genres whose tracks are heard whole, or spoken, found anywhere in the genre's words.
    Private Shared ReadOnly Whole As String() = {"classical", "opera", "symphony", "audiobook", "audio book",
                                                  "spoken", "speech", "podcast", "comedy", "sermon", "lecture"}

    ' Titles that say a track runs into its neighbour.
    Private Shared ReadOnly RunsOn As String() = {"segue", "medley", "continuous", "nonstop",
                                                   "live", "interlude", "intro", "outro"}

    ''' <summary>
    ''' Whether From may fade into Into, by their paths, their genres and their titles. From and
    ''' Into are the same track when a seek joins back onto it.
    ''' </summary>
    Public Shared Function Allows(From As String, Into As String, FromGenre As String, IntoGenre As String,
                                  FromTitle As String, IntoTitle As String) As Boolean
        For Each Genre In {FromGenre, IntoGenre}
            If Says(Genre, Whole) Then Return False
        Next
        For Each Title In {FromTitle, IntoTitle}
            If Says(Title, RunsOn) Then Return False
        Next
        If String.Equals(From, Into, StringComparison.OrdinalIgnoreCase) Then Return True
        ' Two tracks in one folder are taken for one album.
        Return Not String.Equals(IO.Path.GetDirectoryName(If(From, "")), IO.Path.GetDirectoryName(If(Into, "")),
                                 StringComparison.OrdinalIgnoreCase)
    End Function

    ' Whether the text holds one of the words as a word of its own.
    Private Shared Function Says(Text As String, Words As String()) As Boolean
        If String.IsNullOrEmpty(Text) Then Return False
        Dim Parts = Text.ToLowerInvariant().Split({" "c, "("c, ")"c, "["c, "]"c, "-"c, "/"c, ","c, "."c, ";"c},
                                                  StringSplitOptions.RemoveEmptyEntries)
        Dim Lower = Text.ToLowerInvariant()
        ' A word of two parts ("audio book") is looked for in the whole text.
        Return Words.Any(Function(W) If(W.Contains(" "), Lower.Contains(W), Parts.Contains(W)))
    End Function

End Class
