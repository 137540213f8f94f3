Imports System.Text.RegularExpressions

''' <summary>
''' Finds text on a page. What is found is a pattern and how it is to be read; nothing
''' in here knows about the form that shows the page, so every form can use the same
''' search.
''' 
''' Three ways of reading a pattern. Plain text is looked for as it is typed. A
''' wildcard pattern uses * for any run of characters and ? for a single one. A regular
''' expression is read as one. The first two are turned into the third before anything
''' is matched, so all the searching is done by one engine.
''' </summary>
Public NotInheritable Class TextSearch

    ''' <summary>
    ''' How the pattern is to be read.
    ''' </summary>
    Public Enum Reading
        ''' <summary>Just text, matched as it is typed.</summary>
        Plain = 0
        ''' <summary>Any run of characters is *, a single one ? -- no other rules.</summary>
        Wildcards = 1
        ''' <summary>Read as a regular expression.</summary>
        Regular = 2
    End Enum

    ''' <summary>What is being looked for.</summary>
    Public ReadOnly Pattern As String

    ''' <summary>How that pattern is read.</summary>
    Public ReadOnly How As Reading

    ''' <summary>Case must match, or it need not.</summary>
    Public ReadOnly MatchCase As Boolean

    ''' <summary>Only a hit on its own, never inside another word.</summary>
    Public ReadOnly WholeWord As Boolean

    ' The time limit that keeps a search from running away with a page. A malformed
    ' pattern is reported; a pattern that merely runs on too long on one page is not,
    ' and just finds nothing there.
    Private Shared ReadOnly Patience As System.TimeSpan = System.TimeSpan.FromSeconds(3)

    ' The pattern, worded for the searching in each direction.
    Private ReadOnly Forwards As Regex
    Private ReadOnly Backwards As Regex

    ''' <summary>
    ''' Why the pattern cannot be searched with, or "" when it can. Read once so a bad
    ''' pattern is reported once rather than every time the next hit is asked for.
    ''' </summary>
    Public ReadOnly Problem As String = ""

    ''' <summary>
    ''' What is being looked for, and how. A search is made once, when the pattern
    ''' changes, and is used again until the next one.
    ''' </summary>
    Public Sub New(NewPattern As String, NewHow As Reading, NewMatchCase As Boolean, NewWholeWord As Boolean)
        ' A missing pattern is treated as an empty one.
        Pattern = If(NewPattern, "")
        How = NewHow
        MatchCase = NewMatchCase
        WholeWord = NewWholeWord

        ' An empty pattern would match nothing but empty hits everywhere. Forwards and
        ' Backwards stay Nothing here, and Usable stops every later use.
        If Pattern = "" Then
            Problem = "Nothing to look for."
            Return
        End If

        ' ^ and $ match at each line; case is asked for or not.
        Dim Options As RegexOptions = RegexOptions.Multiline Or RegexOptions.CultureInvariant
        If Not MatchCase Then Options = Options Or RegexOptions.IgnoreCase

        Try
            Dim Notation As String = Worded()
            Forwards = New Regex(Notation, Options, Patience)
            ' Direction is fixed when a Regex is built, so the upward search needs a second
            ' instance.
            Backwards = New Regex(Notation, Options Or RegexOptions.RightToLeft, Patience)
        Catch ex As ArgumentException
            ' A pattern the person typed is not valid: that is reported, not thrown.
            Problem = "Not a valid regular expression: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Whether this is a search that actually runs -- a pattern that was given and
    ''' understood.
    ''' </summary>
    Public ReadOnly Property Usable As Boolean
        Get
            Return Problem = ""
        End Get
    End Property

    ' <summary>
    ' The pattern in the notation the searching reads: a wildcard pattern becomes a
    ' regular expression, and plain text is made literal, so that punctuation in what
    ' is wanted is never taken for a command, and with a whole-word search it is held
    ' by word edges.
    ' </summary>
    Private Function Worded() As String
        Dim Notation As String
        Select Case How
            Case Reading.Wildcards
                ' Regex.Escape turns * into \* and ? into \?, so only those escapes are
                ' swapped back. A wildcard never crosses a line break. For example, "a*b"
                ' becomes "a[^\r\n]*b".
                Notation = Regex.Escape(Pattern).Replace("\*", "[^\r\n]*").Replace("\?", "[^\r\n]")
            Case Reading.Regular
                Notation = Pattern
            Case Else
                Notation = Regex.Escape(Pattern)
        End Select

        ' The group keeps alternation inside the word edges. For example, "cat|dog" becomes
        ' "\b(?:cat|dog)\b", where without the group the result would be "\bcat|dog\b".
        If WholeWord Then Notation = "\b(?:" & Notation & ")\b"

        Return Notation
    End Function

    ''' <summary>
    ''' Where the next hit is, from a position in the text, looking up or down the page.
    ''' Wrapped is set when the search had to go round the end; what to say about that
    ''' is up to the caller.
    ''' </summary>
    Public Function [Next_](Text As String, From As Integer, Upward As Boolean, ByRef Wrapped As Boolean) As TextSpan?
        Wrapped = False

        If Not Usable OrElse Text Is Nothing Then Return Nothing

        ' Match throws for a start outside the text, so From is clamped first. For example, -5
        ' becomes 0, and 120 on a 100-character page becomes 100.
        From = Math.Max(0, Math.Min(From, Text.Length))

        Try
            ' A right-to-left match from From looks only at the text before From. A forward
            ' match looks only at the text after it.
            Dim Found As Match = If(Upward, Backwards.Match(Text, From), Forwards.Match(Text, From))
            Found = Solid(Found)

            If Not Found.Success Then
                Wrapped = True
                ' The second attempt covers the whole text from the far end. Wrapped stays
                ' True even when this attempt finds nothing.
                Found = If(Upward, Backwards.Match(Text, Text.Length), Forwards.Match(Text, 0))
                Found = Solid(Found)
            End If

            If Not Found.Success Then Return Nothing
            Return New TextSpan(Found.Index, Found.Length)
        Catch ex As RegexMatchTimeoutException
            Return Nothing
        End Try
    End Function

    ' A hit must have some length -- a zero-length hit is an infinite loop made
    ' plain -- and a pattern made up only of things that need not be present will find
    ' that empty hit at every point, so the search moves on past it.
    Private Shared Function Solid(Found As Match) As Match
        ' NextMatch after an empty match moves on by one character, so this loop always ends,
        ' either on a hit with length or on failure.
        While Found.Success AndAlso Found.Length = 0
            Found = Found.NextMatch()
        End While
        Return Found
    End Function

    ''' <summary>
    ''' Every hit on a page, in the order they come, for the count that is shown. Hits
    ''' are still looked up one at a time, because the text moves as things are replaced
    ''' and a list that is true at the start is not true at the end.
    ''' </summary>
    Public Function All(Text As String) As List(Of TextSpan)
        Dim Hits As New List(Of TextSpan)
        If Not Usable OrElse String.IsNullOrEmpty(Text) Then Return Hits

        ' Matches is evaluated lazily, so a timeout partway through keeps the hits already
        ' collected.
        Try
            For Each Found As Match In Forwards.Matches(Text)
                ' Empty hits are left out here, as they are in Next_, so the count agrees with
                ' what stepping through finds.
                If Found.Length > 0 Then Hits.Add(New TextSpan(Found.Index, Found.Length))
            Next
        Catch ex As RegexMatchTimeoutException
        End Try

        Return Hits
    End Function

    ''' <summary>
    ''' Whether a region of the text is a hit -- that is, whether it is the thing the
    ''' search is for and could be replaced. This is asked each time Replace is offered,
    ''' because a whole-word search depends on the text next to it, which is never the
    ''' same from one replacement to the next.
    ''' </summary>
    Public Function IsHit(Text As String, Start As Integer, Length As Integer) As Boolean
        Return Matched(Text, Start, Length) IsNot Nothing
    End Function

    ''' <summary>
    ''' What the selection becomes when it is replaced. A regular expression's
    ''' replacement is worked out on the selection itself, so groups can be reused;
    ''' plain text and wildcards are replaced as they are typed.
    ''' </summary>
    Public Function Replacement(Text As String, At As TextSpan, With_ As String) As String
        With_ = If(With_, "")
        ' Only a regular expression expands $ substitutions. For plain and wildcard searches,
        ' "$1" is put in as those two characters.
        If How <> Reading.Regular Then Return With_

        Dim Matched As Match = Me.Matched(Text, At.Start, At.Length)
        If Matched Is Nothing Then Return With_

        Try
            ' Groups are filled from the selection's match. For example, (\w+)@ with "$1 at"
            ' turns "bob@" into "bob at".
            Return Matched.Result(With_)
        Catch ex As ArgumentException
            ' A replacement cannot be read out of the selection; the plain text is a
            ' safer thing to put in than nothing.
            Return With_
        End Try
    End Function

    ' <summary>
    ' The hit that starts at a point, when there is one. The search is run from the
    ' point forwards, and a match anywhere else or of any other length is rejected: a
    ' selection is only ever a hit in full.
    ' </summary>
    Private Function Matched(Text As String, Start As Integer, Length As Integer) As Match
        If Not Usable OrElse Text Is Nothing OrElse Length <= 0 Then Return Nothing
        ' Checked before Match, which throws for a start outside the text.
        If Start < 0 OrElse Start + Length > Text.Length Then Return Nothing

        Try
            ' The match starts at Start but still sees the text before it, so \b and
            ' lookbehinds are judged against the real neighbouring characters.
            Dim Found As Match = Forwards.Match(Text, Start)
            ' A hit that starts later, or that is longer or shorter than the selection, does
            ' not count. A selection is a hit only in full.
            If Found.Success AndAlso Found.Index = Start AndAlso Found.Length = Length Then Return Found
        Catch ex As RegexMatchTimeoutException
        End Try

        Return Nothing
    End Function

End Class

''' <summary>
''' Where something turns up on a page: the character it starts at and how long it
''' runs.
''' </summary>
Public Structure TextSpan
    Public ReadOnly Start As Integer
    Public ReadOnly Length As Integer

    Public Sub New(NewStart As Integer, NewLength As Integer)
        Start = NewStart
        Length = NewLength
    End Sub

    Public ReadOnly Property Finish As Integer
        Get
            Return Start + Length
        End Get
    End Property

End Structure
