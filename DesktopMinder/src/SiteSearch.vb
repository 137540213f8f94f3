Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' Finds pages in the website whose words match a <see cref='SiteSeeker'/>.
''' Attribute values such as <c>src='...'</c> and <c>class='...'</c> are not
''' counted as shown text; only the <c>alt</c>, <c>title</c>, and <c>placeholder</c>
''' attributes are. Each page <see cref='Parts'>breaks down</see> into
''' <see cref='SitePlaces.Text'>text</see>, <see cref='SitePlaces.Comments'>comments</see>, and
''' <see cref='SitePlaces.Code'>code</see>; a page stays on the list when the
''' question matches in any of the places it is asking about.
''' </summary>
Public NotInheritable Class SiteSearch

    Private Shared ReadOnly Whitespace As New Regex("\s+", RegexOptions.Compiled)

    ''' <summary>Language of a Page directive: <c>&lt;%@ Page ... Language="VB" %></c>.
    '''</summary>
    Private Shared ReadOnly PageLanguage As New Regex(
        "<%@\s*Page\b[^%]*?\bLanguage\s*=\s*""?([A-Za-z#]+)", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>Language of a script tag: <c>&lt;script runat="server" language="vb"></c></summary>
    Private Shared ReadOnly ScriptLanguage As New Regex(
        "\blanguage\s*=\s*[""']?([A-Za-z#]+)", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>Whether the tag runs on the server.</summary>
    Private Shared ReadOnly OnServer As New Regex(
        "\brunat\s*=\s*[""']?server", RegexOptions.IgnoreCase Or RegexOptions.Compiled)


    ''' <summary>
    ''' The look-behind stops names such as data-title or subtitle from counting as title. Group
    ''' 1 holds a double-quoted value and group 2 a single-quoted one; unquoted values are not
    ''' collected.
    ''' </summary>
    Private Shared ReadOnly Said_ As New Regex(
    "(?<![\w-])(?:alt|title|placeholder)\s*=\s*(?:""([^""]*)""|'([^']*)')", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>Strips <c>&lt;%...%></c> from a whole tag before Said_.Matches: an attribute read off a tag is shown text, not code.</summary>
    Private Shared ReadOnly ServerBits As New Regex(
        "<%.*?%>", RegexOptions.Compiled Or RegexOptions.Singleline)
    Private Shared ReadOnly Macrons As New Regex(
    "&([AEIOUaeiou])macr;", RegexOptions.Compiled)

    ''' <summary>
    ''' Tags named here add no space to Words, so "&lt;b&gt;wo&lt;/b&gt;rd" stays the one word
    ''' "word". Every other tag adds a space, so the text of neighbouring blocks does not run
    ''' together.
    ''' </summary>
    Private Shared ReadOnly Inline_ As New HashSet(Of String)(
        {"a", "abbr", "acronym", "b", "bdi", "bdo", "big", "cite", "code", "del", "dfn", "em",
         "font", "i", "img", "ins", "kbd", "mark", "q", "s", "samp", "small", "span", "strike",
         "strong", "sub", "sup", "time", "tt", "u", "var", "wbr"}, StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Breaks a page's raw source down into parts. The <i>Title</i> is kept
    ''' apart in <c><see cref='PageParts.Title'/></c>. The shown attribute text
    ''' (alt, title, placeholder) is appended to <c><see cref='PageParts.Text'/></c>.
    ''' <c><paramref name='Behind'/></c> (the code-behind of the same page)
    ''' is treated as part of the page's code.
    ''' </summary>
    Public Shared Function Parts(Source As String, Title As String, Optional Behind As String = "",
            Optional BehindIsVb As Boolean = True) As PageParts
        ' Scanner reads Source.Length, so Nothing has to become "" here.
        Dim Collected As New Scanner(If(Source, ""))
        Collected.Run()
        ' The code-behind file adds to the page's comments and code.
        If Not String.IsNullOrEmpty(Behind) Then
            ' Keeps the last token of the page's code from joining the first token of the
            ' code-behind.
            Collected.Plain.Append(" "c)
            If BehindIsVb Then
                SplitVb(Behind, Collected.Remarks, Collected.Plain)
            Else
                ' C# code-behind: line comments and verbatim strings, no backtick strings.
                SplitC(Behind, Collected.Remarks, Collected.Plain, True, False)
            End If
        End If
        Dim Shown As String = Tidy(Collected.Words)
        ' The shown attributes follow the body text after " | ": body "Hello" and alt "Logo"
        ' give "Hello | Logo |".
        If Collected.Shown.Length > 0 Then _
            Shown = (Shown & " | " & Tidy(Collected.Shown)).Trim()
        Return New PageParts(Shown, Tidy(Collected.Remarks), Tidy(Collected.Plain), Normal(Title))
    End Function

    ''' <summary>
    ''' Tidies a place gathered by <see cref='Parts'/>.
    ''' </summary>
    Private Shared Function Tidy(Gathered As StringBuilder) As String
        Return Normal(Gathered.ToString())
    End Function

    ''' <summary>
    ''' Collapses runs of white space to one space and composes the result to
    ''' Unicode normal form C, so one word is one word however it is keyed.
    ''' </summary>
    Friend Shared Function Normal(Raw As String) As String
        Dim Tidied = Whitespace.Replace(If(Raw, ""), " ").Trim()
        ' Normalize throws ArgumentException on invalid UTF-16 such as a lone surrogate. The
        ' text is then returned collapsed but not composed.
        Try
            ' "e" followed by U+0301 becomes the single character "é", so both spellings
            ' match.
            Return Tidied.Normalize(NormalizationForm.FormC)
        Catch Problem As ArgumentException
            Return Tidied
        End Try
    End Function

    ''' <summary>
    ''' Decodes the HTML entities in a raw text span. The macron entities
    ''' <c>&amp;amacr;</c>, <c>&amp;emacr;</c>, <c>&amp;imacr;</c>,
    ''' <c>&amp;omacr;</c>, and <c>&amp;umacr;</c> (and their capitals) are decoded first.
    ''' </summary>
    Friend Shared Function Decoded(Raw As String) As String
        ' Returns the same string when there is no entity to decode.
        If Raw.IndexOf("&"c) < 0 Then Return Raw
        ' The macron pass runs before HtmlDecode, so each entity is decoded once:
        ' "&amp;amacr;" comes out as the literal "&amacr;", not as "ā".
        Return WebUtility.HtmlDecode(Macrons.Replace(Raw,
            Function(M) MacronOf(M.Groups(1).Value(0))))
    End Function

    ''' <summary>The vowel with a macron for a bare vowel.</summary>
    Private Shared Function MacronOf(Vowel As Char) As String
        Select Case Vowel
            Case "A"c : Return "Ā"
            Case "a"c : Return "ā"
            Case "E"c : Return "Ē"
            Case "e"c : Return "ē"
            Case "I"c : Return "Ī"
            Case "i"c : Return "ī"
            Case "O"c : Return "Ō"
            Case "o"c : Return "ō"
            Case "U"c : Return "Ū"
            ' Macrons captures only the ten vowels handled here, so this branch is reached
            ' only for "u".
            Case Else : Return "ū"
        End Select
    End Function

    ''' <summary>
    ''' <para>
    ''' Splits VB.NET source into code and comments. Quoted text ("string")
    ''' stays in the code; a comment, written after an apostrophe or after
    ''' the word Rem at the start of a line, goes to the comments up to the
    ''' end of its line, and the code resumes after it.
    ''' </para>
    ''' </summary>
    Private Shared Sub SplitVb(Code As String, Remarks As StringBuilder, Plain As StringBuilder)
        Dim I As Integer = 0
        Dim N As Integer = Code.Length
        ' Whether the next word starts a line, where a comment can begin.
        Dim Starts As Boolean = True
        While I < N
            Dim C As Char = Code(I)
            If C = """"c Then
                Plain.Append(C)
                I += 1
                Starts = False
                While I < N
                    Dim Q As Char = Code(I)
                    ' A line feed ends an unclosed string without being consumed, so the outer
                    ' loop appends it and the next line can again start with Rem.
                    If Q = ControlChars.Lf Then Exit While
                    Plain.Append(Q)
                    I += 1
                    If Q = """"c Then
                        ' A doubled quote is an escaped quote and keeps the string open, so
                        ' "a""b" is read as one string.
                        If I >= N OrElse Code(I) <> """"c Then Exit While
                        Plain.Append(""""c)
                        I += 1
                    End If
                End While

            ElseIf C = "'"c OrElse (Starts AndAlso IsRem(Code, I)) Then

                ' The line feed is left for the outer loop, which appends it to Plain and
                ' marks a line start.
                Dim Ends As Integer = Code.IndexOf(ControlChars.Lf, I)
                If Ends < 0 Then Ends = N
                ' Skips the comment marker: one character for an apostrophe, three for Rem.
                Dim Marks As Integer = If(C = "'"c, 1, 3)
                If I + Marks < Ends Then _
                    Remarks.Append(Code.Substring(I + Marks, Ends - (I + Marks)))
                Remarks.Append(" "c)
                I = Ends

            Else

                Plain.Append(C)
                If C = ControlChars.Lf Then
                    ' Only a line feed sets Starts, and any other non-space character clears
                    ' it, so Rem counts only as the first word of a line.
                    Starts = True
                ElseIf Not Char.IsWhiteSpace(C) Then
                    Starts = False
                End If
                I += 1
            End If
        End While
    End Sub

    ''' <summary>
    ''' Returns whether the word at <paramref name='At'/> in
    ''' <paramref name='Code'/> is the keyword Rem.
    ''' </summary>
    Private Shared Function IsRem(Code As String, At As Integer) As Boolean
        ' Rem must be followed by white space or the end of the code, so a name like Remark is
        ' not read as a comment.
        Return String.Compare(Code, At, "Rem", 0, 3, StringComparison.OrdinalIgnoreCase) = 0 AndAlso
                (At + 3 >= Code.Length OrElse Char.IsWhiteSpace(Code(At + 3)))
    End Function

    ''' <summary>
    ''' Splits C-like source (C#, JavaScript, CSS) in <paramref name='Code'/> into
    ''' the <paramref name='Remarks'/> and <paramref name='Plain'/> buffers.
    ''' <paramref name='Lines'/> allows line comments; <paramref name='Ticks'/>
    ''' allows backtick strings. Quoted strings stay in the code.
    ''' </summary>
    Private Shared Sub SplitC(Code As String, Remarks As StringBuilder, Plain As StringBuilder,
            Lines As Boolean, Ticks As Boolean)
        Dim I As Integer = 0
        Dim N As Integer = Code.Length
        While I < N
            Dim C As Char = Code(I)
            Dim D As Char = If(I + 1 < N, Code(I + 1), ChrW(0))
            ' An unclosed block comment runs to the end of the code.
            If C = "/"c AndAlso D = "*"c Then
                Dim Ends As Integer = Code.IndexOf("*/", I + 2, StringComparison.Ordinal)
                Dim Through As Integer = If(Ends < 0, N, Ends)
                Remarks.Append(Code.Substring(I + 2, Through - (I + 2))).Append(" "c)
                Plain.Append(" "c)
                I = If(Ends < 0, N, Ends + 2)

            ElseIf Lines AndAlso C = "/"c AndAlso D = "/"c Then
                Dim Ends As Integer = Code.IndexOf(ControlChars.Lf, I)
                If Ends < 0 Then Ends = N
                Remarks.Append(Code.Substring(I + 2, Ends - (I + 2))).Append(" "c)
                I = Ends

            ElseIf Lines AndAlso Not Ticks AndAlso C = "@"c AndAlso D = """"c Then
                ' Verbatim strings are read only in C# mode, where Lines is set and Ticks is
                ' not. They may span lines, a backslash is not an escape, and "" is a quote.
                Plain.Append("@""")
                I += 2
                While I < N
                    Dim Q As Char = Code(I)
                    Plain.Append(Q)
                    I += 1
                    If Q = """"c Then
                        If I >= N OrElse Code(I) <> """"c Then Exit While
                        Plain.Append(""""c)
                        I += 1
                    End If
                End While

            ElseIf C = """"c OrElse C = "'"c OrElse (Ticks AndAlso C = "`"c) Then

                ' In C# mode a character literal such as 'x' is read as a string too, so it
                ' stays in the code.
                Plain.Append(C)
                I += 1
                While I < N
                    Dim Q As Char = Code(I)
                    Plain.Append(Q)
                    I += 1
                    ' A backslash always takes the next character with it, so \" does not
                    ' close the string.
                    If Q = "\"c AndAlso I < N Then
                        Plain.Append(Code(I))
                        I += 1
                    ElseIf Q = C OrElse (Q = ControlChars.Lf AndAlso C <> "`"c) Then
                        Exit While
                    End If
                End While

            Else
                Plain.Append(C)
                I += 1
            End If
        End While
    End Sub

    ''' <summary>
    ''' Asks one page the question of <paramref name='Seeker'/> in the chosen
    ''' <paramref name='Places'/>. The page's <paramref name='Source'/> and
    ''' <paramref name='Behind'/> are split into text, comments, and code.
    ''' Returns a <see cref='SiteHit'/> when there is a match, otherwise Nothing.
    ''' </summary>
    Public Shared Function Look(Page As SitePage, Title As String, Where As String,
            Source As String, Seeker As SiteSeeker, Places As SitePlaces,
            Optional Behind As String = "", Optional BehindIsVb As Boolean = True) As SiteHit
        Dim Gathered = Parts(Source, Title, Behind, BehindIsVb)
        Dim Placed As SitePlaces = SitePlaces.None
        Dim Found As String = ""
        ' Places are tried in the fixed order text, comments, code. The snippet comes from the
        ' earliest of these that matched, not from the earliest position in the page.
        For Each P In {SitePlaces.Text, SitePlaces.Comments, SitePlaces.Code}
            If (Places And P) <> 0 Then
                ' Text is searched in the body and then the title; comments and code in their
                ' raw form and then decoded.
                For Each Stream In Gathered.Streams(P)
                    Dim At As Integer = 0, Length As Integer = 0
                    ' One match is enough to mark this place.
                    If Seeker.Find(Stream, At, Length) Then
                        Placed = Placed Or P
                        ' The snippet comes from the first place that matched.
                        If Found = "" Then Found = Around(Stream, At, Length)
                        ' One matching stream marks the place, so the rest of its streams are
                        ' skipped.
                        Exit For
                    End If
                Next
            End If
        Next
        If Placed = SitePlaces.None Then Return Nothing
        Return New SiteHit(Page, Title, Where, Placed, Found)
    End Function

    ''' <summary>
    ''' Cuts a snippet of <paramref name='Text'/> around the match: up to 40
    ''' characters before it and 70 after, marked with "..." where it was cut.
    ''' </summary>
    Public Shared Function Around(Text As String, Start As Integer, Length As Integer) As String
        ' A 5-character match at 100 in 300 characters keeps 60 to 175, giving "... " + text +
        ' " ...". A match within the first 40 characters gets no leading "...".
        Dim Starts As Integer = Math.Max(0, Start - 40)
        Dim Ends As Integer = Math.Min(Text.Length, Start + Length + 70)
        ' Keeps the cut from splitting a character outside the BMP. The start skips a dangling
        ' low half, and the end drops the high half left before it.
        If Starts > 0 AndAlso Char.IsLowSurrogate(Text(Starts)) Then Starts += 1
        If Ends < Text.Length AndAlso Char.IsLowSurrogate(Text(Ends)) Then Ends -= 1
        Return If(Starts > 0, "... ", "") & Text.Substring(Starts, Ends - Starts).Trim() &
            If(Ends < Text.Length, " ...", "")
    End Function

    ''' <summary>
    ''' Asks the question of every page in the site <paramref name='Model'/>
    ''' through a <see cref='SiteSeeker'/>. <paramref name='Progress'/> is invoked
    ''' with the new hits and the counts of pages asked and in all after each batch.
    ''' A page that cannot be read is added to <paramref name='Unread'/>.
    ''' </summary>
    Public Shared Function Run(Model As WebSite_Basic, Question As SiteQuestion,
        Cancel As CancellationToken, Progress As Action(Of List(Of SiteHit), Integer, Integer),
        Optional Unread As List(Of String) = Nothing) As List(Of SiteHit)

        Dim Hits As New List(Of SiteHit)
        Dim Seeker As New SiteSeeker(Question)
        ' Returns an empty list without calling Progress when there is no model, the pattern
        ' has a problem, or no place is chosen.
        If Model Is Nothing OrElse Seeker.Problem <> "" OrElse Question.Places = SitePlaces.None Then Return Hits
        Dim Pages As IList(Of SitePage) = Model.EveryPage()
        Dim Asked As Integer = 0
        ' A first report with 0 asked gives the total before any page is read.
        If Progress IsNot Nothing Then Progress(New List(Of SiteHit)(), 0, Pages.Count)
        ' Pages go in batches of 48. Cancellation is checked only between batches, so a
        ' running batch finishes and the hits so far are returned.
        For First As Integer = 0 To Pages.Count - 1 Step 48
            If Cancel.IsCancellationRequested Then Exit For
            Dim Size As Integer = Math.Min(48, Pages.Count - First)
            Dim Slot As SiteHit() = Nothing
            ' Each worker writes only its own slot, so hits need no lock and keep page order
            ' within the batch.
            Slot = New SiteHit(Size - 1) {}
            ' Pages of a batch are read and searched in parallel.
            Dim Spread As New ParallelOptions() With {
                .MaxDegreeOfParallelism = Math.Min(8, Math.Max(4, Environment.ProcessorCount))}
            ' Uses between 4 and 8 workers: 2 processors give 4, 16 give 8.
            Parallel.For(0, Size, Spread,
                Sub(K) Slot(K) = Examine(Model, Pages(First + K), Seeker, Question.Places, Unread))
            Dim Added As List(Of SiteHit) = Slot.Where(Function(H) H IsNot Nothing).ToList()
            Hits.AddRange(Added)
            Asked += Size
            ' Reports only the hits of this batch, from the thread running Run.
            If Progress IsNot Nothing Then Progress(Added, Asked, Pages.Count)
        Next
        Return Hits
    End Function

    ''' <summary>Parses one page and asks it the question: Nothing when nothing matched.</summary>
    Private Shared Function Examine(Model As WebSite_Basic, Page As SitePage, Seeker As SiteSeeker,
            Places As SitePlaces, Unread As List(Of String)) As SiteHit
        Try
            Dim Bytes As Byte() = Nothing, Markup As String = Nothing
            Dim Source As String = AspxPage.Decode(
                IO.File.ReadAllBytes(Path.Combine(Page.Folder, "Default.aspx")), Bytes, Markup)
            Dim Document As AspxPage = AspxPage.Parse(Source, Bytes, Markup)
            Dim TitleText As String = If(Document Is Nothing, "", Normal(Decoded(Document.GetString("Title"))))
            ' TrimEnd lets GetFileName return the folder's name even when the path ends in a
            ' separator.
            If TitleText = "" Then TitleText = WebSite_Basic.Untitled(Path.GetFileName(Page.Folder.TrimEnd(Path.DirectorySeparatorChar)))
            Dim Behind As String = ""
            Dim BehindIsVb As Boolean = True

            ' The code-behind is read only when comments or code are searched. A .vb file wins
            ' over a .cs file.
            If (Places And (SitePlaces.Comments Or SitePlaces.Code)) <> 0 Then
                Dim CodeFile As String = Path.Combine(Page.Folder, "Default.aspx")
                If File.Exists(CodeFile & ".vb") Then
                    Behind = File.ReadAllText(CodeFile & ".vb")
                ElseIf File.Exists(CodeFile & ".cs") Then
                    Behind = File.ReadAllText(CodeFile & ".cs")
                    BehindIsVb = False
                End If
            End If
            Return Look(Page, TitleText, Model.RelativeTo(Page.Folder), Source, Seeker, Places, Behind, BehindIsVb)
        Catch Problem As Exception
            If Unread IsNot Nothing Then
                ' Workers of a batch may add to Unread at the same time, so the list is
                ' locked.
                SyncLock Unread
                    Unread.Add(Page.Folder)
                End SyncLock
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>Breaks a page's source into its shown text, comments, and code.</summary>
    Private NotInheritable Class Scanner
        ''' <summary>The text a reader sees on the page.</summary>
        Public ReadOnly Words As New StringBuilder()
        ''' <summary>The comments of the page's markup and code.</summary>
        Public ReadOnly Remarks As New StringBuilder()
        ''' <summary>The tags, attributes, and code of the page, quoted strings included.</summary>
        Public ReadOnly Plain As New StringBuilder()
        ''' <summary>Alt, title, and placeholder.</summary>
        Public ReadOnly Shown As New StringBuilder()

        Private ReadOnly S As String
        Private ReadOnly N As Integer
        Private ReadOnly ServerIsVb As Boolean = True

        ''' <summary>
        ''' Prepares the page's source and takes the server code's language
        ''' from the Page directive.
        ''' </summary>
        Public Sub New(Source As String)
            S = Source : N = Source.Length
            ' Any language starting with "c" is split as C#. Any other language, or a page
            ' with no Page directive, is split as VB.
            Dim LangMatch As Match = PageLanguage.Match(Source)
            If LangMatch.Success Then _
                ServerIsVb = Not LangMatch.Groups(1).Value.StartsWith("c", StringComparison.OrdinalIgnoreCase)
        End Sub

        ''' <summary>Reads the page's source: text goes to Words, comments to
        ''' Remarks, and tags and code to Plain.</summary>
        Public Sub Run()
            Dim I As Integer = 0
            While I < N
                Dim Opens As Integer = S.IndexOf("<"c, I)
                If Opens < 0 Then Said(S.Substring(I)) : Exit Sub
                If Opens > I Then Said(S.Substring(I, Opens - I))
                I = Opens
                ' "<%--" must be tested before "<%", or a server comment would be split as
                ' code.
                If Starts(I, "<%--") Then
                    I = Remark(I + 4, "--%>")
                ElseIf Starts(I, "<%") Then
                    I = Server(I)
                ElseIf Starts(I, "<!--") Then
                    I = Remark(I + 4, "-->")
                ElseIf Starts(I, "<![CDATA[") Then
                    ' CDATA content goes to Words undecoded, with a space on each side. An
                    ' unclosed section runs to the end.
                    Dim Ends As Integer = S.IndexOf("]]>", I + 9, StringComparison.Ordinal)
                    Dim Edge As Integer = If(Ends < 0, N, Ends)
                    Words.Append(" "c).Append(S.Substring(I + 9, Edge - (I + 9))).Append(" "c)
                    I = If(Ends < 0, N, Ends + 3)
                Else
                    I = Tag(I)
                End If
            End While
        End Sub

        Private Enum Kinds
            Vb
            C
            Script
            Style
        End Enum

        Private Function Starts(At As Integer, Word As String) As Boolean
            Return String.CompareOrdinal(S, At, Word, 0, Word.Length) = 0
        End Function

        ''' <summary>
        ''' Decodes shown text and places it in <see cref='Words'/>.
        ''' </summary>
        Private Sub Said(Raw As String)
            Words.Append(SiteSearch.Decoded(Raw))
        End Sub

        ''' <summary>
        ''' Places a comment in Remarks and returns the position after its closer.
        ''' </summary>
        Private Function Remark(Begin As Integer, Closer As String) As Integer
            ' An unclosed comment takes the rest of the source.
            Dim Ends As Integer = S.IndexOf(Closer, Begin, StringComparison.Ordinal)
            Dim Through As Integer = If(Ends < 0, N, Ends)
            Remarks.Append(S.Substring(Begin, Through - Begin)).Append(" "c)
            Return If(Ends >= 0, Ends + Closer.Length, N)
        End Function

        ''' <summary>
        ''' Reads a <c>&lt;%...%></c> block and returns the position after it.
        ''' </summary>
        Private Function Server(At As Integer) As Integer
            Dim Ends As Integer = S.IndexOf("%>", At + 2, StringComparison.Ordinal)
            Dim Through As Integer = If(Ends < 0, N, Ends)
            Dim Body As String = S.Substring(At + 2, Through - (At + 2))
            ' The first character after "<%" picks the kind: @ directive, = and : output, #
            ' data binding, $ expression. These bodies are not split, so anything in them
            ' counts as code, never as a comment.
            If Body.Length > 0 AndAlso "@=#:$".IndexOf(Body(0)) >= 0 Then
                ' Directives and output expressions are kept whole in Plain.
                Plain.Append("<%").Append(Body).Append("%>").Append(" "c)
            Else
                Plain.Append("<% ")
                If ServerIsVb Then SplitVb(Body, Remarks, Plain) _
                Else SplitC(Body, Remarks, Plain, True, False)
                Plain.Append(" %> ")
            End If
            Return If(Ends >= 0, Ends + 2, N)
        End Function

        ''' <summary>Reads an ordinary tag into Plain as it is written, collects its
        ''' shown attributes, and reads the body of a script or style tag.</summary>
        Private Function Tag(At As Integer) As Integer
            Dim Ends As Integer = TagEnd(At), After As Char = If(At + 1 < N, S(At + 1), " "c)
            ' A '<' that has no closing '>', or is not followed by a letter, '/', '!' or '?',
            ' is literal text. For "a < b" only "<" goes to Words, and the scan resumes at the
            ' next character.
            If Ends < 0 OrElse Not (Char.IsLetter(After) OrElse After = "/"c OrElse After = "!"c OrElse After = "?"c) Then
                Words.Append("<"c)
                Return At + 1
            End If
            Dim Whole As String = S.Substring(At, Ends - At + 1)
            Dim Closing As Boolean = Whole.StartsWith("</", StringComparison.Ordinal)
            Dim Name As String = NameIn(Whole)
            Plain.Append(Whole).Append(" "c)
            If Not Closing Then
                ' Closing tags carry no attributes, so only opening tags add to Shown.
                For Each Said As Match In SiteSearch.Said_.Matches(SiteSearch.ServerBits.Replace(Whole, " "))
                    Shown.Append(SiteSearch.Decoded(
                        If(Said.Groups(1).Success, Said.Groups(1).Value, Said.Groups(2).Value))).Append(" | ")
                Next
            End If
            If Not SiteSearch.Inline_.Contains(Name) Then Words.Append(" "c)
            ' Closing and self-closing tags have no body to read.
            If Closing OrElse Whole.EndsWith("/>", StringComparison.Ordinal) Then Return Ends + 1
            ' A script runs on the server only with runat=server. Its own language attribute
            ' then decides VB or C#, falling back to the page's language. Any other script is
            ' split as JavaScript, with line comments and backtick strings.
            If String.Equals(Name, "script", StringComparison.OrdinalIgnoreCase) Then
                Dim LangMatch As Match = SiteSearch.ScriptLanguage.Match(Whole)
                Dim BehindIsVb As Boolean = If(SiteSearch.OnServer.IsMatch(Whole), If(LangMatch.Success,
                    Not LangMatch.Groups(1).Value.StartsWith("c", StringComparison.OrdinalIgnoreCase), ServerIsVb), False)
                Return Body(Ends + 1, "</script", If(SiteSearch.OnServer.IsMatch(Whole), If(BehindIsVb, Kinds.Vb, Kinds.C), Kinds.Script))
            End If
            ' Style bodies are split as CSS: block comments only, with no line comments or
            ' backtick strings.
            If String.Equals(Name, "style", StringComparison.OrdinalIgnoreCase) Then Return Body(Ends + 1, "</style", Kinds.Style)
            Return Ends + 1
        End Function

        ''' <summary>
        ''' Reads the body of a script or style tag up to its closing tag,
        ''' splits it by its kind, and returns the position after the closing tag.
        ''' </summary>
        Private Function Body(After As Integer, Closer As String, Kind As Kinds) As Integer
            ' The body ends at the first "</script" or "</style" in any case, even one inside
            ' a quoted string. If there is none, the rest of the source is the body.
            Dim Last As Integer = S.IndexOf(Closer, After, StringComparison.OrdinalIgnoreCase)
            Dim Through As Integer = If(Last < 0, N, Last)
            Dim Text As String = S.Substring(After, Through - After)
            Select Case Kind
                Case Kinds.Vb : SplitVb(Text, Remarks, Plain)
                Case Kinds.C : SplitC(Text, Remarks, Plain, True, False)
                Case Kinds.Script : SplitC(Text, Remarks, Plain, True, True)
                Case Else : SplitC(Text, Remarks, Plain, False, False)
            End Select
            If Last < 0 Then Return N
            ' The closing tag, up to its '>', is kept in Plain.
            Dim Ends As Integer = S.IndexOf(">"c, Last), Past As Integer = If(Ends < 0, N, Ends + 1)
            Plain.Append(" ").Append(S.Substring(Last, Past - Last)).Append(" "c)
            Return Past
        End Function

        ''' <summary>
        ''' Finds the tag's closing <c>'>'</c> that is not inside a quoted attribute
        ''' value or a <c>&lt;%...%&gt;</c> block; -1 when there is none.
        ''' </summary>
        Private Function TagEnd(At As Integer) As Integer
            Dim Quote As Char = ChrW(0), Lead As Char = ChrW(0)
            For I As Integer = At + 1 To N - 1
                Dim C As Char = S(I)
                ' A <% block is skipped whole before quotes are checked, so a '>' or quote
                ' inside "<%= a > b %>" neither ends the tag nor opens a value. An unclosed <%
                ' makes the whole tag count as text.
                If C = "<"c AndAlso I + 1 < N AndAlso S(I + 1) = "%"c Then
                    Dim Ends As Integer = S.IndexOf("%>", I + 2, StringComparison.Ordinal)
                    If Ends < 0 Then Return -1
                    I = Ends + 1
                ElseIf Quote <> ChrW(0) Then
                    If C = Quote Then Quote = ChrW(0)
                ElseIf (C = """"c OrElse C = "'"c) AndAlso Lead = "="c Then
                    Quote = C
                ElseIf C = ">"c Then
                    Return I
                End If
                If Not Char.IsWhiteSpace(C) Then Lead = C
            Next
            Return -1
        End Function

        Private Shared Function NameIn(Whole As String) As String
            Dim I As Integer = 1
            ' Skips the slash of a closing tag. Colons, hyphens and underscores stay in the
            ' name, so "asp:Label" is one name and "<!DOCTYPE" gives an empty one.
            If I < Whole.Length AndAlso Whole(I) = "/"c Then I += 1
            Dim From As Integer = I
            While I < Whole.Length AndAlso
                    (Char.IsLetterOrDigit(Whole(I)) OrElse Whole(I) = ":"c OrElse Whole(I) = "-"c OrElse Whole(I) = "_"c)
                I += 1
            End While
            Return Whole.Substring(From, I - From)
        End Function

    End Class

End Class

''' <summary>
''' A question asked of a site: the <see cref='Pattern'/> to find, whether to
''' match case, whole words, or ignore accents, and the places to look in:
''' <see cref='SitePlaces.Code'/>, <see cref='SitePlaces.Comments'/>, or <see cref='SitePlaces.Text'/>.
''' </summary>
Public NotInheritable Class SiteQuestion
    ''' <summary>The words searched for in every page.
    '''</summary>
    Public Pattern As String = ""

    ''' <summary>True to match only the same case; by default case is ignored.
    ''' </summary>
    Public MatchCase As Boolean = False

    ''' <summary>True to match only whole words.</summary>
    Public WholeWord As Boolean = False

    ''' <summary>True to match words whether or not their letters carry accents,
    ''' so that <c>cafe</c> also finds <c>Caf&#233;</c>. True by default.</summary>
    Public IgnoreAccents As Boolean = True

    ''' <summary>The set of places the question is asked in.
    ''' By default <see cref='SitePlaces.Text'/> only. </summary>
    Public Places As SitePlaces = SitePlaces.Text
End Class

''' <summary>
''' A page on which the <see cref='SiteQuestion.Pattern'/> was found in one or
''' more of the chosen <see cref='SiteQuestion.Places'/>.
''' </summary>
Public NotInheritable Class SiteHit
    ''' <summary>The page of the site.</summary>
    Public ReadOnly Page As SitePage
    ''' <summary>The title of the page.</summary>
    Public ReadOnly Title As String
    ''' <summary>Where the page is in the site.</summary>
    Public ReadOnly Where As String
    ''' <summary>The places the words were found in.</summary>
    Public ReadOnly Places As SitePlaces
    ''' <summary>A snippet around the first match.</summary>
    Public ReadOnly Found As String

    Public Sub New(NewPage As SitePage, NewTitle As String, NewWhere As String,
            NewPlaces As SitePlaces, NewFound As String)
        Page = NewPage
        Title = NewTitle
        Where = NewWhere
        Places = NewPlaces
        Found = NewFound
    End Sub

    ''' <summary>
    ''' The names of the places the words were found in (text, comments, code),
    ''' in that order, separated by commas.
    ''' </summary>
    Public Function PlacesText() As String
        Dim Names As New List(Of String)
        If (Places And SitePlaces.Text) <> 0 Then Names.Add("Text")
        If (Places And SitePlaces.Comments) <> 0 Then Names.Add("Comments")
        If (Places And SitePlaces.Code) <> 0 Then Names.Add("Code")
        ' The names always come in the order text, comments, code, whichever matched first.
        Return String.Join(", ", Names)
    End Function

End Class

''' <summary>
''' The parts of one page: <c><see cref='Text'/></c>, <c><see cref='Comments'/></c>,
''' and <c><see cref='Code'/></c>, and the page's <c><see cref='Title'/></c>.
''' </summary>
Public NotInheritable Class PageParts
    ''' <summary>The text a reader sees on the page.
    ''' </summary>
    Public ReadOnly Text As String
    ''' <summary>The comments of the page and its code.
    ''' </summary>
    Public ReadOnly Comments As String
    ''' <summary>The tags and code of the page, quoted strings kept with them.
    ''' </summary>
    Public ReadOnly Code As String

    Public ReadOnly Title As String

    Public Sub New(NewText As String, NewComments As String, NewCode As String, NewTitle As String)
        Text = NewText : Comments = NewComments : Code = NewCode : Title = NewTitle
    End Sub

    ''' <summary>The part for one place, e.g. Holding(SitePlaces.Code) is Code.</summary>
    Public Function Holding(Place As SitePlaces) As String
        Select Case Place
            Case SitePlaces.Text : Return Me.Text
            Case SitePlaces.Comments : Return Comments
        End Select
        ' Any other value, including None or several places together, gives Code.
        Return Code
    End Function

    ''' <summary>The strings searched for one place.</summary>
    Public Function Streams(Place As SitePlaces) As String()
        Select Case Place
            Case SitePlaces.Text : Return {Text, Title}
            Case SitePlaces.Comments : Return Both(Comments)
            Case Else : Return Both(Code)
        End Select
    End Function

    Private Shared Function Both(Raw As String) As String()
        Dim Decoded As String = SiteSearch.Normal(SiteSearch.Decoded(Raw))
        ' The decoded form is also searched, but only when decoding changed something. So
        ' "caf&eacute;" in code is found by "café" and still by "&eacute;".
        If Decoded <> Raw Then Return {Raw, Decoded}
        Return {Raw}
    End Function
End Class
