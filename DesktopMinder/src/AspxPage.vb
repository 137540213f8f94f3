' Splits an ASP.NET page into Head, Body and Tail around its MainContent element, and edits the
' page's settings and head style by returning a new AspxPage for each change. Reading runs Read,
' then Decode, then Parse; writing runs Text or Bytes, which join Head, a new body and Tail and
' put back the byte-order mark. Every setter goes through SetLiteral, which finds member lines
' with Lines and LineOf and leaves any statement that continues onto another line alone. For the
' body, Shielded swaps server blocks for numbered tokens, and Chunks, Pieces and Blocks cut the
' HTML into blocks. Merge then writes edited blocks back using a longest-common-subsequence match,
' and Unshielded restores the server code.
Imports FenreVel
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Public NotInheritable Class AspxPage
    ''' <summary>
    ''' Used by ReadDay to read dates month-first, and by SetDate to spell a new time of day with
    ''' AM/PM.
    ''' </summary>
    Private Shared ReadOnly UnitedStates As CultureInfo = Globalization.CultureInfo.GetCultureInfo("en-US")

    ''' <summary>
    ''' Head runs through the MainContent opening tag, Body is that element's inside, and Tail
    ''' starts at the last &lt;/asp:Content&gt;, so Head &amp; Body &amp; Tail gives back the parsed
    ''' text exactly.
    ''' </summary>
    Public ReadOnly Property Head As String
    Public ReadOnly Property Body As String
    Public ReadOnly Property Tail As String
    ''' <summary>
    ''' Either vbCrLf or vbLf; every line break this class inserts is spelled with it.
    ''' </summary>
    Public ReadOnly Property Newline As String
    ''' <summary>
    ''' The UTF-8 byte-order mark, or an empty array. Parse turns Nothing into the empty array, so
    ''' Bytes can always read Length.
    ''' </summary>
    Public ReadOnly Property Preamble As Byte()

    ' Regular expressions decide; they never slice.  They locate the @Page
    ' script block, inside it the With ThisPage ... End With property fence,
    ' and the sole <asp:Content ContentPlaceHolderID="MainContent">; inside the
    ' Content the block chunking is the lexer below.
    Private Const ContentClose As String = "</asp:Content>"
    ' Quote spellings a publication writes to mean a literal double quote:
    ' ASCII, curly left and right, and fullwidth.
    Private Const QuoteMarks As String = """" & ChrW(&H201C) & ChrW(&H201D) & ChrW(&HFF02)
    ''' <summary>
    ''' Column limit used by Indented and BreakAt when wrapping new blocks; Columns counts a tab as
    ''' four.
    ''' </summary>
    Private Const SourceWidth As Integer = 80

    ''' <summary>
    ''' With no Multiline option, ^ anchors at the start of the text, so only leading whitespace may
    ''' come before the directive.
    ''' </summary>
    Private Shared ReadOnly Directive As New Regex("^\s*<%@\s*Page\b", RegexOptions.IgnoreCase)
    ''' <summary>
    ''' Accepts runat=server with or without quotes; Parse, BlockEnds and HeadBlockOf all take the
    ''' first match as the page's script.
    ''' </summary>
    Private Shared ReadOnly ScriptOpen As New Regex("<script\s[^>]*\brunat\s*=\s*""?server""?[^>]*>", RegexOptions.IgnoreCase)
    Private Shared ReadOnly ScriptClose As New Regex("</script\s*>", RegexOptions.IgnoreCase)
    Private Shared ReadOnly ContentOpen As New Regex(
        "<asp:Content\b[^>]*\bContentPlaceHolderID\s*=\s*""MainContent""[^>]*>", RegexOptions.IgnoreCase)
    ''' <summary>
    ''' The whole line must be With ThisPage, with an optional \r before the line end; anything else
    ''' on that line, such as a trailing comment, stops the match.
    ''' </summary>
    Private Shared ReadOnly WithOpen As New Regex(
        "^[ \t]*With\s+ThisPage[ \t]*\r?$", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
    Private Shared ReadOnly WithClose As New Regex(
        "^[ \t]*End\s+With[ \t]*\r?$", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
    ''' <summary>
    ''' Groups: 1 is the indentation, 2 the member name, 3 the value (lazy, so trailing spaces stay
    ''' outside it), 4 the line end or end of text. For "\t\t.Properties.Title = "Home"\r\n" the
    ''' groups are "\t\t", Title and "Home" with its quotes. The match includes the line break, so
    ''' removing it removes the whole line.
    ''' </summary>
    Private Shared ReadOnly PropertyLine As New Regex(
        "^([ \t]*)\.Properties\.(\w+)[ \t]*=[ \t]*(.*?)[ \t]*(\r?\n|\z)", RegexOptions.Multiline)

    ''' <summary>Order in which these members are placed on a page; a member not listed goes last.</summary>
    Public Shared ReadOnly Order As String() = {
        "Title", "Description", "Keywords", "Author", "ThumbnailPath",
        "Occurred", "Posted", "Updated", "Published"}

    ''' <summary>The members a page may set, in their standing spelling.</summary>
    Public Shared ReadOnly Known As String() = {
        "Title", "Description", "Keywords", "Author", "Milestone", "IncludeOnTimeRibbon",
        "ThumbnailPath", "Home", "SectionHeader", "Pinned", "Gateway", "Published", "CanPrint",
        "RedirectTo", "ReverseChildPages", "ByDecades", "Occurred", "Posted", "Updated",
        "Region", "Placename", "Position", "ReaderVoice", "PageOrder", "ChildSortOrder",
        "ChildSortOrderDefault"}

    ''' <summary>
    ''' A one-piece VB string literal, where any ASCII quote inside must be doubled. For example,
    ''' "Say ""hi""" matches and its group 1 holds Say ""hi"".
    ''' </summary>
    Private Shared ReadOnly PlainWords As New Regex("^""((?:[^""]|"""")*)""\z")
    Private Shared ReadOnly PlainFlag As New Regex("^(?:true|false)\z", RegexOptions.IgnoreCase)
    ''' <summary>
    ''' Nine digits at most, so the Integer.TryParse in GetInteger can never overflow.
    ''' </summary>
    Private Shared ReadOnly PlainNumber As New Regex("^-?\d{1,9}\z")
    Private Shared ReadOnly PlainHashed As New Regex("^#([^#]+)#\z")
    Private Shared ReadOnly PlainQuoted As New Regex("^""([^""]+)""\z")
    ''' <summary>
    ''' Group 2 is the separator, and the \2 back-reference makes both separators the same, so
    ''' 3/7/2021 matches and 3/7-2021 does not. The lookahead lets a time of day follow after a
    ''' space.
    ''' </summary>
    Private Shared ReadOnly MonthFirstDay As New Regex("^(\d{1,2})([/.\-])(\d{1,2})\2(\d{4})(?=\s|\z)")
    Private Shared ReadOnly YearFirstDay As New Regex("^(\d{4})([/.\-])(\d{1,2})\2(\d{1,2})(?=\s|\z)")
    ''' <summary>
    ''' Month name of three to nine letters, as in Mar 7, 2021 or March 7, 2021.
    ''' </summary>
    Private Shared ReadOnly NamedDay As New Regex("^([A-Za-z]{3,9}) (\d{1,2}), (\d{4})(?=\s|\z)")
    ''' <summary>
    ''' The back-reference collapses only a pair of the same mark. This undoes SetString, which
    ''' doubles every mark of any of the four kinds.
    ''' </summary>
    Private Shared ReadOnly DoubledQuote As New Regex("([" & QuoteMarks & "])\1")
    Private Shared ReadOnly AnyQuote As New Regex("[" & QuoteMarks & "]")
    Private Shared ReadOnly HeadOpen As New Regex(
        "<asp:Content\b[^>]*\bContentPlaceHolderID\s*=\s*[""']CustomPageHead[""'][^>]*>", RegexOptions.IgnoreCase)
    ''' <summary>
    ''' Comments and scripts are alternatives matched first, so a &lt;style&gt; inside them is
    ''' consumed and never counts as the style element.
    ''' </summary>
    Private Shared ReadOnly HeadPieces As New Regex(
        "<!--.*?-->|<script\b.*?</script\s*>|<style(?<attrs>[^>]*)>(?<css>.*?)</style\s*>",
        RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    ''' <summary>
    ''' Only a style element with no attributes, or just type=text/css, is the one HeadStyle reads
    ''' and WithHeadStyle edits.
    ''' </summary>
    Private Shared ReadOnly PlainAttributes As New Regex(
        "^\s*(?:type\s*=\s*[""']?text/css[""']?\s*)?$", RegexOptions.IgnoreCase)
    ''' <summary>
    ''' Token that Shielded writes for a server block outside any tag; group 1 is its index into
    ''' Codes.
    ''' </summary>
    Private Shared ReadOnly CommentToken As New Regex("<!--dm-server:(\d+)-->")
    ''' <summary>
    ''' Token that Shielded writes for a server block inside a tag, where a comment would break the
    ''' markup.
    ''' </summary>
    Private Shared ReadOnly AttributeToken As New Regex("\{dm-server:(\d+)\}")
    ''' <summary>
    ''' Elements with these names become a piece of their own in Pieces. Everything else is inline
    ''' and joins its neighbours.
    ''' </summary>
    Private Shared ReadOnly BlockTags As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "p", "h1", "h2", "h3", "h4", "h5", "h6", "ul", "ol", "blockquote", "pre", "table", "hr",
        "div", "section", "article", "aside", "header", "footer", "nav", "main", "figure", "form",
        "fieldset", "dl", "address", "details", "script", "style", "template", "noscript", "link", "meta"}
    Private Shared ReadOnly MediaTags As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "img", "video", "audio", "picture", "iframe", "svg"}
    Private Shared ReadOnly VoidTags As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "area", "base", "br", "col", "embed", "hr", "img", "input", "link", "meta", "source", "track", "wbr"}
    ''' <summary>
    ''' Group 1 is "/" for a closing tag, and group 2 is the tag name.
    ''' </summary>
    Private Shared ReadOnly TagStart As New Regex("<(/?)([A-Za-z][\w:-]*)", RegexOptions.Compiled)

    ''' <summary>
    ''' Private, so instances come only from Parse and from the methods that return a changed page.
    ''' Each of those builds a new object and leaves this one unchanged.
    ''' </summary>
    Private Sub New(NewHead As String, NewBody As String, NewTail As String,
                    NewNewline As String, NewPreamble As Byte())
        Head = NewHead
        Body = NewBody
        Tail = NewTail
        Newline = NewNewline
        Preamble = NewPreamble
    End Sub

    ' A file arrives as UTF-8; decoding keeps the byte-order mark and the
    ' line-end spelling so the page is written back the same way.
    Public Shared Function Decode(Bytes As Byte(), ByRef Preamble As Byte(),
                                  ByRef Newline As String) As String
        ' GetPreamble on an encoder that emits the identifier returns the three-byte UTF-8 mark.
        Dim Mark = (New UTF8Encoding(encoderShouldEmitUTF8Identifier:=True)).GetPreamble()
        ' The length check comes before the three indexed reads, so an input shorter than the mark
        ' has no mark and causes no out-of-range read.
        Dim HasMark = Bytes.Length >= Mark.Length AndAlso
            Bytes(0) = Mark(0) AndAlso Bytes(1) = Mark(1) AndAlso Bytes(2) = Mark(2)
        Preamble = If(HasMark, Mark, Array.Empty(Of Byte)())
        ' Decoding starts after the mark, so the text never begins with U+FEFF, and Parse's ^
        ' anchor can still see the directive.
        Dim Spelled = (New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False)).GetString(
            Bytes, Preamble.Length, Bytes.Length - Preamble.Length)
        ' A source in Unix spacing is kept where found; wholly new material
        ' joins in the Windows spacing.
        Newline = If(Spelled.Contains(vbCrLf) OrElse Not Spelled.Contains(vbLf),
            vbCrLf, vbLf)
        Return Spelled
    End Function

    ' Splits a page around its outer fences: everything from @Page through the
    ' MainContent opening tag is Head, the MainContent element's inside is Body,
    ' everything from the last </asp:Content> is Tail.  Nothing means the text
    ' is not a page this editor can handle.
    Public Shared Function Parse(Text As String, Optional Preamble As Byte() = Nothing,
                                 Optional Newline As String = Nothing) As AspxPage
        ' Checks run in order: directive, server script, With block holding at least one member
        ' line, then the MainContent element. The first failure returns Nothing.
        If String.IsNullOrEmpty(Text) OrElse Not Directive.IsMatch(Text) Then Return Nothing

        Dim Script = ScriptOpen.Match(Text)
        If Not Script.Success Then Return Nothing
        Dim ScriptEnd = ScriptClose.Match(Text, Script.Index + Script.Length)
        If Not ScriptEnd.Success Then Return Nothing
        ' Block is used only to check the script's shape. Head keeps positions in the full text,
        ' so later lookups rescan Head.
        Dim Block = Text.Substring(Script.Index, ScriptEnd.Index + ScriptEnd.Length - Script.Index)

        Dim WithBlock = WithOpen.Match(Block)
        If Not WithBlock.Success Then Return Nothing
        Dim WithClosing = WithClose.Match(Block, WithBlock.Index + WithBlock.Length)
        If Not WithClosing.Success Then Return Nothing
        ' The range between With and End With must contain a member line. A page whose block has
        ' none is rejected here, even though SetLiteral can later remove every line.
        If Not PropertyLine.IsMatch(Block.Substring(WithBlock.Index + WithBlock.Length,
                                                    WithClosing.Index - WithBlock.Index - WithBlock.Length)) Then Return Nothing

        ' Searched after the script ends, so a MainContent tag mentioned inside the script is not
        ' taken. A self-closed tag has no inside to edit.
        Dim Open = ContentOpen.Match(Text, ScriptEnd.Index + ScriptEnd.Length)
        If Not Open.Success OrElse Open.Value.EndsWith("/>") Then Return Nothing
        Dim ContentStart = Open.Index + Open.Length
        ' The last closing tag in the whole text ends the body. The check just below rejects a
        ' body that opens another Content element, so that last tag can only belong to
        ' MainContent.
        Dim Closed = Text.LastIndexOf(ContentClose, StringComparison.OrdinalIgnoreCase)
        If Closed < ContentStart Then Return Nothing
        Dim BodyText = Text.Substring(ContentStart, Closed - ContentStart)
        If BodyText.IndexOf("<asp:Content", StringComparison.OrdinalIgnoreCase) >= 0 Then Return Nothing

        ' Decode has already set Newline when called through Read. A caller parsing raw text gets
        ' the same detection here.
        If Newline Is Nothing Then
            Newline = If(Text.Contains(vbCrLf) OrElse Not Text.Contains(vbLf),
                vbCrLf, vbLf)
        End If
        Return New AspxPage(Text.Substring(0, ContentStart), BodyText, Text.Substring(Closed),
                            Newline, If(Preamble, Array.Empty(Of Byte)()))
    End Function

    ' A file that is not such a page - or will not read - comes back Nothing.
    Public Shared Function Read(FullPath As String) As AspxPage
        ' Any exception from reading or decoding, such as a missing file, gives Nothing, the same
        ' result as a file Parse rejects.
        Try
            Dim FoundPreamble As Byte() = Nothing, FoundNewline As String = Nothing
            Return Parse(Decode(IO.File.ReadAllBytes(FullPath), FoundPreamble, FoundNewline), FoundPreamble, FoundNewline)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function Text(NewBody As String) As String
        ' Head and Tail are reused exactly as parsed or edited; only the body is supplied by the
        ' caller.
        Return Head & NewBody & Tail
    End Function

    Public Function Bytes(NewBody As String) As Byte()
        ' Encoded without a mark, then the stored Preamble is put in front, so a file read with a
        ' byte-order mark is written back with one.
        Dim Joined = (New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False)).GetBytes(Text(NewBody))
        If Preamble.Length = 0 Then Return Joined
        Dim Whole(0 To Preamble.Length + Joined.Length - 1) As Byte
        Preamble.CopyTo(Whole, 0)
        Joined.CopyTo(Whole, Preamble.Length)
        Return Whole
    End Function

    ' The value a member reads as when the page does not set it.
    Public Shared Function DefaultOf(Name As String) As String
        ' The name is canonicalized first, so Ribbon and ribbon both read as No. Title and other
        ' unlisted members read as the empty text.
        Select Case CanonicalName(Name)
            Case "Published", "CanPrint" : Return "Yes"
            Case "IncludeOnTimeRibbon", "Home", "SectionHeader", "Pinned",
                 "ReverseChildPages", "ByDecades" : Return "No"
            Case "Gateway", "PageOrder" : Return "0"
            Case "ChildSortOrder" : Return "ByFolder"
            Case "ChildSortOrderDefault" : Return "ByDate"
            Case Else : Return ""
        End Select
    End Function

    ' One member, one spelling.  The retired name Ribbon becomes
    ' IncludeOnTimeRibbon; a known member resolves to its standing spelling; a
    ' name not known is returned unchanged.
    Public Shared Function CanonicalName(Name As String) As String
        ' Comparisons ignore case: title gives Title, Ribbon gives IncludeOnTimeRibbon, and Foo
        ' stays Foo.
        If String.Equals(Name, "Ribbon", StringComparison.OrdinalIgnoreCase) Then
            Return "IncludeOnTimeRibbon"
        End If
        For Each Candidate In Known
            If String.Equals(Candidate, Name, StringComparison.OrdinalIgnoreCase) Then Return Candidate
        Next
        Return Name
    End Function

    Public Function Names() As List(Of String)
        ' Names come back as the page spells them, not canonicalized, in page order, and a member
        ' set on two lines appears twice.
        Return (From One In Lines() Select One.Groups(2).Value).ToList()
    End Function

    Public Function Has(Name As String) As Boolean
        Return LineOf(Name) IsNot Nothing
    End Function

    ' The source text of the member's value; a member not set comes back as the empty text.
    Public Function Literal(Name As String) As String
        Dim One = LineOf(Name)
        ' Group 3 is the value on the member's first line only. A continued statement gives just
        ' its opening part.
        Return If(One Is Nothing, "", One.Groups(3).Value)
    End Function

    ' Read accessors: a quoted literal reads with its doubled quotes undone; a
    ' date reads from a #...# or quoted literal; anything else reads Nothing.
    Public Function GetString(Name As String) As String
        ' Anything other than one literal, such as a concatenation or a variable, reads as the
        ' empty text. Example: "Say ""hi""" reads as Say "hi".
        Dim Words = PlainWords.Match(Literal(Name))
        If Not Words.Success Then Return ""
        Return DoubledQuote.Replace(Words.Groups(1).Value, "$1")
    End Function

    Public Function GetDate(Name As String) As Date?
        ' DateText accepts #...# or a quoted text with no quote inside. ReadDay then reads it
        ' en-US, so #3/7/2021# is March 7, 2021. The shape and clock it reports are not needed
        ' here.
        Dim Inner = DateText(Literal(Name))
        If Inner Is Nothing Then Return Nothing
        Dim Shape As String = "", Clock As String = ""
        Return ReadDay(Inner, Shape, Clock)
    End Function

    Public Function GetBoolean(Name As String) As Boolean?
        ' Only True or False in any casing; 1, Yes or an expression reads Nothing.
        Select Case Literal(Name).ToLowerInvariant()
            Case "true" : Return True
            Case "false" : Return False
            Case Else : Return Nothing
        End Select
    End Function

    Public Function GetInteger(Name As String) As Integer?
        Dim Numeral = Literal(Name)
        Dim Found As Integer
        ' The pattern rejects hex, exponents, spaces and numbers over nine digits before parsing,
        ' so -12 reads -12 and &H10 reads Nothing.
        If PlainNumber.IsMatch(Numeral) AndAlso
           Integer.TryParse(Numeral, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, Found) Then Return Found
        Return Nothing
    End Function

    ' Anything that does not spell a ChildSorts value reads the Fallback.
    Public Function GetChildSort(Name As String, Fallback As ChildSorts) As ChildSorts
        Return PageOrdering.Parse(Literal(Name), Fallback)
    End Function

    Public Function SetChildSort(Name As String, Value As ChildSorts) As AspxPage
        ' The value is written as a qualified member name: NorbeniaWeb.ChildSorts. followed by the
        ' value's name.
        Return SetLiteral(Name, "NorbeniaWeb.ChildSorts." & Value.ToString())
    End Function

    ''' <summary>
    ''' DateValue and Number are judged through GetDate and GetInteger; Words and Flag are judged by
    ''' pattern alone.
    ''' </summary>
    Public Enum LiteralKind
        Words
        DateValue
        Flag
        Number
    End Enum

    ' Whether the member's literal is a plain value of the given kind; a member
    ' not set counts as plain, one continued over several lines does not.
    Public Function IsPlain(Name As String, Kind As LiteralKind) As Boolean
        ' An unset member counts as plain, so an editor can offer a plain control for it. A
        ' continued statement is never plain, whatever its first line holds.
        Dim One = LineOf(Name)
        If One Is Nothing Then Return True
        Dim Value = One.Groups(3).Value
        If RunsOn(Value) Then Return False
        Select Case Kind
            Case LiteralKind.Words : Return PlainWords.IsMatch(Value)
            Case LiteralKind.DateValue : Return GetDate(Name).HasValue
            Case LiteralKind.Flag : Return PlainFlag.IsMatch(Value)
            Case Else : Return GetInteger(Name).HasValue
        End Select
    End Function

    ''' <summary>
    ''' The same test SetLiteral uses before it refuses a change, so a caller can know ahead of time
    ''' whether a set will take effect.
    ''' </summary>
    Public Function CanChange(Name As String) As Boolean
        Dim One = LineOf(Name)
        Return One Is Nothing OrElse Not RunsOn(One.Groups(3).Value)
    End Function

    Public Function SetString(Name As String, Words As String) As AspxPage
        ' Nothing or the empty text removes the member's line, so an empty quoted literal is never
        ' written.
        If String.IsNullOrEmpty(Words) Then Return SetLiteral(Name, "")
        ' Every quote mark of any of the four kinds is doubled, then the whole is wrapped in ASCII
        ' quotes; GetString's DoubledQuote undoes exactly this.
        Return SetLiteral(Name, """" & AnyQuote.Replace(Words, "$0$0") & """")
    End Function

    ' A date already on the page that reads as the given value is left as it
    ' is spelled; otherwise the page's own date shape and time of day are kept
    ' where they can be.
    Public Function SetDate(Name As String, Day As Date?) As AspxPage
        ' Nothing removes the member's line. Otherwise the page's current spelling is read so its
        ' shape and clock text can be reused.
        If Not Day.HasValue Then Return SetLiteral(Name, "")
        Dim Raw = Literal(Name)
        Dim Inner = DateText(Raw)
        Dim Shape As String = "", Clock As String = ""
        Dim Existing As Date? = If(Inner Is Nothing, Nothing, ReadDay(Inner, Shape, Clock))
        ' Example: the page has #2021/03/07 9:30 AM#. Setting 2021-03-07 at midnight returns the
        ' page untouched and keeps 9:30 AM. Setting 2021-03-08 at midnight keeps the Clock " 9:30
        ' AM" taken from the page.
        If Existing.HasValue Then
            ' A value without a time of day on the same date keeps the time the page spelled.
            If Day.Value.TimeOfDay = TimeSpan.Zero AndAlso
               Day.Value.Date = Existing.Value.Date Then Return Me
            If Day.Value = Existing.Value Then Return Me
        End If
        ' A new time of day is spelled in 12-hour US form.
        If Day.Value.TimeOfDay <> TimeSpan.Zero Then
            If Not Existing.HasValue OrElse Day.Value.TimeOfDay <> Existing.Value.TimeOfDay Then
                Clock = " " & Day.Value.ToString(If(Day.Value.Second = 0, "h:mm tt", "h:mm:ss tt"), UnitedStates)
            End If
        End If

        ' A quoted date whose shape was recognized is written back in that same shape, using the
        ' invariant culture. A quoted date with no recognized shape falls through and is rewritten
        ' as a # literal.
        If Raw.StartsWith("""") AndAlso Shape <> "" Then
            Return SetLiteral(Name, """" & Day.Value.ToString(Shape, CultureInfo.InvariantCulture) & Clock & """")
        End If

        ' A # literal that starts month-first with slashes stays month-first, as in #3/7/2021#
        ' becoming #3/8/2021#. Any other # literal, or none, gets year-first yyyy/MM/dd. The
        ' invariant culture makes "/" a literal slash.
        Dim American = System.Text.RegularExpressions.Regex.IsMatch(Raw, "^#\d{1,2}/\d{1,2}/\d{4}(?:#|\s)")
        Return SetLiteral(Name, "#" & Day.Value.ToString(If(American, "M/d/yyyy", "yyyy/MM/dd"),
            CultureInfo.InvariantCulture) & Clock & "#")
    End Function

    Public Function SetBoolean(Name As String, Value As Boolean?) As AspxPage
        If Not Value.HasValue Then Return SetLiteral(Name, "")
        ' Written in VB's own spelling, which GetBoolean reads back in any casing.
        Return SetLiteral(Name, If(Value.Value, "True", "False"))
    End Function

    Public Function SetInteger(Name As String, Value As Integer?) As AspxPage
        If Not Value.HasValue Then Return SetLiteral(Name, "")
        ' Invariant culture, so a negative number is written with a plain minus sign, which
        ' PlainNumber accepts.
        Return SetLiteral(Name, Value.Value.ToString(CultureInfo.InvariantCulture))
    End Function

    ' An empty Value drops the member's line; a member continued over several
    ' lines is not touched.  The matched line's indentation and line end are
    ' kept and only the literal is exchanged.  A member with no line gets one,
    ' indented as its fellows and placed where the Order puts it.
    Public Function SetLiteral(Name As String, Value As String) As AspxPage
        Dim One = LineOf(Name)
        ' A continued statement returns this same page unchanged for every Value.
        If One IsNot Nothing AndAlso RunsOn(One.Groups(3).Value) Then Return Me

        Dim NewHead As String
        If One IsNot Nothing Then
            If Value = "" Then
                ' The match includes its line break, so removing it leaves no blank line behind.
                NewHead = Head.Remove(One.Index, One.Length)
            Else
                Dim Place = One.Groups(3)
                ' Only group 3 is exchanged, so indentation, the spacing around "=" and any
                ' trailing spaces stay as they were.
                NewHead = Head.Substring(0, Place.Index) & Value &
                    Head.Substring(Place.Index + Place.Length)
            End If
        Else
            If Value = "" Then Return Me
            Dim Lines As List(Of Match) = Me.Lines()
            Dim Canonical As String = CanonicalName(Name)

            ' This case arises once every member line has been removed by an earlier SetLiteral.
            If Lines.Count = 0 Then
                ' No member line yet: the line goes just before the end of the block.
                Dim Opened As Match = Nothing, Closed As Match = Nothing
                If Not BlockEnds(Opened, Closed) Then Return Me
                ' One tab deeper than the With line. The insert point is the start of the End With
                ' line, because WithClose's ^ comes before its indentation.
                Dim Indentation As String = Regex.Match(Opened.Value, "^[ \t]*").Value & vbTab
                NewHead = Head.Insert(Closed.Index, Indentation & ".Properties." & Canonical &
                                      " = " & Value & Newline)
                Return New AspxPage(NewHead, Body, Tail, Newline, Preamble)
            End If

            ' The anchor is the last line whose member sits earlier in Order. Lines whose members
            ' are not in Order never anchor an ordered member. A member not in Order takes every
            ' line, so it lands after the last one. Example: lines Title, Author, Published;
            ' adding Description (index 1) anchors on Title, while adding Milestone anchors on
            ' Published.
            Dim Sought As Integer = Array.IndexOf(Order, Canonical)
            Dim WhereBeforeIt As Match = Nothing
            For Each Element In Lines
                Dim Standing = Array.IndexOf(Order, CanonicalName(Element.Groups(2).Value))
                If Sought < 0 OrElse (Standing >= 0 AndAlso Standing < Sought) Then WhereBeforeIt = Element
            Next

            ' No earlier-ordered line exists, as when adding Title ahead of Description, so the
            ' new line goes before the first line and borrows its indentation.
            If WhereBeforeIt Is Nothing AndAlso Sought >= 0 Then
                ' Ahead of every member on the page: placed before the first line.
                Dim FirstLine = Lines(0)
                NewHead = Head.Insert(FirstLine.Index, FirstLine.Groups(1).Value & ".Properties." & Canonical &
                                      " = " & Value & Newline)
            Else
                If WhereBeforeIt Is Nothing Then WhereBeforeIt = Lines(Lines.Count - 1)
                ' StatementEnd skips the anchor's continuation lines, so the new line is never
                ' placed inside a multi-line statement.
                Dim Pin = WhereBeforeIt.Groups(1).Value, Opens = StatementEnd(WhereBeforeIt)
                ' When the anchor's statement does not end in a line feed, a Newline goes first so
                ' the new member starts its own line.
                Dim PrecedingNewline = If(Opens > 0 AndAlso Head(Opens - 1) <> ControlChars.Lf, Newline, "")
                NewHead = Head.Insert(Opens, PrecedingNewline & Pin & ".Properties." & Canonical &
                                      " = " & Value & Newline)
            End If
        End If
        Return New AspxPage(NewHead, Body, Tail, Newline, Preamble)
    End Function

    ' Every PropertyLine that sits strictly between the WithOpen line and the
    ' WithClose line, in order found.
    Private Function Lines() As List(Of Match)
        ' PropertyLine is matched across all of Head, and only matches strictly inside the block
        ' are kept. Member lines elsewhere in the script are ignored. The Match positions hold
        ' only for this page's Head, so they must not be used on a page returned by a change.
        Dim Found As New List(Of Match)
        Dim Opened As Match = Nothing, Closed As Match = Nothing
        If Not BlockEnds(Opened, Closed) Then Return Found
        For Each One As Match In PropertyLine.Matches(Head)
            If One.Index > Opened.Index AndAlso One.Index < Closed.Index Then Found.Add(One)
        Next
        Return Found
    End Function

    ' The With ThisPage ... End With block inside the page's script.
    Private Function BlockEnds(ByRef Opened As Match, ByRef Closed As Match) As Boolean
        ' Opened is the first With ThisPage line at or after the script's opening tag, and Closed
        ' is the first End With after it.
        Dim Script = ScriptOpen.Match(Head)
        If Not Script.Success Then Return False
        Opened = WithOpen.Match(Head, Script.Index)
        If Not Opened.Success Then Return False
        Closed = WithClose.Match(Head, Opened.Index + Opened.Length)
        Return Closed.Success
    End Function

    ' The place just after a member's statement ends, following its
    ' continuation lines (at most 100).
    Private Function StatementEnd(One As Match) As Integer
        ' End0 starts just past the member's own line break. Each pass takes the next line as the
        ' value and moves past it. Example: a line ending in & followed by a line holding "b" ends
        ' after the second line.
        Dim Value = One.Groups(3).Value
        Dim End0 = One.Index + One.Length
        Dim limit As Integer
        Do While RunsOn(Value) AndAlso End0 < Head.Length AndAlso limit < 100
            Dim BreaksAt = Head.IndexOf(ControlChars.Lf, End0)
            Dim Opens = If(BreaksAt < 0, Head.Length, BreaksAt + 1)
            Value = Head.Substring(End0, Opens - End0).Trim()
            End0 = Opens
            limit += 1
        Loop
        Return End0
    End Function

    Private Function LineOf(Name As String) As Match
        Dim Canonical = CanonicalName(Name)
        ' The first line whose name canonicalizes to the same member. If a page sets both Ribbon
        ' and IncludeOnTimeRibbon, only the earlier line is read or changed.
        Return (From One In Lines() Where String.Equals(CanonicalName(One.Groups(2).Value), Canonical, StringComparison.OrdinalIgnoreCase)).FirstOrDefault()
    End Function

    ' Whether the statement continues on the next line.
    Private Shared Function RunsOn(Value As String) As Boolean
        ' Trailing space is ignored. An underscore standing alone or after whitespace is an
        ' explicit continuation, so " _" continues and x_ does not. A trailing operator, comma or
        ' opening parenthesis is VB's implicit continuation; "a" & continues.
        Dim Ended = Value.TrimEnd()
        If Ended = "" Then Return False
        If Regex.IsMatch(Ended, "(?:^|\s)_\z") Then Return True
        Return "&+-*/\^=<>,(".IndexOf(Ended(Ended.Length - 1)) >= 0
    End Function

    Private Shared Function DateText(Raw As String) As String
        ' The #...# form is tried first. Inner quotes rule out the quoted form, so "March 7, 2021"
        ' gives March 7, 2021 and a concatenation gives Nothing.
        Dim Hashed = PlainHashed.Match(Raw)
        If Hashed.Success Then Return Hashed.Groups(1).Value
        Dim Quoted = PlainQuoted.Match(Raw)
        If Quoted.Success Then Return Quoted.Groups(1).Value
        Return Nothing
    End Function

    ' Shape is the date's spelling as .NET format text (separators written in
    ' 'literal' quotes); Clock is the rest of the text after the date, as the
    ' page spelled it.
    Private Shared Function ReadDay(Inner As String, ByRef Shape As String, ByRef Clock As String) As Date?
        Shape = ""
        Clock = ""
        ' Date.TryParse with en-US alone decides the value. The shape tests below only describe
        ' how the text was written.
        Dim Spelled = Inner.Trim()
        Dim Day As Date
        If Not Date.TryParse(Spelled, UnitedStates, DateTimeStyles.None, Day) Then Return Nothing

        Dim Declared As String = Nothing
        Dim Clipped = MonthFirstDay.Match(Spelled)
        If Clipped.Success Then
            ' Example: 03/7/2021 gives MM'/'d'/'yyyy. Digits keeps zero padding and Literally
            ' keeps the separator as written.
            Declared = Digits(Clipped.Groups(1).Value, "M") &
                Literally(Clipped.Groups(2).Value) & Digits(Clipped.Groups(3).Value, "d") &
                Literally(Clipped.Groups(2).Value) & "yyyy"
        Else
            Clipped = YearFirstDay.Match(Spelled)
            If Clipped.Success Then
                Declared = "yyyy" & Literally(Clipped.Groups(2).Value) &
                    Digits(Clipped.Groups(3).Value, "M") & Literally(Clipped.Groups(2).Value) &
                    Digits(Clipped.Groups(4).Value, "d")
            Else
                Clipped = NamedDay.Match(Spelled)
                If Clipped.Success Then
                    ' Three letters give the abbreviated month name; four to nine letters give the
                    ' full name.
                    Declared = If(Clipped.Groups(1).Value.Length = 3, "MMM", "MMMM") & " d, yyyy"
                End If
            End If
        End If

        ' Kept only when the declared shape says exactly this day.
        Dim Exact As Date
        ' Re-reading just the matched date part with the declared shape must succeed and give the
        ' same day. Otherwise Shape and Clock stay empty and SetDate falls back to a # literal.
        ' Clock keeps the rest, such as " 10:00 AM", with its leading space.
        If Declared IsNot Nothing AndAlso
           Date.TryParseExact(Clipped.Value, Declared, CultureInfo.InvariantCulture, DateTimeStyles.None, Exact) AndAlso
           Exact.Date = Day.Date Then
            Shape = Declared
            Clock = Spelled.Substring(Clipped.Length)
        End If
        Return Day
    End Function

    Private Shared Function Digits(Written As String, Letter As String) As String
        ' Two or more written digits mean a padded field: 03 gives MM and 3 gives M.
        Return If(Written.Length >= 2, Letter & Letter, Letter)
    End Function

    Private Shared Function Literally(Separator As String) As String
        ' Quoted so the separator is copied as written; unquoted, "/" would be the culture's date
        ' separator.
        Return "'" & Separator & "'"
    End Function

    ''' <summary>
    ''' Positions are indexes into Head. StyleStart stays -1 when no plain style element was found.
    ''' For a self-closed block, InnerStart, InnerEnd and CloseEnd are all the same point.
    ''' </summary>
    Private NotInheritable Class HeadBlock
        Public Open As Match
        Public SelfClosed As Boolean
        Public InnerStart As Integer
        Public InnerEnd As Integer
        Public CloseEnd As Integer
        Public StyleStart As Integer = -1
        Public StyleEnd As Integer
        Public CssStart As Integer
        Public CssLength As Integer
    End Class

    ' The CustomPageHead content block after the script, with the position of
    ' its first plain style element.  Nothing when there is no such block.
    Private Function HeadBlockOf() As HeadBlock
        ' The search starts after the server script when that script is complete, else from the
        ' start of Head. The block is looked for only in Head, so it must come before MainContent.
        Dim ScriptStart As Integer = 0
        Dim Script = ScriptOpen.Match(Head)
        If Script.Success Then
            Dim ScriptEnd = ScriptClose.Match(Head, Script.Index + Script.Length)
            If ScriptEnd.Success Then ScriptStart = ScriptEnd.Index + ScriptEnd.Length
        End If

        Dim Open = HeadOpen.Match(Head, ScriptStart)
        If Not Open.Success Then Return Nothing
        Dim One As New HeadBlock With {.Open = Open,
                                       .SelfClosed = Open.Value.EndsWith("/>"),
                                       .InnerStart = Open.Index + Open.Length}
        If One.SelfClosed Then
            One.InnerEnd = One.InnerStart
            One.CloseEnd = One.InnerStart
            Return One
        End If

        ' The first closing tag after the opening one ends the block; without one the block is
        ' treated as absent.
        Dim Closed = Head.IndexOf(ContentClose, One.InnerStart, StringComparison.OrdinalIgnoreCase)
        If Closed < 0 Then Return Nothing
        One.InnerEnd = Closed
        One.CloseEnd = Closed + ContentClose.Length

        ' The first plain style element in the block's inside wins. Match indexes are relative to
        ' that substring, so InnerStart is added back.
        For Each Element As Match In HeadPieces.Matches(Head.Substring(One.InnerStart, One.InnerEnd - One.InnerStart))
            If Element.Groups("css").Success AndAlso
               PlainAttributes.IsMatch(Element.Groups("attrs").Value) Then
                One.StyleStart = One.InnerStart + Element.Index
                One.StyleEnd = One.InnerStart + Element.Index + Element.Length
                One.CssStart = One.InnerStart + Element.Groups("css").Index
                One.CssLength = Element.Groups("css").Length
                Exit For
            End If
        Next
        Return One
    End Function

    ' The normalized CSS text of the head block's style element; the empty
    ' text when there is no style element (or no head block at all).
    Public Function HeadStyle() As String
        Dim One = HeadBlockOf()
        If One Is Nothing OrElse One.StyleStart < 0 Then Return ""
        Dim Common As String = Nothing
        ' Tidied removes the shared indentation, so the result has LF line ends and starts at
        ' column zero.
        Return Tidied(Head.Substring(One.CssStart, One.CssLength), Common)
    End Function

    ' CSS with leading blank lines and trailing spacing removed and the
    ' indentation all lines share taken off; Common receives that indentation.
    Private Shared Function Tidied(Raw As String, ByRef Common As String) As String
        Common = ""
        ' Whole blank lines at the start are removed, but the first content line keeps its own
        ' indentation, so it still counts toward the shared prefix.
        Dim Cleaned = Regex.Replace(Raw.Replace(vbCrLf, vbLf), "\A(?:[ \t]*\n)+", "").TrimEnd()
        If Cleaned = "" Then Return ""
        Dim Rows = Cleaned.Split(vbLf(0))
        Dim Prefix As String = Nothing
        ' The prefix is the longest run of identical leading characters over non-blank lines. Tabs
        ' and spaces that differ shorten it. Example: "\t\tbody {", "\t\t\tcolor: red;", "\t\t}"
        ' share "\t\t" and come out as "body {", "\tcolor: red;", "}".
        For Each Row In Rows
            If Row.Trim() <> "" Then
                Dim Lead = Row.Substring(0, Row.Length - Row.TrimStart().Length)
                If Prefix Is Nothing Then
                    Prefix = Lead
                Else
                    Dim Same = 0
                    Do While Same < Prefix.Length AndAlso Same < Lead.Length AndAlso Prefix(Same) = Lead(Same) : Same += 1 : Loop
                    Prefix = Prefix.Substring(0, Same)
                End If
            End If
        Next
        Dim Margin = If(Prefix, "")
        Common = Margin
        ' Blank rows become empty, so no trailing spaces survive.
        Return String.Join(vbLf, Rows.Select(Function(One) If(One.Trim() = "", "", One.Substring(Margin.Length))))
    End Function

    ' The spacing before position At on its line; the empty text when the line
    ' holds anything else before it.
    Private Shared Function LineIndent(Text As String, At As Integer) As String
        ' Example: in "x\n\t\t<asp" with At on "<" the result is "\t\t"; in "x <asp" it is the
        ' empty text.
        Dim Start = If(At <= 0, 0, Text.LastIndexOf(vbLf(0), At - 1) + 1)
        Dim Indent = Text.Substring(Start, At - Start)
        If Indent.Trim() <> "" Then Return ""
        Return Indent
    End Function

    ' The page with the head block's style set to the given CSS: the style
    ' element is replaced, added or removed, and a head block is created when
    ' there is none.
    Public Function WithHeadStyle(Css As String) As AspxPage
        Dim One = HeadBlockOf()
        ' Both sides are tidied and compared without leading whitespace, so a change of
        ' indentation alone leaves the page untouched and returns it as is.
        Dim NewCss As String = Tidied(If(Css, ""), Nothing)
        Dim Present As String = If(One Is Nothing OrElse One.StyleStart < 0, "",
            Tidied(Head.Substring(One.CssStart, One.CssLength), Nothing))
        If NewCss.TrimStart() = Present.TrimStart() Then Return Me

        Dim NewHead As String
        ' Reached only when a style element exists, because an empty request against no style is
        ' equal to Present and returned above.
        If NewCss = "" Then
            NewHead = HeadWithoutStyle(One)
        ElseIf One Is Nothing Then
            NewHead = HeadWithNewBlock(NewCss)
            ' No MainContent tag after the script in Head means there is nowhere to put the block,
            ' so the page is unchanged.
            If NewHead Is Nothing Then Return Me
        ElseIf One.StyleStart >= 0 Then
            NewHead = HeadWithStyleText(One, NewCss)
        ElseIf One.SelfClosed Then
            ' A self-closed head block is opened up to hold the style element.
            Dim Indent = LineIndent(Head, One.Open.Index)
            ' "/>" becomes ">". The style goes one tab deeper than the tag's line, and a closing
            ' tag is added at that line's indentation.
            Dim OpenText = Regex.Replace(One.Open.Value, "\s*/>$", ">")
            Dim OpenedBlock = OpenText & Newline & Indent & vbTab &
                StyleElementText(NewCss, Indent & vbTab) & Newline & Indent & ContentClose
            NewHead = Head.Substring(0, One.Open.Index) & OpenedBlock &
                Head.Substring(One.CloseEnd)
        Else
            NewHead = HeadWithStyleAdded(One, NewCss)
        End If
        Return New AspxPage(NewHead, Body, Tail, Newline, Preamble)
    End Function

    ' A new head block holding the style, placed just before the MainContent block.
    Private Function HeadWithNewBlock(Css As String) As String
        Dim ScriptStart As Integer = 0
        Dim Script = ScriptOpen.Match(Head)
        If Script.Success Then
            Dim ScriptEnd = ScriptClose.Match(Head, Script.Index + Script.Length)
            If ScriptEnd.Success Then ScriptStart = ScriptEnd.Index + ScriptEnd.Length
        End If
        Dim One = ContentOpen.Match(Head, ScriptStart)
        If Not One.Success Then Return Nothing

        ' The insert point backs up over the MainContent tag's indentation, so the new block
        ' starts at column zero. MainContent keeps its indentation after the blank line that ends
        ' the block.
        Dim Start = One.Index - LineIndent(Head, One.Index).Length
        Dim NewBlock = "<asp:Content ContentPlaceHolderID=""CustomPageHead"" runat=""server"">" & Newline &
            vbTab & StyleElementText(Css, vbTab) & Newline &
            ContentClose & Newline & Newline
        Return Head.Substring(0, Start) & NewBlock & Head.Substring(Start)
    End Function

    ' A new style element at the start of an existing head block.
    Private Function HeadWithStyleAdded(Block As HeadBlock, Css As String) As String
        Dim Inner = Head.Substring(Block.InnerStart, Block.InnerEnd - Block.InnerStart)
        Dim PropertyBeforeIndent = LineIndent(Head, Block.Open.Index) & vbTab
        ' A block holding only whitespace has that whitespace replaced, so its closing tag follows
        ' the style right after a line break, at column zero.
        If Inner.Trim() = "" Then
            Return Head.Substring(0, Block.InnerStart) & Newline &
                PropertyBeforeIndent & StyleElementText(Css, PropertyBeforeIndent) &
                Newline & Head.Substring(Block.InnerEnd)
        End If

        ' FirstContent is the first non-space character inside the block. LastIndexOf gives -1 on
        ' the first line, and the +1 turns that into position zero.
        Dim FirstContent = Block.InnerStart + (Inner.Length - Inner.TrimStart().Length)
        Dim LineStart = Head.LastIndexOf(ControlChars.Lf, FirstContent - 1) + 1
        Dim PropertyLineIndent = Head.Substring(LineStart, FirstContent - LineStart)
        If PropertyLineIndent.Trim() = "" Then
            ' The first content starts its own line: the style takes its indentation.
            Return Head.Substring(0, FirstContent) & StyleElementText(Css, PropertyLineIndent) &
                Newline & Newline & PropertyLineIndent & Head.Substring(FirstContent)
        End If

        ' The first content shares the opening tag's line, so the style starts a new line one tab
        ' deeper than the tag. A blank line follows, then the old content at that indentation.
        Return Head.Substring(0, FirstContent) & Newline &
            PropertyBeforeIndent & StyleElementText(Css, PropertyBeforeIndent) &
            Newline & Newline & PropertyBeforeIndent & Head.Substring(FirstContent)
    End Function

    Private Function StyleElementText(Css As String, Indent As String) As String
        ' The opening tag gets no indentation because callers place it. Each CSS line gets Indent
        ' plus a tab and blank lines stay empty. Example: "a{}\nb{}" with Indent "\t" gives
        ' <style>, "\t\ta{}", "\t\tb{}", "\t</style>".
        Dim NewString = New StringBuilder("<style>")
        NewString.Append(Newline)
        For Each One In Css.Split(vbLf(0))
            If One <> "" Then NewString.Append(Indent).Append(vbTab).Append(One)
            NewString.Append(Newline)
        Next
        NewString.Append(Indent).Append("</style>")
        Return NewString.ToString()
    End Function

    ' The existing style element's CSS replaced, keeping its indentation and
    ' surrounding line breaks.
    Private Function HeadWithStyleText(Block As HeadBlock, Css As String) As String
        Dim RawCss = Head.Substring(Block.CssStart, Block.CssLength)
        Dim StyleLineIndent = LineIndent(Head, Block.StyleStart)
        Dim Common As String = ""
        ' New lines reuse the indentation the present CSS shares. When the element is empty, they
        ' use the style tag's indentation plus a tab.
        If Tidied(RawCss, Common) = "" Then Common = StyleLineIndent & vbTab
        Dim LeadBreak = Regex.Match(RawCss, "\A[ \t]*\r?\n")
        Dim TrailBreak = Regex.Match(RawCss, "\r?\n[ \t]*\z")
        Dim NewCss = String.Join(Newline, Css.Split(vbLf(0)).Select(Function(One) If(One = "", "", Common & One)))
        Dim Replaced As String
        If RawCss.Trim() = "" Then
            Replaced = Newline & NewCss & Newline & StyleLineIndent
        ElseIf LeadBreak.Success AndAlso TrailBreak.Success AndAlso TrailBreak.Index >= LeadBreak.Length Then
            Replaced = LeadBreak.Value & NewCss & TrailBreak.Value
        ElseIf Css.Contains(vbLf) Then
            Replaced = Newline & String.Join(Newline, Css.Split(vbLf(0)).Select(Function(One) If(One = "", "", StyleLineIndent & vbTab & One))) &
                Newline & StyleLineIndent
        Else
            Replaced = Css
        End If
        Return Head.Substring(0, Block.CssStart) & Replaced & Head.Substring(Block.CssStart + Block.CssLength)
    End Function

    ' The style element removed with the line it stands on alone and one blank
    ' line after it; a head block left empty becomes self-closed.
    Private Function HeadWithoutStyle(Block As HeadBlock) As String
        Dim Placed = Block.StyleStart
        Dim Reached = Block.StyleEnd
        ' The style counts as standing alone only if nothing but whitespace precedes it on its
        ' line and nothing but spaces or tabs follow before a line end or the block's end.
        Dim Line = If(Placed <= 0, 0, Head.LastIndexOf(ControlChars.Lf, Placed - 1) + 1)
        Dim StartsLine = Head.Substring(Line, Placed - Line).Trim() = ""
        Dim PastSpaces = Reached
        Do While PastSpaces < Block.InnerEnd AndAlso (Head(PastSpaces) = " "c OrElse Head(PastSpaces) = vbTab(0)) : PastSpaces += 1 : Loop
        Dim EndsLine = PastSpaces >= Block.InnerEnd OrElse Head(PastSpaces) = ControlChars.Lf OrElse Head(PastSpaces) = ControlChars.Cr
        If StartsLine AndAlso EndsLine Then
            ' Removal widens to the whole line and its CR/LF, then to one following line that
            ' holds only spacing, so no double blank line is left.
            Placed = Line
            Reached = PastSpaces
            If Reached < Block.InnerEnd AndAlso Head(Reached) = ControlChars.Cr Then Reached += 1
            If Reached < Block.InnerEnd AndAlso Head(Reached) = ControlChars.Lf Then Reached += 1
            Dim PastBlank = Reached
            Do While PastBlank < Block.InnerEnd AndAlso (Head(PastBlank) = " "c OrElse Head(PastBlank) = vbTab(0)) : PastBlank += 1 : Loop
            If PastBlank < Block.InnerEnd AndAlso (Head(PastBlank) = ControlChars.Cr OrElse Head(PastBlank) = ControlChars.Lf) Then
                If Head(PastBlank) = ControlChars.Cr Then PastBlank += 1
                If PastBlank < Block.InnerEnd AndAlso Head(PastBlank) = ControlChars.Lf Then PastBlank += 1
                Reached = PastBlank
            End If
        End If

        Dim Interior = Head.Substring(Block.InnerStart, Placed - Block.InnerStart) & Head.Substring(Reached, Block.InnerEnd - Reached)
        If Interior.Trim() = "" Then
            ' Example: <asp:Content ContentPlaceHolderID="CustomPageHead" runat="server"> becomes
            ' the same tag ending in " />", and the closing tag is dropped.
            Dim SelfClosing = Regex.Replace(Block.Open.Value, "\s*>$", " />")
            Return Head.Substring(0, Block.Open.Index) & SelfClosing & Head.Substring(Block.CloseEnd)
        End If

        Return Head.Substring(0, Placed) & Head.Substring(Reached)
    End Function

    ' Replaces each <% ... %> server block with a numbered token (a comment
    ' outside tags, a brace token inside them) and collects the blocks in Codes.
    Public Shared Function Shielded(Html As String, Codes As List(Of String)) As String
        ' Example: <a href="<%= Url %>">x</a><% Call() %> gives a brace token 0 inside the tag and
        ' a comment token 1 after it. Indexes continue from Codes.Count, so one list can serve
        ' several calls. An unclosed <% takes the rest of the text.
        Dim NewString = New StringBuilder(Html.Length)
        ' Open is True while the scan is inside a tag. Quote holds the quote character of the
        ' attribute value being read, or NullChar.
        Dim Open As Boolean = False
        Dim Quote As Char = ControlChars.NullChar
        Dim Start = 0
        Do While Start < Html.Length
            Dim One = Html(Start)
            ' Tested before the quote tracking, so a server block inside a quoted attribute value
            ' is shielded too.
            If One = "<"c AndAlso Start + 1 < Html.Length AndAlso Html(Start + 1) = "%"c Then
                Dim Ended = Html.IndexOf("%>", Start + 2, StringComparison.Ordinal)
                If Ended < 0 Then Ended = Html.Length - 2
                Codes.Add(Html.Substring(Start, Ended + 2 - Start))
                NewString.Append(If(Open, "{dm-server:", "<!--dm-server:")).Append(Codes.Count - 1).Append(If(Open, "}", "-->"))
                Start = Ended + 2
            ElseIf Not Open AndAlso One = "<"c AndAlso Html.Length > Start + 3 AndAlso Html.Substring(Start, 4) = "<!--" Then
                Dim CommentEnd = Html.IndexOf("-->", Start + 4, StringComparison.Ordinal)
                If CommentEnd < 0 Then CommentEnd = Html.Length - 3
                NewString.Append(Html, Start, CommentEnd + 3 - Start)
                Start = CommentEnd + 3
            Else
                If Open Then
                    If Quote <> ControlChars.NullChar Then
                        If One = Quote Then Quote = ControlChars.NullChar
                    ElseIf One = """"c OrElse One = "'"c Then
                        Quote = One
                    ElseIf One = ">"c Then
                        Open = False
                    End If

                ElseIf One = "<"c AndAlso Start + 1 < Html.Length Then
                    ' Only "<" followed by a letter or "/" opens a tag, so "< " or "<!" stays
                    ' plain text.
                    If Char.IsLetter(Html(Start + 1)) OrElse Html(Start + 1) = "/"c Then Open = True
                End If

                NewString.Append(One)
                Start += 1
            End If
        Loop
        Return NewString.ToString()
    End Function

    Public Shared Function Unshielded(Html As String, Codes As IList(Of String)) As String
        Dim Replacement As New MatchEvaluator(
            Function(Found As Match) As String
                Dim Index As Integer
                If Integer.TryParse(Found.Groups(1).Value, Index) AndAlso Index >= 0 AndAlso Index < Codes.Count Then Return Codes(Index)
                Return Found.Value
            End Function)
        ' Comment tokens are replaced first, then brace tokens. A token whose index lies outside
        ' Codes is left as written.
        Return AttributeToken.Replace(CommentToken.Replace(Html, Replacement), Replacement)
    End Function

    Public Shared Function Chunks(Html As String) As List(Of Chunk)
        Dim NewList As New List(Of Chunk)
        Dim Start = 0
        Do While Start < Html.Length
            ' Four kinds of chunk: a whitespace run, a comment, an element from its opening tag
            ' through its matching close, and text up to the next "<". A comment counts as a
            ' block, so each shielded server block outside tags becomes a block of its own.
            If Char.IsWhiteSpace(Html(Start)) Then
                Dim BlankEnd = Start
                Do While BlankEnd < Html.Length AndAlso Char.IsWhiteSpace(Html(BlankEnd)) : BlankEnd += 1 : Loop
                NewList.Add(New Chunk With {.Text = Html.Substring(Start, BlankEnd - Start), .IsBlank = True})
                Start = BlankEnd
            ElseIf String.CompareOrdinal(Html, Start, "<!--", 0, 4) = 0 Then
                Dim CommentEnd = Html.IndexOf("-->", Start + 4, StringComparison.Ordinal)
                ' An unclosed comment or element makes the whole result Nothing, so Pieces, Blocks
                ' and Merge fall back rather than cutting wrongly.
                If CommentEnd < 0 Then Return Nothing
                NewList.Add(New Chunk With {.Text = Html.Substring(Start, CommentEnd + 3 - Start), .IsBlock = True})
                Start = CommentEnd + 3
            Else
                Dim Tag = TagStart.Match(Html, Start)
                If Tag.Success AndAlso Tag.Index = Start AndAlso
                   Tag.Groups(1).Value = "" Then
                    Dim Name = Tag.Groups(2).Value
                    Dim Ended = ElementEnd(Html, Start, Name)
                    If Ended < 0 Then Return Nothing
                    NewList.Add(New Chunk With {.Text = Html.Substring(Start, Ended - Start),
                                                .IsBlock = BlockTags.Contains(Name),
                                                .IsMedia = MediaTags.Contains(Name)})
                    Start = Ended
                Else
                    ' A stray closing tag lands here and becomes text, since the search for the
                    ' next "<" starts one character on.
                    Dim TextEnd = Html.IndexOf("<"c, Start + 1)
                    If TextEnd < 0 Then TextEnd = Html.Length
                    NewList.Add(New Chunk With {.Text = Html.Substring(Start, TextEnd - Start)})
                    Start = TextEnd
                End If
            End If
        Loop
        Return NewList
    End Function

    Private Shared Function ElementEnd(Html As String, Start As Integer, Name As String) As Integer
        Dim Tagged = TagEnd(Html, Start)
        If Tagged < 0 Then Return -1
        ' A void element, or one self-closed (<br />), ends right here.
        If VoidTags.Contains(Name) OrElse Html(Tagged - 2) = "/"c Then Return Tagged
        ' Only tags with this element's name change the depth; others are skipped whole using
        ' TagEnd. Example: <div><div></div></div> goes 1, 2, 1, 0 and ends after the last tag.
        Dim Level = 1
        Dim At = Tagged
        Do While At < Html.Length
            Dim Tag = TagStart.Match(Html, At)
            If Not Tag.Success Then Return -1
            ' A tag matching the name inside a comment is not a tag.
            Dim CommentAt = Html.IndexOf("<!--", At, StringComparison.Ordinal)
            If CommentAt >= 0 AndAlso CommentAt < Tag.Index Then
                Dim CommentEnd = Html.IndexOf("-->", CommentAt + 4, StringComparison.Ordinal)
                If CommentEnd < 0 Then Return -1
                At = CommentEnd + 3
            Else
                Dim Ended = TagEnd(Html, Tag.Index)
                If Ended < 0 Then Return -1
                If String.Equals(Tag.Groups(2).Value, Name, StringComparison.OrdinalIgnoreCase) Then
                    If Tag.Groups(1).Value = "/" Then
                        Level -= 1
                        If Level = 0 Then Return Ended
                    ElseIf Html(Ended - 2) <> "/"c Then
                        Level += 1
                    End If
                End If
                At = Ended
            End If
        Loop
        Return -1
    End Function

    Private Shared Function TagEnd(Html As String, Start As Integer) As Integer
        Dim Quote As Char = ControlChars.NullChar
        ' Returns the position after ">", ignoring any ">" inside quoted attribute values; in <a
        ' title="x>y"> that is after the final ">".
        For At = Start + 1 To Html.Length - 1
            Dim One = Html(At)
            If Quote <> ControlChars.NullChar Then
                If One = Quote Then Quote = ControlChars.NullChar
            ElseIf One = """"c OrElse One = "'"c Then
                Quote = One
            ElseIf One = ">"c Then
                Return At + 1
            End If
        Next
        Return -1
    End Function

    Public Shared Function Pieces(Html As String, ByRef Lead As String) As List(Of Piece)
        Dim One = Chunks(Html)
        If One Is Nothing Then Return Nothing
        Dim NewList As New List(Of Piece)
        Dim Current As Piece = Nothing
        ' Whitespace before the first piece goes to Lead; later whitespace becomes the Trailing of
        ' the piece before it. Example: "\n\t<p>a</p>\n\tHello <b>x</b>\n" gives Lead "\n\t", then
        ' <p>a</p> with Trailing "\n\t", then Hello <b>x</b> with Trailing "\n".
        Lead = ""
        For Each Item In One
            If Item.IsBlank Then
                If Current IsNot Nothing Then
                    Current.Trailing &= Item.Text
                ElseIf NewList.Count = 0 Then
                    Lead &= Item.Text
                Else
                    NewList(NewList.Count - 1).Trailing &= Item.Text
                End If
            ElseIf Item.IsBlock Then
                If Current IsNot Nothing Then NewList.Add(Current)
                Current = Nothing
                NewList.Add(New Piece With {.Text = Item.Text})
            ElseIf Item.IsMedia AndAlso Current Is Nothing AndAlso StandsAlone(One, Item) Then
                NewList.Add(New Piece With {.Text = Item.Text})
            ElseIf Current Is Nothing Then
                Current = New Piece With {.Text = Item.Text}
            Else
                ' Whitespace between inline chunks was parked in Trailing and is moved into Text
                ' here, so a run keeps its inner spacing.
                Current.Text &= Current.Trailing & Item.Text
                Current.Trailing = ""
            End If
        Next
        If Current IsNot Nothing Then NewList.Add(Current)
        Return NewList
    End Function

    ' A media element followed by nothing but spacing, a block or more media
    ' is a block of its own.
    Private Shared Function StandsAlone(Cut As List(Of Chunk), One As Chunk) As Boolean
        ' IndexOf finds this exact chunk object. Example: <img> followed by a line break and <p>
        ' stands alone; <img> followed by a caption does not; media at the end stands alone.
        Dim [Continue] = Cut.IndexOf(One) + 1
        Do While [Continue] < Cut.Count
            If Cut([Continue]).IsBlank Then
                [Continue] += 1
            ElseIf Cut([Continue]).IsBlock OrElse Cut([Continue]).IsMedia Then
                Return True
            Else
                Return False
            End If
        Loop
        Return True
    End Function

    Public Shared Function Blocks(EditorBody As String) As List(Of String)
        Dim Lead As String = ""
        Dim Former = Pieces(EditorBody, Lead)
        If Former Is Nothing Then Return Nothing
        ' Merge expects its Before list to match this list for the same Original, and checks only
        ' that the counts agree.
        Return Former.Select(Function(One) One.Text).ToList()
    End Function

    ' Writes the edited blocks back into the original body: blocks left
    ' unchanged keep their original text and spacing, moved blocks keep their
    ' original text, and new blocks are indented to fit.
    Public Shared Function Merge(Original As String, Before As IList(Of String), After As IList(Of String),
                                 Codes As IList(Of String), Newline As String) As String
        Dim Lead As String = ""
        ' When Before is missing, the body will not chunk, or the piece count differs from Before,
        ' the whole body is rebuilt by Whole from After.
        Dim Former = If(Before Is Nothing, Nothing, Pieces(Original, Lead))
        If Former Is Nothing OrElse Former.Count <> Before.Count Then
            Return Unshielded(Whole(Original, After, Newline), Codes)
        End If

        Dim BeforeCount = Before.Count
        Dim AfterCount = After.Count
        ' Common(i, j) is the length of the longest common subsequence of Before from i and After
        ' from j. The extra last row and column stay zero, so the +1 reads never go out of range.
        Dim Common = New Integer(BeforeCount, AfterCount) {}
        For BeforeAt = BeforeCount - 1 To 0 Step -1
            For AfterAt = AfterCount - 1 To 0 Step -1
                Common(BeforeAt, AfterAt) = If(Before(BeforeAt) = After(AfterAt),
                    Common(BeforeAt + 1, AfterAt + 1) + 1,
                    Math.Max(Common(BeforeAt + 1, AfterAt), Common(BeforeAt, AfterAt + 1)))
            Next
        Next
        Dim AtRest As New Dictionary(Of String, Queue(Of Integer))
        Dim Match(BeforeCount) As Boolean
        Dim BeforeIndexMatch = 0, AfterIndexMatch = 0
        ' The same walk as the writing loop below marks which Before blocks stay in place. The
        ' others are queued by text, first in first out, so an After block equal to one of them
        ' reuses its original text in turn.
        Do While BeforeIndexMatch < BeforeCount AndAlso AfterIndexMatch < AfterCount
            If Before(BeforeIndexMatch) = After(AfterIndexMatch) Then
                Match(BeforeIndexMatch) = True
                BeforeIndexMatch += 1
                AfterIndexMatch += 1
            ElseIf Common(BeforeIndexMatch + 1, AfterIndexMatch) >= Common(BeforeIndexMatch, AfterIndexMatch + 1) Then
                BeforeIndexMatch += 1
            Else
                AfterIndexMatch += 1
            End If
        Loop
        For At = 0 To BeforeCount - 1
            If Not Match(At) Then
                If Not AtRest.ContainsKey(Before(At)) Then AtRest(Before(At)) = New Queue(Of Integer)
                AtRest(Before(At)).Enqueue(At)
            End If
        Next

        Dim NewString = New StringBuilder()
        NewString.Append(Lead)
        ' BlockEnd is the spacing written after each new or moved block. It starts as the first
        ' piece's Trailing, then follows the Trailing of the Before block most recently kept or
        ' skipped.
        Dim BlockEnd As String = If(Former.Count > 0, Former(0).Trailing, Newline)
        Dim Indent = IndentOf(Lead)
        Dim BeforeIndex As Integer = 0, AfterIndex As Integer = 0
        Do While BeforeIndex < BeforeCount OrElse AfterIndex < AfterCount
            If BeforeIndex < BeforeCount AndAlso AfterIndex < AfterCount AndAlso
               Before(BeforeIndex) = After(AfterIndex) Then
                NewString.Append(Former(BeforeIndex).Text).Append(Former(BeforeIndex).Trailing)
                BlockEnd = Former(BeforeIndex).Trailing : Indent = IndentOf(BlockEnd)
                BeforeIndex += 1
                AfterIndex += 1
            Else
                If BeforeIndex < BeforeCount AndAlso
                   (AfterIndex >= AfterCount OrElse Common(BeforeIndex + 1, AfterIndex) >= Common(BeforeIndex, AfterIndex + 1)) Then
                    BlockEnd = Former(BeforeIndex).Trailing : BeforeIndex += 1 : Continue Do
                End If
                Dim Waiting As Queue(Of Integer) = Nothing
                If AtRest.TryGetValue(After(AfterIndex), Waiting) AndAlso Waiting.Count > 0 Then
                    NewString.Append(Former(Waiting.Dequeue()).Text).Append(BlockEnd)
                Else
                    ' A block with no original is given the page's line ends and indented to match
                    ' the line after the last written spacing; IndentOf("\r\n\r\n\t") is "\t".
                    NewString.Append(Indented(After(AfterIndex).Replace(vbLf, Newline), Indent)).Append(BlockEnd)
                End If
                Indent = IndentOf(BlockEnd)
                AfterIndex += 1
            End If
        Loop

        If BeforeCount > 0 Then
            ' Trailing spacing is trimmed and the original last piece's Trailing is put back, so
            ' the body ends before its closing tag exactly as it did.
            Dim Head = NewString.ToString().TrimEnd()
            NewString.Length = 0
            NewString.Append(Head).Append(Former(BeforeCount - 1).Trailing)
        End If
        Return Unshielded(NewString.ToString(), Codes)
    End Function

    Private Shared Function Whole(Original As String, After As IList(Of String), Newline As String) As String
        Dim Lead As String = ""
        Dim Former = Pieces(Original, Lead)
        ' Follow ends the rebuilt body with the original's final spacing. If the original cannot
        ' be cut, Lead becomes two line breaks and a tab. Example: Lead "\r\n\t" with Trailing
        ' "\r\n" and blocks <p>a</p>, <p>b</p> gives "\r\n\t<p>a</p>\r\n\r\n\t<p>b</p>\r\n".
        Dim Follow = If(Former IsNot Nothing AndAlso Former.Count > 0, Former(Former.Count - 1).Trailing, Newline)
        If Former Is Nothing Then Lead = Newline & Newline & vbTab
        Dim Indent = IndentOf(Lead)
        Dim NewString As New StringBuilder(Lead)
        For Index = 0 To After.Count - 1
            NewString.Append(Indented(After(Index).Replace(vbLf, Newline), Indent))
            NewString.Append(If(Index = After.Count - 1, Follow, Newline & Newline & Indent))
        Next
        Return NewString.ToString()
    End Function

    Private Shared Function IndentOf(Spacing As String) As String
        ' The text after the last line feed, such as "\t\t" from "\r\n\t\t"; spacing with no line
        ' feed gives the empty text.
        Dim Newlined = Spacing.LastIndexOf(ControlChars.Lf)
        Return If(Newlined >= 0, Spacing.Substring(Newlined + 1), "")
    End Function

    ' Indents every line after the first that is not blank or already indented,
    ' then, unless the block holds preformatted content, wraps lines wider than
    ' SourceWidth at a space outside tags, joining the remainder into the next
    ' indented line.
    Private Shared Function Indented(Block As String, Indent As String) As String
        ' With no indentation, the block is returned as is, neither indented nor wrapped.
        If Indent = "" Then Return Block
        Dim Newline = If(Block.Contains(vbCrLf), vbCrLf, vbLf)
        Dim Lines = Block.Replace(vbCrLf, vbLf).Split(vbLf(0)).ToList()
        ' BodyLine marks the lines this method indented itself; only those may take wrapped text
        ' on their front.
        Dim BodyLine As New List(Of Boolean) From {False}
        For Index = 1 To Lines.Count - 1
            Dim One = Lines(Index)
            If One.Trim() = "" OrElse One.StartsWith(Indent, StringComparison.Ordinal) Then
                BodyLine.Add(False)
            Else
                Lines(Index) = Indent & One
                BodyLine.Add(True)
            End If
        Next

        If Not Regex.IsMatch(Block, "<(pre|textarea|script|style)\b", RegexOptions.IgnoreCase) Then
            Dim At As Integer = 0
            Do While At < Lines.Count
                ' The first line is written after the Indent the caller already placed, so that
                ' indent counts toward its width. Later lines carry the Indent in their own text.
                Dim HangingIndent = If(At = 0, Columns(Indent), 0)
                Dim Break = If(HangingIndent + Columns(Lines(At)) > SourceWidth,
                               BreakAt(Lines(At), HangingIndent), -1)
                ' The text after the break moves to the next line: into it when this method
                ' indented that line, else onto a new line. Moved text is checked again on the
                ' next pass, so one long line can wrap several times.
                If Break >= 0 Then
                    Dim Tail = Lines(At).Substring(Break + 1).TrimStart()
                    Lines(At) = Lines(At).Substring(0, Break).TrimEnd()
                    If Tail <> "" Then
                        If At + 1 < Lines.Count AndAlso BodyLine(At + 1) Then
                            Lines(At + 1) = Indent & Tail & " " & Lines(At + 1).TrimStart()
                        Else
                            Lines.Insert(At + 1, Indent & Tail)
                            BodyLine.Insert(At + 1, True)
                        End If
                    End If
                End If
                At += 1
            Loop
        End If
        Return String.Join(Newline, Lines)
    End Function

    Private Shared Function Columns(Text As String) As Integer
        Dim Column As Integer = 0
        For Each One In Text
            ' A tab always counts four columns, wherever it sits; "\t\tab" is 10.
            Column += If(One = vbTab(0), 4, 1)
        Next
        Return Column
    End Function

    ' The last space outside a tag, after the line's indentation, at which the
    ' line still fits SourceWidth (counting a tab as four columns from Start);
    ' -1 when there is none.
    Private Shared Function BreakAt(Line As String, Start As Integer) As Integer
        Dim IndentEnd = 0
        Do While IndentEnd < Line.Length AndAlso (Line(IndentEnd) = " "c OrElse Line(IndentEnd) = vbTab(0)) : IndentEnd += 1 : Loop
        ' Spaces inside a tag or in the leading indentation are never break points. Example:
        ' starting at column 4, with spaces at positions 60 and 78, position 78 is at column 82,
        ' so the break is at 60. When even the first usable space is past the limit, the result is
        ' -1 and the line stays long.
        Dim Broken = -1, Column = Start, InTag = False
        For At = 0 To Line.Length - 1
            Dim One = Line(At)
            If One = "<"c Then InTag = True
            If One = ">"c Then InTag = False
            If One = " "c AndAlso Not InTag AndAlso At > IndentEnd Then
                If Column > SourceWidth Then Exit For
                Broken = At
            End If
            Column += If(One = vbTab(0), 4, 1)
        Next
        Return Broken
    End Function

    ''' <summary>
    ''' IsBlank marks a whitespace run. IsBlock marks a comment or a block element. IsMedia marks a
    ''' media element. With none set, the chunk is inline text or an inline element.
    ''' </summary>
    Public Class Chunk
        Public Text As String
        Public IsBlock As Boolean
        Public IsBlank As Boolean
        Public IsMedia As Boolean
    End Class

    ''' <summary>
    ''' Text is the piece's own markup; Trailing is the whitespace that follows it before the next
    ''' piece.
    ''' </summary>
    Public Class Piece
        Public Text As String = ""
        Public Trailing As String = ""
    End Class

End Class
