''' <summary>Tone, contrast and light of a whole picture &#x2014; the
''' classic settings &#x2014; without touching the colours.</summary>
''' <remarks>Works entirely on whole pictures, and only changes what is
''' in Region.</remarks>
Public NotInheritable Class Operation_Exposure : Inherits Operation_Adjusting

  ''' <summary>
  ''' Every setting defaults to 0, which is neutral. Exposure spans -4 to 4, while the others span
  ''' -100 to 100.
  ''' </summary>
  Public Sub New()
    Settings.Add(Setting.Numbered("Exposure", 0, -4, 4))
    Settings.Add(Setting.Numbered("Contrast", 0, -100, 100))
    Settings.Add(Setting.Numbered("Lights", 0, -100, 100))
    Settings.Add(Setting.Numbered("Shadows", 0, -100, 100))
    Settings.Add(Setting.Numbered("White point", 0, -100, 100))
    Settings.Add(Setting.Numbered("Black point", 0, -100, 100))
    Settings.Add(Setting.Numbered("Texture", 0, -100, 100))
    Settings.Add(Setting.Numbered("Clarity", 0, -100, 100))
    Settings.Add(Setting.Numbered("Dehaze", 0, -100, 100))
    AskBlending()
  End Sub

  Public Overrides ReadOnly Property Caption As String
    Get
      Return "Exposure"
    End Get
  End Property

  Public Overrides ReadOnly Property Summary As String
    Get
      Dim Parts As New List(Of String)
      ' Exposure is shown with one decimal, so 1.5 reads "exposure +1.5".
      If Number("Exposure") <> 0 Then Parts.Add("exposure " & Signed(Number("Exposure"), 1))
      ' These names must match the constructor's exactly, since each is both read and lowercased
      ' for display: White point 20 gives "white point +20".
      For Each Name In {"Contrast", "Lights", "Shadows", "White point", "Black point", "Texture", "Clarity", "Dehaze"}
        If Number(Name) <> 0 Then Parts.Add(Name.ToLowerInvariant & " " & Signed(Number(Name), 0))
      Next
      Return Described("Adjusted exposure", Parts, Number("Opacity"), Whole("Mode"))
    End Get
  End Property

  Public Overrides ReadOnly Property IsNeutral As Boolean
    Get
      ' Built fresh from the current settings on each read.
      Return Looked.IsNeutral
    End Get
  End Property

  Friend Function Looked() As PictureAdjust.ExposureLook
    Dim Look As New PictureAdjust.ExposureLook
    Look.Exposure = Number("Exposure")
    Look.Contrast = Number("Contrast")
    Look.Lights = Number("Lights")
    ' The setting is named Shadows but fills the look's Shadow field.
    Look.Shadow = Number("Shadows")
    Look.WhitePoint = Number("White point")
    Look.BlackPoint = Number("Black point")
    Look.Texture = Number("Texture")
    Look.Clarity = Number("Clarity")
    Look.Dehaze = Number("Dehaze")
    Look.Opacity = Number("Opacity")
    Look.Mode = Whole("Mode")
    Return Look
  End Function

  Public Overrides Function Changed(Picture As Bitmap, Region As Mask) As Bitmap
    Dim Look As PictureAdjust.ExposureLook = Looked()
    ' A neutral look returns the original bitmap untouched.
    If Look.IsNeutral Then Return Picture
    Dim Before As Integer() = Pixels.Read(Picture)
    ' Exposed works on the whole picture. Region is applied only in Finished, after Over has
    ' blended the result by mode and opacity.
    Dim After As Integer() = PictureAdjust.Exposed(Before, Picture.Width, Picture.Height, Look)
    After = PictureAdjust.Over(Before, After, Picture.Width, Picture.Height, Look.Mode, Look.Opacity)
    Return PictureAdjust.Finished(Picture, Before, After, Region)
  End Function

End Class
