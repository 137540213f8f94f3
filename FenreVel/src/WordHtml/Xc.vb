Imports System.Text
Imports System.Xml.Linq

Namespace WordHtml
''' <summary>Canonical form for comparing XML without rewriting it: every
''' element is written as namespace|name, attributes (namespace declarations
''' dropped) sorted by namespace-then-name and escaped, text escaped.
''' Prefixes drop out, so an element is the same element whatever prefix it
''' carries, and the caller's "did it change?" becomes a string compare.</summary>
Friend NotInheritable Class Xc

    Public Shared Function Canon(el As XElement, Optional sortChildren As Boolean = False) As String
        Dim sb As New StringBuilder
        Write(el, sb, sortChildren)
        Return sb.ToString()
    End Function

    Public Shared Function Same(a As XElement, b As XElement, Optional sortChildren As Boolean = False) As Boolean
        ' Two Nothings count as the same; one Nothing against an element does not.
        If a Is Nothing OrElse b Is Nothing Then Return a Is Nothing AndAlso b Is Nothing
        Return Canon(a, sortChildren) = Canon(b, sortChildren)
    End Function

    Private Shared Sub Write(el As XElement, sb As StringBuilder, sortChildren As Boolean)
        ' The namespace URI stands in for the prefix, so w:p and x:p are equal when both are bound
        ' to the same URI.
        sb.Append("<"c).Append(el.Name.NamespaceName).Append("|"c).Append(el.Name.LocalName)
        ' Ordinal ordering makes the result independent of culture and of the attribute order in
        ' the source.
        For Each a As XAttribute In el.Attributes().Where(Function(x) Not x.IsNamespaceDeclaration).OrderBy(Function(x) x.Name.NamespaceName, StringComparer.Ordinal).ThenBy(Function(x) x.Name.LocalName, StringComparer.Ordinal).ToList()
            sb.Append(" "c).Append(a.Name.NamespaceName).Append("|"c).Append(a.Name.LocalName).Append("=""").Append(a.Value.Replace("&", "&amp;").Replace("""", "&quot;")).Append(""""c)
        Next
        sb.Append(">"c)
        If sortChildren Then
            ' Child element order is dropped; text follows the sorted children.
            Dim kids As New List(Of String)
            ' Children are canonicalised with sorting as well, so child order is ignored at every
            ' depth below this element.
            For Each k In el.Elements() : kids.Add(Canon(k, True)) : Next
            kids.Sort(StringComparer.Ordinal)
            For Each k In kids : sb.Append(k) : Next
            For Each t In el.Nodes().OfType(Of XText)() : sb.Append(t.Value.Replace("&", "&amp;").Replace("<", "&lt;")) : Next
        Else
            For Each n In el.Nodes()
                If TypeOf n Is XElement Then
                    Write(CType(n, XElement), sb, False)
                ElseIf TypeOf n Is XText Then
                    ' Escaping & and < keeps text from imitating the markup of the canonical form.
                    sb.Append(CType(n, XText).Value.Replace("&", "&amp;").Replace("<", "&lt;"))
                End If
            Next
        End If
        ' The closing tag carries no name; the nesting alone is enough.
        sb.Append("</>")
    End Sub

End Class
End Namespace
