Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports ImageMagick

''' <summary>
''' Brings SVG pictures in: checks the markup, takes out everything that
''' is not the shape of the picture, and turns it into a PNG.
''' </summary>
''' <remarks>
''' The rasterizing is done by ImageMagick (via its .NET wrapper, Magick.NET),
''' reading the SVG and writing the PNG that gets shown. Scripts, animation,
''' references to other files and outside URLs are taken out first, in this
''' class, before ImageMagick sees the markup at all, and the markup is handed
''' to ImageMagick from memory.
''' </remarks>
Public NotInheritable Class SvgPictures

  ''' <summary>
  ''' The largest SVG brought in, in bytes.
  ''' </summary>
  Public Const MostBytes As Integer = 2097152                 '2 MB

  ''' <summary>
  ''' The one sentence a refusal gives.
  ''' </summary>
  Public Const Refusal As String =
      "This SVG could not be turned into a picture, so it was not brought in."

  ''' <summary>
  ''' The SVG elements that run code, move, or reach outside the file, and
  ''' so have no place in a still picture.
  ''' </summary>
  Private Shared ReadOnly Forbidden As New HashSet(Of String)(
      {"script", "foreignObject", "animate", "set", "animateTransform", "animateMotion",
       "animateColor", "discard", "iframe", "embed", "object", "audio", "video",
       "canvas", "handler", "listener", "image", "feImage", "mpath", "tref",
       "cursor", "font-face-uri"}, StringComparer.OrdinalIgnoreCase)

  ''' <summary>
  ''' A url() that reaches outside the file, and the stylesheet rules that
  ''' import or run code. A #same-page reference is allowed.
  ''' </summary>
  Private Shared ReadOnly OutsideUrl As New Regex(
      "url\((?>\s*[""']?\s*)(?!#)", RegexOptions.IgnoreCase)
  Private Shared ReadOnly ImportRule As New Regex(
      "@import|expression\s*\(|javascript\s*:|behavior\s*:", RegexOptions.IgnoreCase)

  Private Sub New()
  End Sub

  ''' <summary>
  ''' Whether Bytes look like a bit of SVG, i.e. its first few words are an
  ''' opening svg tag for an XML document.
  ''' </summary>
  Public Shared Function Looks(ByVal Bytes() As Byte) As Boolean

    ' "<svg/>", six bytes, is the shortest opening of an SVG.
    If Bytes Is Nothing OrElse Bytes.Length < 6 Then Return False
    ' GetString keeps a byte-order mark, so it is trimmed as U+FEFF along with leading whitespace;
    ' only the first 4096 bytes are looked at.
    Dim Text As String = Encoding.UTF8.GetString(
        Bytes, 0, Math.Min(Bytes.Length, 4096)).TrimStart(ChrW(&HFEFF), " "c, ControlChars.Tab, ControlChars.Lf, ControlChars.Cr)
    If Not Text.StartsWith("<", StringComparison.Ordinal) Then Return False
    ' A declaration, comments and one DOCTYPE may come before the svg tag.
    Return Regex.IsMatch(Text,
        "^(<\?xml[^>]*\?>\s*)?(<!--.*?-->\s*)*(<!DOCTYPE\b.*?>\s*)?(<!--.*?-->\s*)*<svg[\s>]",
        RegexOptions.IgnoreCase Or RegexOptions.Singleline)

  End Function

  ''' <summary>
  ''' The SVG in Bytes as text with everything but the picture taken out,
  ''' or Nothing when the bytes are no usable SVG. Why gets a few words on
  ''' why it was refused, or nothing when it was not.
  ''' </summary>
  Public Shared Function Sanitized(ByVal Bytes() As Byte,
                                   ByRef Why As String) As String

    ' Every early return leaves this refusal; only a finished result clears it.
    Why = Refusal
    If Bytes Is Nothing OrElse Bytes.Length = 0 Then Return Nothing
    If Bytes.Length > MostBytes Then
      ' 2097152 \ 1048576 is 2, so this reads "more than 2 MB".
      Why = "This SVG is more than " & (MostBytes \ 1048576) &
          " MB of text, which is more than a picture needs, so it was not brought in."
      Return Nothing
    End If
    Dim Document As XDocument
    Try
      ' With DTDs prohibited, a DOCTYPE makes the read throw, so such a file is refused here even
      ' though Looks accepts it.
      Dim Reading As New XmlReaderSettings With {
          .DtdProcessing = DtdProcessing.Prohibit,
          .XmlResolver = Nothing,
          .MaxCharactersFromEntities = 0,
          .MaxCharactersInDocument = 4194304,
          .IgnoreComments = True,
          .IgnoreProcessingInstructions = True}
      Using Memory As New MemoryStream(Bytes), Source As XmlReader = XmlReader.Create(Memory, Reading)
        Document = XDocument.Load(Source, LoadOptions.None)
      End Using
    Catch Ex As Exception
      Return Nothing
    End Try
    If Document.Root Is Nothing OrElse
        Not String.Equals(Document.Root.Name.LocalName, "svg",
                          StringComparison.OrdinalIgnoreCase) Then
      Return Nothing
    End If

    ' Remove the forbidden elements whole, with all they hold.
    For Each E As XElement In Document.Descendants().ToList
      If E.Parent Is Nothing AndAlso E IsNot Document.Root Then Continue For
      Dim Name As String = E.Name.LocalName
      Dim Bad As Boolean = Forbidden.Contains(Name)
      If Not Bad AndAlso String.Equals(Name, "style",
                                       StringComparison.OrdinalIgnoreCase) Then
        ' url(#grad) is kept; any other url(), or an import or script rule, drops the whole style
        ' element.
        Bad = OutsideUrl.IsMatch(E.Value) OrElse ImportRule.IsMatch(E.Value)
      End If
      If Not Bad Then
        For Each A As XAttribute In E.Attributes()
          ' <use href="other.svg#a"> goes whole, while href="#a" stays; links on "a" are left to
          ' the next pass.
          If IsLink(A) AndAlso
              Not A.Value.Trim.StartsWith("#", StringComparison.Ordinal) AndAlso
              Not String.Equals(Name, "a", StringComparison.OrdinalIgnoreCase) Then
            Bad = True
          End If
        Next
      End If
      If Bad AndAlso E IsNot Document.Root Then E.Remove()
    Next

    ' And now, the attributes.
    For Each E As XElement In Document.Root.DescendantsAndSelf().ToList
      For Each A As XAttribute In E.Attributes().ToList
        Dim Name As String = A.Name.LocalName
        ' Kept: a namespace value starting with http: would otherwise meet the scheme test below.
        If A.IsNamespaceDeclaration Then Continue For
        If Name.StartsWith("on", StringComparison.OrdinalIgnoreCase) Then
          A.Remove()
        ElseIf IsLink(A) Then
          ' On "a" every link goes, even "#x", so nothing in the picture can be followed.
          If String.Equals(E.Name.LocalName, "a",
                           StringComparison.OrdinalIgnoreCase) OrElse
             Not A.Value.Trim.StartsWith("#", StringComparison.Ordinal) Then
            A.Remove()
          End If
        ElseIf OutsideUrl.IsMatch(A.Value) OrElse
               ImportRule.IsMatch(A.Value) OrElse
               Regex.IsMatch(A.Value, "^\s*(javascript|file|data|https?|ftp):",
                             RegexOptions.IgnoreCase) Then
          A.Remove()
        End If
      Next
    Next

    Why = ""
    Return Document.ToString(SaveOptions.DisableFormatting)

  End Function

  ''' <summary>
  ''' Whether A is a reference to something else: href (also xlink:href)
  ''' or src.
  ''' </summary>
  Private Shared Function IsLink(ByVal A As XAttribute) As Boolean

    ' Local name only, so xlink:href counts as href.
    Return String.Equals(A.Name.LocalName, "href", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(A.Name.LocalName, "src", StringComparison.OrdinalIgnoreCase)

  End Function

  ''' <summary>
  ''' Scales the SVG's own width and height down to fit 1024 by 600.
  ''' </summary>
  Private Shared Function Capped(ByVal Clean As String) As String

    Try
      Dim Document As XDocument = XDocument.Parse(Clean)
      Dim W As Double = LengthOf(Document.Root.Attribute("width"))
      Dim H As Double = LengthOf(Document.Root.Attribute("height"))
      ' Width 2048 and height 600 give Fit = Min(0.5, 1) = 0.5, so 1024 by 300.
      If W > 0 AndAlso H > 0 AndAlso (W > 1024 OrElse H > 600) Then
        Dim Invariant As CultureInfo = CultureInfo.InvariantCulture
        If Document.Root.Attribute("viewBox") Is Nothing Then
          ' Without a viewBox the smaller size would crop the drawing instead of scaling it.
          Document.Root.SetAttributeValue("viewBox", "0 0 " & W.ToString(Invariant) & " " & H.ToString(Invariant))
        End If
        Dim Fit As Double = Math.Min(1024 / W, 600 / H)
        ' At least 1, so a very thin picture does not end at 0.
        Document.Root.SetAttributeValue("width", Math.Max(1, CInt(W * Fit)).ToString(Invariant))
        Document.Root.SetAttributeValue("height", Math.Max(1, CInt(H * Fit)).ToString(Invariant))
      End If
      Return Document.ToString(SaveOptions.DisableFormatting)
    Catch Ex As Exception
    End Try
    Return Clean

  End Function

  ''' <summary>
  ''' A length in SVG as a number of pixels, such as 120 or 120px (0 when it is
  ''' a percent, em or whatever else, or nothing or no number).
  ''' </summary>
  Private Shared Function LengthOf(ByVal A As XAttribute) As Double

    If A Is Nothing Then Return 0
    ' "120px" and " 7.5 " read as 120 and 7.5; "50%", "-5" and "1e3" read as 0.
    Dim M As Match = Regex.Match(A.Value, "^\s*([0-9]*\.?[0-9]+)\s*(px)?\s*$", RegexOptions.IgnoreCase)
    Dim D As Double = 0
    If M.Success AndAlso Double.TryParse(M.Groups(1).Value, NumberStyles.Float, CultureInfo.InvariantCulture, D) Then Return D
    Return 0

  End Function

  ''' <summary>
  ''' The SVG in Bytes as a PNG of at most 1024 by 600, drawn by ImageMagick
  ''' from memory under tight resource limits, or Nothing when it is no safe
  ''' SVG, cannot be drawn, or draws nothing visible. Why gets a few words on
  ''' why it was refused, or nothing when it was not.
  ''' </summary>
  Public Shared Function ToPng(ByVal Bytes() As Byte,
                               ByRef Why As String) As Byte()

    Dim Clean As String = Sanitized(Bytes, Why)
    If Clean Is Nothing Then Return Nothing
    Clean = Capped(Clean)
    Why = Refusal

    ' ResourceLimits apply to the whole process, so the old values are put back in Finally.
    Dim OldMemory As ULong = ResourceLimits.Memory
    Dim OldTime As ULong = ResourceLimits.Time
    Dim OldWidth As ULong = ResourceLimits.Width
    Dim OldHeight As ULong = ResourceLimits.Height
    Dim OldDisk As ULong = ResourceLimits.Disk
    Try
      ResourceLimits.Memory = 512UL * 1024 * 1024          '512 MB
      ResourceLimits.Time = 20UL                           'seconds
      ResourceLimits.Width = 8000UL
      ResourceLimits.Height = 8000UL
      ResourceLimits.Disk = 512UL * 1024 * 1024            '512 MB
      Dim Read As New MagickReadSettings With {.Format = MagickFormat.Svg}
      Read.BackgroundColor = MagickColors.Transparent
      ' 96 per inch is the CSS pixel, so an SVG size in px becomes that many image pixels.
      Read.Density = New Density(96)
      Using Picture As New MagickImage
        Picture.Read(Encoding.UTF8.GetBytes(Clean), Read)
        If Picture.Width = 0 OrElse Picture.Height = 0 Then Return Nothing
        If Picture.Width > 1024 OrElse Picture.Height > 600 Then
          ' Shrinks only, keeping proportions; this catches sizes Capped left alone, such as a
          ' picture with no width.
          Picture.Resize(New MagickGeometry(1024UI, 600UI) With {.Greater = True})
        End If
        Dim Alpha As IChannelStatistics = Picture.Statistics.GetChannel(PixelChannel.Alpha)
        ' A highest alpha of 0 means every pixel is fully transparent; a picture with no alpha
        ' channel is kept.
        If Alpha IsNot Nothing AndAlso Alpha.Maximum <= 0 Then Return Nothing
        Picture.Strip()
        Picture.Format = MagickFormat.Png
        Dim Out() As Byte = Picture.ToByteArray()
        If Out Is Nothing OrElse Out.Length = 0 Then Return Nothing
        Why = ""
        Return Out
      End Using
    Catch Ex As Exception
      Return Nothing
    Finally
      ' Its own Try, so a failure to restore a limit cannot replace the result.
      Try
        ResourceLimits.Memory = OldMemory
        ResourceLimits.Time = OldTime
        ResourceLimits.Width = OldWidth
        ResourceLimits.Height = OldHeight
        ResourceLimits.Disk = OldDisk
      Catch Ex As Exception
      End Try
    End Try

  End Function

End Class
