Imports FenreVel

Public NotInheritable Class TrackLyrics
    Private Sub New()
    End Sub

    ''' <summary>The first time-coded words found for a track, else the first words that
    '''          have any text, else none.</summary>
    Public Shared Function For_(Track As String) As TrackWords
        Dim Best As TrackWords = Nothing
        For Each Words As String In Candidates(Track)
            Dim Parsed As TrackWords = LyricsText.Parse(Words)
            ' Timed words end the search at once, so later candidates are never read.
            If Parsed.IsTimed Then Return Parsed
            If Best Is Nothing AndAlso Parsed.HasAny Then Best = Parsed
        Next
        ' TrackWords.None when no candidate has any text.
        Return If(Best, TrackWords.None)
    End Function

    ''' <summary>The words a track offers, in order: a .lrc sidecar, a .txt sidecar, then
    '''          the lyrics tag.</summary>
    Private Shared Iterator Function Candidates(Track As String) As IEnumerable(Of String)
        If String.IsNullOrWhiteSpace(Track) Then Exit Function
        ' "song.flac" gives "song", so the sidecars sought are "song.lrc" then "song.txt".
        Dim Base As String = IO.Path.ChangeExtension(Track, Nothing)
        For Each Extension As String In {".lrc", ".txt"}
            Dim Sidecar As String = Base & Extension
            Dim Said As String = Nothing
            Try
                ' A sidecar that cannot be read is skipped.
                If IO.File.Exists(Sidecar) Then Said = IO.File.ReadAllText(Sidecar)
            Catch
            End Try
            If Said IsNot Nothing Then
                Yield Said
            End If
        Next
        'Then the tag, the English lyrics before the plain ones
        Dim Tagged As String = Nothing
        Try
            Dim Tags As Dictionary(Of String, String) = TagFields.Read(Track)
            ' The plain LYRICS tag is read only when LYRICS-ENG is absent.
            If Tags IsNot Nothing AndAlso Not Tags.TryGetValue("LYRICS-ENG", Tagged) Then Tags.TryGetValue("LYRICS", Tagged)
        Catch
        End Try
        If Tagged IsNot Nothing Then Yield Tagged
    End Function

End Class
