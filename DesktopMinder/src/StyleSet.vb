Imports System.Text.RegularExpressions

''' <summary>
''' Everything the Format tab names, groups and describes: the groups,
''' the styles in each, and the help each of them gives.
''' </summary>
''' <remarks>
''' In HTML a style of words is the words' own tag, so each word-level
''' choice here is a tag, and a style of a block is the tag the block is
''' wrapped in.
''' </remarks>
Friend NotInheritable Class StyleSet

    '''<summary>
    '''What the page is as a whole, its font, its color and its
    '''background.
    '''</summary>
    Friend Const GroupPage As String = "Page"
    Friend Const GroupHeadings As String = "Headings"
    Friend Const GroupText As String = "Text"
    Friend Const GroupWords As String = "Words"
    Friend Const GroupPictures As String = "Pictures and lines"
    Friend Const GroupLists As String = "Lists"
    Friend Const GroupTables As String = "Tables"
    Friend Const GroupLayout As String = "Layout"
    Friend Const GroupOther As String = "Other on this page"

    '''<summary>
    '''Every group, in order, first to last. Other on this page holds the
    '''styles a page uses that the editor has no name for.
    '''</summary>
    Public Shared ReadOnly Groups As String() = {GroupPage, GroupHeadings, GroupText,
        GroupWords, GroupPictures, GroupLists, GroupTables, GroupLayout, GroupOther}

    '''<summary>
    '''Every bit of text the editor can look at having a style.
    '''</summary>
    Public Shared ReadOnly All As IReadOnlyList(Of StyleChoice) = New List(Of StyleChoice) From {
        S("(General)", "body", GroupPage, StyleKind.Page,
          "The page as a whole: its font, its color and its background."),
        S("Heading 1", "h1", GroupHeadings, StyleKind.Block,
          "The largest heading."),
        S("Heading 2", "h2", GroupHeadings, StyleKind.Block,
          "A heading under the largest."),
        S("Heading 3", "h3", GroupHeadings, StyleKind.Block,
          "A heading for a part of a part."),
        S("Heading 4", "h4", GroupHeadings, StyleKind.Block, "A small heading."),
        S("Heading 5", "h5", GroupHeadings, StyleKind.Block, "A smaller heading."),
        S("Heading 6", "h6", GroupHeadings, StyleKind.Block,
          "The smallest heading."),
        S("Paragraph", "p", GroupText, StyleKind.Block, "Ordinary words."),
        S("Quote", "blockquote", GroupText, StyleKind.Block,
          "Words quoted from somewhere else."),
        S("Aside", "aside", GroupText, StyleKind.Block,
          "A note that sits beside the main thought."),
        S("Code", "pre", GroupText, StyleKind.Block,
          "Computer code, in a box, exactly as typed."),
        S("Details", "details", GroupText, StyleKind.Block,
          "A section that opens and closes.", "", False),
        S("Details Title", "summary", GroupText, StyleKind.Block,
          "The line of a details section that is always showing.", "", False),
        S("Link", "a", GroupWords, StyleKind.Words,
          "Words that go somewhere when clicked."),
        S("Bold", "b", GroupWords, StyleKind.Words, "Words in bold type."),
        S("Italic", "i", GroupWords, StyleKind.Words, "Words in italic type."),
        S("Strong", "strong", GroupWords, StyleKind.Words,
          "Words of strong importance, kept apart from plain bold."),
        S("Emphasis", "em", GroupWords, StyleKind.Words,
          "Words that are stressed, kept apart from plain italic."),
        S("Underline", "u", GroupWords, StyleKind.Words,
          "Words with a line under them.", "", False),
        S("Strikethrough", "s", GroupWords, StyleKind.Words,
          "Words with a line through them.", "", False),
        S("Highlight", "mark", GroupWords, StyleKind.Words,
          "Words highlighted in yellow, the page's own highlighter.", "", False),
        S("Highlight (Green)", "mark", GroupWords, StyleKind.Words,
          "Words highlighted in green.", "Green", False),
        S("Highlight (Blue)", "mark", GroupWords, StyleKind.Words,
          "Words highlighted in blue.", "Blue", False),
        S("Highlight (Pink)", "mark", GroupWords, StyleKind.Words,
          "Words highlighted in pink.", "Pink", False),
        S("Highlight (Orange)", "mark", GroupWords, StyleKind.Words,
          "Words highlighted in orange.", "Orange", False),
        S("Highlight (Red)", "mark", GroupWords, StyleKind.Words,
          "Words highlighted in red.", "Red", False),
        S("Highlight (Purple)", "mark", GroupWords, StyleKind.Words,
          "Words highlighted in purple.", "Purple", False),
        S("Highlight (Gray)", "mark", GroupWords, StyleKind.Words,
          "Words highlighted in gray.", "Gray", False),
        S("Small", "small", GroupWords, StyleKind.Words, "Words in small print.",
          "", False),
        S("Inline Code", "code", GroupWords, StyleKind.Words,
          "Computer code inside a line of words.", "", False),
        S("Picture", "img", GroupPictures, StyleKind.Picture,
          "Every picture on the page."),
        S("Divider", "hr", GroupPictures, StyleKind.Divider,
          "A line across the page between parts."),
        S("Captioned Picture", "figure", GroupPictures, StyleKind.Block,
          "A picture and its caption, together.", "", False),
        S("Picture Caption", "figcaption", GroupPictures, StyleKind.Block,
          "The words under a picture.", "", False),
        S("List (Ordered)", "ol", GroupLists, StyleKind.List,
          "A list with numbers or letters."),
        S("List (Items)", "ul", GroupLists, StyleKind.List,
          "A list with bullets."),
        S("Item", "li", GroupLists, StyleKind.Item, "One entry in a list."),
        S("Table", "table", GroupTables, StyleKind.Table,
          "The whole table.", "", False),
        S("Table Heading", "th", GroupTables, StyleKind.TableCell,
          "A cell that names a column or a row.", "", False),
        S("Table Cell", "td", GroupTables, StyleKind.TableCell,
          "An ordinary cell.", "", False),
        S("Table Caption", "caption", GroupTables, StyleKind.TableCaption,
          "The title of a table.", "", False),
        S("Flow Left", "", GroupLayout, StyleKind.Flow,
          "Paragraphs and pictures set to the left, with the words flowing " &
          "round them.", "Left"),
        S("Flow Right", "", GroupLayout, StyleKind.Flow,
          "Paragraphs and pictures set to the right, with the words flowing " &
          "round them.", "Right")}

    '''<summary>
    '''The one StyleChoice made for each style seen on a page that is
    '''not one of the ones in All. Pages may ask for these at the same
    '''time, so it is only used under a lock.
    '''</summary>
    Private Shared ReadOnly Made As New Dictionary(Of String, StyleChoice)(
        StringComparer.Ordinal)

    '''<summary>
    '''The tags that are styles of words rather than of blocks.
    '''</summary>
    Private Shared ReadOnly WordTags As New HashSet(Of String) From {"a", "strong",
        "em", "u", "s", "sub", "sup", "code", "mark", "small", "cite", "q", "kbd",
        "abbr", "ins", "del", "span", "b", "i"}

    ''' <summary>
    ''' No instance is made; everything here is shared.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Class and Starter come last, with defaults "" and True, so most entries of All give only
    ''' five values.
    ''' </summary>
    Private Shared Function S(ByVal Caption As String, ByVal Tag As String,
                              ByVal Group As String,
                              ByVal Kind As StyleKind, ByVal Tip As String,
                              Optional ByVal ClassName As String = "",
                              Optional ByVal Starter As Boolean = True) As StyleChoice
        Return New StyleChoice(Caption, Tag, ClassName, Group, Kind, Starter, Tip)
    End Function

    '''<summary>
    '''Takes the tag and the class apart from a selector: the tag, then
    '''each class after a period. The classes come back separated by
    '''spaces, and the tag in lower case.
    '''</summary>
    Public Shared Sub Parse(ByVal Selector As String, ByRef Tag As String,
                            ByRef ClassName As String)

        ' Nothing is read as "", giving tag "" and class "".
        Dim Trimmed As String = (If(Selector, "")).Trim
        ' The selector is split at its first period only: "P.note.big" gives tag "p" and class
        ' "note big", and ".Left" gives tag "" and class "Left".
        Dim F As Integer = Trimmed.IndexOf(CChar("."))
        If F < 0 Then
            Tag = Trimmed.ToLowerInvariant
            ClassName = ""
        Else
            Tag = Trimmed.Substring(0, F).ToLowerInvariant
            ' Every backslash is dropped before the periods become spaces.
            ClassName = Trimmed.Substring(F + 1).Replace("\", "").Replace(CChar("."), CChar(" "))
        End If

    End Sub

    '''<summary>
    '''The StyleChoice for a tag and a class: one of All when one matches,
    '''otherwise one made for it once and kept, in the group of others.
    '''</summary>
    Public Shared Function Of_(ByVal Tag As String,
                               ByVal ClassName As String) As StyleChoice

        ' All is searched in order and the first match wins: "mark" alone gives Highlight, "mark"
        ' with "Green" gives Highlight (Green), and any tag with class "Left" gives Flow Left,
        ' whose tag is "".
        For Each X As StyleChoice In All
            If X.Matches(Tag, ClassName) Then Return X
        Next
        Dim TrimmedClass As String = (If(ClassName, "")).Trim
        ' The tag is lowered but the class kept as given, so tag "DIV" with class "note big" is
        ' kept as "div.note.big", apart from "div.Note.big".
        Dim Key As String = (If(Tag, "")).ToLowerInvariant &
            If(TrimmedClass = "", "", "." & TrimmedClass.Replace(" ", "."))
        ' Looking up and adding under the one lock means two pages asking at once for one key get
        ' back the same object.
        SyncLock Made
            Dim Y As StyleChoice = Nothing
            If Made.TryGetValue(Key, Y) Then Return Y
            Y = New StyleChoice(CaptionOf(Tag, TrimmedClass), Tag, TrimmedClass, GroupOther,
                KindOf(Tag), False,
                "A style this page uses that the editor has no name for.")
            ' Nothing here removes an entry, so the same tag and class give back the same object
            ' for as long as the program runs.
            Made(Key) = Y
            Return Y
        End SyncLock

    End Function

    '''<summary>
    '''The StyleChoice for a selector, through Parse and Of_(String, String).
    '''</summary>
    Public Shared Function ForSelector(ByVal Selector As String) As StyleChoice

        ' "li.done" has no match in All, so it comes back as a made choice captioned "Item (done)"
        ' in the group of others.
        Dim Tag As String = "", Cls As String = ""
        StyleSet.Parse(Selector, Tag, Cls)
        Return StyleSet.Of_(Tag, Cls)

    End Function

    '''<summary>
    '''The caption of a choice made for a tag and a class that are not in
    '''All: the caption of the tag's own choice, or the tag, with the
    '''class in brackets after it.
    '''</summary>
    Private Shared Function CaptionOf(ByVal Tag As String,
                                      ByVal Cls As String) As String

        Dim Base As String = If(Tag, "")
        For Each X As StyleChoice In All
            ' Only class-less choices with a tag give a caption, compared as given with the
            ' lower-case tags of All: "h2" with "x" gives "Heading 2 (x)", while "H2" gives "H2
            ' (x)". The first of several, such as Highlight for "mark", wins.
            If X.Tag = Tag AndAlso X.ClassName = "" AndAlso Tag <> "" Then
                Base = X.Caption
                Exit For
            End If
        Next
        ' An empty tag with class "y" gives "Style (y)".
        If Base = "" Then Base = "Style"
        Return If(Cls = "", Base, Base & " (" & Cls & ")")

    End Function

    '''<summary>
    '''The kind of style a tag is.
    '''</summary>
    Private Shared Function KindOf(ByVal Tag As String) As StyleKind

        ' Tags not listed are word styles when in WordTags and block styles otherwise: "span"
        ' gives Words, while "div" and "" give Block.
        Select Case (If(Tag, "")).ToLowerInvariant
            Case "img" : Return StyleKind.Picture
            Case "hr" : Return StyleKind.Divider
            Case "ol", "ul" : Return StyleKind.List
            Case "li" : Return StyleKind.Item
            Case "body" : Return StyleKind.Page
            Case "table" : Return StyleKind.Table
            Case "th", "td" : Return StyleKind.TableCell
            Case "caption" : Return StyleKind.TableCaption
            Case Else
                ' Lowered again because WordTags compares by case and holds lower-case tags.
                Return If(WordTags.Contains((If(Tag, "")).ToLowerInvariant),
                    StyleKind.Words, StyleKind.Block)
        End Select

    End Function

End Class
