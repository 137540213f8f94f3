' Converts a text document between plain text, RTF, HTML and site-page markup. Make reads a file
' by its extension, runs Convert, and writes the result as UTF-8 without a byte-order mark beside
' the source under a free name. Convert hands a web page and a site page each other's body markup
' directly. Every other pair goes through a shared list of Para objects, each holding formatted
' Run pieces: ParasFromPlain, RtfReader or HtmlReader fill the list, and PlainFrom, RtfFrom or
' HtmlFrom write it out. PageFrom wraps page forms, and the title starts as the file name unless
' the source document carries one. Add_To and EntryFor offer each conversion only when CanMake
' finds an existing file of a different form.
Imports System.Text
Imports System.Text.RegularExpressions

Imports AngleSharp
Imports AngleSharp.Html.Parser
Imports AngleSharp.Html.Dom
Imports AngleSharp.Dom

''' <summary>
''' Holds only shared members; the private constructor keeps it from being instantiated.
''' </summary>
Public NotInheritable Class TextConversion

 ' A text document has one of four forms: plain text, rich text, web page or
 ' site page. This class converts between them.
 
#Region "SHAPES"
 
 Private Sub New()
 End Sub
 
 ''' <summary>
 ''' The extension alone decides the form, compared case-insensitively, so "NOTES.TXT" is plain
 ''' text; the file's contents are never inspected.
 ''' </summary>
 Public Shared Function FormOf(FullPath As String) As TextForm?
  ' An empty or missing path has no form, rather than reaching Path.GetExtension.
  If String.IsNullOrEmpty(FullPath) Then Return Nothing
  Select Case System.IO.Path.GetExtension(FullPath).ToLowerInvariant()
   Case ".txt" : Return TextForm.Plain
   Case ".rtf" : Return TextForm.Rich
   Case ".html", ".htm" : Return TextForm.Page
   Case ".aspx" : Return TextForm.Aspx
   ' Any other extension, or none, yields Nothing, which callers treat as "not a text document".
   Case Else : Return Nothing
  End Select
 End Function
 
 ''' <summary>
 ''' The inverse of FormOf for new files; ".htm" is read but never written, so pages always come out
 ''' as ".html".
 ''' </summary>
 Public Shared Function Extension(Form As TextForm) As String
  Select Case Form
   Case TextForm.Plain : Return ".txt"
   Case TextForm.Rich : Return ".rtf"
   Case TextForm.Page : Return ".html"
   ' Any value not matched above, including Aspx, falls here.
   Case Else : Return ".aspx"
  End Select
 End Function
 
 ''' <summary>
 ''' The menu and conversion-list label for a target form; like Extension, anything not listed is
 ''' treated as a site page.
 ''' </summary>
 Public Shared Function Caption(Form As TextForm) As String
  Select Case Form
   Case TextForm.Plain : Return "Plain Text (.txt)"
   Case TextForm.Rich : Return "Rich Text (.rtf)"
   Case TextForm.Page : Return "Web Page (.html)"
   Case Else : Return "Site Page (.aspx)"
  End Select
 End Function
 
#End Region
#Region "CONVERT"

 ''' <summary>
 ''' True only for a recognised text file whose form differs from the target and that exists on
 ''' disk, so converting a document to its own form is never offered.
 ''' </summary>
 Public Shared Function CanMake(FullPath As String, Target As TextForm) As Boolean
  Dim Form As TextForm? = FormOf(FullPath)
  If Not Form.HasValue OrElse Form.Value = Target Then Return False
  Try
   ' File.Exists is wrapped so any exception from the check turns into "cannot make" instead of
   ' reaching the menu.
   Return System.IO.File.Exists(FullPath)
  Catch ex As Exception
   Return False
  End Try
 End Function
 
 ''' <summary>
 ''' Packs the caption, the CanMake test and the Make action for one target, each lambda bound to
 ''' that target.
 ''' </summary>
 Public Shared Function EntryFor(Target As TextForm) As FileConversions.Entry
  Return New FileConversions.Entry(Caption(Target), Function(P As String) CanMake(P, Target), Function(P As String) Make(P, Target))
 End Function
 
 ''' <summary>
 ''' Builds a "Convert to" submenu with one entry per TextForm, under the given list or, when none
 ''' is passed, the declared document commands.
 ''' </summary>
 Friend Shared Sub Add_To(Declared As Menu_Commands, Optional Where As Menu_List = Nothing)
  Dim ConvertTo As Menu_Item = (If(Where, Declared.Document_Commands)).Submenu("Convert to")
  For Each Form As TextForm In [Enum].GetValues(GetType(TextForm))
   ' A fresh local per pass, so each lambda below keeps its own target rather than sharing the
   ' loop variable.
   Dim Target As TextForm = Form
   ' An entry is enabled only for a single selected item that CanMake accepts, so the document's
   ' own form shows but stays disabled.
   ConvertTo.Submenus.Add_With(Caption(Target), Sub(S As Menu_Selection) FileConversions.Convert(EntryFor(Target), S.First, S.Owner), Function(S As Menu_Selection) S.Single_ AndAlso CanMake(S.First, Target))
  Next
 End Sub
 
 ''' <summary>
 ''' Returns the path of the new file; the source file is left untouched.
 ''' </summary>
 Public Shared Function Make(FullPath As String, Target As TextForm) As String
  Dim Form As TextForm? = FormOf(FullPath)
  ' Guards direct callers; the menu path already filters through CanMake.
  If Not Form.HasValue Then Throw New InvalidOperationException("This is not a text document.")
  ' The file name is only the starting title: Convert may replace it with a title stored in a page
  ' or site page.
  Dim Title As String = System.IO.Path.GetFileNameWithoutExtension(FullPath)
  Dim Text As String = Convert(ReadFile(FullPath, Form.Value), Form.Value, Target, Title)
  Dim NewPath As String = Beside(FullPath, Target)
  ' Written as UTF-8 without a byte-order mark, matching the charset that PageFrom declares for
  ' web pages.
  System.IO.File.WriteAllBytes(NewPath, New UTF8Encoding(False).GetBytes(Text))
  Return NewPath
 End Function
 
 ''' <summary>
 ''' Picks a path in the source's folder with the target extension that no file or folder occupies
 ''' yet.
 ''' </summary>
 Public Shared Function Beside(FullPath As String, Target As TextForm) As String
  Dim Folder As String = System.IO.Path.GetDirectoryName(FullPath)
  Dim Name As String = System.IO.Path.GetFileNameWithoutExtension(FullPath)
  Dim Ext As String = Extension(Target)
  Dim Result As String = System.IO.Path.Combine(Folder, Name & Ext)
  ' Numbering starts at 2, so "Notes.txt" becomes "Notes.rtf", then "Notes (2).rtf", then "Notes
  ' (3).rtf" as names get taken.
  Dim Number As Integer = 2
  While System.IO.File.Exists(Result) OrElse System.IO.Directory.Exists(Result)
   Result = System.IO.Path.Combine(Folder, Name & " (" & Number & ")" & Ext)
   Number += 1
  End While
  Return Result
 End Function
 
#End Region
#Region "READ OUT"

 ' A document's bytes become its text. RTF is read as Latin1, which keeps its
 ' 8-bit input intact; a site page goes through AspxPage.Decode.
 
 Private Shared Function ReadFile(FullPath As String, Form As TextForm) As String
  ' The form decides the decoding: RTF byte-for-byte, site pages through AspxPage.Decode, and
  ' others by File.ReadAllText's default, which honours a byte-order mark and otherwise reads
  ' UTF-8.
  Select Case Form
   Case TextForm.Rich : Return System.IO.File.ReadAllText(FullPath, FenreVel.Net48.Latin1)
   Case TextForm.Aspx : Return AspxPage.Decode(System.IO.File.ReadAllBytes(FullPath), Nothing, Nothing)
   Case Else : Return System.IO.File.ReadAllText(FullPath)
  End Select
 End Function
 
#End Region
#Region "CONVERT"

  ''' <summary>
  ''' The Title argument may be overwritten by BodyOf with the source's own title before a page is
  ''' built, so converted pages carry the document's title.
  ''' </summary>
  Public Shared Function Convert(Source As String, From_ As TextForm, Target As TextForm, Title As String) As String
  ' An unchanged form returns the source as is, before the null check, so a null source stays null
  ' here.
  If From_ = Target Then Return Source
  If Source Is Nothing Then Source = ""
  ' Between the two page forms the body markup is carried over as it is, so no formatting is lost
  ' to the paragraph model.
  If (From_ = TextForm.Page OrElse From_ = TextForm.Aspx) AndAlso (Target = TextForm.Page OrElse Target = TextForm.Aspx) Then
   Dim Body As String = BodyOf(Source, From_, Title)
   Return PageFrom(Target, Title, Body)
  End If
  Dim Paras As List(Of Para)
  Select Case From_
   Case TextForm.Plain : Paras = ParasFromPlain(Source)
   Case TextForm.Rich : Paras = New RtfReader().Read(Source)
   ' Both page forms reach here, and their body is read for paragraphs; the title BodyOf finds is
   ' only used if the target is a page.
   Case Else : Paras = ParasFromHtml(BodyOf(Source, From_, Title))
  End Select
  Select Case Target
   Case TextForm.Plain : Return PlainFrom(Paras)
   Case TextForm.Rich : Return RtfFrom(Paras)
   ' Page and Aspx targets are both wrapped by PageFrom, which tells them apart.
   Case Else : Return PageFrom(Target, Title, HtmlFrom(Paras))
  End Select
 End Function
 
#End Region
#Region "PAGE"
 
 ' A web page and a site page share a body and a title. A web page keeps the
 ' title in its <title>, a site page in its Title property.
 
 ' The body, with the title the document already bears.
 Private Shared Function BodyOf(Source As String, Form As TextForm, ByRef Title As String) As String
  ' A site page gives its body through AspxPage; if parsing returns Nothing, the whole source is
  ' used with server script blocks removed.
  If Form = TextForm.Aspx Then
   Dim Page As AspxPage = AspxPage.Parse(Source, Nothing, Nothing)
   Dim Body As String = If(Page Is Nothing, ServerScript.Replace(Source, ""), Page.Body)
   If Page IsNot Nothing Then
    Dim Saved As String = Page.GetString("Title")
    ' A missing or empty saved Title keeps the title passed in, since VB compares Nothing equal to
    ' "".
    If Saved <> "" Then Title = Saved
   End If
   ' Inline server code blocks and asp: tags are removed, but the content between asp: tags stays,
   ' so only HTML-like markup is left.
   Return ServerTags.Replace(ServerCode.Replace(Body, ""), "").Trim()
  End If
  Dim Document As IHtmlDocument = (New HtmlParser).ParseDocument(Source)
  ' A blank or whitespace-only <title> leaves the caller's title in place.
  If Document.Title IsNot Nothing AndAlso Document.Title.Trim <> "" Then Title = Document.Title.Trim
  ' InnerHtml keeps the body's markup, not just its text, so the caller can rebuild formatting.
  Return If(Document.Body Is Nothing, "", Document.Body.InnerHtml)
 End Function
 
 ' A page around a body: a plain HTML document, or a site page on the site's
 ' master page, not yet published.
 Friend Shared Function PageFrom(Form As TextForm, Title As String, Body As String) As String
  ' A null title becomes empty so the replacements and encoding below always have a string.
  Dim Name As String = If(Title, "")
  If Form = TextForm.Aspx Then
   ' Doubling quotes lets the title sit inside the VB string literal written into the page's
   ' Page_Load code.
   Dim [NameOf] As String = Name.Replace("""", """""")
   Dim Text As New StringBuilder
   Text.Append("<%@ Page").Append(vbCrLf)
   Text.Append("    Language=""vb""").Append(vbCrLf)
   Text.Append("    AutoEventWireup=""false""").Append(vbCrLf)
   Text.Append("    MasterPageFile=""~/Design/Site.Master""").Append(vbCrLf)
   Text.Append("    CodeBehind=""~/Design/Site.Master.vb""").Append(vbCrLf)
   Text.Append("    %>").Append(vbCrLf)
   Text.Append("<%@ MasterType VirtualPath=""~/Design/Site.Master"" %>").Append(vbCrLf).Append(vbCrLf)
   Text.Append("<script runat=""server"">").Append(vbCrLf)
   Text.Append(vbTab & "Public ThisPage As NorbeniaWeb.SiteMaster").Append(vbCrLf).Append(vbCrLf)
   Text.Append(vbTab & "Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load").Append(vbCrLf)
   Text.Append(vbTab & vbTab & "ThisPage = CType(Me.Master, NorbeniaWeb.SiteMaster)").Append(vbCrLf)
   Text.Append(vbTab & vbTab & "With ThisPage").Append(vbCrLf)
   Text.Append(vbTab & vbTab & vbTab & ".Properties.Title = """ & [NameOf] & """").Append(vbCrLf)
   Text.Append(vbTab & vbTab & vbTab & ".Properties.Published = False").Append(vbCrLf)
   Text.Append(vbTab & vbTab & "End With").Append(vbCrLf)
   Text.Append(vbTab & "End Sub").Append(vbCrLf)
   Text.Append("</script>").Append(vbCrLf).Append(vbCrLf)
   Text.Append("<asp:Content ContentPlaceHolderID=""CustomPageHead"" runat=""server"" />").Append(vbCrLf).Append(vbCrLf)
   Text.Append("<asp:Content ContentPlaceHolderID=""MainContent"" runat=""server"">").Append(vbCrLf)
   ' Line endings are first folded to LF and then expanded, so mixed CRLF and LF bodies end up
   ' uniformly CRLF without turning CRLF into CR CR LF.
   Text.Append(Body.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)).Append(vbCrLf)
   Text.Append("</asp:Content>").Append(vbCrLf)
   Return Text.ToString()
  End If
  Dim Page As New StringBuilder
  Page.Append("<!DOCTYPE html>").Append(vbCrLf)
  Page.Append("<html>").Append(vbCrLf)
  Page.Append("<head>").Append(vbCrLf)
  Page.Append("<meta charset=""utf-8"">").Append(vbCrLf)
  ' The title is HTML-encoded so characters such as < or & in a file name cannot open markup in
  ' the head.
  Page.Append("<title>").Append(Net.WebUtility.HtmlEncode(Name)).Append("</title>").Append(vbCrLf)
  Page.Append("</head>").Append(vbCrLf)
  Page.Append("<body>").Append(vbCrLf)
  Page.Append(Body.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)).Append(vbCrLf)
  Page.Append("</body>").Append(vbCrLf)
  Page.Append("</html>").Append(vbCrLf)
  Return Page.ToString()
 End Function
 
 
 ' The editor's conversions between RTF and a web page.
 Public Shared Function EditorPageFromRtf(Rtf As String, Title As String) As String
  ' The editor's RTF goes out as a web page under the given title.
  Return Convert(Rtf, TextForm.Rich, TextForm.Page, Title)
 End Function
 
 Public Shared Function RtfFromEditorPage(Html As String) As String
  ' The title is ignored for an RTF target, so an empty one is passed.
  Return Convert(Html, TextForm.Page, TextForm.Rich, "")
 End Function
 
 ''' <summary>
 ''' Matches each &lt;% ... %&gt; block, non-greedily and across lines, so two blocks on a page are
 ''' removed separately with the text between them kept.
 ''' </summary>
 Private Shared ReadOnly ServerCode As New Regex("<%.*?%>", RegexOptions.Singleline)
 ''' <summary>
 ''' Matches whole server-side script elements, whether the runat value is quoted with either mark
 ''' or not quoted.
 ''' </summary>
 Private Shared ReadOnly ServerScript As New Regex("<script\b[^>]*\brunat\s*=\s*[""']?server[""']?[^>]*>.*?</script\s*>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
 ''' <summary>
 ''' Matches opening, closing and self-closing asp: tags only; their inner content is untouched.
 ''' </summary>
 Private Shared ReadOnly ServerTags As New Regex("</?asp:[^>]*>", RegexOptions.IgnoreCase)
 
#End Region
#Region "PARAGRAPHS"
 
 ' The model shared by the forms: paragraphs, each a list of runs of
 ' formatted text. Every form reads into paragraphs and writes back out.
  Private Enum Role
  ''' <summary>
  ''' Normal is also the role of table rows and of extra paragraphs inside a list item.
  ''' </summary>
  Normal
  ''' <summary>
  ''' Level holds 1 to 6 for a heading.
  ''' </summary>
  Heading
  ''' <summary>
  ''' A list item uses Level as its zero-based nesting depth, plus Ordered and Number.
  ''' </summary>
  Item
  ''' <summary>
  ''' Preformatted lines are carried as monospaced runs separated by breaks.
  ''' </summary>
  Pre
  ''' <summary>
  ''' A horizontal rule carries no runs.
  ''' </summary>
  Rule
 End Enum
 
 ''' <summary>
 ''' One stretch of text with a single look; a run with IsBreak set is a line break and its Text is
 ''' ignored.
 ''' </summary>
 Private NotInheritable Class Run
  Public Text As String = ""
  Public Bold, Italic, Underline, Strike, Subscript, Superscript, Mono As Boolean
  Public Color As String = ""
  Public Link As String = ""
  Public IsBreak As Boolean
  
  Public Function Copy() As Run
   ' A shallow copy is enough because every field is a value or an immutable string.
   Return CType(Me.MemberwiseClone, Run)
  End Function

  Public Function Said(Words As String) As Run
   ' A copy of this look, carrying the given words.
   Dim Copied As Run = Copy()
   Copied.Text = Words
   ' Cleared so that copying the look of a break still gives a text run.
   Copied.IsBreak = False
   Return Copied
  End Function
  
  Public Function LooksLike(Other As Run) As Boolean
   ' Compares every formatting field but not Text or IsBreak, so two runs with equal looks can be
   ' merged into one.
   Return Me.Bold = Other.Bold AndAlso Me.Italic = Other.Italic AndAlso Me.Underline = Other.Underline AndAlso Me.Strike = Other.Strike AndAlso Me.Subscript = Other.Subscript AndAlso Me.Superscript = Other.Superscript AndAlso Me.Mono = Other.Mono AndAlso Me.Color = Other.Color AndAlso Me.Link = Other.Link
  End Function
 End Class
 
 ''' <summary>
 ''' Level, Number and Ordered matter for headings and list items; Indent counts steps (2em in HTML,
 ''' 720 twips in RTF) and an empty Align means the default left.
 ''' </summary>
 Private NotInheritable Class Para
  Public Role As Role = Role.Normal
  Public Level, Number As Integer
  Public Ordered As Boolean
  Public Align As String = ""
  Public Indent As Integer
  Public ReadOnly Runs As New List(Of Run)
 End Class
 
 ''' <summary>
 ''' Used by every reader to drop paragraphs made only of spaces or breaks.
 ''' </summary>
 Private Shared Function HasWords(Runs As IEnumerable(Of Run)) As Boolean
  ' Any run with visible text, not only breaks or blanks.
  Return Runs.Any(Function(R As Run) Not R.IsBreak AndAlso R.Text.Trim <> "")
 End Function
 
 ''' <summary>
 ''' Line endings are folded to LF first so the split and the line loop only deal with one kind of
 ''' newline.
 ''' </summary>
 Private Shared Function ParasFromPlain(Text As String) As List(Of Para)
  Dim Result As New List(Of Para)
  ' Splits on one or more blank lines, where a line holding only spaces or tabs counts as blank;
  ' "a\nb\n\n \nc" gives two blocks, "a\nb" and "c".
  Dim Blocks As String() = Regex.Split(Text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf), "\n[ \t]*\n(?:[ \t]*\n)*")
  For Each Block As String In Blocks
   ' Trims the newlines the split leaves at the start of the first block or the end of the last
   ' one.
   Dim Body As String = Block.Trim(ControlChars.Lf)
   If Body.Trim <> "" Then
    Dim One As New Para
    Dim Lines As String() = Body.Split(ControlChars.Lf)
    For I As Integer = 0 To Lines.Length - 1
     ' Lines within a block stay in one paragraph, joined by break runs, with trailing spaces
     ' dropped from each line.
     If I > 0 Then One.Runs.Add(New Run With {.IsBreak = True})
     One.Runs.Add(New Run With {.Text = Lines(I).TrimEnd})
    Next
    Result.Add(One)
   End If
  Next
  Return Result
 End Function

 ''' <summary>
 ''' Paragraphs are separated by a blank line, except consecutive list items, which sit on adjacent
 ''' lines.
 ''' </summary>
 Private Shared Function PlainFrom(Paras As List(Of Para)) As String
  Dim Text As New StringBuilder
  Dim Prev As Para = Nothing
  For Each One As Para In Paras
   If Prev IsNot Nothing Then Text.Append(If(One.Role = Role.Item AndAlso Prev.Role = Role.Item, vbCrLf, vbCrLf & vbCrLf))
   Select Case One.Role
    ' An item is indented two spaces per level and marked with its number or a dash, so a level 1
    ' ordered item numbered 3 starts with "  3. ".
    Case Role.Item : Text.Append(New String(" "c, 2 * One.Level)) : Text.Append(If(One.Ordered, One.Number & ". ", "- ")) : Text.Append(PlainWords(One))
    Case Role.Rule : Text.Append("----------")
    Case Else : Text.Append(PlainWords(One))
   End Select
   Prev = One
  Next
  ' A non-empty result ends with one line break; an empty list gives an empty string.
  If Prev IsNot Nothing Then Text.Append(vbCrLf)
  Return Text.ToString()
 End Function

 ''' <summary>
 ''' Only text and breaks survive; every formatting flag is dropped.
 ''' </summary>
 Private Shared Function PlainWords(One As Para) As String
  Dim Text As New StringBuilder
  For Each R As Run In One.Runs
   If R.IsBreak Then Text.Append(vbCrLf) Else Text.Append(R.Text)
  Next
  Return Text.ToString()
 End Function

 Private Shared Function ParasFromHtml(Body As String) As List(Of Para)
  Dim Reader As New HtmlReader()
  Return Reader.Read(Body)
 End Function

 ''' <summary>
 ''' Stack holds one ordered flag per open list, innermost last, and whenever it is not empty the
 ''' innermost list has an unclosed &lt;li&gt;.
 ''' </summary>
 Private Shared Function HtmlFrom(Paras As List(Of Para)) As String
  Dim Body As New StringBuilder
  Dim Stack As New List(Of Boolean)
  For Each One As Para In Paras
   If One.Role = Role.Item Then
    ' Leaving a deeper level closes each deeper list together with its open item.
    While Stack.Count > One.Level + 1
     Body.Append("</li></").Append(If(Stack(Stack.Count - 1), "ol", "ul")).Append(">").Append(vbLf)
     Stack.RemoveAt(Stack.Count - 1)
    End While
    ' At the same depth the previous item is closed; if its list type differs, that list is closed
    ' as well so a new one of the right type opens.
    If Stack.Count = One.Level + 1 Then
     If Stack(One.Level) <> One.Ordered Then
      Body.Append("</li></").Append(If(Stack(One.Level), "ol", "ul")).Append(">").Append(vbLf)
      Stack.RemoveAt(One.Level)
     Else
      Body.Append("</li>").Append(vbLf)
     End If
    End If
    ' Opens lists down to the item's depth, each taking the item's type; deeper lists open inside
    ' the still-open <li>, so items (0,ul), (1,ol), (0,ul) nest the <ol> in the first item.
    While Stack.Count < One.Level + 1
     Body.Append(If(One.Ordered, "<ol>", "<ul>")).Append(vbLf)
     Stack.Add(One.Ordered)
    End While
    ' The <li> is left open so a deeper list can still nest inside it.
    Body.Append("<li>").Append(HtmlRuns(One)) : Continue For
   End If
   ' Any other paragraph closes every open list first.
   While Stack.Count > 0
    Body.Append("</li></").Append(If(Stack(Stack.Count - 1), "ol", "ul")).Append(">").Append(vbLf)
    Stack.RemoveAt(Stack.Count - 1)
   End While
   Dim Style As New StringBuilder
   If One.Align <> "" Then Style.Append("text-align:").Append(One.Align).Append(";")
   ' Each indent step becomes 2em of left margin, so an Indent of 2 writes "margin-left:4em;".
   If One.Indent > 0 Then Style.Append("margin-left:").Append(2 * One.Indent).Append("em;")
   Dim Attr As String = If(Style.Length = 0, "", " style=""" & Style.ToString() & """")
   Select Case One.Role
    Case Role.Rule : Body.Append("<hr>").Append(vbLf)
    Case Role.Heading
     ' The level is clamped to 1 to 6 so the tag is always a valid heading.
     Dim Tag As String = "h" & Math.Max(1, Math.Min(6, One.Level))
     Body.Append("<").Append(Tag).Append(Attr).Append(">").Append(HtmlRuns(One)).Append("</").Append(Tag).Append(">").Append(vbLf)
    Case Role.Pre
     Body.Append("<pre").Append(Attr).Append(">")
     For Each R As Run In One.Runs
      ' Inside <pre> a break is a real newline rather than <br>, and run formatting is dropped.
      If R.IsBreak Then Body.Append(vbLf) Else Body.Append(Net.WebUtility.HtmlEncode(R.Text))
     Next
     Body.Append("</pre>").Append(vbLf)
    Case Else : Body.Append("<p").Append(Attr).Append(">").Append(HtmlRuns(One)).Append("</p>").Append(vbLf)
   End Select
  Next
  ' Lists still open after the last paragraph are closed.
  While Stack.Count > 0
   Body.Append("</li></").Append(If(Stack(Stack.Count - 1), "ol", "ul")).Append(">").Append(vbLf)
   Stack.RemoveAt(Stack.Count - 1)
  End While
  ' Only the trailing newline is cut; PageFrom adds its own line endings around the body.
  Return Body.ToString().TrimEnd(ControlChars.Lf)
 End Function
 
 ''' <summary>
 ''' Consecutive runs sharing a link are gathered into one anchor; a break or a run with another
 ''' link ends it.
 ''' </summary>
 Private Shared Function HtmlRuns(One As Para) As String
  Dim Text As New StringBuilder
  Dim I As Integer = 0
  While I < One.Runs.Count
   Dim R As Run = One.Runs(I)
   If R.IsBreak Then
    Text.Append("<br>") : I += 1
   ElseIf R.Link <> "" Then
    Text.Append("<a href=""").Append(Net.WebUtility.HtmlEncode(R.Link)).Append(""">")
    Dim Target As String = R.Link
    ' The loop starts on R itself, so the first linked run is written inside the anchor too.
    While I < One.Runs.Count AndAlso Not One.Runs(I).IsBreak AndAlso One.Runs(I).Link = Target
     Text.Append(HtmlRun(One.Runs(I))) : I += 1
    End While
    Text.Append("</a>")
   Else
    Text.Append(HtmlRun(R)) : I += 1
   End If
  End While
  Return Text.ToString()
 End Function

 Private Shared Function HtmlRun(R As Run) As String
  ' HTML-encodes the text and turns tabs, which HTML would collapse, into em spaces.
  Dim Text As String = Net.WebUtility.HtmlEncode(R.Text).Replace(vbTab, "&emsp;")
  If R.Color <> "" Then Text = "<span style=""color:" & R.Color & """>" & Text & "</span>"
  ' Tags wrap from the inside out, so a bold italic red run becomes <b><i><span
  ' style="color:...">text</span></i></b>.
  If R.Mono Then Text = "<code>" & Text & "</code>"
  If R.Subscript Then Text = "<sub>" & Text & "</sub>"
  If R.Superscript Then Text = "<sup>" & Text & "</sup>"
  If R.Strike Then Text = "<s>" & Text & "</s>"
  If R.Underline Then Text = "<u>" & Text & "</u>"
  If R.Italic Then Text = "<i>" & Text & "</i>"
  If R.Bold Then Text = "<b>" & Text & "</b>"
  Return Text
 End Function

 ''' <summary>
 ''' The body is written first because ColorSlot adds colours while runs are written; the colour
 ''' table is built afterwards from the final list.
 ''' </summary>
 Private Shared Function RtfFrom(Paras As List(Of Para)) As String
  Dim Body As New StringBuilder
  ' Entry 0 is the link colour, which ColorSlot's +1 shift makes \cf1, the colour RtfRun gives
  ' links without their own colour.
  Dim Colors As New List(Of String) From {"#0563C1"}
  For Each One As Para In Paras
   Select Case One.Role
    Case Role.Rule
     ' A bottom border on an empty paragraph stands in for the horizontal rule.
     Body.Append("\pard\brdrb\brdrs\brdrw10\brsp20\sa120 \par").Append(vbCrLf)
    Case Role.Heading
     Dim Size As Integer = HeadingSize(One.Level)
     Body.Append("\pard").Append(AlignCode(One.Align)).Append("\sb120\sa120 {\b\fs").Append(Size).Append(" ")
     Body.Append(RtfRuns(One, Colors)).Append("}\par").Append(vbCrLf)
    Case Role.Item
     ' Items indent 720 twips per level plus 720, with a 360-twip hanging first line, so level 0
     ' gets \li720 and level 1 \li1440; RtfReader's level formula reverses this.
     Dim Hang As Integer = 720 * One.Level + 360
     Body.Append("\pard\li").Append(Hang + 360).Append("\fi-360\tx").Append(Hang + 360).Append("\sa40 ")
     If One.Ordered Then
      ' The \pntext group holds the visible number, which RtfReader reads back as the list marker
      ' to judge an item ordered.
      Body.Append("{\pntext\f0 ").Append(One.Number).Append(".\tab}")
      Body.Append("{\*\pn\pnlvlbody\pnf0\pnindent360\pnstart").Append(One.Number).Append("\pndec{\pntxta.}}")
     Else
      Body.Append("{\pntext\f0\'95\tab}{\*\pn\pnlvlblt\pnf0\pnindent360{\pntxtb\'95}}")
     End If
     Body.Append(RtfRuns(One, Colors)).Append("\par").Append(vbCrLf)
    ' Preformatted paragraphs have no paragraph font; their runs are Mono, so RtfRun switches each
    ' to the second font.
    Case Role.Pre : Body.Append("\pard\sa120 ").Append(RtfRuns(One, Colors)).Append("\par").Append(vbCrLf)
    Case Else
     Body.Append("\pard").Append(AlignCode(One.Align))
     ' Each indent step is 720 twips, the unit RtfReader divides by when reading indents back.
     If One.Indent > 0 Then Body.Append("\li").Append(720 * One.Indent)
     Body.Append("\sa120 ").Append(RtfRuns(One, Colors)).Append("\par").Append(vbCrLf)
   End Select
  Next
  Dim Table As New StringBuilder("{\colortbl ;")
  For Each C As String In Colors
   ' Each colour must be "#RRGGBB"; the hex pairs become the table's red, green and blue values.
   Table.Append("\red").Append(System.Convert.ToInt32(C.Substring(1, 2), 16))
   Table.Append("\green").Append(System.Convert.ToInt32(C.Substring(3, 2), 16))
   Table.Append("\blue").Append(System.Convert.ToInt32(C.Substring(5, 2), 16)).Append(";")
  Next
  Table.Append("}")
  Return "{\rtf1\ansi\ansicpg1252\deff0{\fonttbl{\f0\fswiss\fcharset0 Segoe UI;}{\f1\fmodern\fcharset0 Consolas;}}" & vbCrLf & Table.ToString() & vbCrLf & "\viewkind4\uc1 \f0\fs21 " & vbCrLf & Body.ToString() & "}" & vbCrLf
 End Function
 
 ''' <summary>
 ''' Levels 5 and 6, and any level outside 1 to 4, get the body size of 21 half-points.
 ''' </summary>
 Private Shared Function HeadingSize(Level As Integer) As Integer
  ' Font sizes in half-points.
  Select Case Level
   Case 1 : Return 36
   Case 2 : Return 30
   Case 3 : Return 26
   Case 4 : Return 23
   Case Else : Return 21
  End Select
 End Function
 
 ''' <summary>
 ''' Left and unknown alignments give no control word, leaving RTF's default left alignment.
 ''' </summary>
 Private Shared Function AlignCode(Align As String) As String
  Select Case Align
   Case "center" : Return "\qc"
   Case "right" : Return "\qr"
   Case "justify" : Return "\qj"
   Case Else : Return ""
  End Select
 End Function
 
 Private Shared Function ColorSlot(Colors As List(Of String), Hue As String) As Integer
  ' Adds the color to the table when seen. Slot 0 is automatic color.
  Dim Position As Integer = Colors.FindIndex(Function(C As String) C.Equals(Hue, StringComparison.OrdinalIgnoreCase))
  ' The match ignores case; a new colour is appended, so with the list holding only the link
  ' colour, "#FF0000" lands at index 1 and returns 2, written as \cf2.
  If Position < 0 Then Colors.Add(Hue) : Position = Colors.Count - 1
  Return Position + 1
 End Function

 ''' <summary>
 ''' Consecutive runs with the same link share one HYPERLINK field, the RTF counterpart of HtmlRuns'
 ''' anchors.
 ''' </summary>
 Private Shared Function RtfRuns(One As Para, Colors As List(Of String)) As String
  Dim Body As New StringBuilder
  Dim I As Integer = 0
  While I < One.Runs.Count
   Dim R As Run = One.Runs(I)
   If R.IsBreak Then
    Body.Append("\line ") : I += 1
   ElseIf R.Link <> "" Then
    Dim Target As String = R.Link
    ' The link target goes through RtfText so braces and backslashes in it cannot break the field
    ' group.
    Body.Append("{\field{\*\fldinst{HYPERLINK """).Append(RtfText(Target)).Append("""}}{\fldrslt ")
    While I < One.Runs.Count AndAlso Not One.Runs(I).IsBreak AndAlso One.Runs(I).Link = Target
     Body.Append(RtfRun(One.Runs(I), Colors, True)) : I += 1
    End While
    Body.Append("}}")
   Else
    Body.Append(RtfRun(R, Colors, False)) : I += 1
   End If
  End While
  Return Body.ToString()
 End Function

 ''' <summary>
 ''' Runs inside a link always get underline and, unless they carry their own colour, colour 1, the
 ''' link colour at the head of the table.
 ''' </summary>
 Private Shared Function RtfRun(R As Run, Colors As List(Of String), AsLink As Boolean) As String
  Dim Ctrl As New StringBuilder
  If R.Bold Then Ctrl.Append("\b")
  If R.Italic Then Ctrl.Append("\i")
  If R.Underline OrElse AsLink Then Ctrl.Append("\ul")
  If R.Strike Then Ctrl.Append("\strike")
  If R.Subscript Then Ctrl.Append("\sub")
  If R.Superscript Then Ctrl.Append("\super")
  If R.Mono Then Ctrl.Append("\f1")
  If R.Color <> "" Then
   Ctrl.Append("\cf").Append(ColorSlot(Colors, R.Color))
  ElseIf AsLink Then
   Ctrl.Append("\cf1")
  End If
  Dim Words As String = RtfText(R.Text)
  ' Formatted runs are wrapped in their own group so their control words end with the group; plain
  ' runs need no group.
  Return If(Ctrl.Length = 0, Words, "{" & Ctrl.ToString() & " " & Words & "}")
 End Function

 ''' <summary>
 ''' Escapes text for RTF; control characters below 32 other than tab, including CR and LF, are
 ''' dropped.
 ''' </summary>
 Private Shared Function RtfText(Words As String) As String
  Dim Text As New StringBuilder
  For Each Ch As Char In Words
   Dim Code As Integer = AscW(Ch)
   If Ch = "\"c OrElse Ch = "{"c OrElse Ch = "}"c Then
    Text.Append("\"c).Append(Ch)
   ElseIf Ch = vbTab Then
    Text.Append("\tab ")
   ElseIf Code >= 128 Then
    Text.Append("\u").Append(If(Code > 32767, Code - 65536, Code)).Append("?")
   ElseIf Code >= 32 Then
    Text.Append(Ch)
   End If
  Next
  Return Text.ToString()
 End Function
 
#End Region
#Region "PARAGRAPHS FROM HTML"

 ' AngleSharp parses the HTML; block elements become paragraphs, inline
 ' elements become runs.
 
Private NotInheritable Class HtmlReader
 ''' <summary>
 ''' Paragraphs accumulate here across the whole walk and are returned by Read.
 ''' </summary>
 Private ReadOnly Paras As New List(Of Para)
 ''' <summary>
 ''' One counter per open ul or ol, innermost last, giving list items their depth and their next
 ''' number.
 ''' </summary>
 Private ReadOnly Lists As New List(Of Counter)
 
 ' Elements whose content is left out.
 Private Shared ReadOnly Skipped As New HashSet(Of String) From {"script", "style", "head", "title", "meta", "link", "noscript", "template", "svg", "canvas", "iframe", "object", "embed", "video", "audio", "map", "datalist", "select", "button", "img", "input", "textarea", "picture", "source", "track"}

 ' Start a fresh paragraph.
 Private Shared ReadOnly Blocks As New HashSet(Of String) From {"p", "div", "h1", "h2", "h3", "h4", "h5", "h6", "ul", "ol", "li", "pre", "hr", "table", "blockquote", "center", "section", "article", "header", "footer", "nav", "aside", "main", "form", "fieldset", "figure", "figcaption", "address", "dl", "dt", "dd", "details", "summary", "menu", "dir", "body", "tr", "td", "th", "thead", "tbody", "tfoot", "caption", "legend"}
 
 ''' <summary>
 ''' Wrapping the fragment in a full document makes the parser put it inside &lt;body&gt;.
 ''' </summary>
 Public Function Read(Body As String) As List(Of Para)
  Dim Document As IHtmlDocument = (New HtmlParser).ParseDocument("<!DOCTYPE html><html><body>" & Body & "</body></html>")
  ' The walk starts with no paragraph format and an empty look, so top-level text is Normal and
  ' unformatted.
  If Document.Body IsNot Nothing Then Flow(Document.Body, New Fmt, New Run)
  Return Paras
 End Function
 
 ''' <summary>
 ''' Text and inline elements gather into Line until a block child arrives, so
 ''' &lt;div&gt;a&lt;p&gt;b&lt;/p&gt;c&lt;/div&gt; gives three paragraphs: a, b and c.
 ''' </summary>
 Private Sub Flow(Parent As INode, Format As Fmt, Look As Run)
  Dim Line As New List(Of Run)
  For Each Child As INode In Parent.ChildNodes
   Dim El As IElement = TryCast(Child, IElement)
   If El IsNot Nothing AndAlso Blocks.Contains(El.LocalName) Then
    ' The text before the block is flushed first so paragraphs keep document order.
    Flush(Line, Format)
    Block(El, Format)
   Else
    Inline(Child, Look, Line)
   End If
  Next
  Flush(Line, Format)
 End Sub
 
 ''' <summary>
 ''' Every paragraph produced under one Fmt shares it, so Used tracks whether that block has already
 ''' produced one.
 ''' </summary>
 Private Sub Flush(Runs As List(Of Run), Format As Fmt)
  Tidy(Runs)
  If HasWords(Runs) Then
   Dim One As New Para With {.Role = Format.Role, .Level = Format.Level, .Ordered = Format.Ordered, .Number = Format.Number, .Align = Format.Align, .Indent = Format.Indent}
   ' Only a list item's first paragraph is numbered; later ones, such as text after a nested list,
   ' become Normal paragraphs indented one step past the item's level.
   If Format.Role = Role.Item AndAlso Format.Used Then One.Role = Role.Normal : One.Indent = Format.Level + 1
   Format.Used = True
   One.Runs.AddRange(Runs)
   Paras.Add(One)
  End If
  ' Cleared for reuse; the paragraph has already copied the runs into its own list.
  Runs.Clear()
 End Sub

 ''' <summary>
 ''' A text-align in the style attribute wins over the align attribute; "left" resets to the default
 ''' and anything unrecognised keeps the inherited alignment.
 ''' </summary>
 Private Shared Function AlignOf(El As IElement, Inherited As String) As String
  Dim Value As String = ""
  Dim M As Match = Regex.Match(If(El.GetAttribute("style"), ""), "text-align\s*:\s*(left|right|center|justify)", RegexOptions.IgnoreCase)
  If M.Success Then
   Value = M.Groups(1).Value.ToLowerInvariant()
  ElseIf El.GetAttribute("align") IsNot Nothing Then
   Value = El.GetAttribute("align").ToLowerInvariant()
  End If
  If Value = "left" Then Return ""
  If Value = "center" OrElse Value = "right" OrElse Value = "justify" Then Return Value
  Return Inherited
 End Function

 Private Sub Block(El As IElement, Outer As Fmt)
  Dim Tag As String = El.LocalName
  ' Skipped elements drop their whole content even when they are also in the block list.
  If Skipped.Contains(Tag) Then Exit Sub
  Select Case Tag
   ' Heading content restarts with a plain look and keeps only alignment, not the enclosing
   ' indent.
   Case "h1", "h2", "h3", "h4", "h5", "h6" : Flow(El, New Fmt With {.Role = Role.Heading, .Level = Integer.Parse(Tag.Substring(1), System.Globalization.CultureInfo.InvariantCulture), .Align = AlignOf(El, Outer.Align)}, New Run)
   Case "pre" : Preformatted(El)
   Case "hr" : Paras.Add(New Para With {.Role = Role.Rule })
   Case "ul", "ol"
    Dim StartAt As Integer = 1
    Dim Start As String = El.GetAttribute("start")
    ' Only a start attribute changes the first number; otherwise the list counts from 1.
    If Start IsNot Nothing Then Integer.TryParse(Start, StartAt)
    Lists.Add(New Counter With {.Ordered = (Tag = "ol"), .Count = StartAt})
    ' Text directly inside a list, outside any li, is flowed with alignment and indent only, so it
    ' is not taken for an item.
    Flow(El, Outer.Plain, New Run)
    Lists.RemoveAt(Lists.Count - 1)
   Case "li"
    Dim Counting As Counter = If(Lists.Count > 0, Lists(Lists.Count - 1), Nothing)
    ' Depth is the number of enclosing lists minus one; an li outside any list is an unordered
    ' level 0 item with number 0.
    Dim One As New Fmt With {.Role = Role.Item, .Level = Math.Max(0, Lists.Count - 1), .Ordered = (Counting IsNot Nothing AndAlso Counting.Ordered), .Align = Outer.Align}
    ' The counter advances for every li, so an item that yields no paragraph still uses up a
    ' number.
    If Counting IsNot Nothing Then One.Number = Counting.Count : Counting.Count += 1
    Flow(El, One, New Run)
   ' Tables are flattened row by row rather than flowed.
   Case "table" : Table(El)
   ' A blockquote adds one indent step to whatever encloses it.
   Case "blockquote" : Flow(El, New Fmt With {.Indent = Outer.Indent + 1, .Align = Outer.Align}, New Run)
   Case "center" : Flow(El, New Fmt With {.Align = "center", .Indent = Outer.Indent}, New Run)
   ' All other blocks, such as p, div and section, keep the enclosing indent and may change the
   ' alignment.
   Case Else : Flow(El, New Fmt With {.Align = AlignOf(El, Outer.Align), .Indent = Outer.Indent}, New Run)
  End Select
 End Sub

 Private Sub Preformatted(El As IElement)
  ' TextContent keeps the element's whitespace, but any inline formatting inside the pre is
  ' dropped.
  Dim Text As String = El.TextContent.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
  ' A newline right after the opening tag is dropped, as HTML does.
  If Text.StartsWith(vbLf) Then Text = Text.Substring(1)
  Text = Text.TrimEnd(ControlChars.Lf, " "c)
  If Text.Trim <> "" Then
   Dim One As New Para With {.Role = Role.Pre}
   Dim Lines As String() = Text.Split(ControlChars.Lf)
   For I As Integer = 0 To Lines.Length - 1
    If I > 0 Then One.Runs.Add(New Run With {.IsBreak = True })
    ' Each line becomes a monospaced run, with break runs between lines.
    One.Runs.Add(New Run With {.Text = Lines(I), .Mono = True })
   Next
   Paras.Add(One)
  End If
 End Sub

 ''' <summary>
 ''' Each row becomes one Normal paragraph with cells separated by tabs; QuerySelectorAll also
 ''' reaches rows of nested tables, so those become paragraphs too.
 ''' </summary>
 Private Sub Table(El As IElement)
  For Each Tr As IElement In El.QuerySelectorAll("tr")
   Dim Runs As New List(Of Run)
   For Each Cell As IElement In Tr.Children
    If Cell.LocalName = "td" OrElse Cell.LocalName = "th" Then
     If Runs.Count > 0 Then Runs.Add(New Run With {.Text = vbTab})
     For Each Child As INode In Cell.ChildNodes
      ' Header cells start bold; every cell starts from a plain look, not the look around the
      ' table.
      Inline(Child, New Run With {.Bold = (Cell.LocalName = "th")}, Runs)
     Next
    End If
   Next
   ' A fresh Fmt gives rows no alignment or indent, and HasWords drops empty rows.
   Flush(Runs, New Fmt)
  Next
 End Sub
 
 Private Sub Inline(Node As INode, Look As Run, Runs As List(Of Run))
  If Node.NodeType = NodeType.Text Then
   ' Each whitespace sequence in a text node becomes one space; Tidy then collapses spaces across
   ' neighbouring runs.
   Dim Words As String = Regex.Replace(Node.TextContent, "[ \t\r\n\f]+", " ")
   If Words <> "" Then Runs.Add(Look.Said(Words))
  Else
   Dim El As IElement = TryCast(Node, IElement)
   ' Comments and other non-element nodes, as well as skipped elements, add nothing.
   If El Is Nothing OrElse Skipped.Contains(El.LocalName) Then
   ElseIf El.LocalName = "br" Then
    Runs.Add(New Run With {.IsBreak = True })
   Else
    ' Other elements, including block elements nested inside inline ones, add their look and pass
    ' it on to their children, so their text joins the current paragraph.
    Dim Inner As Run = Styled(El, Look)
    For Each Child As INode In El.ChildNodes
     Inline(Child, Inner, Runs)
    Next
   End If
  End If
 End Sub

 ''' <summary>
 ''' Works on a copy so the formatting applies only to this element's descendants; style rules only
 ''' switch flags on, so font-weight:normal does not undo an outer bold.
 ''' </summary>
 Private Shared Function Styled(El As IElement, Look As Run) As Run
  Dim Inner As Run = Look.Copy()
  Select Case El.LocalName
   Case "b", "strong" : Inner.Bold = True
   Case "i", "em", "cite", "dfn", "var" : Inner.Italic = True
   Case "u", "ins" : Inner.Underline = True
   Case "s", "strike", "del" : Inner.Strike = True
   ' Subscript and superscript are exclusive; the innermost one wins.
   Case "sub" : Inner.Subscript = True : Inner.Superscript = False
   Case "sup" : Inner.Superscript = True : Inner.Subscript = False
   Case "code", "kbd", "samp", "tt" : Inner.Mono = True
   Case "a"
    Dim Link As String = El.GetAttribute("href")
    ' A blank href leaves any enclosing link in force.
    If Not String.IsNullOrWhiteSpace(Link) Then Inner.Link = Link
   Case "font"
    Dim C As String = ColorOf(If(El.GetAttribute("color"), ""))
    If C <> "" Then Inner.Color = C
  End Select
  Dim Style As String = El.GetAttribute("style")
  If Not String.IsNullOrWhiteSpace(Style) Then
   ' The lookbehind keeps properties such as background-color from being read as the text colour.
   Dim Col As Match = Regex.Match(Style, "(?<![-\w])color\s*:\s*([^;]+)", RegexOptions.IgnoreCase)
   If Col.Success Then
    Dim Hue As String = ColorOf(Col.Groups(1).Value.Trim())
    If Hue <> "" Then Inner.Color = Hue
   End If
   ' Numeric weights from 600 to 900 count as bold.
   If Regex.IsMatch(Style, "font-weight\s*:\s*(bold|bolder|[6-9]00)", RegexOptions.IgnoreCase) Then Inner.Bold = True
   If Regex.IsMatch(Style, "font-style\s*:\s*(italic|oblique)", RegexOptions.IgnoreCase) Then Inner.Italic = True
   If Regex.IsMatch(Style, "text-decoration[^;]*underline", RegexOptions.IgnoreCase) Then Inner.Underline = True
   If Regex.IsMatch(Style, "text-decoration[^;]*line-through", RegexOptions.IgnoreCase) Then Inner.Strike = True
  End If
  Return Inner
 End Function

 ''' <summary>
 ''' Normalises a CSS or HTML colour to "#RRGGBB"; anything it cannot read gives "", meaning no
 ''' colour.
 ''' </summary>
 Private Shared Function ColorOf(Said As String) As String
  If Said = "" Then Return ""
  Try
   ' Only the first three numbers are read, so alpha is ignored; "rgb(300, 0, 16)" is clamped to
   ' "#FF0010".
   Dim Rgb As Match = Regex.Match(Said, "^rgba?\(\s*(\d+)[\s,]+(\d+)[\s,]+(\d+)", RegexOptions.IgnoreCase)
   Dim Hue As Drawing.Color
   If Rgb.Success Then
    Hue = Drawing.Color.FromArgb(Math.Min(255, Integer.Parse(Rgb.Groups(1).Value)), Math.Min(255, Integer.Parse(Rgb.Groups(2).Value)), Math.Min(255, Integer.Parse(Rgb.Groups(3).Value)))
   Else
    ' These keywords name no fixed colour, so they are treated as none.
    If Said.Equals("inherit", StringComparison.OrdinalIgnoreCase) OrElse Said.Equals("transparent", StringComparison.OrdinalIgnoreCase) OrElse Said.Equals("currentcolor", StringComparison.OrdinalIgnoreCase) OrElse Said.StartsWith("var(", StringComparison.OrdinalIgnoreCase) Then Return ""
    ' ColorTranslator handles hex forms and colour names; input it rejects throws and lands in the
    ' Catch.
    Hue = Drawing.ColorTranslator.FromHtml(Said)
   End If
   If Hue.IsEmpty Then Return ""
   Return "#" & Hue.R.ToString("X2") & Hue.G.ToString("X2") & Hue.B.ToString("X2")
  Catch ex As Exception
   Return ""
  End Try
 End Function

 Private Shared Sub Tidy(Runs As List(Of Run))
  ' Collapses whitespace as HTML does, across the runs of a paragraph.
  Dim Air As Boolean = True
  ' Air starts true so a paragraph's leading space is dropped; a break sets it again so the space
  ' after a break goes too; runs "a " and " b" become "a " and "b".
  For Each Piece As Run In Runs
   If Piece.IsBreak Then
    Air = True
   Else
    Dim Text As New StringBuilder
    For Each Ch As Char In Piece.Text
     If Ch = " "c Then
      If Not Air Then Text.Append(Ch)
      Air = True
     Else
      Text.Append(Ch)
      Air = False
     End If
    Next
    Piece.Text = Text.ToString()
   End If
  Next
  
  ' No space before a break, none at the end or the beginning of a paragraph.
  For I As Integer = 1 To Runs.Count - 1
   ' A space left at the end of a run just before a break is removed.
   If Runs(I).IsBreak AndAlso Not Runs(I - 1).IsBreak Then Runs(I - 1).Text = Runs(I - 1).Text.TrimEnd(" "c)
  Next
  ' Trailing breaks and runs left blank after trimming are removed until real text ends the
  ' paragraph.
  While Runs.Count > 0
   Dim Last As Run = Runs(Runs.Count - 1)
   If Last.IsBreak Then
    Runs.RemoveAt(Runs.Count - 1)
   Else
    Last.Text = Last.Text.TrimEnd(" "c)
    If Last.Text <> "" Then Exit While
    Runs.RemoveAt(Runs.Count - 1)
   End If
  End While
  While Runs.Count > 0 AndAlso Runs(0).IsBreak
   Runs.RemoveAt(0)
  End While
  
  ' Runs emptied by the whitespace pass are removed last, after the trims have had their look.
  Runs.RemoveAll(Function(R As Run) Not R.IsBreak AndAlso R.Text = "")
 End Sub

 ''' <summary>
 ''' Ordered decides the item type; Count is the number the next li in this list will get.
 ''' </summary>
 Private NotInheritable Class Counter
  Public Ordered As Boolean
  Public Count As Integer
 End Class

 ''' <summary>
 ''' Paragraph-level settings that blocks pass to the paragraphs they produce; Used is changed by
 ''' Flush and shared by every paragraph of one block.
 ''' </summary>
 Private NotInheritable Class Fmt
  Public Role As Role = Role.Normal
  Public Level As Integer
  Public Ordered As Boolean
  Public Number As Integer
  Public Align As String = ""
  Public Indent As Integer
  Public Used As Boolean
  ''' <summary>
  ''' Used for the body of a ul or ol, which drops the role and list settings but keeps alignment
  ''' and indent.
  ''' </summary>
  Public Function Plain() As Fmt
   ' Alignment and indent only.
   Return New Fmt With {.Align = Align, .Indent = Indent}
  End Function
 End Class
End Class
#End Region
#Region "PARAGRAPHS FROM RTF"
 
''' <summary>
''' Walks RTF one character at a time, keeping group-scoped character formatting in State and
''' paragraph settings in fields, and turns each paragraph end into a Para.
''' </summary>
Private NotInheritable Class RtfReader
 ''' <summary>
 ''' Font numbers mapped to the names read from the font table, used to spot monospaced fonts.
 ''' </summary>
 Private ReadOnly Fonts As New Dictionary(Of Integer, String)
 ''' <summary>
 ''' Colour table entries in order; an entry given no red, green or blue is "", the automatic
 ''' colour.
 ''' </summary>
 Private ReadOnly Colors As New List(Of String)
 ''' <summary>
 ''' Runs of the paragraph being read, turned into a Para and cleared by EndPara.
 ''' </summary>
 Private ReadOnly Runs As New List(Of Run)
 Private ReadOnly Paras As New List(Of Para)
 
 Private NotInheritable Class State
  Public Bold, Italic, Underline, Strike, Subscript, Superscript As Boolean
  Public Color, Font As Integer
  Public Skip, Ignorable As Boolean
  Public Dest As String = ""
  Public Link As String = ""
  Public Uc As Integer = 1
  
  ' The state for a new group; a pending \* does not carry into it.
  Public Function Copy() As State
   ' Skip, Dest and Link carry into nested groups, so groups inside a skipped or special
   ' destination stay there.
   Dim Copied As State = CType(Me.MemberwiseClone, State) : Copied.Ignorable = False : Return Copied
  End Function
 End Class
 
 ''' <summary>
 ''' Running number per list level 0 to 8 for ordered and bulleted items.
 ''' </summary>
 Private ReadOnly Counters(0 To 8) As Integer
 ''' <summary>
 ''' Whether the last item at each level was ordered, so a change of list type restarts the count.
 ''' </summary>
 Private ReadOnly Counted(0 To 8) As Boolean
 Private ReadOnly FontName As New StringBuilder
 
 Private ReadOnly InstBuffer As New StringBuilder
 Private ReadOnly MarkerBuffer As New StringBuilder
 ''' <summary>
 ''' TableFont is the font number being defined; Red, Green, Blue and HaveColor collect one colour
 ''' table entry until its semicolon.
 ''' </summary>
 Private TableFont, Red, Green, Blue As Integer
 Private HaveColor As Boolean
 ''' <summary>
 ''' Paragraph settings: \pard resets them, and they apply to each paragraph ended until the next
 ''' reset.
 ''' </summary>
 Private Align As String = ""
 Private LeftIndent As Integer
 Private IsItem, ItemOrdered As Boolean
 ''' <summary>
 ''' Decodes \'hh bytes; set by \ansicpg, or on first use by Decode.
 ''' </summary>
 Private Windows As System.Text.Encoding = Nothing
 
 ' Destinations whose content is skipped.
 Private Shared ReadOnly Silent As New HashSet(Of String)(StringComparer.Ordinal) From {"stylesheet", "info", "pict", "header", "footer", "headerl", "headerr", "headerf", "footerl", "footerr", "footerf", "footnote", "listtable", "listoverridetable", "generator", "filetbl", "rsidtbl", "revtbl", "themedata", "colorschememapping", "latentstyles", "datastore", "xmlnstbl", "pgdsctbl", "userprops", "object", "shpinst", "nonshppict"}
 
 ''' <summary>
 ''' Whole groups are handled through a stack: an opening brace saves the current state and
 ''' continues with a copy, and a closing brace restores it.
 ''' </summary>
 Public Function Read(Source As String) As List(Of Para)
  Dim Line As New State
  Dim Stack As New Stack(Of State)
  Dim I As Integer = 0
  While I < Source.Length
   Dim Ch As Char = Source(I)
   Select Case Ch
    Case "{"c
     Stack.Push(Line)
     Line = Line.Copy()
     I += 1
    Case "}"c
     Dim Closed As State = Line
     ' An unmatched closing brace keeps the current state instead of emptying the stack.
     If Stack.Count > 0 Then Line = Stack.Pop()
     ' EndGroup sees both the closed state and the restored one, so a field or marker group can
     ' act when it ends.
     EndGroup(Closed, Line)
     I += 1
    Case "\"c
     I = Control(Source, I + 1, Line)
    ' Raw line breaks carry no meaning in RTF and are skipped.
    Case ControlChars.Cr, ControlChars.Lf
     I += 1
    Case Else
     PutText(Line, Ch.ToString()) : I += 1
   End Select
  End While
  ' Text after the last \par still becomes a paragraph.
  EndPara()
  Return Paras
 End Function
 
 ''' <summary>
 ''' Returns the index just after the control word or symbol, including the one space that ends a
 ''' control word.
 ''' </summary>
 Private Function Control(Source As String, Where As Integer, S As State) As Integer
  Dim I As Integer = Where
  If I >= Source.Length Then Return I
  Dim Ch As Char = Source(I)
  Select Case Ch
   Case "\"c, "{"c, "}"c : PutText(S, Ch.ToString()) : Return I + 1
  End Select
  If Ch = "'"c Then
   Dim Code As Integer
   ' The hex pair is read in the document's code page; if it is not valid hex, nothing is added
   ' but all three characters are still consumed.
   If I + 2 < Source.Length AndAlso Integer.TryParse(Source.Substring(I + 1, 2), System.Globalization.NumberStyles.HexNumber, System.Globalization.CultureInfo.InvariantCulture, Code) Then PutText(S, Decode(CByte(Code)))
   Return I + 3
  End If
  ' \* marks the next control word as an optional destination; Word_ decides whether to skip it.
  If Ch = "*"c Then S.Ignorable = True : Return I + 1
  If Ch = "~"c Then PutText(S, ChrW(160)) : Return I + 1
  If Ch = "_"c Then PutText(S, "-") : Return I + 1
  ' A backslash before a line break counts as \par.
  If Ch = ControlChars.Cr OrElse Ch = ControlChars.Lf Then
   If Not S.Skip AndAlso S.Dest = "" Then EndPara()
   Return I + 1
  End If
  ' Other control symbols, such as \- or \|, are consumed and ignored.
  If Not Char.IsLetter(Ch) Then Return I + 1
  Dim Start As Integer = I
  While I < Source.Length AndAlso Char.IsLetter(Source(I))
   I += 1
  End While
  Dim Word As String = Source.Substring(Start, I - Start)
  Dim Param As Integer? = Nothing
  ' An optional sign and digits form the parameter, so "\fs24 Hello" gives word "fs", parameter
  ' 24, and stops at "H"; a lone "-" gives no parameter.
  If I < Source.Length AndAlso (Source(I) = "-"c OrElse Char.IsDigit(Source(I))) Then
   Dim NumStart As Integer = I : I += 1
   While I < Source.Length AndAlso Char.IsDigit(Source(I))
    I += 1
   End While
   Dim Q As Integer
   If Integer.TryParse(Source.Substring(NumStart, I - NumStart), System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture, Q) Then Param = Q
  End If
  If I < Source.Length AndAlso Source(I) = " "c Then I += 1
  If Word = "u" Then
   If Param.HasValue Then PutText(S, ChrW(If(Param.Value < 0, Param.Value + 65536, Param.Value) And &HFFFF))
   ' Skips the Uc fallback characters that follow; a \'hh counts as one, while a brace or another
   ' control word is left in place but still uses up a count.
   For J As Integer = 1 To S.Uc
    If I >= Source.Length Then Exit For
    If Source(I) = "\"c AndAlso I + 1 < Source.Length AndAlso Source(I + 1) = "'"c Then
     I += 4
    ElseIf Source(I) <> "\"c AndAlso Source(I) <> "{"c AndAlso Source(I) <> "}"c Then
     I += 1
    End If
   Next
   Return I
  End If
  Word_(S, Word, Param)
  Return I
 End Function
 
 Private Sub Word_(S As State, Word As String, Param As Integer?)
  ' After \* only fldinst is understood; any other optional destination is skipped with all its
  ' content.
  If S.Ignorable Then
   S.Ignorable = False
   If Word = "fldinst" Then
    S.Dest = "inst"
    Exit Sub
   End If
   S.Skip = True
   Exit Sub
  End If
  If S.Skip Then Exit Sub
  ' Listed destinations are skipped whole, including nested groups, since Skip carries into them.
  If Silent.Contains(Word) Then S.Skip = True : Exit Sub
  Select Case Word
   Case "fonttbl" : S.Dest = "fonttbl"
   ' Starting a colour table clears any earlier one, so indexes count from this table.
   Case "colortbl" : S.Dest = "colortbl" : Colors.Clear() : HaveColor = False
   ' The text of a list marker group is collected apart from the paragraph, and EndGroup uses it
   ' to judge the item type.
   Case "pntext", "listtext" : S.Dest = "marker" : MarkerBuffer.Clear()
   Case "fldinst" : S.Dest = "inst"
   Case "ansicpg"
    If Param.HasValue Then
     Try
      ' The provider makes code pages such as 1252 available; if the page still cannot be had,
      ' Decode falls back later.
      System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
      Windows = System.Text.Encoding.GetEncoding(Param.Value)
     Catch ex As Exception
      Windows = Nothing
     End Try
    End If
   Case "uc" : If Param.HasValue Then S.Uc = Math.Max(0, Param.Value)
  End Select
  ' Within the font and colour tables only their own control words count; inside marker and
  ' field-instruction groups, formatting words are ignored.
  If S.Dest = "colortbl" Then
   Select Case Word
    Case "red" : Red = Param.GetValueOrDefault() : HaveColor = True
    Case "green" : Green = Param.GetValueOrDefault() : HaveColor = True
    Case "blue" : Blue = Param.GetValueOrDefault() : HaveColor = True
   End Select
  ElseIf S.Dest = "fonttbl" Then
   If Word = "f" AndAlso Param.HasValue Then TableFont = Param.Value
  ElseIf S.Dest = "" Then
   Select Case Word
    ' Rows and sections end paragraphs like \par, so a table row becomes one paragraph with its
    ' cells separated by tabs.
    Case "par", "row", "sect", "page" : EndPara()
    ' \pard resets paragraph settings only; character formatting lives in State.
    Case "pard" : Align = "" : LeftIndent = 0 : IsItem = False
    Case "plain" : S.Bold = False : S.Italic = False : S.Underline = False : S.Strike = False : S.Subscript = False : S.Superscript = False : S.Color = 0 : S.Font = 0
    Case "line" : AddBreak()
    Case "tab", "cell" : AddText(S, vbTab)
    Case "emdash" : AddText(S, "—")
    Case "endash" : AddText(S, "–")
    Case "lquote" : AddText(S, "‘")
    Case "rquote" : AddText(S, "’")
    Case "ldblquote" : AddText(S, ChrW(&H201C))
    Case "rdblquote" : AddText(S, ChrW(&H201D))
    Case "bullet" : AddText(S, "•")
    Case "emspace", "enspace" : AddText(S, " ")
    Case "qc" : Align = "center"
    Case "qr" : Align = "right"
    Case "qj" : Align = "justify"
    Case "ql" : Align = ""
    Case "li" : LeftIndent = Param.GetValueOrDefault()
    ' A bare word or a non-zero parameter turns the flag on, so \b0 turns bold off.
    Case "b" : S.Bold = (Not Param.HasValue OrElse Param.Value <> 0)
    Case "i" : S.Italic = (Not Param.HasValue OrElse Param.Value <> 0)
    Case "ul", "uld", "uldb", "ulw", "ulth", "ulwave" : S.Underline = (Not Param.HasValue OrElse Param.Value <> 0)
    Case "ulnone" : S.Underline = False
    Case "strike", "striked" : S.Strike = (Not Param.HasValue OrElse Param.Value <> 0)
    Case "super" : S.Superscript = True : S.Subscript = False
    Case "sub" : S.Subscript = True : S.Superscript = False
    Case "nosupersub" : S.Superscript = False : S.Subscript = False
    Case "cf" : S.Color = Param.GetValueOrDefault()
    Case "f" : S.Font = Param.GetValueOrDefault()
   End Select
  End If
 End Sub
 
 Private Function Decode(Code As Byte) As String
  ' \'hh: a byte in the document's code page, Windows-1252 unless \ansicpg named another.
  If Windows Is Nothing Then
   Try
    System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
    Windows = System.Text.Encoding.GetEncoding(1252)
   Catch ex As Exception
    Return ChrW(CInt(Code))
   End Try
  End If
  Return Windows.GetString({Code})
 End Function
 
 ''' <summary>
 ''' Routes text by destination: font and colour tables are parsed, field instructions and list
 ''' markers buffered, and all other text added to the paragraph.
 ''' </summary>
 Private Sub PutText(S As State, Words As String)
  If S.Skip OrElse Words = "" Then Exit Sub
  Select Case S.Dest
   Case "fonttbl"
    For Each Ch As Char In Words
     ' A semicolon ends a font name, stored under the number the last \f set.
     If Ch = ";"c Then
      Fonts(TableFont) = FontName.ToString().Trim() : FontName.Clear()
     Else
      FontName.Append(Ch)
     End If
    Next
   Case "colortbl"
    For Each Ch As Char In Words
     ' Each semicolon ends one colour entry; "\red255\green0\blue0;" gives "#FF0000", a bare ";"
     ' gives "", and values over 255 are clamped.
     If Ch = ";"c Then Colors.Add(If(HaveColor, "#" & Math.Min(255, Red).ToString("X2") & Math.Min(255, Green).ToString("X2") & Math.Min(255, Blue).ToString("X2"), "")) : HaveColor = False : Red = 0 : Green = 0 : Blue = 0
    Next
   Case "inst" : InstBuffer.Append(Words)
   Case "marker" : MarkerBuffer.Append(Words)
   Case Else : AddText(S, Words)
  End Select
 End Sub
 
 Private Sub AddBreak()
  ' \line
  Runs.Add(New Run With {.IsBreak = True })
 End Sub
 
 Private Sub AddText(S As State, Words As String)
  If Words = "" Then Exit Sub
  ' The run takes the group's current formatting and link.
  Dim R As New Run With {.Text = Words, .Bold = S.Bold, .Italic = S.Italic, .Underline = S.Underline, .Strike = S.Strike, .Subscript = S.Subscript, .Superscript = S.Superscript, .Link = S.Link}
  ' Colour 0 and indexes past the table mean the automatic colour, so the run gets none.
  If S.Color > 0 AndAlso S.Color < Colors.Count Then R.Color = Colors(S.Color)
  ' Linked text loses underline and colour here; the writers give links their own look.
  If S.Link <> "" Then R.Underline = False : R.Color = ""
  Dim Family As String = Nothing
  ' Monospaced text is recognised only from font family names matching these patterns.
  If Fonts.TryGetValue(S.Font, Family) AndAlso System.Text.RegularExpressions.Regex.IsMatch(Family, "Consolas|Courier|Mono|Lucida Console|Fixed|Terminal", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then R.Mono = True
  Dim Last As Run = If(Runs.Count > 0, Runs(Runs.Count - 1), Nothing)
  ' Text arrives one character at a time, so characters with the same look are appended to the
  ' previous run rather than each making a run.
  If Last IsNot Nothing AndAlso Not Last.IsBreak AndAlso Last.LooksLike(R) Then Last.Text &= Words Else Runs.Add(R)
 End Sub
 
 ' At a group's end: a field instruction gives its link target, a list
 ' marker makes the paragraph an item.
 Private Sub EndGroup(Closed As State, Parent As State)
  ' The field instruction's HYPERLINK target goes on the field's group state, so the result group
  ' that follows inherits it and the link ends when the field group closes.
  If Closed.Dest = "inst" AndAlso Parent.Dest <> "inst" Then
   Dim Said As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(InstBuffer.ToString(), "HYPERLINK\s+""([^""]+)""", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
   If Said.Success Then Parent.Link = Said.Groups(1).Value
   InstBuffer.Clear()
  End If
  If Closed.Dest = "marker" AndAlso Parent.Dest <> "marker" Then
   Dim Marker As String = MarkerBuffer.ToString().Trim()
   IsItem = True
   ' A marker starting with letters or digits and then "." or ")", such as "1." or "(a)", marks an
   ' ordered item; any other marker makes a bulleted one.
   ItemOrdered = System.Text.RegularExpressions.Regex.IsMatch(Marker, "^\(?[0-9A-Za-z]+[.)]")
   MarkerBuffer.Clear()
  End If
 End Sub
 
 Private Sub EndPara()
  ' \par and end of document.
  While Runs.Count > 0 AndAlso Runs(Runs.Count - 1).IsBreak
   ' Trailing breaks are removed so a paragraph ending in \line does not keep an empty last line.
   Runs.RemoveAt(Runs.Count - 1)
  End While
  If HasWords(Runs) Then
   Dim One As New Para
   If IsItem Then
    One.Role = Role.Item
    ' Level comes from the left indent: \li720 is level 0 and \li1440 level 1, while indents below
    ' 720 also give 0; this mirrors RtfFrom's item indents.
    One.Level = Math.Max(0, Math.Min(8, LeftIndent \ 720 - 1))
    One.Ordered = ItemOrdered
    ' Deeper levels restart, so a new sublist under a later item counts from 1 again.
    For J As Integer = One.Level + 1 To 8
     Counters(J) = 0
    Next
    If Counted(One.Level) <> One.Ordered Then Counters(One.Level) = 0
    Counted(One.Level) = One.Ordered
    ' Numbers are counted here, not read from the marker, so consecutive items at one level are 1,
    ' 2, 3.
    Counters(One.Level) += 1
    One.Number = Counters(One.Level)
   Else
    ' Any non-item paragraph restarts every level's count for the next list.
    Array.Clear(Counters, 0, Counters.Length)
    One.Align = Align
    ' Whole 720-twip steps give the indent, so \li1080 becomes 1.
    One.Indent = Math.Max(0, LeftIndent \ 720)
   End If
   One.Runs.AddRange(Runs)
   Paras.Add(One)
  End If
  ' Runs are cleared even when the paragraph had no words, and the item flag is reset, while
  ' alignment and indent persist until \pard.
  Runs.Clear()
  IsItem = False
 End Sub
End Class
#End Region
End Class
