''' <summary>
''' One entry of the style menu: a name shown in the menu, the HTML tag it
''' maps to on the page, and an optional class that tells the variants of
''' one tag apart.
''' </summary>
Public Class HtmlStyle
   ''' <summary>The caption shown in the style menu.</summary>
   Public ReadOnly Property Caption As String

   ''' <summary>The HTML tag a style maps to, in lower case.</summary>
   Public ReadOnly Property Tag As String

   ''' <summary>The class that tells a variant apart; empty if none.</summary>
   Public ReadOnly Property ClassName As String

   ''' <summary>
   ''' Creates a style for the given menu name, HTML tag, and optional class,
   ''' treating an omitted class as none.
   ''' </summary>
   Public Sub New(ByVal NewCaption As String, ByVal NewTag As String, Optional ByVal NewClassName As String = "")
      _Caption = NewCaption
      ' Lowering the case here makes Tag lower case in every instance. A Nothing tag fails at this
      ' point.
      _Tag = NewTag.ToLowerInvariant()
      ' An explicit Nothing class is stored as empty, the same as an omitted one.
      _ClassName = If(NewClassName, "")
   End Sub

   ''' <summary>
   ''' Says whether this style matches the given tag and class, comparing the
   ''' tag without regard to case and the trimmed class exactly.
   ''' </summary>
   Public Function Matches(ByVal OtherTag As String, ByVal OtherClass As String) As Boolean
      ' A Nothing class from the page counts as empty. So a style with no class matches only an
      ' element whose class is empty or blank. The class must match exactly, including case, so a
      ' class list such as "a b" does not match "a".
      Return String.Equals(Tag, OtherTag, StringComparison.OrdinalIgnoreCase) AndAlso
             String.Equals(ClassName, If(OtherClass, "").Trim(), StringComparison.Ordinal)
   End Function

   ''' <summary>
   ''' The caption of the style, ready to show in a menu.
   ''' </summary>
   Public Overrides Function ToString() As String
      Return Caption
   End Function

   ''' <summary>
   ''' The standard style list, with or without a table entry.
   ''' </summary>
   Public Shared Function Standard(Optional ByVal WithTable As Boolean = True) As List(Of HtmlStyle)
      ' A new list is built on every call, so a caller may change its copy without affecting
      ' others.
      Dim Styles As New List(Of HtmlStyle) From {
         New HtmlStyle("Paragraph", "p"),
         New HtmlStyle("Heading 1", "h1"),
         New HtmlStyle("Heading 2", "h2"),
         New HtmlStyle("Heading 3", "h3"),
         New HtmlStyle("Heading 4", "h4"),
         New HtmlStyle("Heading 5", "h5"),
         New HtmlStyle("Heading 6", "h6"),
         New HtmlStyle("Quote", "blockquote"),
         New HtmlStyle("Aside", "aside"),
         New HtmlStyle("Code", "pre")
      }
      ' Table is added last, so the other entries keep the same positions with or without it.
      If WithTable Then Styles.Add(New HtmlStyle("Table", "table"))
      Return Styles
   End Function
End Class
