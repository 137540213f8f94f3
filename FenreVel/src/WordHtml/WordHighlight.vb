Namespace WordHtml
''' <summary>
''' One of Word's highlight colors as the editor offers it: the name shown, the color, and the
''' class that carries it on the page (the writer's <c>mark class="highlight name"</c>, which the
''' reader takes back as the same Word highlight).
''' </summary>
Public NotInheritable Class WordHighlight
    Public ReadOnly Property Caption As String
    ''' <summary>The color in HTML form, such as "#ffff00".</summary>
    Public ReadOnly Property Color As String
    Public ReadOnly Property ClassName As String

    Private Sub New(name As String)
        ' "darkBlue" shows as "Dark Blue".
        Caption = Char.ToUpperInvariant(name(0)) & System.Text.RegularExpressions.Regex.Replace(name.Substring(1), "([A-Z])", " $1")
        Color = RunProps.HighlightCss(name)
        ClassName = name.ToLowerInvariant()
    End Sub

    ''' <summary>Every highlight color Word knows, in Word's order.</summary>
    Public Shared ReadOnly Property All As IReadOnlyList(Of WordHighlight) = RunProps.HighlightNames.Select(Function(n) New WordHighlight(n)).ToList()
End Class
End Namespace
