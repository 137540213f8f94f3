Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Matches a question against a page's text. When accents are ignored, the pattern and
''' the page are folded the same way: accented letters decompose, ligatures and special
''' letters are spelled out, curly apostrophes become straight ones, and invisibles and
''' okinas drop. A map carries every match back to its place in the page's own text.
''' </summary>
Public NotInheritable Class SiteSeeker
    ''' <summary> Why the question could not be asked. Empty when ready. </summary>
    Public ReadOnly Problem As String
    Private ReadOnly Wanted As String, Strip As Boolean, ByCase As Boolean, Whole As Boolean, BeginsWord As Boolean, EndsWord As Boolean
    ''' <summary> Letters that decomposition will not reach: ash, oe, sharp s, slashed and
    ''' barred letters, dotless i, eth, thorn and ligatures, spelled out as plain letters. </summary>
    Private Shared ReadOnly Spelled As New Dictionary(Of Char, String) From {
        {"Æ"c, "AE"}, {"æ"c, "ae"}, {"Œ"c, "OE"}, {"œ"c, "oe"}, {"ß"c, "ss"},
        {"Ø"c, "O"}, {"ø"c, "o"}, {"Đ"c, "D"}, {"đ"c, "d"}, {"Ð"c, "D"}, {"ð"c, "d"},
        {"Ł"c, "L"}, {"ł"c, "l"}, {"Ħ"c, "H"}, {"ħ"c, "h"}, {"ı"c, "i"},
        {"Þ"c, "TH"}, {"þ"c, "th"},
        {"ﬀ"c, "ff"}, {"ﬁ"c, "fi"}, {"ﬂ"c, "fl"}, {"ﬃ"c, "ffi"}, {"ﬄ"c, "ffl"},
        {"ﬅ"c, "st"}, {"ﬆ"c, "st"}
    }
    ''' <summary> Set up a question, checking whether it can be asked at all. </summary>
    Public Sub New(ByVal Question As SiteQuestion)
        Problem = ""
        Wanted = ""
        Strip = Question.IgnoreAccents : ByCase = Question.MatchCase : Whole = Question.WholeWord
        ' Runs of whitespace collapse to one space and the ends are trimmed, so a question of only
        ' spaces is rejected.
        Dim Pattern As String = Regex.Replace(If(Question.Pattern, ""), "\s+", " ").Trim()
        Try
            ' Normalizing throws on a malformed string such as a lone surrogate. The pattern is
            ' then used unnormalized.
            Pattern = Pattern.Normalize(NormalizationForm.FormC)
        Catch ex As ArgumentException
        End Try
        If Pattern = "" Then
            Problem = "Nothing to look for."
            Return
        End If
        Wanted = Folded(Pattern, Strip, Nothing)
        ' Folding can empty a pattern made only of soft hyphens, zero-width characters or okinas.
        If Wanted = "" Then
            Problem = "Nothing to look for."
            Return
        End If
        ' A pattern like "-x" has no word character at its start, so whole word demands no
        ' boundary before it.
        BeginsWord = IsWordChar(Wanted(0)) : EndsWord = IsWordChar(Wanted(Wanted.Length - 1))
    End Sub
    ''' <summary>
    ''' Look for the question in a page's text. True, with the character span in the page,
    ''' when it occurs. Whole word then demands the occurrence not be part of a larger word
    ''' on either side.
    ''' </summary>
    Public Function Find(ByVal Haystack As String, ByRef Start As Integer, ByRef Length As Integer) As Boolean
        ' A False result always leaves a span of zero at zero.
        Start = 0 : Length = 0
        If Problem <> "" OrElse String.IsNullOrEmpty(Haystack) Then Return False
        Dim Map As Integer() = Nothing, Body As String = Folded(Haystack, Strip, Map)
        ' Ordinal comparisons match character for character, so a hit is always exactly
        ' Wanted.Length long.
        Dim Rule As StringComparison = If(ByCase, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
        Dim From As Integer = 0
        ' The loop only runs while a full-length match still fits past From, so a pattern longer
        ' than the folded page returns False without searching.
        While From <= Body.Length - Wanted.Length
            Dim Hit As Integer = Body.IndexOf(Wanted, From, Rule)
            If Hit < 0 Then Return False
            ' Without a map the body is the page itself. Otherwise the end is the last matched
            ' character's source plus one, so a half-matched expansion widens to its whole letter:
            ' in "Straße", folded "Strasse", "as" maps to "aß" (3 to 5).
            Dim HitStart As Integer = If(Map Is Nothing, Hit, Map(Hit)), HitEnd As Integer = If(Map Is Nothing, Hit + Wanted.Length, Map(Hit + Wanted.Length - 1) + 1)
            ' When accents are ignored, the marks that follow the match join it,
            ' and so do okinas on either side.
            If Strip Then
                While HitEnd < Haystack.Length AndAlso IsMark(Haystack(HitEnd)) : HitEnd += 1 : End While
                While HitStart > 0 AndAlso IsOkina(Haystack(HitStart - 1)) : HitStart -= 1 : End While
                While HitEnd < Haystack.Length AndAlso IsOkina(Haystack(HitEnd)) : HitEnd += 1 : End While
            End If
            If Whole Then
                ' Boundaries are tested in the page's own text after widening. A side is tested
                ' only when the pattern's own end there is a word character.
                Dim AtStart As Boolean = BeginsWord AndAlso HitStart > 0 AndAlso IsWordChar(Haystack(HitStart - 1)), AtEnd As Boolean = EndsWord AndAlso HitEnd < Haystack.Length AndAlso IsWordChar(Haystack(HitEnd))
                If AtStart OrElse AtEnd Then
                    ' Resuming one past the folded hit, not past the widened span, lets
                    ' overlapping occurrences be tried, such as the second "aa" in "aaa".
                    From = Hit + 1
                    Continue While
                End If
            End If
            Start = HitStart : Length = HitEnd - HitStart
            Return True
        End While
        Return False
    End Function
    ''' <summary> An okina, written as a turned comma or a modifier apostrophe. It is no
    ''' apostrophe: it drops when folding and joins a match on either side. </summary>
    Private Shared Function IsOkina(ByVal C As Char) As Boolean
        Return C = ChrW(699) OrElse C = ChrW(700)
    End Function
    ''' <summary> A straight or curly single quote. </summary>
    Private Shared Function IsQuote(ByVal C As Char) As Boolean
        Return C = "'"c OrElse C = ChrW(8216) OrElse C = ChrW(8217)
    End Function
    ''' <summary> A soft hyphen, a zero-width character, a word joiner or a byte-order mark.
    ''' Those separate no letters, so they fold away. </summary>
    Private Shared Function IsInvisible(ByVal C As Char) As Boolean
        Return C = ChrW(173) OrElse
            C = ChrW(8203) OrElse C = ChrW(8204) OrElse C = ChrW(8205) OrElse
            C = ChrW(8288) OrElse C = ChrW(65279)
    End Function
    ''' <summary> Whether the character at a position is a vowel, accented or not, so that a
    ''' quote before it marks an elision and may be struck. </summary>
    Private Shared Function VowelAt(ByVal Text As String, ByVal At As Integer) As Boolean
        If At >= Text.Length Then Return False
        Dim C As Char = Text(At)
        If "aeiouAEIOU".IndexOf(C) >= 0 Then Return True
        ' A lone surrogate cannot be normalized, and characters outside À up to General
        ' Punctuation are never treated as accented vowels.
        If C < ChrW(192) OrElse C >= ChrW(8192) OrElse Char.IsSurrogate(C) Then Return False
        ' The first character of the decomposition is the base letter, so "é" counts as "e".
        Return "aeiouAEIOU".IndexOf(C.ToString().Normalize(NormalizationForm.FormD)(0)) >= 0
    End Function
    Private Shared Function IsMark(ByVal C As Char) As Boolean
        Dim Cat As UnicodeCategory = CharUnicodeInfo.GetUnicodeCategory(C)
        Return Cat = UnicodeCategory.NonSpacingMark OrElse Cat = UnicodeCategory.SpacingCombiningMark
    End Function
    Private Shared Function IsWordChar(ByVal C As Char) As Boolean
        Return Char.IsLetterOrDigit(C) OrElse C = "_"c OrElse IsMark(C)
    End Function
    ''' <summary> Whether a text needs no folding: every character below À, with no
    ''' apostrophe and no soft hyphen. </summary>
    Private Shared Function Plainly(ByVal Text As String) As Boolean
        For Each C As Char In Text
            ' Curly quotes, okinas and the other invisibles all lie at or above À, so only these
            ' two need their own test.
            If C >= ChrW(192) OrElse C = "'"c OrElse C = ChrW(173) Then Return False
        Next C
        Return True
    End Function
    ''' <summary>
    ''' A text reduced to its diacritic-free, apostrophe-plain form when Strip is set. Map
    ''' then carries, for each folded character, its source position, then the source length
    ''' as a final entry, so any span over the folded text translates back; for text that
    ''' needs no folding, Map is Nothing and the text is returned as it is.
    ''' </summary>
    Friend Shared Function Folded(ByVal Text As String, ByVal Strip As Boolean, ByRef Map As Integer()) As String
        Map = Nothing
        If Not Strip OrElse Plainly(Text) Then Return Text
        Dim Body As New StringBuilder(Text.Length), Marks As New List(Of Integer)(Text.Length + 1)
        For At As Integer = 0 To Text.Length - 1
            Dim C As Char = Text(At)
            ' Invisibles and okinas drop.
            If IsInvisible(C) OrElse IsOkina(C) Then Continue For
            ' A quote before a vowel marks an elision and drops; other curly quotes
            ' become straight ones.
            If IsQuote(C) AndAlso VowelAt(Text, At + 1) Then Continue For
            If C = ChrW(8216) OrElse C = ChrW(8217) Then
                Body.Append("'"c) : Marks.Add(At) : Continue For
            End If
            ' Characters below À and surrogates are kept as they are.
            If C < ChrW(192) OrElse Char.IsSurrogate(C) Then
                Body.Append(C) : Marks.Add(At) : Continue For
            End If
            ' Letters that decomposition does not reach are spelled out; characters from
            ' General Punctuation up are kept as they are; the rest lose their accents.
            Dim Expansion As String = Nothing
            ' This comes before the General Punctuation test because the ligatures lie above it
            ' and would otherwise be kept unspelled.
            If Spelled.TryGetValue(C, Expansion) Then
                For Each Piece As Char In Expansion
                    Body.Append(Piece) : Marks.Add(At)
                Next Piece
                Continue For
            End If
            If C >= ChrW(8192) Then
                Body.Append(C) : Marks.Add(At) : Continue For
            End If
            Dim Decomposed As String = C.ToString().Normalize(NormalizationForm.FormD)
            For Each Piece As Char In Decomposed
                If CharUnicodeInfo.GetUnicodeCategory(Piece) = UnicodeCategory.NonSpacingMark Then Continue For
                Body.Append(Piece) : Marks.Add(At)
            Next Piece
        Next At
        ' The map ends up one entry longer than the folded text, the extra entry being the source
        ' length.
        Marks.Add(Text.Length) : Map = Marks.ToArray()
        Return Body.ToString()
    End Function
End Class
