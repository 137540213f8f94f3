''' <summary>
''' The look of one HTML block, as the tool finds it: font, size, weight,
''' slant, colors, alignment, spacing, margins and indent, borders, padding,
''' widths, placement, table settings, and a marker kind.
''' </summary>
Public Class HtmlLook
   ''' <summary>The font family name.</summary>
   Public Font As String = ""

   ''' <summary>The font size.</summary>
   Public Size As Single

   ''' <summary>The bold flag.</summary>
   Public Bold As Boolean

   ''' <summary>The italic flag.</summary>
   Public Italic As Boolean

   ''' <summary>The text color, by name; empty when unset.</summary>
   Public Color As String = ""

   ''' <summary>The background color, by name; empty when unset.</summary>
   Public Background As String = ""

   ''' <summary>The paragraph alignment keyword.</summary>
   Public Align As String = "left"

   ''' <summary>The line multiple, or zero when unset.</summary>
   Public Line As Single

   ''' <summary>The space before.</summary>
   Public SpaceBefore As Single

   ''' <summary>The space after.</summary>
   Public SpaceAfter As Single

   ''' <summary>The left indent.</summary>
   Public Indent As Single

   ''' <summary>The first-line adjust.</summary>
   Public FirstLine As Single

   ''' <summary>The list marker keyword, empty for none.</summary>
   Public Marker As String = ""

   ''' <summary>The underline flag.</summary>
   Public Underline As Boolean

   ''' <summary>The body width.</summary>
   Public BodyWidth As Single

   ''' <summary>The text transform keyword.</summary>
   Public Transform As String = "none"

   ''' <summary>The drop-shadow text flag.</summary>
   Public TextShadow As Boolean

   ''' <summary>The font size as a percentage; 100 is unchanged.</summary>
   Public SizePercent As Single = 100

   ''' <summary>The top edge width.</summary>
   Public BorderTop As Single

   ''' <summary>The right edge width.</summary>
   Public BorderRight As Single

   ''' <summary>The bottom edge width.</summary>
   Public BorderBottom As Single

   ''' <summary>The left edge width.</summary>
   Public BorderLeft As Single

   ''' <summary>The edge color, by name; empty when unset.</summary>
   Public BorderColor As String = ""

   ''' <summary>The edge line style, by name; empty when unset.</summary>
   Public BorderStyle As String = ""

   ''' <summary>The band top-to-bottom padding.</summary>
   Public PaddingVertical As Single

   ''' <summary>The band side padding.</summary>
   Public PaddingHorizontal As Single

   ''' <summary>The corner radius.</summary>
   Public Radius As Single

   ''' <summary>The band shadow flag.</summary>
   Public Shadow As Boolean

   ''' <summary>The width as a percentage of the page text area; zero is unset.</summary>
   Public WidthPercent As Single

   ''' <summary>The maximum width as a percentage of the page text area; zero is unset.</summary>
   Public MaxWidthPercent As Single

   ''' <summary>The picture placement keyword.</summary>
   Public Placement As String = "left"

   ''' <summary>The space beside the picture.</summary>
   Public MarginRight As Single

   ''' <summary>The collapsed-edge flag.</summary>
   Public Collapsed As Boolean

   ''' <summary>The cell spacing.</summary>
   Public Spacing As Single

   ''' <summary>The cell content vertical alignment keyword.</summary>
   Public VerticalAlign As String = "middle"

   ''' <summary>The table caption side keyword.</summary>
   Public CaptionSide As String = "top"
End Class
