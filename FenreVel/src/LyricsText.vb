Imports System.Text.RegularExpressions

''' <summary>
''' One line of timed synced lyrics: a time-stamp plus the words sung at it.
''' Immutable. The time is flattened to total milliseconds so seek and
''' per-frame current-line tracking are a single integer compare.
''' </summary>
Public NotInheritable Class TimedLine
    Public ReadOnly Milliseconds As Long
    Public ReadOnly Text As String

    Public Sub New(NewMilliseconds As Long, NewText As String)
        Milliseconds = NewMilliseconds
        Text = NewText
    End Sub
End Class

''' <summary>
''' The normalized words of one track: either whole-track plain text, or an
''' ordered run of time-stamped lyrics for the synced player. IsTimed decides
''' which form is worth displaying; Flat holds the plain text when the track
''' is not timed.
''' </summary>
Public NotInheritable Class TrackWords
    Public ReadOnly Timed As IReadOnlyList(Of TimedLine)
    Public ReadOnly Flat As String

    ''' <summary>"No words" for a track; Parse returns this for blank input.</summary>
    Public Shared ReadOnly None As New TrackWords(Nothing, "")

    Public Sub New(NewTimed As IReadOnlyList(Of TimedLine), NewFlat As String)
        ' Nothing becomes an empty list, so Timed.Count is always safe to read.
        Timed = If(NewTimed, New List(Of TimedLine))
        Flat = If(NewFlat, "")
    End Sub

    Public ReadOnly Property IsTimed As Boolean
        Get
            Return Timed.Count > 0
        End Get
    End Property

    Public ReadOnly Property HasAny As Boolean
        Get
            Return IsTimed OrElse Flat <> ""
        End Get
    End Property
End Class

''' <summary>
''' Normalizes lyric text and tracks which time-stamped line is current.
''' </summary>
Public NotInheritable Class LyricsText
    ''' <summary>A LRC line: its time-stamp tags, the words following them.</summary>
    Private Shared ReadOnly LinePattern As New Regex(
        "^\s*((?:\[\d{1,3}:\d{2}(?:[.:]\d{1,3})?\])+)\s*(.*)$",
        RegexOptions.Compiled)

    ''' <summary>One time-stamp tag, [m:ss] or [m:ss.fff], taken from a line.</summary>
    Private Shared ReadOnly StampPattern As New Regex(
        "\[(\d{1,3}):(\d{2})(?:[.:](\d{1,3}))?\]",
        RegexOptions.Compiled)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Normalizes Text into a TrackWords. If it parses as an LRC file - at
    ''' least two time-stamped lines - that is: one entry per (line, stamp),
    ''' in time order with the source order breaking ties (stable), so a
    ''' shared stamp keeps its file order. Otherwise the text is plain and
    ''' Flat holds it trimmed. Whitespace-only text gives TrackWords.None.
    ''' </summary>
    Public Shared Function Parse(Text As String) As TrackWords
        If String.IsNullOrWhiteSpace(Text) Then Return TrackWords.None

        ' CRLF is replaced before lone CR so that a Windows break becomes one line feed, not two.
        Dim TextNormalized As String = Text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        ' The BOM is dropped because \s does not match U+FEFF, so a stamped first line would
        ' otherwise fail to match.
        TextNormalized = TextNormalized.TrimStart(ChrW(&HFEFF))

        Dim Entries As New List(Of TimedLine)()
        Dim TimedCount As Integer = 0
        For Each Line As String In TextNormalized.Split({vbLf(0)}, StringSplitOptions.None)
            Dim LineMatch As Match = LinePattern.Match(Line)
            If Not LineMatch.Success Then Continue For

            ' This counts lines, not stamps, so one line tagged [00:10][00:20] counts once but
            ' adds two entries.
            TimedCount += 1
            ' Words may be empty, and a bare stamp still adds an entry.
            Dim Words As String = LineMatch.Groups(2).Value.Trim()
            For Each StampMatch As Match In StampPattern.Matches(LineMatch.Groups(1).Value)
                Dim Minutes As Long = Long.Parse(StampMatch.Groups(1).Value)
                Dim Seconds As Long = Long.Parse(StampMatch.Groups(2).Value)
                Dim Frac As Long = 0
                If StampMatch.Groups(3).Success Then
                    Dim Fraction As String = StampMatch.Groups(3).Value
                    ' One fraction digit means tenths and two mean hundredths, so "5", "50" and
                    ' "500" all give 500 ms.
                    Dim Scale As Long = If(Fraction.Length = 1, 100L, If(Fraction.Length = 2, 10L, 1L))
                    Frac = Long.Parse(Fraction) * Scale
                End If
                ' For example, [01:02.34] gives 60000 + 2000 + 340 = 62340 ms.
                Entries.Add(New TimedLine(Minutes * 60000 + Seconds * 1000 + Frac, Words))
            Next
        Next

        ' A synced track must show actual lines, not a [00:00] header
        ' followed by the whole track in one block - and "at least two
        ' time-stamped lines" is the LRC definition.
        If TimedCount >= 2 Then
            ' LINQ OrderBy is documented stable, and the index is the explicit
            ' tiebreaker - a shared stamp keeps its file order.
            Dim Sorted = Entries.Select(Function(L, I) New With {L, I}).OrderBy(Function(P) P.L.Milliseconds).ThenBy(Function(P) P.I)
            Dim Lines As List(Of TimedLine) = Sorted.Select(Function(P) P.L).ToList()
            Return New TrackWords(Lines, "")
        End If

        ' Any stamp tags in a non-LRC text stay in Flat as written.
        Return New TrackWords(Nothing, TextNormalized.Trim())
    End Function

    ''' <summary>
    ''' Index of the line sung at Milliseconds: the last entry whose time is at
    ''' or before it; -1 before the first line or when Lines is Nothing.
    ''' </summary>
    Public Shared Function Current(Lines As IReadOnlyList(Of TimedLine),
                                   Milliseconds As Long) As Integer
        Dim CurrentIndex As Integer = -1
        If Lines Is Nothing Then Return CurrentIndex
        For Index As Integer = 0 To Lines.Count - 1
            ' This relies on Lines being sorted ascending, as Parse returns them. An entry exactly
            ' at Milliseconds counts as current.
            If Lines(Index).Milliseconds > Milliseconds Then
                Exit For
            End If
            CurrentIndex = Index
        Next
        Return CurrentIndex
    End Function
End Class
