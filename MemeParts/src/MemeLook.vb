Imports System.Text.RegularExpressions

''' <summary>How the chosen card is meant to be drawn: the art, the canvas, the
''' placement and the colours.</summary>
Public NotInheritable Class MemeLook

    ' A colour is written as '#' followed by six hex digits.
    Private Shared ReadOnly Colour As New Regex("^#[0-9a-fA-F]{6}$", RegexOptions.Compiled)

    ''' <summary>The canvas: tall (portrait), square (1:1), wide (landscape), or
    ''' picture (the art's own shape).</summary>
    Public Property Canvas As String = "tall"
    ''' <summary>Where the art stands on the canvas: 0-8, row by row, top row first
    ''' (0-2 top, 3-5 centre, 6-8 bottom; 0/3/6 left, 1/4/7 middle, 2/5/8 right). 7,
    ''' bottom middle, is the default.</summary>
    Public Property Pos As Integer = 7
    ''' <summary>When the words flow beside a see-through picture placed to one side.</summary>
    Public Property Wrap As Boolean = False
    ''' <summary>When the art covers the whole card.</summary>
    Public Property Whole As Boolean = False
    ''' <summary>The background colours, each written as '#rrggbb'. An empty first
    ''' colour means no background colour was chosen.</summary>
    Public Property Color1 As String = ""
    Public Property Color2 As String = ""
    ''' <summary>A smooth blend from the first colour to the second (just the first
    ''' colour when off).</summary>
    Public Property Gradient As Boolean = False

    ''' <summary>The margin around the placed art, in % of the card size.</summary>
    Public Property Margin As Integer = 20

    ''' <summary>How big the art stands beside the words. 0 = original size; other
    ''' values scale it.</summary>
    Public Property Fit As Double = 0.0

    ' What the art is: the file name, its size and whether it is see-through. An
    ' empty file name means a card of words alone.
    Public Property Art As String = "Original.png"
    Public Property ArtWidth As Integer = 0
    Public Property ArtHeight As Integer = 0
    Public Property ArtTransparent As Boolean = False

    ''' <summary>A fresh look from a picture's traits (<see cref="MemeArt"/>), on the
    ''' tall canvas, placed in the picture's roomiest part, with the remembered
    ''' choices laid over.</summary>
    Public Shared Function For_(Art As MemeArt, File_ As String) As MemeLook
        ' Art must not be Nothing. The canvas starts tall here, and Apply may replace it.
        Dim Look As New MemeLook() With {.Art = File_, .ArtWidth = Art.Width,
                                     .ArtHeight = Art.Height, .ArtTransparent = Art.Transparent,
                                     .Pos = Art.Roomiest(), .Canvas = "tall"}
        If Art.Transparent Then
            ' A see-through picture: words wrap beside it unless it stands in the
            ' middle column, over a blue gradient.
            Dim c As Integer = Look.Pos Mod 3
            Look.Wrap = (c <> 1)
            Look.Whole = True
            Look.Color1 = "#1f4e79" : Look.Color2 = "#8cc0ee" : Look.Gradient = True
        End If
        ' Only see-through art takes the remembered colours; a solid picture gets just the
        ' remembered canvas.
        MemeMemory.Apply(Look, Art.Transparent) ' the remembered canvas and colours come back
        Return Look
    End Function

    ''' <summary>A fresh look for a card of words alone: a square canvas with a blue
    ''' gradient, words in the centre, with the remembered choices laid over.</summary>
    Public Shared Function ForWords() As MemeLook
        Dim Look As New MemeLook() With {.Art = "", .Canvas = "square",
                                     .Pos = 4, .Color1 = "#1f4e79", .Color2 = "#8cc0ee", .Gradient = True}
        ' Words alone always count as using a background, so remembered colours always apply here.
        MemeMemory.Apply(Look, True) ' the remembered canvas and colours come back
        Return Look
    End Function

    ''' <summary>When this is a card of words alone (no picture).</summary>
    Public Function WordsOnly() As Boolean
        ' Only the empty string counts; Safe turns a Nothing Art into empty.
        Return Art = ""
    End Function

    ' The size in pixels of each canvas. The picture canvas follows the art's own
    ' shape, at most 1350 pixels wide.
    Public Function CanvasSize() As Size
        Select Case Canvas
            Case "wide" : Return New Size(1200, 630)
            Case "square" : Return New Size(1080, 1080)
            Case "picture"
                If ArtWidth > 0 AndAlso ArtHeight > 0 Then
                    ' Capped at 1350 wide, with the height following the art's ratio: 2000x1000
                    ' gives 1350x675, while 800x600 stays 800x600. Math.Max keeps a very flat
                    ' picture from reaching 0 height.
                    Dim w = Math.Min(ArtWidth, 1350)
                    Return New Size(w, Math.Max(1, CInt(ArtHeight * w / CType(ArtWidth, Double))))
                End If
                ' A picture canvas without a known art size falls back to the tall size.
                Return New Size(1080, 1350)
            Case Else ' tall
                Return New Size(1080, 1350)
        End Select
    End Function

    ''' <summary>When the words flow beside the art: wrapping is on, the picture is
    ''' see-through, and it does not stand in the middle column.</summary>
    Public Function Wraps() As Boolean
        Return Wrap AndAlso ArtTransparent AndAlso (Pos Mod 3) <> 1
    End Function

    ''' <summary>When no background colour is chosen and the card shows through:
    ''' a see-through picture, art over the whole card, or words alone.</summary>
    Public Function SeeThrough() As Boolean
        Return Color1 = "" AndAlso (ArtTransparent OrElse Whole OrElse WordsOnly())
    End Function

    ''' <summary>Cleans values read from an older or damaged save, bringing each back
    ''' within its allowed range instead of failing.</summary>
    Public Function Safe() As MemeLook
        ' Anything but '#' and six hex digits, Nothing included, becomes empty, meaning no
        ' background colour.
        If Not Colour.IsMatch(If(Color1, "")) Then Color1 = ""
        If Not Colour.IsMatch(If(Color2, "")) Then Color2 = ""
        ' Out-of-range values are clamped, not rejected: 12 becomes 8 and -3 becomes 0. Margin is
        ' held to 0-100 the same way.
        Pos = Math.Max(0, Math.Min(8, Pos))
        Margin = Math.Max(0, Math.Min(100, Margin))
        If Canvas <> "wide" AndAlso Canvas <> "square" AndAlso Canvas <> "picture" _
           Then Canvas = "tall"
        If Art Is Nothing Then Art = ""
        ' A name with a separator, quote, angle bracket or asterisk is replaced by the default
        ' file name, so Art stays a bare name.
        If Art <> "" AndAlso Art.IndexOfAny(New Char() {"\"c, "/"c, """"c, "<"c, ">"c, "*"c}) >= 0 _
           Then Art = "Original.png"
        ' Returns this same instance, changed in place.
        Return Me
    End Function

End Class
