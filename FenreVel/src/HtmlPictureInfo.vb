Imports System.Text.Json

''' <summary>
''' Reads and writes the picture dialog's attributes, alt, title, link,
''' caption, and position, as the small JSON object both the dialog HTML and
''' the core exchange.
''' </summary>
Friend NotInheritable Class HtmlPictureInfo
   ''' <summary>The address written for the picture.</summary>
   Public Property Source As String = ""

   ''' <summary>The address shown.</summary>
   Public Property Shown As String = ""

   ''' <summary>The intrinsic width.</summary>
   Public Property Width As Integer

   ''' <summary>The intrinsic height.</summary>
   Public Property Height As Integer

   ''' <summary>The alternative text the reader gives instead of the picture.</summary>
   Public Property Alt As String = ""

   ''' <summary>Whether the picture has an alt attribute at all.</summary>
   Public Property HasAlt As Boolean

   ''' <summary>Whether the picture has an alt attribute that is blank.</summary>
   Public Property Decorative As Boolean

   ''' <summary>The popup title the reader sees on pausing over the picture.</summary>
   Public Property Title As String = ""

   ''' <summary>The address the picture links to, or empty.</summary>
   Public Property Link As String = ""

   ''' <summary>Whether the link was judged acceptable.</summary>
   Public Property LinkOk As Boolean = True

   ''' <summary>The caption shown beside the picture, or empty.</summary>
   Public Property Caption As String = ""

   ''' <summary>Whether the caption was judged acceptable.</summary>
   Public Property CaptionOk As Boolean = True

   ''' <summary>Why the caption is not acceptable, for the message.</summary>
   Public Property CaptionWhy As String = ""

   ''' <summary>The picture's alignment keyword.</summary>
   Public Property Align As String = ""

   ''' <summary>
   ''' Indicates the picture attributes as read from the JSON object that the dialog HTML posts.
   ''' </summary>
   Public Shared Function FromJson(ByVal Json As String) As HtmlPictureInfo
      ' Malformed or Nothing input throws here and is not caught. The Using releases the
      ' document's pooled buffers.
      Using Document As JsonDocument = JsonDocument.Parse(Json)
         ' The root must be a JSON object, because property lookup on any other kind of element
         ' throws.
         Dim Root As JsonElement = Document.RootElement
         ' A missing or wrongly typed field gives a default: empty text, zero, False for hasAlt,
         ' and True for linkOk and captionOk, so an absent flag means acceptable.
         Dim Info As New HtmlPictureInfo With {
            .Source = Text(Root, "src"),
            .Shown = Text(Root, "shown"),
            .Width = Whole(Root, "width"),
            .Height = Whole(Root, "height"),
            .Alt = Text(Root, "alt"),
            .HasAlt = Flag(Root, "hasAlt", False),
            .Title = Text(Root, "title"),
            .Link = Text(Root, "link"),
            .LinkOk = Flag(Root, "linkOk", True),
            .Caption = Text(Root, "caption"),
            .CaptionOk = Flag(Root, "captionOk", True),
            .CaptionWhy = Text(Root, "captionWhy"),
            .Align = Text(Root, "align")
         }
         ' Decorative is derived rather than read. It is True only when an alt attribute exists
         ' and is blank: an alt of "  " gives True, and a missing alt gives False.
         Info.Decorative = (Info.HasAlt AndAlso Info.Alt.Trim() = "")
         Return Info
      End Using
   End Function

   ''' <summary>
   ''' Indicates the picture attributes written as a JSON object for the dialog HTML to read.
   ''' </summary>
   Public Function ToJson() As String
      ' Only six keys are written. Source, size, hasAlt and the check fields are left out, so
      ' FromJson(ToJson()) does not restore them, and "decorative" is never read back.
      Dim Values As New Dictionary(Of String, Object) From {
         {"alt", Alt},
         {"decorative", Decorative},
         {"title", Title},
         {"link", Link},
         {"caption", Caption},
         {"align", Align}
      }
      Return JsonSerializer.Serialize(Values)
   End Function

   ''' <summary>
   ''' Indicates the bare file name an address names, without any protocol,
   ''' host, folder path, or query, or empty for a data or blob address.
   ''' </summary>
   Public Shared Function FileNameOf(ByVal Address As String) As String
      ' Data and blob addresses carry content rather than a path, so they yield no file name.
      If String.IsNullOrEmpty(Address) OrElse
         Address.StartsWith("data:", StringComparison.OrdinalIgnoreCase) OrElse
         Address.StartsWith("blob:", StringComparison.OrdinalIgnoreCase) Then Return ""
      Try
         Dim Shape As Uri = Nothing
         ' For an absolute address, AbsolutePath already drops the scheme, host, query and
         ' fragment. A path of "/img/b%20c.png" yields "b c.png".
         If Uri.TryCreate(Address, UriKind.Absolute, Shape) Then
            Return IO.Path.GetFileName(Uri.UnescapeDataString(Shape.AbsolutePath))
         End If
         ' A relative address is cut at the first ? or #, then unescaped, then reduced to its last
         ' segment. For example, "img/a%20b.png?v=2" gives "a b.png".
         Return IO.Path.GetFileName(Uri.UnescapeDataString(Address.Split("?"c, "#"c)(0)))
      Catch Ex As Exception
         ' Any failure here gives empty text, the same result as an address with no name.
         Return ""
      End Try
   End Function

   ''' <summary>A string property of the object, or empty.</summary>
   Private Shared Function Text(ByVal Root As JsonElement, ByVal Name As String) As String
      Dim Value As JsonElement
      ' A JSON null or a non-string value gives empty text, so callers never receive Nothing.
      If Root.TryGetProperty(Name, Value) AndAlso Value.ValueKind = JsonValueKind.String Then Return Value.GetString()
      Return ""
   End Function

   ''' <summary>An integer property of the object, or zero.</summary>
   Private Shared Function Whole(ByVal Root As JsonElement, ByVal Name As String) As Integer
      Dim Value As JsonElement, Number As Integer
      ' A fractional or out-of-range number, such as 12.5 or 3e10, fails TryGetInt32 and gives
      ' zero.
      If Root.TryGetProperty(Name, Value) AndAlso Value.ValueKind = JsonValueKind.Number AndAlso Value.TryGetInt32(Number) Then Return Number
      Return 0
   End Function

   ''' <summary>A boolean property of the object, or the given default when absent.</summary>
   Private Shared Function Flag(ByVal Root As JsonElement, ByVal Name As String, ByVal Otherwise As Boolean) As Boolean
      Dim Value As JsonElement
      If Root.TryGetProperty(Name, Value) Then
         ' Only the JSON literals true and false count. The string "true" or the number 1 falls
         ' back to the default.
         If Value.ValueKind = JsonValueKind.True Then Return True
         If Value.ValueKind = JsonValueKind.False Then Return False
      End If
      Return Otherwise
   End Function
End Class
