' Rewrites the text of a Customize.css sheet in memory to set or remove the header or body
' picture. It works from character offsets rather than a parsed tree, so untouched text, spacing
' and comments stay exactly as they were. Scan finds the top-level rules, and ReadDeclarations
' records where each declaration's name, value and semicolon sit; PastComment and PastString keep
' comments and quoted text from being read as structure. Put and Taken use those offsets either to
' build one edit or to refuse with a Note. Inserted, DeclarationRemoval and RuleRemoval shape each
' edit to the sheet's newline and indent, and offsets hold only for the text they were scanned
' from.
Imports System.Text.RegularExpressions

Partial Public NotInheritable Class CustomizeCss

    ''' <summary>
    ''' Returns the whole new sheet text, or Nothing when it will not edit (Note says why) or when
    ''' the last background-image already names this picture. Wanted is the full url('...') value;
    ''' Name is the bare picture name in the same form as Sheet.Text, so the UrlIn comparison is
    ''' exact and case-sensitive.
    ''' </summary>
    Private Shared Function Put(Sheet As SheetText, Which As Look, Wanted As String, Name As String,
                                ByRef Note As String) As String
        Dim Text = Sheet.Text
        Dim Selector = SelectorOf(Which)

        ' A blank sheet is replaced rather than appended to: the result is one newline followed by
        ' the new rule, and any whitespace-only content is dropped.
        If Text.Trim() = "" Then Return Sheet.Newline & NewRule(Sheet, Selector, Wanted)

        Dim Rules = Scan(Text)
        Dim Ours = Mine(Rules, Which)
        Dim Decls = Images(Rules, Which)

        ' The shorthand check comes first, so a background declaration blocks the edit even when a
        ' background-image is also present.
        If Shorthands(Rules, Which).Count > 0 Then
            Note = "a background shorthand in the " & Selector & " rule"
            Return Nothing
        End If

        ' Only the last matching declaration is rewritten, since the later one wins in CSS;
        ' earlier ones are left as they are.
        If Decls.Count > 0 Then
            Dim Last = Decls.Last()
            If Last.Important Then
                Note = "a background-image marked !important in the " & Selector & " rule"
                Return Nothing
            End If
            Dim Found = Text.Substring(Last.ValueStart, Last.ValueEnd - Last.ValueStart)
            ' A comma outside parentheses means a layered list such as url(a.png), url(b.png),
            ' which one picture cannot replace without dropping layers.
            If HasTopLevelComma(Found) Then
                Note = "several pictures in the " & Selector & " rule's background-image"
                Return Nothing
            End If
            ' No change is made only when the value is a single url() token filling the whole
            ' value and naming this picture; a value with anything else around the token is
            ' replaced.
            Dim One = UrlToken.Match(Found)
            If One.Success AndAlso One.Index = 0 AndAlso One.Length = Found.Length AndAlso
               UrlIn(Found) = Name Then Return Nothing
            ' Splices Wanted over the trimmed value span, so the name, colon, surrounding spaces
            ' and semicolon are kept.
            Return Text.Substring(0, Last.ValueStart) & Wanted & Text.Substring(Last.ValueEnd)
        End If

        ' A header or body rule without a background-image gets the declaration added to the last
        ' such rule.
        If Ours.Count > 0 Then Return Inserted(Sheet, Ours.Last(), "background-image: " & Wanted & ";")

        ' With no matching rule, the line feeds in the trailing whitespace decide how many
        ' newlines precede the appended rule, so at least one blank line separates it. Text ending
        ' in }\r\n has one line feed (CR is not counted) and gets one newline; text ending in }
        ' gets two; two or more line feeds get none.
        Dim LineFeeds As Integer = 0
        Dim Cursor As Integer = Text.Length - 1
        While Cursor >= 0 AndAlso (Text(Cursor) = ControlChars.Lf OrElse
                                   Text(Cursor) = ControlChars.Cr OrElse
                                   Text(Cursor) = " "c OrElse Text(Cursor) = ControlChars.Tab)
            If Text(Cursor) = ControlChars.Lf Then LineFeeds += 1
            Cursor -= 1
        End While
        Dim Gap As String
        Select Case LineFeeds
            Case 1
                Gap = Sheet.Newline
            Case 0
                Gap = Sheet.Newline & Sheet.Newline
            Case Else
                Gap = ""
        End Select
        Return Text & Gap & NewRule(Sheet, Selector, Wanted)
    End Function

    ''' <summary>
    ''' Builds a three-line rule in the sheet's newline and indent unit, ending with a newline; for
    ''' body with a four-space Unit it reads body {, then the indented background-image line, then
    ''' }.
    ''' </summary>
    Private Shared Function NewRule(Sheet As SheetText, Selector As String, Wanted As String) As String
        Return Selector & " {" & Sheet.Newline & Sheet.Unit & "background-image: " & Wanted & ";" &
               Sheet.Newline & "}" & Sheet.Newline
    End Function

    ''' <summary>
    ''' Tracks parenthesis depth and skips quoted strings, so commas inside url(...) or a quoted
    ''' name don't count: url('a,b.png') gives False and url(a.png), url(b.png) gives True. Depth
    ''' never drops below zero, so a stray ) cannot hide a later comma.
    ''' </summary>
    Private Shared Function HasTopLevelComma(Value As String) As Boolean
        Dim Depth As Integer = 0
        Dim At As Integer = 0
        While At < Value.Length
            Select Case Value(At)
                Case """"c, "'"c
                    ' PastString already returns the index after the closing quote, so the loop's
                    ' own step is skipped.
                    At = PastString(Value, At)
                    Continue While
                Case "("c
                    Depth += 1
                Case ")"c
                    Depth = Math.Max(0, Depth - 1)
                Case ","c
                    If Depth = 0 Then Return True
            End Select
            At += 1
        End While
        Return False
    End Function

    ''' <summary>
    ''' Returns the text with Line added as the rule's last declaration, in a multi-line or an
    ''' inline form chosen from the rule's existing layout.
    ''' </summary>
    Private Shared Function Inserted(Sheet As SheetText, One As Rule, Line As String) As String
        Dim Text = Sheet.Text
        Dim Shut As Integer = LineStart(Text, One.Close)
        ' Roomy is True when only whitespace precedes the closing brace on its line, that is, when
        ' the brace sits on its own line.
        Dim Roomy = Text.Substring(Shut, One.Close - Shut).Trim() = ""

        If One.Declarations.Count > 0 Then
            Dim Last = One.Declarations.Last()
            ' Line goes after the last declaration's semicolon, or after its value when it has
            ' none; Lacking then supplies that semicolon so the old declaration stays terminated.
            Dim Ends As Integer = If(Last.Semicolon >= 0, Last.Semicolon + 1, Last.ValueEnd)
            Dim Lacking = If(Last.Semicolon >= 0, "", ";")
            ' Multi-line form applies when the last declaration starts its own line and the brace
            ' sits alone on a later line. Anything after the declaration on its line, such as a
            ' trailing comment, stays there, and Line goes on a new line with the same indent.
            If StartsLine(Text, Last.Start) AndAlso Roomy AndAlso Shut >= Ends Then
                Dim Tail As Integer = Ends
                While Tail < One.Close AndAlso Text(Tail) <> ControlChars.Cr AndAlso
                      Text(Tail) <> ControlChars.Lf
                    Tail += 1
                End While
                Return Text.Substring(0, Ends) & Lacking & Text.Substring(Ends, Tail - Ends) &
                       Sheet.Newline & IndentOn(Text, Last.Start) & Line & Text.Substring(Tail)
            End If
            ' Inline form: body { color: red } becomes body { color: red; background-image:
            ' url('a.png'); }, with the space before } coming from the untouched text after Ends.
            Return Text.Substring(0, Ends) & Lacking & " " & Line & Text.Substring(Ends)
        End If

        ' A rule with no declarations whose body already spans lines, with the brace on its own
        ' line, gets Line just above the brace, one Unit deeper than the selector.
        Dim Body = Text.Substring(One.Open + 1, One.Close - One.Open - 1)
        If Body.Contains(ControlChars.Lf) AndAlso Roomy Then
            Return Text.Substring(0, Shut) & IndentOn(Text, One.Start) & Sheet.Unit & Line &
                   Sheet.Newline & Text.Substring(Shut)
        End If
        ' Otherwise Line follows the {, and an empty body {} gains a space so it reads {
        ' background-image: url('a.png'); }.
        Return Text.Substring(0, One.Open + 1) & " " & Line & If(Body = "", " ", "") & Text.Substring(One.Open + 1)
    End Function

    ''' <summary>
    ''' Returns the sheet with every background-image removed from the header and body rules, or
    ''' Nothing when there is none or the edit is refused. A shorthand is reported only when no
    ''' background-image exists, and any !important one blocks all removals.
    ''' </summary>
    Private Shared Function Taken(Sheet As SheetText, Which As Look, ByRef Note As String) As String
        Dim Text = Sheet.Text
        If Text.Trim() = "" Then Return Nothing

        Dim Rules = Scan(Text)
        Dim Decls = Images(Rules, Which)
        Dim Selector = SelectorOf(Which)
        If Decls.Count = 0 Then
            If Shorthands(Rules, Which).Count > 0 Then
                Note = "a background shorthand in the " & Selector & " rule"
            End If
            Return Nothing
        End If
        If Decls.Any(Function(D) D.Important) Then
            Note = "a background-image marked !important in the " & Selector & " rule"
            Return Nothing
        End If

        Dim Edits As New List(Of Change)
        For Each One As Rule In Mine(Rules, Which)
            Dim Found = One.Declarations.Where(Function(D) D.Name = "background-image").ToList()
            If Found.Count = 0 Then Continue For
            ' A rule left with only whitespace is removed whole; one keeping other declarations or
            ' even a comment loses just its background-image declarations.
            If Emptied(Text, One, Found) Then
                Edits.Add(RuleRemoval(Text, One))
            Else
                For Each Decl As Declaration In Found
                    Edits.Add(DeclarationRemoval(Text, Decl))
                Next
            End If
        Next
        ' Edits are collected first and applied together by Changed, because each holds offsets
        ' into the original text.
        Return Changed(Text, Edits)
    End Function

    ''' <summary>
    ''' Checks, on a copy of the body, whether removing the given declarations leaves only
    ''' whitespace. Removals run from the highest Start down, with offsets taken relative to the
    ''' character after {, so each earlier offset still points at the same text.
    ''' </summary>
    Private Shared Function Emptied(Text As String, One As Rule, Gone As List(Of Declaration)) As Boolean
        Dim Left As String = Text.Substring(One.Open + 1, One.Close - One.Open - 1)
        Dim Base As Integer = One.Open + 1
        For Each Decl As Declaration In Gone.OrderByDescending(Function(G) G.Start)
            Dim Ends As Integer = If(Decl.Semicolon >= 0, Decl.Semicolon + 1, Decl.ValueEnd)
            Left = Left.Remove(Decl.Start - Base, Ends - Decl.Start)
        Next
        Return Left.Trim() = ""
    End Function

    ''' <summary>
    ''' Cuts a declaration through its semicolon, or its value end, plus trailing spaces and tabs.
    ''' When it stands alone on its line, the whole line goes, including its indent and one line
    ''' break (CR, LF or CRLF), so no blank line is left behind.
    ''' </summary>
    Private Shared Function DeclarationRemoval(Text As String, D As Declaration) As Change
        Dim Ends As Integer = If(D.Semicolon >= 0, D.Semicolon + 1, D.ValueEnd)
        While Ends < Text.Length AndAlso (Text(Ends) = " "c OrElse Text(Ends) = ControlChars.Tab)
            Ends += 1
        End While
        If StartsLine(Text, D.Start) AndAlso
           (Ends >= Text.Length OrElse Text(Ends) = ControlChars.Cr OrElse Text(Ends) = ControlChars.Lf) Then
            Dim Whole As Integer = LineStart(Text, D.Start)
            If Ends < Text.Length AndAlso Text(Ends) = ControlChars.Cr Then Ends += 1
            If Ends < Text.Length AndAlso Text(Ends) = ControlChars.Lf Then Ends += 1
            Return New Change With {.At = Whole, .Length = Ends - Whole}
        End If
        Return New Change With {.At = D.Start, .Length = Ends - D.Start}
    End Function

    ''' <summary>
    ''' Cuts a rule from its selector through } and trailing spaces and tabs. When the rule fills
    ''' its lines, its line break and one blank line above go too: a{}\n\nbody { ... }\n becomes
    ''' a{}\n. If other text shares its first or last line, only the rule itself is cut.
    ''' </summary>
    Private Shared Function RuleRemoval(Text As String, One As Rule) As Change
        Dim Ends As Integer = One.Close + 1
        While Ends < Text.Length AndAlso (Text(Ends) = " "c OrElse Text(Ends) = ControlChars.Tab)
            Ends += 1
        End While
        Dim Whole As Integer = One.Start
        If StartsLine(Text, One.Start) Then
            Whole = LineStart(Text, One.Start)
            If Ends >= Text.Length OrElse Text(Ends) = ControlChars.Cr OrElse Text(Ends) = ControlChars.Lf Then
                If Ends < Text.Length AndAlso Text(Ends) = ControlChars.Cr Then Ends += 1
                If Ends < Text.Length AndAlso Text(Ends) = ControlChars.Lf Then Ends += 1
                If Whole > 0 Then
                    Dim Above = LineStart(Text, Whole - 1)
                    If Text.Substring(Above, Whole - Above).Trim() = "" Then Whole = Above
                End If
            Else
                Whole = One.Start
            End If
        End If
        Return New Change With {.At = Whole, .Length = Ends - Whole}
    End Function

    ''' <summary>
    ''' Returns the index just past a comment starting at At, or At itself when none starts there,
    ''' which callers test with Skip &gt; At. An unclosed comment runs to the end of the text.
    ''' </summary>
    Private Shared Function PastComment(Text As String, At As Integer) As Integer
        If At + 1 >= Text.Length OrElse Text(At) <> "/"c OrElse Text(At + 1) <> "*"c Then Return At
        Dim Stop_ As Integer = Text.IndexOf("*/", At + 2, StringComparison.Ordinal)
        Return If(Stop_ < 0, Text.Length, Stop_ + 2)
    End Function

    ''' <summary>
    ''' From an opening quote, returns the index after the matching quote. A backslash skips the
    ''' next character, so escaped quotes don't end the string; an unclosed string stops at its line
    ''' break (returning that index) or at the end of the text.
    ''' </summary>
    Private Shared Function PastString(Text As String, At As Integer) As Integer
        Dim Quote As Char = Text(At)
        Dim Point As Integer = At + 1
        While Point < Text.Length
            Select Case Text(Point)
                Case "\"c
                    Point += 2
                Case Quote
                    Return Point + 1
                Case ControlChars.Cr, ControlChars.Lf
                    Return Point
                Case Else
                    Point += 1
            End Select
        End While
        Return Text.Length
    End Function

    ''' <summary>
    ''' Returns the index of the } matching the { at Open, counting nested braces and ignoring those
    ''' inside comments and strings, or -1 when the text ends first.
    ''' </summary>
    Private Shared Function ClosingBrace(Text As String, Open As Integer) As Integer
        Dim Depth As Integer = 0
        Dim At As Integer = Open
        While At < Text.Length
            Dim Skip = PastComment(Text, At)
            If Skip > At Then
                At = Skip
                Continue While
            End If
            Select Case Text(At)
                Case """"c, "'"c
                    At = PastString(Text, At)
                    Continue While
                Case "{"c
                    Depth += 1
                Case "}"c
                    Depth -= 1
                    If Depth = 0 Then Return At
            End Select
            At += 1
        End While
        Return -1
    End Function

    Private Shared Function Scan(Text As String) As List(Of Rule)
        Dim Found As New List(Of Rule)
        Dim At As Integer = 0
        While At < Text.Length
            If Char.IsWhiteSpace(Text(At)) OrElse Text(At) = "}"c OrElse Text(At) = ";"c Then
                At += 1
                Continue While
            End If
            Dim Skip = PastComment(Text, At)
            If Skip > At Then
                At = Skip
                Continue While
            End If

            Dim Whence As Integer = At
            Dim Parens As Integer = 0
            While At < Text.Length
                Dim Ahead = PastComment(Text, At)
                If Ahead > At Then
                    At = Ahead
                    Continue While
                End If
                Dim Mark As Char = Text(At)
                Select Case Mark
                    Case """"c, "'"c
                        At = PastString(Text, At)
                        Continue While
                    Case "("c
                        Parens += 1
                    Case ")"c
                        Parens = Math.Max(0, Parens - 1)
                    Case "{"c, ";"c, "}"c
                        If Parens = 0 Then Exit While
                End Select
                At += 1
            End While
            ' A prelude that runs to the end of the text ends the scan.
            If At >= Text.Length Then Exit While
            If Text(At) <> "{"c Then
                At += 1
                Continue While
            End If

            Dim Open As Integer = At
            Dim Shut As Integer = ClosingBrace(Text, Open)
            ' An unclosed block ends the scan, so no rule after it is listed.
            If Shut < 0 Then Exit While
            ' At moves past the block before the @ check, so an at-rule's whole block, including
            ' any header or body rules nested inside it, is skipped.
            At = Shut + 1

            Dim Pick = Text.Substring(Whence, Open - Whence)
            If Pick.TrimStart().StartsWith("@") Then Continue While
            Dim One As New Rule With {
                .Start = Whence,
                .Open = Open,
                .Close = Shut,
                .Selector = Regex.Replace(Regex.Replace(Pick, "/\*.*?\*/", " ", RegexOptions.Singleline), "\s+", " ").Trim()
            }
            ReadDeclarations(Text, One)
            Found.Add(One)
        End While
        Return Found
    End Function

    ''' <summary>
    ''' Fills One.Declarations with each name: value item between the rule's braces. An item ends at
    ''' a ; outside parentheses and nested braces, and the first colon at depth zero splits name
    ''' from value.
    ''' </summary>
    Private Shared Sub ReadDeclarations(Text As String, One As Rule)
        Dim At As Integer = One.Open + 1
        While At < One.Close
            If Char.IsWhiteSpace(Text(At)) OrElse Text(At) = ";"c Then
                At += 1
                Continue While
            End If
            Dim Skip = PastComment(Text, At)
            If Skip > At Then
                At = Skip
                Continue While
            End If

            Dim Whence As Integer = At
            Dim Colon As Integer = -1
            Dim Parens As Integer = 0
            Dim Braces As Integer = 0
            Dim Nested As Boolean = False
            While At < One.Close
                Dim Ahead = PastComment(Text, At)
                If Ahead > At Then
                    At = Ahead
                    Continue While
                End If
                Select Case Text(At)
                    Case """"c, "'"c
                        At = PastString(Text, At)
                        Continue While
                    Case "("c
                        Parens += 1
                    Case ")"c
                        Parens = Math.Max(0, Parens - 1)
                    ' A nested block, such as a:hover { ... } inside the rule, is read to its
                    ' closing brace and then discarded.
                    Case "{"c
                        Braces += 1
                        Nested = True
                    Case "}"c
                        Braces -= 1
                        ' Once the brace count returns to zero, the nested block is over: its } is
                        ' consumed and the item ends.
                        If Braces > 0 Then Exit Select
                        At += 1
                        Exit While
                    Case ":"c
                        If Colon < 0 AndAlso Parens = 0 AndAlso Braces = 0 Then Colon = At
                    Case ";"c
                        If Parens = 0 AndAlso Braces = 0 Then Exit While
                End Select
                At += 1
            End While

            ' Items holding a nested block, or lacking a colon with a name before it, are dropped.
            If Nested OrElse Colon <= Whence Then Continue While

            ' The value bounds are trimmed of whitespace, so ValueStart to ValueEnd is exactly the
            ' span Put replaces; Semicolon is set only when the item stopped on a ;.
            Dim Ends As Integer = Math.Min(At, One.Close)
            Dim ValueStart As Integer = Colon + 1
            While ValueStart < Ends AndAlso Char.IsWhiteSpace(Text(ValueStart))
                ValueStart += 1
            End While
            Dim ValueEnd As Integer = Ends
            While ValueEnd > ValueStart AndAlso Char.IsWhiteSpace(Text(ValueEnd - 1))
                ValueEnd -= 1
            End While

            ' Names are lower-cased, so Background-Image matches; Important is True when the value
            ' ends in !important, in any case and spacing.
            Dim Decl As New Declaration With {
                .Name = Text.Substring(Whence, Colon - Whence).Trim().ToLowerInvariant(),
                .Start = Whence,
                .ValueStart = ValueStart,
                .ValueEnd = ValueEnd,
                .Semicolon = If(Ends < One.Close AndAlso Text(Ends) = ";"c, Ends, -1),
                .Important = Regex.IsMatch(Text.Substring(ValueStart, ValueEnd - ValueStart),
                                           "!\s*important\s*$", RegexOptions.IgnoreCase)
            }
            One.Declarations.Add(Decl)
        End While
    End Sub

    ''' <summary>
    ''' Index of the first character on At's line: one past the last line feed before At, or 0 on
    ''' the first line.
    ''' </summary>
    Private Shared Function LineStart(Text As String, At As Integer) As Integer
        If At <= 0 Then Return 0
        Return Text.LastIndexOf(ControlChars.Lf, At - 1) + 1
    End Function

    ''' <summary>
    ''' True when only whitespace precedes At on its line.
    ''' </summary>
    Private Shared Function StartsLine(Text As String, At As Integer) As Boolean
        Dim Begin As Integer = LineStart(Text, At)
        Return Text.Substring(Begin, At - Begin).Trim() = ""
    End Function

    ''' <summary>
    ''' Returns the whitespace before At when At starts its line, else an empty string.
    ''' </summary>
    Private Shared Function IndentOn(Text As String, At As Integer) As String
        Dim Begin As Integer = LineStart(Text, At)
        Dim Shown As String = Text.Substring(Begin, At - Begin)
        Return If(Shown.Trim() = "", Shown, "")
    End Function

End Class
