Option Strict On
Option Explicit On
Option Infer On
''' <summary>
''' Colour name to colour and colour to name.
''' </summary>
Public NotInheritable Class HtmlColors
  ''' <summary>The colour names as the Framework has them, without the system colours and
  ''' Transparent, plus RebeccaPurple (CSS4).</summary>
  Private Shared ReadOnly ByName As New Dictionary(Of String, Color)(StringComparer.OrdinalIgnoreCase)
  Private Shared ReadOnly ByValue As New Dictionary(Of Integer, String)
  Private Shared ReadOnly Listed As New List(Of String)
  Private Sub New()
  End Sub
  Shared Sub New()
    Dim knownColors As New List(Of KeyValuePair(Of String, Color))
    For Each known As KnownColor In [Enum].GetValues(GetType(KnownColor))
      Dim search As Color = Color.FromKnownColor(known)
      ' System colours follow the Windows theme, and Transparent would become White once its alpha
      ' is forced to 255.
      If search.IsSystemColor OrElse known = KnownColor.Transparent Then Continue For
      ' Stored as a plain value rather than a known colour, so it equals Color.FromArgb of the
      ' same RGB.
      knownColors.Add(New KeyValuePair(Of String, Color)(search.Name, Color.FromArgb(255, search.R, search.G, search.B)))
    Next
    If Not knownColors.Exists(Function(P) String.Equals(P.Key, "RebeccaPurple", StringComparison.OrdinalIgnoreCase)) Then
      knownColors.Add(New KeyValuePair(Of String, Color)("RebeccaPurple", Color.FromArgb(255, 102, 51, 153)))  '#663399, added by the W3C in 2014
    End If
    ' Sorted by name, so where two names share a value the first one wins in ByValue, e.g. Aqua
    ' over Cyan.
    For Each Entry As KeyValuePair(Of String, Color) In knownColors.OrderBy(Function(P) P.Key, StringComparer.OrdinalIgnoreCase)
      ByName(Entry.Key) = Entry.Value
      Listed.Add(Entry.Key)
      Dim Rgb As Integer = Entry.Value.ToArgb()
      If Not ByValue.ContainsKey(Rgb) Then ByValue(Rgb) = Entry.Key
    Next
  End Sub
  ''' <summary>The names, in alphabetical order.</summary>
  Public Shared ReadOnly Property Names As IReadOnlyList(Of String)
    Get
      Return Listed
    End Get
  End Property
  ''' <summary>That name to that colour, not caring about spaces (speech-to-text adds them)
  ''' or upper and lower case, and reading grey as gray. Empty if it is no name.</summary>
  Public Shared Function Parse(Name As String) As Color
    ' "light sea green" becomes "lightseagreen"; Nothing counts as empty.
    Dim Tidied As String = (If(Name, "")).Replace(" ", "").Trim()
    If Tidied = "" Then Return Color.Empty
    Dim Direct As Color
    If ByName.TryGetValue(Tidied, Direct) Then Return Direct
    ' Tried only after the name as given fails, so "dark slate grey" finds DarkSlateGray.
    If Tidied.IndexOf("grey", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
       ByName.TryGetValue(Text.RegularExpressions.Regex.Replace(Tidied, "grey", "gray", Text.RegularExpressions.RegexOptions.IgnoreCase), Direct) Then Return Direct
    Return Color.Empty
  End Function
  ''' <summary>That colour to that name; empty if it is not one of the named ones.</summary>
  Public Shared Function NameOf_(Value As Color) As String
    ' Otherwise Empty, with its alpha forced to 255, would come back as Black.
    If Value.IsEmpty Then Return ""
    Dim Found As String = Nothing
    ' Alpha is ignored, so a half-transparent red still gives Red.
    Return If(ByValue.TryGetValue(Color.FromArgb(255, Value.R, Value.G, Value.B).ToArgb(), Found), Found, "")
  End Function
  ''' <summary>How it comes out spoken: the name if it has one, otherwise the description
  ''' ColorName gives.</summary>
  Public Shared Function Said(Value As Color) As String
    If Value.IsEmpty Then Return ""
    Dim Named As String = NameOf_(Value)
    Return If(Named <> "", Named, DesktopDefinition.ColorName(Value))
  End Function
End Class
