' Parses HTML into a document and normalises its body so that markup with the same meaning ends up
' with the same shape, then derives stable hashes and text from blocks for comparison. Tidy runs a
' fixed sequence of DOM rewrites, and each pass relies on what the passes before it removed or
' renamed. Canon serialises a subtree to a deterministic string, with attributes sorted, style and
' class normalised, and adjacent text merged. SigOf and BodySig hash that string, and OwnText
' extracts block text while skipping nested lists.
Imports AngleSharp
Imports AngleSharp.Dom
Imports AngleSharp.Html.Dom
Imports AngleSharp.Html.Parser
Imports System.Security.Cryptography
Imports System.Text

Namespace WordHtml
''' <summary>
''' Stateless helper; all members are Shared and the lookup sets are read-only.
''' </summary>
Friend NotInheritable Class HtmlCanon

    ' Inline formatting tags eligible for sibling joins
    Private Shared ReadOnly Join_ As New HashSet(Of String)(
        {"b","i","strong","em","u","s","sub","sup","code","span"})

    ' What gets removed when empty after strip
    ' — note 'span' included
    Private Shared ReadOnly EmptyDrops As New HashSet(Of String)(
        {"b","i","strong","em","u","s","sub","sup","code","span","a"})

    ' Block-level containers
    Private Shared ReadOnly Blocks As New HashSet(Of String)(
        {"p","h1","h2","h3","h4","h5","h6","blockquote","aside","pre",
         "li","div","td","th","dd","dt","figcaption"})

    ' Non-content attributes excluded from signatures
    Private Shared ReadOnly Ignored As New HashSet(Of String)(
        {"contenteditable","spellcheck"})

    ' ------------------------------------------------------------------ '
    '  Parse + full-document tidy
    ' ------------------------------------------------------------------ '
    Public Shared Function Parse(html As String) As IHtmlDocument
        ' A Nothing input is parsed as an empty string, so callers always get a document with a
        ' body to tidy.
        Dim D As IHtmlDocument = New HtmlParser().ParseDocument(If(html, ""))
        Tidy(D.Body)
        Return D
    End Function


    ' ------------------------------------------------------------------ '
    '  Normalise: strip semantic no-ops, unwrap empties, join siblings,
    '             trailing-br trim, div→p.
    ' ------------------------------------------------------------------ '
    Public Shared Sub Tidy(root As IElement)
        ' Pass 1: semantic renames
        Rename(root, "strike", "s")

        ' Convert <font face=... color=...> → <span style="...">
        For Each f As IElement In root.QuerySelectorAll("font").ToList
            ' Converts a font element to a span. Only non-empty face and color values are kept:
            ' VB's `<>` against Nothing is False for both Nothing and "". For example,
            ' face="Arial" color="red" gives style="font-family: Arial; color: red;", and a font
            ' with neither attribute becomes a bare span that the unwrap pass removes.
            Dim span As IElement = root.Owner.CreateElement("span")
            Dim style As New List(Of String)
            Dim face As String = f.GetAttribute("face")
            Dim color As String = f.GetAttribute("color")

            If face <> Nothing Then style.Add("font-family: " & face)
            If color <> Nothing Then style.Add("color: " & color)

            If style.Count > 0 Then
                span.SetAttribute("style", String.Join("; ", style) & ";")
            End If

            While f.FirstChild IsNot Nothing
                span.AppendChild(f.FirstChild)
            End While

            f.Parent.ReplaceChild(span, f)
        Next

        ' Strip empty style= and class= values
        For Each el As IElement In root.QuerySelectorAll("[style]").ToList
            If el.GetAttribute("style").Trim = "" Then
                el.RemoveAttribute("style")
            End If
        Next
        For Each el As IElement In root.QuerySelectorAll("[class]").ToList
            If el.GetAttribute("class").Trim = "" Then
                el.RemoveAttribute("class")
            End If
        Next

        ' Unwrap attribute-less <span> wrappers
        For Each sp As IElement In root.QuerySelectorAll("span").ToList
            ' The Parent check skips spans already detached by earlier passes.
            If sp.Attributes.Length = 0 AndAlso sp.Parent IsNot Nothing Then
                Unwrap(sp)
            End If
        Next

        ' Remove empty inline elements (span, b, i, a, etc.)
        Dim inlines = root.QuerySelectorAll("b,i,strong,em,u,s,sub,sup,code,span,a").ToList
        ' Descendants follow their ancestors in document order, so the reversed list visits inner
        ' elements before the elements that contain them.
        inlines.Reverse()
        For Each n As IElement In inlines
            ' An element is dropped when it has no text and holds no img, br or hr. Such an
            ' element can still hold other empty elements, which are removed along with it.
            If n.Parent IsNot Nothing AndAlso n.TextContent = "" AndAlso n.QuerySelector("img,br,hr") Is Nothing Then
                n.Parent.RemoveChild(n)
            End If
        Next

        ' Join adjacent identical inline siblings (span+span)
        For Each el As IElement In root.QuerySelectorAll("*").ToList
            ' The list was captured in document order before any merging. Siblings that a merge
            ' removes are still in the list, and the Parent check skips them.
            If el.Parent IsNot Nothing AndAlso Join_.Contains(el.LocalName) Then
                Dim nxt As INode = el.NextSibling
                ' Keeps absorbing the following sibling while it is an element with the same tag
                ' and equal attributes. Text, even whitespace, between two spans stops the join.
                While nxt IsNot Nothing AndAlso nxt.NodeType = NodeType.Element AndAlso
                      CType(nxt, IElement).LocalName = el.LocalName AndAlso
                      SameAttrs(el, CType(nxt, IElement))
                    ' Moves the sibling's children into el, keeping their order, before the
                    ' sibling is removed.
                    While nxt.FirstChild IsNot Nothing
                        el.AppendChild(nxt.FirstChild)
                    End While
                    nxt.Parent.RemoveChild(nxt)
                    nxt = el.NextSibling
                End While
            End If
        Next

        ' Strip trailing <br> before </block>
        For Each el As IElement In root.QuerySelectorAll("p,h1,h2,h3,h4,h5,h6,blockquote,aside,pre,li,div,td,th,dd,dt,figcaption").ToList
            Dim last As INode = el.LastChild
            If last IsNot Nothing AndAlso last.NodeType = NodeType.Element AndAlso CType(last, IElement).LocalName = "br" Then
                ' A lone br, or a br that directly follows another br, is kept, so intentional
                ' empty lines and double breaks survive.
                Dim prev As INode = last.PreviousSibling
                If prev Is Nothing OrElse (prev.NodeType = NodeType.Element AndAlso
                   CType(prev, IElement).LocalName = "br") Then Continue For
                ' The br is removed only when the block has text or contains an img, hr or table.
                ' A block holding just an image and a br keeps the image and loses the br.
                If HasContent(el) Then el.RemoveChild(last)
            End If
        Next

        ' Convert attribute-less top-level <div>s without nested blocks to <p>
        For Each div As IElement In root.Children.ToList
            If div.LocalName = "div" AndAlso
               div.QuerySelector("p,h1,h2,h3,h4,h5,h6,blockquote,aside,pre,li,div,td,th,dd,dt,figcaption") Is Nothing AndAlso
               div.Attributes.Length = 0 Then
                Dim P As IElement = root.Owner.CreateElement("p")
                Do While div.FirstChild IsNot Nothing : P.AppendChild(div.FirstChild) : Loop
                root.ReplaceChild(P, div)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds each matching element under the new tag name, copying its attributes and moving its
    ''' children, then swaps it into the parent's position.
    ''' </summary>
    Private Shared Sub Rename(root As IElement, from As String, [to] As String)
        For Each el As IElement In root.QuerySelectorAll(from).ToList
            Dim n As IElement = root.Owner.CreateElement([to])
            For Each a As IAttr In el.Attributes
                n.SetAttribute(a.Name, a.Value)
            Next
            Do While el.FirstChild IsNot Nothing : n.AppendChild(el.FirstChild) : Loop
            el.Parent.ReplaceChild(n, el)
        Next
    End Sub

    ''' <summary>
    ''' Moves every child in front of el, keeping their order, then removes the now-empty el.
    ''' </summary>
    Private Shared Sub Unwrap(el As IElement)
        Dim P As INode = el.Parent
        Do While el.FirstChild IsNot Nothing : P.InsertBefore(el.FirstChild, el) : Loop
        P.RemoveChild(el)
    End Sub

    ''' <summary>
    ''' Requires the same attribute count and, for each attribute of a, the same value on b. Order
    ''' is not compared.
    ''' </summary>
    Private Shared Function SameAttrs(a As IElement, b As IElement) As Boolean
        If a.Attributes.Length <> b.Attributes.Length Then Return False

        For Each at As IAttr In a.Attributes
            If b.GetAttribute(at.Name) <> at.Value Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Text anywhere in the subtree counts as content; without text, only a descendant img, hr or
    ''' table does.
    ''' </summary>
    Private Shared Function HasContent(n As INode) As Boolean
        If n.TextContent.Length > 0 Then Return True

        Dim e As IElement = TryCast(n, IElement)

        Return e IsNot Nothing AndAlso e.QuerySelector("img,hr,table") IsNot Nothing
    End Function

    ' ------------------------------------------------------------------ '
    '  CSS normaliser (for canonical comparison)
    ' ------------------------------------------------------------------ '
    Public Shared Function NormalStyle(style As String) As String
        ' Declarations are sorted by property name with ordinal comparison, so their order in the
        ' source does not affect the result.
        Dim s As List(Of KeyValuePair(Of String, String)) = CssText.Parse(style)
        Dim parts As New List(Of String)

        For Each kv In s.OrderBy(Function(x) x.Key, StringComparer.Ordinal)
            Dim v As String = kv.Value
            ' Only values starting with "#" or "rgb" (any case) are offered to CssText.HexOf; an
            ' empty result leaves the value as it was.
            Dim hex As String = If(v.StartsWith("#") OrElse v.StartsWith("rgb", StringComparison.OrdinalIgnoreCase),
                                   CssText.HexOf(v), "")

            If hex <> "" Then v = "#" & hex.ToLowerInvariant

            ' Spaces are stripped from every value and declarations are joined with ";" with no
            ' trailing separator. For example, entries margin="0 auto" and font-weight="bold"
            ' become "font-weight:bold;margin:0auto".
            parts.Add(kv.Key & ":" & v.Replace(" ", ""))
        Next

        Return String.Join(";", parts)
    End Function

    ' ------------------------------------------------------------------ '
    '  Canonical bytes
    ' ------------------------------------------------------------------ '

    Private Shared Sub Canon(node As INode, sb As StringBuilder, skipLists As Boolean)
        ' Consecutive text nodes accumulate in buf and are escaped as one run, so split and merged
        ' text nodes serialise the same. Node types other than text and element are not emitted.
        Dim buf As New StringBuilder
        Dim flush As Action = Sub()
                                  If buf.Length > 0 Then
                                      sb.Append(Ox.Esc(buf.ToString))
                                      buf.Clear()
                                  End If
                              End Sub

        For Each c In node.ChildNodes

            If c.NodeType = NodeType.Text Then
                buf.Append(c.TextContent)
            ElseIf c.NodeType = NodeType.Element Then
                Dim el As IElement = CType(c, IElement)

                ' Lists are skipped only among the direct children of the node passed in. The
                ' recursive call passes False, so lists nested deeper are included.
                If skipLists AndAlso (el.LocalName = "ul" OrElse el.LocalName = "ol") Then Continue For

                flush()
                sb.Append("<"c).Append(el.LocalName)
                Attrs(el, sb, False)
                sb.Append(">"c)

                ' Void/self-closing tags take no children AND no closing tag.
                If Not IsVoid(el.LocalName) Then
                    Canon(el, sb, False)
                    sb.Append("</").Append(el.LocalName).Append(">"c)
                End If
            End If
        Next

        flush()
    End Sub

    Private Shared Function IsVoid(tag As String) As Boolean
        Return tag = "br" OrElse
               tag = "img" OrElse
               tag = "hr" OrElse
               tag = "wbr" OrElse
               tag = "input"
    End Function

    ''' <summary>
    ''' Attributes are written in ordinal name order. Ignored names are always dropped, and data-w
    ''' is dropped only on the root block. Style and class are normalised and omitted when they end
    ''' up empty.
    ''' </summary>
    Private Shared Sub Attrs(el As IElement, sb As StringBuilder, isRoot As Boolean)
        Dim A As List(Of IAttr) = el.Attributes.OrderBy(Function(x As IAttr) x.Name, StringComparer.Ordinal).ToList

        For Each at As IAttr In A
            If Ignored.Contains(at.Name) Then Continue For

            If isRoot AndAlso at.Name = "data-w" Then Continue For

            Dim v As String = at.Value

            If at.Name = "style" Then
                v = NormalStyle(v)
                If v = "" Then Continue For
            ElseIf at.Name = "class" Then
                ' Class tokens are split on whitespace and sorted, so "b  a" and "a b" serialise
                ' identically as "a b".
                v = String.Join(" ", v.Split({" "c, ControlChars.Tab, ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries).OrderBy(Function(t) t, StringComparer.Ordinal))
                If v = "" Then Continue For
            End If

            sb.Append(" "c).Append(at.Name).Append("=""").Append(Ox.EscAttr(v)).Append(""""c)
        Next
    End Sub

    ''' <summary>
    ''' The signature covers the block's own tag and attributes plus its content, excluding lists
    ''' that are direct children.
    ''' </summary>
    Public Shared Function SigOf(block As IElement) As String
        Dim S As New StringBuilder

        S.Append("<"c).Append(block.LocalName)
        Attrs(block, S, True)
        S.Append(">"c)

        ' For li, the parent's tag and the number of ul/ol ancestors are appended. An li in an ol
        ' nested inside another list item's ul adds "[ol2]", so identical items at different
        ' nesting levels or list types hash differently.
        If block.LocalName = "li" Then
            Dim d As Integer = 0, A As IElement = block.ParentElement

            Do While A IsNot Nothing
                If A.LocalName = "ul" OrElse A.LocalName = "ol" Then d += 1
                A = A.ParentElement
            Loop

            S.Append("[").Append(If(block.ParentElement Is Nothing, "", block.ParentElement.LocalName)).Append(d).Append("]")
        End If

        Canon(block, S, True)

        Return Hash(S.ToString)
    End Function

    ''' <summary>
    ''' Unlike SigOf, the body's own tag is not emitted and lists are included, so any change
    ''' anywhere in the body changes the hash.
    ''' </summary>
    Public Shared Function BodySig(body As IElement) As String
        Dim S As New StringBuilder

        Canon(body, S, False)

        Return Hash(S.ToString)
    End Function

    Private Shared Function Hash(s As String) As String
        ' SHA-1 over the UTF-8 bytes, returned as a 28-character Base64 string.
        Return Convert.ToBase64String(SHA1.Create().ComputeHash(Encoding.UTF8.GetBytes(s)))
    End Function

    ' Own-text = all text of the block, including nested elements,
    ' except what lies inside nested <ul>/<ol> lists.
    Public Shared Function OwnText(block As IElement) As String
        Dim S As New StringBuilder

        OwnTextInto(block, S)

        ' Non-breaking spaces (U+00A0) are replaced with ordinary spaces so they compare equal to
        ' normal spaces.
        Return S.ToString.Replace(ChrW(160), " "c)
    End Function

    Private Shared Sub OwnTextInto(node As INode, sb As StringBuilder)
        For Each c In node.ChildNodes

            If c.NodeType = NodeType.Text Then
                sb.Append(c.TextContent)
            ElseIf c.NodeType = NodeType.Element Then
                Dim el As IElement = CType(c, IElement)

                ' Lists are excluded at every depth here, not just among direct children as in
                ' Canon.
                If el.LocalName <> "ul" AndAlso el.LocalName <> "ol" Then OwnTextInto(el, sb)
            End If
        Next
    End Sub

    Public Shared Function IsBlock(tag As String) As Boolean
        ' Membership in the same tag set the block selectors in Tidy list by hand.
        Return Blocks.Contains(tag)
    End Function

End Class
End Namespace
