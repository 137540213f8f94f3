Imports System.Collections.Concurrent
Imports System.Text.RegularExpressions
Imports System.Text.Json

''' <summary>
''' Notices mail in a language the user neither reads nor has been sent or written before.
''' </summary>
Public Class LanguageWatch
    ''' <summary>How many of a language's words a subject needs, and how many texts make a language learned.</summary>
    Private Const SubjectHits As Integer = 2
    ''' <summary>How many words a body needs to count as a paragraph.</summary>
    Private Const ParagraphWords As Integer = 40

    ''' <summary>How many of a language's words a paragraph needs.</summary>
    Private Const ParagraphHits As Integer = 8

    ''' <summary>
    ''' _Known is always _Learned plus _Spoken plus English, rebuilt through Joined whenever
    ''' either changes; nothing adds to it directly.
    ''' </summary>
    Private _Known As HashSet(Of String)
    Private _Spoken As HashSet(Of String)
    Private _Learned As HashSet(Of String)

    ''' <summary>
    ''' A small vocabulary for each language: common words that appear in almost every text in it.
    ''' </summary>
    Private Shared ReadOnly Small As Dictionary(Of String, HashSet(Of String)) =
        New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase) From {
            {"en", Words("the and of to in is you your for that with this are be it as at from we have or by not will our can all")},
            {"pt", Words("de da do das dos que para com uma um não em os as você seu sua por mais foi são está ao nos pelo pela seus suas também ou já ser tem")},
            {"es", Words("de la el los las que para con una un por es en del su sus se no más está usted al y lo como pero também ha".Replace("também", "también"))},
            {"fr", Words("de la le les des du un une et est pour que dans vous votre vos avec sur pas au aux ce cette sont ou nous")},
            {"de", Words("der die das und ist nicht mit für von den dem ein eine zu auf sie ihre ihr wir im sich auch oder wird")},
            {"it", Words("di il la le che per con una un del della non è sono gli nel alla dei delle tuo suo anche ma come più")},
            {"nl", Words("de het een en van is niet voor met op je uw dat die zijn aan ook maar wordt bij")}}

    ''' <summary>A word: a letter, then as many letters and apostrophes as follow it.</summary>
    Private Shared ReadOnly Token As New Regex("\p{L}[\p{L}'’]*", RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(500))

    Private Shared Function Words(Text As String) As HashSet(Of String)
        Return New HashSet(Of String)(Text.Split(" "c), StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>Starts knowing only English.</summary>
    Public Sub New()
        _Known = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"en"}
        _Spoken = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        _Learned = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"en"}
    End Sub

    ''' <summary>Starts knowing English and the languages given as spoken.</summary>
    Public Sub New(Spoken As IEnumerable(Of String))
        _Known = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"en"}
        _Spoken = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        _Learned = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"en"}
        Reads(Spoken)
    End Sub

    ''' <summary>Sets the languages the user speaks.</summary>
    Public Sub Reads(Spoken As IEnumerable(Of String))
        _Spoken = New HashSet(Of String)(If(Spoken, Array.Empty(Of String)), StringComparer.OrdinalIgnoreCase)
        ' The known set is rebuilt from what was learned, so a language dropped from the
        ' spoken list stops counting unless it was also learned.
        _Known = Joined(_Learned)
    End Sub

    Private Function Joined(Learned As HashSet(Of String)) As HashSet(Of String)
        Joined = New HashSet(Of String)(Learned, StringComparer.OrdinalIgnoreCase)
        Joined.UnionWith(_Spoken)
        ' English is always known, even when neither set holds it.
        Joined.Add("en")
    End Function

    ''' <summary>
    ''' The two-letter codes of the languages Windows is set to, in the order it lists them.
    ''' </summary>
    Public Shared Function WindowsCodes() As List(Of String)
        WindowsCodes = New List(Of String)
        For Each Culture As String In ScriptWatch.WindowsLanguages()
            Try
                If String.IsNullOrWhiteSpace(Culture) Then Continue For
                Dim Dash As Integer = Culture.IndexOfAny({"-"c, "_"c})
                ' "pt-BR" and "pt_BR" both give "pt". A dash in first place leaves the whole
                ' name, which then passes only if it is two letters long.
                Dim Code As String = (If(Dash > 0, Culture.Substring(0, Dash), Culture)).ToLowerInvariant()
                ' Longer codes are skipped, and a repeated code keeps its first position.
                If Code.Length = 2 AndAlso Not WindowsCodes.Contains(Code) Then WindowsCodes.Add(Code)
            Catch ex As Exception
            End Try
        Next
    End Function

    ''' <summary>Every language taken as read.</summary>
    Public ReadOnly Property Known As IReadOnlyCollection(Of String)
        Get
            Return _Known
        End Get
    End Property

    ''' <summary>
    ''' Learns from texts: a language found in two or more of them, or in any cleared text, counts as read.
    ''' </summary>
    Public Sub Learn(Texts As IEnumerable(Of String), Optional Cleared As IEnumerable(Of String) = Nothing)
        Dim Tally As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        ' Learning starts over on each call: a language learned before but absent from these
        ' texts is forgotten, unless it is spoken or English.
        Dim Learned As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"en"}

        Try
            For Each T As String In If(Texts, Array.Empty(Of String)())
                Dim One As String = Language(T, SubjectHits)
                If One <> "" Then Tally(One) = If(Tally.ContainsKey(One), Tally(One), 0) + 1
            Next
            For Each Entry As KeyValuePair(Of String, Integer) In Tally
                ' SubjectHits serves twice: two words make a text count, and two counted texts
                ' make a language learned.
                If Entry.Value >= SubjectHits Then Learned.Add(Entry.Key)
            Next
            ' One cleared text is enough, with no tally.
            For Each T As String In If(Cleared, Array.Empty(Of String)())
                Dim One As String = Language(T, SubjectHits)
                If One <> "" Then Learned.Add(One)
            Next
        Catch ex As Exception
        End Try

        ' If an exception stopped the loops partway, what was gathered up to then is still
        ' installed.
        _Learned = Learned
        _Known = Joined(Learned)
    End Sub

    ''' <summary>
    ''' The language a text is in, when it leads English and every other language clearly enough; otherwise empty.
    ''' </summary>
    Private Shared Function Language(Text As String, Least As Integer) As String
        Try
            If String.IsNullOrWhiteSpace(Text) Then Return ""
            Dim Score As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            For Each Code As String In Small.Keys
                Score(Code) = 0
            Next
            Dim All As Integer = 0
            ' Only the first 6000 characters are scanned, and the regex's 500 ms timeout
            ' throws into the catch below, which reads as no language.
            For Each Hit As Match In Token.Matches(If(Text.Length > 6000, Text.Substring(0, 6000), Text))
                All += 1
                For Each Entry As KeyValuePair(Of String, HashSet(Of String)) In Small
                    ' A word can score for several languages at once: "de" counts for pt, es,
                    ' fr and nl alike. Matching ignores case.
                    If Entry.Value.Contains(Hit.Value) Then Score(Entry.Key) += 1
                Next
            Next

            Dim Leader As String = "", Second As Integer = 0, One As Integer = 0
            For Each Entry As KeyValuePair(Of String, Integer) In Score
                ' Strictly greater: a tie with the leader falls to the ElseIf and sets Second
                ' equal to One, which the check after the loop rejects.
                If Entry.Value > One Then
                    Second = One : One = Entry.Value : Leader = Entry.Key
                ElseIf Entry.Value > Second Then
                    Second = Entry.Value
                End If
            Next

            If Leader = "" OrElse Leader = "en" Then Return ""
            ' For "Oferta para usted": es scores 2 (para, usted), pt 1 (para), en 0. Two
            ' reaches the floor, beats 0*2+1 and beats pt's 1, so the answer is "es". Each
            ' English hit raises the bar by two.
            If One < Least OrElse One < (Score("en") * 2 + 1) OrElse One <= Second Then Return ""
            Return Leader

        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>The language of a subject, if it is one the user does not know; otherwise empty.</summary>
    Public Function Foreign(Text As String) As String
        Dim Found As String = Language(Text, SubjectHits)
        If Found = "" OrElse _Known.Contains(Found) Then Return ""
        Foreign = Found
    End Function

    ''' <summary>The language of a whole paragraph, if it is one the user does not know; otherwise empty.</summary>
    Public Function Paragraph(Text As String) As String
        Try
            If String.IsNullOrEmpty(Text) Then Return ""
            ' The 40-word floor counts tokens across the whole text given, cut at the same
            ' 6000 characters that Language scans.
            If Token.Matches(If(Text.Length > 6000, Text.Substring(0, 6000), Text)).Count < ParagraphWords Then Return ""
            Dim Found As String = Language(Text, ParagraphHits)
            Return If(Found <> "" AndAlso Not _Known.Contains(Found), Found, "")
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>The name of a language, as the user would call it.</summary>
    Public Shared Function Called(Code As String) As String
        Select Case (If(Code, "")).ToLowerInvariant()
            Case "pt" : Return "Portuguese"
            Case "es" : Return "Spanish"
            Case "fr" : Return "French"
            Case "de" : Return "German"
            Case "it" : Return "Italian"
            Case "nl" : Return "Dutch"
            Case Else : Return "a language you do not read"
        End Select
    End Function

    ''' <summary>Five points when the subject, or else a paragraph of the body, is in a language the user does not know.</summary>
    Public Function Judge(Subject As String, Words As String) As (Score As Double, Reason As String)
        Try
            ' The subject is tried first and the body only when the subject is not foreign, so
            ' the two never add up beyond 5.
            Dim Subjectese As String = Foreign(If(Subject, "")), Wordese As String
            If Subjectese <> "" Then
                Return (5, "its subject is in " & Called(Subjectese) & ", which nothing you have been sent or have written is")
            Else
                Wordese = Paragraph(If(Words, ""))
                If Wordese <> "" Then _
                    Return (5, "it has a whole paragraph in " & Called(Wordese) & ", which nothing you have been sent or have written is")
            End If
        Catch ex As Exception
        End Try
        ' Any failure scores nothing.
        Return (0, "")
    End Function

End Class
