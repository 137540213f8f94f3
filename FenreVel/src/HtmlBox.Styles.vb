' These HtmlBox methods read and change the page's style rules by sending script text through Ask,
' awaiting its string reply, and parsing JSON replies with System.Text.Json. The read methods
' return an empty dictionary, a default HtmlLook or an empty list when the reply is empty text.
' Each write method awaits its change call, sets _Modified, and then awaits hb.snapshot(), so the
' snapshot is taken only after the change has finished.
Imports System.Text.Json

Partial Public Class HtmlBox
    Inherits UserControl

    Public Async Function GetStyleRuleAsync(Selector As String) As Task(Of Dictionary(Of String, String))
        Dim d As New Dictionary(Of String, String)
        Dim raw As String = Await Ask("hb.getRule(" & Quoted(Selector) & ")")
        If raw = "" Then Return d
        Using doc = JsonDocument.Parse(raw)
            For Each p In doc.RootElement.EnumerateObject()
                ' GetString gives Nothing for a JSON null and throws for numbers or other
                ' non-string values. Because the indexer assigns rather than adds, a repeated
                ' property name keeps its last value.
                d(p.Name) = p.Value.GetString()
            Next
        End Using
        Return d
    End Function

    Public Async Function GetStyleLookAsync(Selector As String) As Task(Of HtmlLook)
        Dim p As New HtmlLook
        Dim raw As String = Await Ask("hb.look(" & Quoted(Selector) & ")")
        ' An empty reply returns a fresh HtmlLook with none of its properties set from the page.
        If raw = "" Then Return p
        Using doc = JsonDocument.Parse(raw)
            Dim r = doc.RootElement
            Dim v As JsonElement
            ' Each property is copied only when its key is present, so missing keys keep
            ' HtmlLook's own defaults. A value of the wrong JSON kind, such as a string under
            ' "size", makes the Get call throw. Some keys differ from the property names: "left"
            ' fills Indent, "first" fills FirstLine and "right" fills MarginRight.
            If r.TryGetProperty("font", v) Then p.Font = v.GetString()
            If r.TryGetProperty("size", v) Then p.Size = v.GetSingle()
            If r.TryGetProperty("bold", v) Then p.Bold = v.GetBoolean()
            If r.TryGetProperty("italic", v) Then p.Italic = v.GetBoolean()
            If r.TryGetProperty("color", v) Then p.Color = v.GetString()
            If r.TryGetProperty("background", v) Then p.Background = v.GetString()
            If r.TryGetProperty("align", v) Then p.Align = v.GetString()
            If r.TryGetProperty("line", v) Then p.Line = v.GetSingle()
            If r.TryGetProperty("before", v) Then p.SpaceBefore = v.GetSingle()
            If r.TryGetProperty("after", v) Then p.SpaceAfter = v.GetSingle()
            If r.TryGetProperty("left", v) Then p.Indent = v.GetSingle()
            If r.TryGetProperty("first", v) Then p.FirstLine = v.GetSingle()
            If r.TryGetProperty("marker", v) Then p.Marker = v.GetString()
            If r.TryGetProperty("underline", v) Then p.Underline = v.GetBoolean()
            If r.TryGetProperty("bodyWidth", v) Then p.BodyWidth = v.GetSingle()
            If r.TryGetProperty("transform", v) Then p.Transform = v.GetString()
            If r.TryGetProperty("textShadow", v) Then p.TextShadow = v.GetBoolean()
            If r.TryGetProperty("sizePct", v) Then p.SizePercent = v.GetSingle()
            If r.TryGetProperty("borderTop", v) Then p.BorderTop = v.GetSingle()
            If r.TryGetProperty("borderRight", v) Then p.BorderRight = v.GetSingle()
            If r.TryGetProperty("borderBottom", v) Then p.BorderBottom = v.GetSingle()
            If r.TryGetProperty("borderLeft", v) Then p.BorderLeft = v.GetSingle()
            If r.TryGetProperty("borderColor", v) Then p.BorderColor = v.GetString()
            If r.TryGetProperty("borderStyle", v) Then p.BorderStyle = v.GetString()
            If r.TryGetProperty("padV", v) Then p.PaddingVertical = v.GetSingle()
            If r.TryGetProperty("padH", v) Then p.PaddingHorizontal = v.GetSingle()
            If r.TryGetProperty("radius", v) Then p.Radius = v.GetSingle()
            If r.TryGetProperty("shadow", v) Then p.Shadow = v.GetBoolean()
            If r.TryGetProperty("widthPct", v) Then p.WidthPercent = v.GetSingle()
            If r.TryGetProperty("maxPct", v) Then p.MaxWidthPercent = v.GetSingle()
            If r.TryGetProperty("placement", v) Then p.Placement = v.GetString()
            If r.TryGetProperty("right", v) Then p.MarginRight = v.GetSingle()
            If r.TryGetProperty("collapse", v) Then p.Collapsed = v.GetBoolean()
            If r.TryGetProperty("spacing", v) Then p.Spacing = v.GetSingle()
            If r.TryGetProperty("vAlign", v) Then p.VerticalAlign = v.GetString()
            If r.TryGetProperty("captionSide", v) Then p.CaptionSide = v.GetString()

        End Using
        Return p
    End Function

    Public Async Function GetUsedStylesAsync() As Task(Of List(Of String))
        Dim lst As New List(Of String)
        Dim raw As String = Await Ask("hb.used()")
        If raw = "" Then Return lst
        Using doc = JsonDocument.Parse(raw)
            ' EnumerateArray throws if the reply's root is not a JSON array.
            For Each p In doc.RootElement.EnumerateArray()
                lst.Add(p.GetString())
            Next
        End Using
        Return lst
    End Function

    Public Async Function CountExceptionsAsync(Optional Selector As String = "") As Task(Of Integer)
        Dim txt = Await Ask("hb.exceptions(" & Quoted(Selector) & ")")
        ' If TryParse fails, n stays 0, so an empty or non-numeric reply counts as zero
        ' exceptions.
        Dim n As Integer : Integer.TryParse(txt, n) : Return n
    End Function

    Public Async Function ResetExceptionsAsync(Optional Selector As String = "") As Task
        ' The trailing ;'' makes an empty string literal the script's last expression, whatever
        ' hb.resetExceptions returns.
        Await Ask("hb.resetExceptions(" & Quoted(Selector) & ");''")
        _Modified = True : Await Ask("hb.snapshot();''")
    End Function

    Public Async Function SetStyleRuleAsync(Selector As String, Properties As IDictionary(Of String, String)) As Task
        Dim d As New Dictionary(Of String, String)
        For Each kv In Properties
            ' Blank or whitespace-only values become Nothing, which JsonSerializer writes as null.
            ' For example, {"color":" ","font":"Arial"} is sent as {"color":null,"font":"Arial"}.
            d(kv.Key) = If(String.IsNullOrWhiteSpace(kv.Value), Nothing, kv.Value)
        Next
        ' The serialized dictionary is placed straight into the script as an object literal. Only
        ' the selector goes through Quoted.
        Await Ask("hb.setRule(" & Quoted(Selector) & "," & JsonSerializer.Serialize(d) & ");''")
        _Modified = True : Await Ask("hb.snapshot();''")
    End Function

    Public Async Function ReplaceStylesheetAsync(Css As String) As Task
        ' The whole stylesheet text goes through Quoted as a single argument.
        Await Ask("hb.replaceSheet(" & Quoted(Css) & ");''")
        _Modified = True : Await Ask("hb.snapshot();''")
    End Function
End Class
