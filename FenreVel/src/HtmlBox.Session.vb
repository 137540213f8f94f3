' Drives a browser-hosted editor page by building script calls and reading back their results.
' BeginSession pushes the stored settings into the page once it is ready and then completes Ready.
' Messages from the page arrive as JSON and become .NET values: ReadFormat builds an HtmlFormat
' and PassKey raises ShortcutPressed. The public getters and setters go through Ask, and some keep
' cached copies in _Html, _Text and _Modified. VerbName gives the command tokens the script
' expects, and they match the property names ReadFormat reads.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.Text.Json

Partial Public Class HtmlBox
    Inherits UserControl

#Region "Private Components"

    ' The bridge settings and document are applied the moment the page
    ' is ready; callers may assign before or after.


#End Region

    ''' <summary>
    ''' Each stored setting becomes one script call. Optional settings are sent only when set: a
    ''' non-empty frame, a palette, context entries, and so on. The calls are issued without
    ''' awaiting. Ready is completed last, so code waiting on Ready resumes only after every call
    ''' has been issued.
    ''' </summary>
    Private Sub BeginSession()
        If _FrameHtml <> "" Then
            Browser.CoreWebView2.ExecuteScriptAsync("hb.frame(" & Quoted(_FrameHtml) & ");")
        End If
        ' One configure call carries the support name, the locked flag and the default stylesheet
        ' together, each quoted for safe embedding in script.
        Dim Configure As String =
            "hb.configure(" & Quoted(SupportName()) & "," & Flag(_Locked) & "," & Quoted(DefaultStylesheet) & ");"
        Browser.CoreWebView2.ExecuteScriptAsync(Configure)
        Browser.CoreWebView2.ExecuteScriptAsync("hb.setScope(" & Quoted(ScopeName(_LookScope)) & ");")
        If _HighlightPalette IsNot Nothing Then
            Browser.CoreWebView2.ExecuteScriptAsync("hb.fixHighlights(" & Quoted(PaletteJson()) & ");")
        End If
        ' Right-click writing is switched on only when at least one context entry exists. An empty
        ' list leaves the page's own behaviour alone.
        If _ContextEntries.Count > 0 Then
            Browser.CoreWebView2.ExecuteScriptAsync("hb.rightClickWrites(true);")
        End If
        If _LinksFiles Then Browser.CoreWebView2.ExecuteScriptAsync("hb.linksFiles(true);")
        If _UnclassedCenter Then Browser.CoreWebView2.ExecuteScriptAsync("hb.unclassedCenter(true);")
        ' This setting is inverted compared with its neighbours: a call goes out only when tables
        ' are turned off.
        If Not _Tables Then Browser.CoreWebView2.ExecuteScriptAsync("hb.tables(false);")
        If _TableOnly Then Browser.CoreWebView2.ExecuteScriptAsync("hb.tableOnly(true);")
        ' The pair is sent only when the first root is non-empty; the second root is passed as it
        ' stands, empty or not.
        If _FileRoots.Item1 <> "" Then
            Browser.CoreWebView2.ExecuteScriptAsync(
                "hb.fileRoots(" & Quoted(_FileRoots.Item1) & "," & Quoted(_FileRoots.Item2) & ");")
        End If
        ' Either setting alone triggers the call. For example, _WritesEntities False with
        ' _SourceWidth 80 sends hb.writing with a false flag and 80.
        If _WritesEntities OrElse _SourceWidth > 0 Then
            Browser.CoreWebView2.ExecuteScriptAsync(
                "hb.writing(" & Flag(_WritesEntities) & "," & CStr(_SourceWidth) & ");")
        End If
        ' TrySetResult is used so that running the session a second time does not throw on an
        ' already completed task.
        Ready.TrySetResult(True)
    End Sub

    ' Splits a data address carrying a bitmap encoded in Base64 into its
    ' media kind and decoded bytes; an address of any other form yields
    ' no bytes.
    Private Shared Function DecodedData(ByVal Address As String, ByRef Kind As String) As Byte()
        Kind = ""
        If String.IsNullOrEmpty(Address) OrElse Not Address.StartsWith("data:", StringComparison.OrdinalIgnoreCase) Then Return Nothing

        ' The first comma ends the metadata. For "data:image/png;base64,AAAA" the comma is at
        ' index 21, so Meta becomes "image/png;base64".
        Dim Comma As Integer = Address.IndexOf(","c)
        If Comma < 0 Then Return Nothing
        ' The metadata between the markers declares the media kind and the
        ' Base64 encoding; any other encoding does not hold bitmap text.
        Dim Meta As String = Address.Substring(5, Comma - 5)
        If Not Meta.EndsWith(";base64", StringComparison.OrdinalIgnoreCase) Then Return Nothing
        ' Seven characters are dropped for ";base64", which leaves "image/png" as the kind in the
        ' example above.
        Kind = Meta.Substring(0, Meta.Length - 7)
        Try
            ' Malformed Base64 makes FromBase64String throw, and the caller then gets Nothing.
            ' Kind has already been set by this point and keeps its value.
            Return Convert.FromBase64String(Address.Substring(Comma + 1))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Shared Function ReadFormat(ByVal Value As JsonElement) As HtmlFormat
        ' Defaults cover every property the page leaves out: a "p" block, "left" alignment and
        ' empty strings elsewhere. Flags and Size keep their type defaults.
        Dim State As New HtmlFormat With {.Block = "p", .ClassName = "", .Cell = "", .Inline = "", .Align = "left", .Font = "", .Color = "", .Link = "", .Flow = ""}
        Dim [Property] As JsonElement
        If Value.TryGetProperty("plain", [Property]) Then State.IsPlain = [Property].GetBoolean()
        If Value.TryGetProperty("bold", [Property]) Then State.Bold = [Property].GetBoolean()
        If Value.TryGetProperty("italic", [Property]) Then State.Italic = [Property].GetBoolean()
        If Value.TryGetProperty("emphasis", [Property]) Then State.Emphasis = [Property].GetBoolean()
        If Value.TryGetProperty("underline", [Property]) Then State.Underline = [Property].GetBoolean()
        If Value.TryGetProperty("strike", [Property]) Then State.Strike = [Property].GetBoolean()
        If Value.TryGetProperty("sub", [Property]) Then State.Subscript = [Property].GetBoolean()
        If Value.TryGetProperty("sup", [Property]) Then State.Superscript = [Property].GetBoolean()
        If Value.TryGetProperty("ul", [Property]) Then State.BulletList = [Property].GetBoolean()
        If Value.TryGetProperty("ol", [Property]) Then State.NumberList = [Property].GetBoolean()
        If Value.TryGetProperty("block", [Property]) Then State.Block = [Property].GetString()
        If Value.TryGetProperty("cls", [Property]) Then State.ClassName = [Property].GetString()
        If Value.TryGetProperty("cell", [Property]) Then State.Cell = [Property].GetString()
        If Value.TryGetProperty("inline", [Property]) Then State.Inline = [Property].GetString()
        If Value.TryGetProperty("align", [Property]) Then State.Align = [Property].GetString()
        If Value.TryGetProperty("font", [Property]) Then State.Font = [Property].GetString()
        If Value.TryGetProperty("size", [Property]) Then State.Size = [Property].GetSingle()
        If Value.TryGetProperty("color", [Property]) Then State.Color = [Property].GetString()
        If Value.TryGetProperty("link", [Property]) Then State.Link = [Property].GetString()
        If Value.TryGetProperty("flow", [Property]) Then State.Flow = [Property].GetString()
        If Value.TryGetProperty("collapsed", [Property]) Then State.Collapsed = [Property].GetBoolean()
        If Value.TryGetProperty("canUndo", [Property]) Then State.CanUndo = [Property].GetBoolean()
        If Value.TryGetProperty("canRedo", [Property]) Then State.CanRedo = [Property].GetBoolean()
        Return State
    End Function

    ''' <summary>
    ''' A message with a name is a named command, and only "link" acts on it. A message without a
    ''' name is a key press rebuilt as a Keys value.
    ''' </summary>
    Private Sub PassKey(ByVal Message As JsonElement)
        Dim [Property] As JsonElement
        If Message.TryGetProperty("name", [Property]) Then
            If [Property].GetString() = "link" Then PromptForLink()
            Return
        End If
        ' Letters map through their upper case, so "b" gives Keys.B. Digits gain a "D" prefix, so
        ' "7" gives Keys.D7. Names such as "F5" parse directly, and any other key is dropped.
        Dim Name As String = Message.GetProperty("key").GetString()
        Dim Key As Keys
        If Name.Length = 1 AndAlso Char.IsLetter(Name(0)) Then
            Key = CType([Enum].Parse(GetType(Keys), Name.ToUpperInvariant()), Keys)
        ElseIf Name.Length = 1 AndAlso Char.IsDigit(Name(0)) Then
            Key = CType([Enum].Parse(GetType(Keys), "D" & Name), Keys)
        ElseIf Name.Length >= 2 AndAlso Name(0) = "F"c AndAlso Char.IsDigit(Name(1)) Then
            Key = CType([Enum].Parse(GetType(Keys), Name), Keys)
        Else
            Return
        End If
        ' Modifiers are ORed onto the key. Ctrl+Shift with "b" raises Keys.B Or Keys.Control Or
        ' Keys.Shift.
        If Message.GetProperty("ctrl").GetBoolean() Then Key = Key Or Keys.Control
        If Message.GetProperty("shift").GetBoolean() Then Key = Key Or Keys.Shift
        If Message.GetProperty("alt").GetBoolean() Then Key = Key Or Keys.Alt
        RaiseEvent ShortcutPressed(Key)
    End Sub

    ''' <summary>
    ''' Converts a verb into the command token used by the page script. A verb with no case here
    ''' yields an empty string.
    ''' </summary>
    Private Shared Function VerbName(ByVal Verb As HtmlVerb) As String
        Select Case Verb
            Case HtmlVerb.Bold : Return "bold"
            Case HtmlVerb.Italic : Return "italic"
            Case HtmlVerb.Emphasis : Return "emphasis"
            Case HtmlVerb.Underline : Return "underline"
            Case HtmlVerb.Strike : Return "strike"
            Case HtmlVerb.Subscript : Return "sub"
            Case HtmlVerb.Superscript : Return "sup"
            Case HtmlVerb.BulletList : Return "ul"
            Case HtmlVerb.NumberList : Return "ol"
            Case HtmlVerb.AlignLeft : Return "left"
            Case HtmlVerb.AlignCenter : Return "center"
            Case HtmlVerb.AlignRight : Return "right"
            Case HtmlVerb.Justify : Return "justify"
            Case HtmlVerb.Indent : Return "indent"
            Case HtmlVerb.Outdent : Return "outdent"
            Case HtmlVerb.FlowLeft : Return "flowLeft"
            Case HtmlVerb.FlowRight : Return "flowRight"
            Case HtmlVerb.ClearFormatting : Return "clear"
            Case HtmlVerb.RemoveLink : Return "unlink"
            Case HtmlVerb.HorizontalRule : Return "hr"
            Case HtmlVerb.Undo : Return "undo"
            Case HtmlVerb.Redo : Return "redo"
            Case HtmlVerb.Cut : Return "cut"
            Case HtmlVerb.Copy : Return "copy"
            Case HtmlVerb.SelectAll : Return "selectAll"
            Case HtmlVerb.InsertRowAbove : Return "insertRowAbove"
            Case HtmlVerb.InsertRowBelow : Return "insertRowBelow"
            Case HtmlVerb.InsertColumnLeft : Return "insertColumnLeft"
            Case HtmlVerb.InsertColumnRight : Return "insertColumnRight"
            Case HtmlVerb.DeleteRow : Return "deleteRow"
            Case HtmlVerb.DeleteColumn : Return "deleteColumn"
            Case HtmlVerb.HeadingRow : Return "headingRow"
            Case HtmlVerb.HeadingColumn : Return "headingColumn"
            Case HtmlVerb.DeleteTable : Return "deleteTable"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Evaluates any script expression in the page and returns its text result through Ask.
    ''' </summary>
    Public Function Probe(ByVal Expression As String) As Task(Of String)
        Return Ask(Expression)
    End Function

    ''' <summary>
    ''' Each disposal has its own Try, so a failure in the browser still lets the toolbar be handled
    ''' and MyBase.Dispose run.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            Try
                Browser.Dispose()
            Catch ex As Exception
            End Try
            Try
                ' A toolbar still parented into a form is that form's to
                ' dispose; only a detached toolbar dies here.
                If _Toolbar.Parent Is Nothing Then _Toolbar.Dispose()
            Catch ex As Exception
            End Try
        End If
        MyBase.Dispose(disposing)
    End Sub

    Public Async Function GetHtmlAsync() As Task(Of String)
        Dim Value As String = Await Ask("hb.getHtml()")
        ' An empty reply leaves the cached _Html in place, so the caller gets the last known
        ' content instead of an empty string.
        If Value <> "" Then _Html = Value
        Return _Html
    End Function

    Public Async Function GetBlocksAsync() As Task(Of List(Of String))
        ' The page serialises the blocks itself, so the reply is JSON text. An empty reply, a JSON
        ' null or malformed text each give an empty list.
        Dim Encoded As String = Await Ask("JSON.stringify(hb.getBlocks())")
        If Encoded = "" Then Return New List(Of String)
        Try
            Return If(JsonSerializer.Deserialize(Of List(Of String))(Encoded), New List(Of String))
        Catch ex As Exception
            Return New List(Of String)
        End Try
    End Function

    Public Async Function GetTextAsync() As Task(Of String)
        ' Unlike GetHtmlAsync, an empty reply here overwrites the cached _Text.
        _Text = Await Ask("hb.getText()")
        Return _Text
    End Function

    Public Async Function GetStylesheetAsync() As Task(Of String)
        Return Await Ask("hb.getSheet()")
    End Function

    Public Async Function SetStylesheetAsync(ByVal Css As String) As Task
        ' The trailing '' makes the script's value an empty string instead of whatever setSheet
        ' returns.
        Await Ask("hb.setSheet(" & Quoted(Css) & ");''")
        ' The control is marked modified before the snapshot is requested, and the snapshot comes
        ' only after the new sheet has been applied.
        _Modified = True
        Await Ask("hb.snapshot();''")
    End Function

    Public Async Function SetExtraStyleAsync(ByVal Name As String, ByVal Css As String) As Task
        ' Unlike SetStylesheetAsync, this neither sets _Modified nor requests a snapshot.
        Await Ask("hb.setExtraStyle(" & Quoted(Name) & "," & Quoted(Css) & ");''")
    End Function

End Class
