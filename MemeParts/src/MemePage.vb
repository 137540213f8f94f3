Imports System.Globalization
Imports System.Net
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions

Public NotInheritable Class MemePage

    Public Const Placeholder As String = "Your words here"
    Public Const StandardFit As Double = 9.0
    Public Const LeastFit As Double = 3.0
    Public Const MostFit As Double = 12.0

    Public Shared ReadOnly Measure As String = MeasureFrom(MostFit)
    ''' <summary>
    ''' Reports '' without a document and 'none' without a picture. Reports 'deep' when the picture
    ''' is wrapped more than one level down, 'first' when nothing needs doing, and 'moved' after
    ''' moving it to the start of the body. A float only wraps words that come after it, so the
    ''' picture must lead.
    ''' </summary>
    Public Shared ReadOnly PictureFirst As String = "(function(){" &
        "var d=document.getElementById('doc').contentDocument;" &
        "if(!d||!d.body)return '';" &
        "var b=d.body;" &
        "var img=b.querySelector('img.art');if(!img)return 'none';" &
        "var p=(img.parentElement===b)?img:img.parentElement;" &
        "if(p.parentElement!==b)return 'deep';" &
        "if(b.firstElementChild===p)return 'first';" &
        "b.insertBefore(p,b.firstChild);" &
        "return 'moved';})()"

    Private Const StartMark As String = "/* meme layout "
    Private Const EndMark As String = "/* end meme layout */"

    Private Sub New()
    End Sub

    ''' <summary> Builds the Measure script for a given starting size: it tries sizes down to three and
    '''       reports the first one at which the words fit. </summary>
    Public Shared Function MeasureFrom(StartCqw As Double) As String
        ' Starting sizes are held between LeastFit and MostFit. The loop steps down by 0.5 and stops at
        ' the first size where no word block is wider than itself and the lowest block ends within
        ' the body height, with one pixel of slack for rounding. If even LeastFit does not fit,
        ' the loop runs out and the script reports 2.5.
        Dim Start As Double = Math.Max(LeastFit, Math.Min(MostFit, StartCqw))
        ' The script gives an empty string when the frame has no document, no words or no size, or
        ' when the body lacks the layout's overflow and container rules, because the sizes only
        ' mean something in that layout. Sizes are set inline as s percent of the body width, so s
        ' of 8 on a 600px body is 48px. Each block's earlier inline size and priority are put back
        ' before returning.
        Return "(function(){" &
            "var d=document.getElementById('doc').contentDocument;" &
            "if(!d||!d.body)return '';" &
            "var b=d.body;" &
            "var list=Array.prototype.filter.call(b.children,function(e){return e.tagName!=='IMG'&&!e.querySelector('img.art')&&/\S/.test(e.textContent);});" &
            "if(!list.length)return '';" &
            "var W=b.clientWidth,H=b.clientHeight;" &
            "if(!W||!H)return '';" &
            "var cs=d.defaultView.getComputedStyle(b);" &
            "if(cs.overflow!=='hidden'||cs.containerType!=='inline-size')return '';" &
            "var was=list.map(function(e){return [e.style.getPropertyValue('font-size'),e.style.getPropertyPriority('font-size')];});" &
            "var s=" & Start.ToString(CultureInfo.InvariantCulture) & ";" &
            "for(;s>=" & LeastFit.ToString(CultureInfo.InvariantCulture) & ";s-=0.5){" &
            "list.forEach(function(e){e.style.setProperty('font-size',(s*W/100)+'px','important');});" &
            "var t=b.getBoundingClientRect();" &
            "var foot=0;var wide=false;" &
            "list.forEach(function(e){foot=Math.max(foot,e.getBoundingClientRect().bottom-t.top+b.scrollTop);if(e.scrollWidth>e.clientWidth+1)wide=true;});" &
            "if(!wide&&foot<=H+1)break;}" &
            "list.forEach(function(e,i){if(was[i][0])e.style.setProperty('font-size',was[i][0],was[i][1]);else e.style.removeProperty('font-size');});" &
            "return String(s);})()"
    End Function

    ''' <summary> Upgrades a saved word-size given in real CSS (pt or px) to a percentage of the meme's
    '''       width, which is the unit the page uses; cqw percentages pass through as they stand, and an
    '''       unusable size gives Nothing. </summary>
    Public Shared Function SizeAsShare(Said As String, BodyWidthPx As Double) As Double?
        If String.IsNullOrWhiteSpace(Said) Then Return Nothing
        Dim Lowered As String = Said.Trim().ToLowerInvariant()
        Dim Amount As Double
        For Each Mark In {"cqw", "pt", "px"}
            If Lowered.EndsWith(Mark, StringComparison.Ordinal) _
                AndAlso Double.TryParse(Lowered.Substring(0, Lowered.Length - Mark.Length).Trim(),
                                        NumberStyles.Float, CultureInfo.InvariantCulture, Amount) Then
                Select Case Mark
                    Case "cqw" : Return Amount
                    ' Points become pixels at 96 per 72, then a share of the width: 12pt on an
                    ' 800px body is 16px, which is 2cqw. A width of zero or less gives Nothing for
                    ' pt and px, while cqw needs no width.
                    Case "pt" : Return If(BodyWidthPx > 0, CType(Amount * 96.0 / 72.0 / BodyWidthPx * 100.0, Double?), Nothing)
                    Case Else : Return If(BodyWidthPx > 0, CType(Amount / BodyWidthPx * 100.0, Double?), Nothing)
                End Select
            End If
        Next
        Return Nothing
    End Function

    ''' <summary> A size as the page wants it: a number followed by "cqw". </summary>
    Private Shared Function Cq(Value As Double) As String
        ' Invariant culture keeps a dot as the decimal mark in CSS whatever the locale, and
        ' 2.66667 becomes 2.667cqw.
        Return Value.ToString("0.###", CultureInfo.InvariantCulture) & "cqw"
    End Function

    ''' <summary> The letter style sheet, with the settings in Mine laid over the defaults. </summary>
    Public Shared Function Letters(Optional Mine As IDictionary(Of String, String) = Nothing) As String
        Dim One As New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)("font-family", "Impact, ""Arial Narrow"", ""Arial Black"", sans-serif"),
            New KeyValuePair(Of String, String)("font-weight", "400"),
            New KeyValuePair(Of String, String)("line-height", "1.05"),
            New KeyValuePair(Of String, String)("text-transform", "uppercase"),
            New KeyValuePair(Of String, String)("color", "#ffffff"),
            New KeyValuePair(Of String, String)("-webkit-text-stroke", "0.4cqw #000000"),
            New KeyValuePair(Of String, String)("paint-order", "stroke fill"),
            New KeyValuePair(Of String, String)("text-shadow", "0 0.5cqw 0 #000000")}
        For Each Reading As KeyValuePair(Of String, String) In If(Mine, New Dictionary(Of String, String))
            ' Settings that MemeMemory.Clean rejects are left out.
            If Not MemeMemory.Clean(Reading.Key) OrElse Not MemeMemory.Clean(Reading.Value) Then Continue For
            ' Keys match ignoring case. A match keeps the default's spelling and takes the new
            ' value, and unmatched settings go at the end in their given order.
            Dim At As Integer = One.FindIndex(Function(L) String.Equals(L.Key, Reading.Key, StringComparison.OrdinalIgnoreCase))
            If At >= 0 Then
                One(At) = New KeyValuePair(Of String, String)(One(At).Key, Reading.Value)
            Else
                One.Add(Reading)
            End If
        Next
        Dim Text As New StringBuilder()
        ' h1 and p get the same block, which is why LettersIn only needs to read the h1 one.
        For Each Picked As String In {"h1", "p"}
            Text.Append(Picked).Append(" {").Append(vbLf)
            For Each Reading In One
                Text.Append("  ").Append(Reading.Key).Append(": ").Append(Reading.Value).Append(";").Append(vbLf)
            Next
            Text.Append("}" & vbLf)
        Next
        Return Text.ToString()
    End Function

    ''' <summary> Generated Style for body, img.art, h1, p </summary>
    Public Shared Function Layout(Look As MemeLook) As String
        Look.Safe()
        Dim Canvas As Size = Look.CanvasSize()
        ' For a 1200 by 900 canvas this is 75, so heights below can be given in cqw like widths.
        Dim HeightPct As Double = Canvas.Height / Canvas.Width * 100.0 ' canvas height as percentage of width
        ' Pos is read as the row and then the column of a three by three grid, so 5 is the middle
        ' row, right column. A Pos outside 0 to 8 makes the array lookups below throw.
        Dim Down As Integer = Look.Pos \ 3
        Dim Across As Integer = Look.Pos Mod 3
        Dim Anchor As String = {"left", "center", "right"}(Across)
        Dim Backing As String = "transparent"
        If Look.Color1 <> "" Then Backing = If(Look.Gradient AndAlso Look.Color2 <> "", "linear-gradient(160deg, " & Look.Color1 & ", " & Look.Color2 & ")", Look.Color1)

        Dim One As New StringBuilder()
        ' The choices ride at the top as a comment, so re-opening the sheet picks them straight back up.
        One.Append(StartMark).Append(JsonSerializer.Serialize(Look)).AppendLine(" */")

        ' ForPhotograph drops every line ending in this marker, so the marker must stay last on
        ' the line.
        One.AppendLine("html { background: #3a3a3a; overflow: hidden; } /* editor only */")
        ' The canvas is a fixed block in the middle of the page, even if the viewer's screen is not
        ' in the right ratio.
        One.AppendLine("body { container-type: inline-size; box-sizing: border-box; margin: 0 auto; padding: 0; " &
                       "position: relative; overflow: hidden; " &
                       "width: min(100%, calc(100vh * " & Canvas.Width & " / " & Canvas.Height & "), " & Canvas.Width & "px); " &
                       "aspect-ratio: " & Canvas.Width & " / " & Canvas.Height & "; " &
                       "background: " & Backing & "; }")
        One.AppendLine("p:has(> img.art) { margin: 0; padding: 0; }")
        Dim Share As String = Cq(If(Look.Fit > 0, Look.Fit, StandardFit))
        Dim Words As String = "body > p:not(:has(> img.art))"

        If Look.Wraps() Then
            ' The words flow around the picture. Its shape is measured in its own pixels, so its height
            ' starts at the canvas height, its width follows the ratio, and both are clamped to the canvas width.
            Dim Aspect As Double = If(Look.ArtHeight > 0, Look.ArtWidth / Look.ArtHeight, 1.0)
            ' A 1000 by 500 canvas gives H of 50. A 400 by 100 picture then gives W of 200, which
            ' is clamped to 100 with H of 25.
            Dim H As Double = HeightPct, W As Double = H * Aspect
            If W > 100.0 Then : W = 100.0 : H = W / Aspect : End If
            ' The picture floats on the side away from where the words are anchored.
            Dim Side As String = If(Across = 0, "right", "left")
            ' Drops of 2, 28 or 56 percent of the canvas height, turned into cqw: 28 on a 4:3
            ' canvas is 21cqw.
            Dim Drop As Double = {2.0, 28.0, 56.0}(Down) * HeightPct / 100.0
            One.AppendLine("body { display: flow-root; }")
            ' Margin counts tenths of a cqw, so 15 gives a shape margin of 1.5cqw.
            One.AppendLine("img.art { float: " & Side & "; width: " & Cq(W) & "; height: " & Cq(H) &
                           "; shape-outside: url(""" & Look.Art & """); shape-image-threshold: 0.5; shape-margin: " & Cq(Look.Margin / 10.0) & "; }")
            ' The measuring script sets sizes inline with important, which outranks this rule
            ' while it measures.
            One.AppendLine("h1, p { font-size: " & Share & " !important; }")
            ' :where gives these rules no specificity, so any rule the writer adds to h1 or p wins
            ' over these margins and alignments.
            One.AppendLine(":where(body > h1) { position: relative; z-index: 1; margin: " & Cq(Drop) & " 4cqw 0 4cqw; text-align: " & Anchor & "; }")
            One.AppendLine(":where(" & Words & ") { position: relative; z-index: 1; margin: 0 4cqw; text-align: " & Anchor & "; }")
        Else
            ' Words over the picture, as a set of stacked bars each anchored vertically and horizontally
            Dim DownFlex As String = {"flex-start", "center", "flex-end"}(Down)
            Dim SideFlex As String = {"flex-start", "center", "flex-end"}(Across)
            One.AppendLine("body { display: flex; flex-direction: column; justify-content: " & DownFlex & "; align-items: " & SideFlex & "; }")
            Dim Fit As String = If(Look.Whole, "contain", "cover")
            One.AppendLine("img.art { position: absolute; left: 0; top: 0; width: 100%; height: 100%; object-fit: " & Fit & "; z-index: 0; pointer-events: none; }")
            One.AppendLine("h1, p { font-size: " & Share & " !important; }")
            One.AppendLine(":where(body > h1, " & Words & ") { position: relative; z-index: 1; margin: 4cqw; max-width: calc(100% - 8cqw); text-align: " & Anchor & "; }")
        End If
        ' WithLook replaces everything from the start mark through this end mark, so all generated
        ' layout must be written before it.
        One.AppendLine(EndMark)
        Return One.ToString()
    End Function

    ''' <summary> The short name a picture should go out with: the words at the top of the meme, cut down
    '''       to letters, digits, spaces and dashes, or the meme's own name when there are no words yet. </summary>
    Public Shared Function PictureStem(Html As String, Folder As String) As String
        ' Trailing separators are trimmed so a path ending in a slash still yields the folder's
        ' name, and Nothing becomes an empty name.
        Dim Name As String = IO.Path.GetFileNameWithoutExtension((Folder & "").TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar))
        ' Only a folder still named the way saving names a fresh one may be given words; one that
        ' has been renamed stands on its own and keeps its name.
        If Not Regex.IsMatch(Name, "^Meme(-\d{6}-\d{6})?$") Then Return Name
        Dim Top = Regex.Match(Html & "", "<h1[^>]*>(.*?)</h1>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not Top.Success Then Return Name
        ' Inner tags become spaces so words split by a <br> stay apart.
        Dim Plain As String = WebUtility.HtmlDecode(Regex.Replace(Top.Groups(1).Value, "<[^>]*>", " "))
        Dim Clean As String = New String(Plain.Where(Function(C) Char.IsLetterOrDigit(C) OrElse C = " "c OrElse C = "-"c).ToArray())
        ' At most six words, then at most sixty characters.
        Dim Words As String = String.Join(" ", Clean.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries).Take(6))
        If Words.Length > 60 Then Words = Words.Substring(0, 60).TrimEnd()
        ' The placeholder, in any letter case, never names a picture.
        If Words = "" OrElse String.Equals(Words, Placeholder, StringComparison.OrdinalIgnoreCase) Then Return Name
        Return Words
    End Function

    ''' <summary> Read the letter style settings back out of a page, so that if any were changed,
    '''       the changes remain with the saved page. </summary>
    Public Shared Function LettersIn(Html As String) As Dictionary(Of String, String)
        Dim Present As New Dictionary(Of String, String)
        Try
            ' Only the first h1 rule that starts a line is read.
            Dim Top = Regex.Match(Html & "", "(?m)^[ \t]*h1[ \t]*\{([^}]*)\}")
            If Not Top.Success Then Return Present
            ' Comments are removed first, and a later repeat of a key overwrites an earlier one.
            For Each Line As String In Regex.Replace(Top.Groups(1).Value, "/\*.*?\*/", "", RegexOptions.Singleline).Split(";"c)
                Dim Colon As Integer = Line.IndexOf(":"c)
                If Colon <= 0 Then Continue For
                Dim Key As String = Line.Substring(0, Colon).Trim()
                Dim Value As String = Line.Substring(Colon + 1).Trim()
                If Key <> "" AndAlso Value <> "" Then Present(Key) = Value
            Next
        Catch Ex As Exception

        End Try
        ' Any failure while reading returns whatever was gathered so far, which may be nothing.
        Return Present
    End Function

    ''' <summary> The words for the meme's heading: escaped so nothing the writer types turns into
    '''       markup, with line breaks shown as new lines, and the placeholder shown when empty. </summary>
    Public Shared Function HeadingHtml(Words As String) As String
        If String.IsNullOrWhiteSpace(Words) Then Return Placeholder
        ' Encoding comes before the breaks are inserted, so the <br> tags stay markup. CRLF is
        ' replaced first so it gives one break, not two.
        Return WebUtility.HtmlEncode(Words.Trim()).Replace(vbCrLf, "<br>").Replace(vbLf, "<br>").Replace(vbCr, "<br>")
    End Function

    ''' <summary> A fresh page ready for the editor, with the opening words on it to start it off </summary>
    Public Shared Function NewPage(Look As MemeLook, Optional Words As String = "") As String
        Look.Safe()
        Dim One As New StringBuilder()
        One.AppendLine("<!DOCTYPE html>")
        One.AppendLine("<html>")
        One.AppendLine("<head>")
        One.AppendLine("<meta charset=""utf-8"">")
        One.AppendLine("<title>Meme</title>")
        One.AppendLine("<style>")
        One.Append(Letters(MemeMemory.Choices().Letters))
        One.Append(Layout(Look))
        One.AppendLine("</style>")
        One.AppendLine("</head>")
        One.AppendLine("<body>")
        If Look.Art <> "" Then One.AppendLine("<img class=""art"" src=""" & Look.Art & """ alt="""">")
        One.AppendLine("<h1>" & HeadingHtml(Words) & "</h1>")
        One.AppendLine("</body>")
        One.AppendLine("</html>")
        Return One.ToString()
    End Function

    ''' <summary> The page as it works in the editor, stripped of what only the editor needs </summary>
    Public Shared Function ForPhotograph(Html As String) As String
        If String.IsNullOrEmpty(Html) Then Return Html
        ' Both line endings are split on, and the result is joined with LF only.
        Dim Lines As List(Of String) = Html.Split({vbCrLf, vbLf}, StringSplitOptions.None).ToList()
        Lines.RemoveAll(Function(L) L.TrimEnd().EndsWith("/* editor only */", StringComparison.Ordinal))
        Return String.Join(vbLf, Lines)
    End Function

    ''' <summary> Read the last chosen settings back out of a page, or Nothing if the page stores none.
    '''  Opening a page like this restores them. </summary>
    Public Shared Function LookIn(Sheet As String) As MemeLook
        If String.IsNullOrEmpty(Sheet) Then Return Nothing
        Dim At As Integer = Sheet.IndexOf(StartMark, StringComparison.Ordinal)
        If At < 0 Then Return Nothing
        Dim From As Integer = At + StartMark.Length
        Dim Till As Integer = Sheet.IndexOf(" */", From, StringComparison.Ordinal)
        If Till < 0 Then Return Nothing
        Try
            ' A JSON error or a stored "null" gives Nothing.
            Return JsonSerializer.Deserialize(Of MemeLook)(Sheet.Substring(From, Till - From))?.Safe()
        Catch Ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    '''  Replace the layout part of the style sheet with a new one built from Look,
    '''  or add one at the end when the sheet has none. The new part carries the chosen settings.
    ''' </summary>
    Public Shared Function WithLook(Sheet As String, Look As MemeLook) As String
        Dim Layout As String = MemePage.Layout(Look)
        Dim At As Integer = (Sheet & "").IndexOf(StartMark, StringComparison.Ordinal)
        If At >= 0 Then
            Dim Till As Integer = Sheet.IndexOf(EndMark, At, StringComparison.Ordinal)
            If Till >= 0 Then
                Dim Stop_ As Integer = Till + EndMark.Length
                ' One line ending (LF or CRLF) right after the end mark goes with the old part,
                ' since the new part brings its own line ending.
                If Stop_ + 1 < Sheet.Length AndAlso Sheet(Stop_) = vbCr(0) AndAlso Sheet(Stop_ + 1) = vbLf(0) Then Stop_ += 1
                If Stop_ < Sheet.Length AndAlso Sheet(Stop_) = vbLf(0) Then Stop_ += 1
                Return Sheet.Substring(0, At) & Layout & Sheet.Substring(Stop_)
            End If
        End If
        ' Without both marks the new part is added at the end, after trailing whitespace is
        ' trimmed.
        Return (Sheet & "").TrimEnd() & vbLf & Layout
    End Function

End Class
