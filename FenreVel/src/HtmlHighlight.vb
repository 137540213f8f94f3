''' <summary>One entry of the marker band menu: a name, the color it shows, and the class that carries it on the page.</summary>
Public Class HtmlHighlight
   ''' <summary>The word shown in the menu.</summary>
   Public ReadOnly Property Caption As String

   ''' <summary>The color the entry shows.</summary>
   Public ReadOnly Property Swatch As Color

   ''' <summary>The class that carries the color on the page.</summary>
   Public ReadOnly Property ClassName As String

   ''' <summary>Creates an entry for the given menu name, color, and class.</summary>
   Public Sub New(ByVal NewCaption As String, ByVal NewSwatch As Color, ByVal NewClassName As String)
      _Caption = NewCaption
      _Swatch = NewSwatch
      _ClassName = NewClassName
   End Sub

   ''' <summary>The standard palette: a plain yellow first, and the rest in named colors.</summary>
   Public Shared Function Standard() As IReadOnlyList(Of HtmlHighlight)
      Return New List(Of HtmlHighlight) From {
         New HtmlHighlight("Yellow", Color.FromArgb(255, 235, 59), ""),
         New HtmlHighlight("Green", Color.FromArgb(165, 214, 167), "Green"),
         New HtmlHighlight("Blue", Color.FromArgb(144, 202, 249), "Blue"),
         New HtmlHighlight("Pink", Color.FromArgb(244, 143, 177), "Pink"),
         New HtmlHighlight("Orange", Color.FromArgb(255, 204, 128), "Orange"),
         New HtmlHighlight("Red", Color.FromArgb(239, 154, 154), "Red"),
         New HtmlHighlight("Purple", Color.FromArgb(206, 147, 216), "Purple"),
         New HtmlHighlight("Gray", Color.FromArgb(224, 224, 224), "Gray")
      }
   End Function

   ''' <summary>The palette entry whose color is nearest the one given, by summed squared color difference.</summary>
   Public Shared Function Nearest(ByVal Among As IReadOnlyList(Of HtmlHighlight), ByVal Wanted As Color) As HtmlHighlight
      ' The list must not be empty, because taking the first item fails on an empty list.
      Dim Best As HtmlHighlight = Among(0)
      ' Since any difference is below the starting value, the first item always takes the lead.
      ' The strict comparison below keeps the earliest entry on a tie. The largest possible sum is
      ' 3 × 255² = 195075, which fits an Integer.
      Dim BestDifference As Integer = Integer.MaxValue
      For Each Item As HtmlHighlight In Among
         ' The Byte channels are widened before subtracting so the difference can go negative.
         ' Alpha is ignored. For example, for (255, 255, 0), Yellow scores 0 + 400 + 3481 = 3881
         ' and Orange scores 0 + 2601 + 16384 = 18985, so Yellow wins.
         Dim DeltaRed As Integer = CInt(Item.Swatch.R) - CInt(Wanted.R)
         Dim DeltaGreen As Integer = CInt(Item.Swatch.G) - CInt(Wanted.G)
         Dim DeltaBlue As Integer = CInt(Item.Swatch.B) - CInt(Wanted.B)
         Dim Difference As Integer = DeltaRed * DeltaRed + DeltaGreen * DeltaGreen + DeltaBlue * DeltaBlue
         If Difference < BestDifference Then
            BestDifference = Difference
            Best = Item
         End If
      Next
      Return Best
   End Function
End Class
