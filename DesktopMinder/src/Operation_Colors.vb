' Turns the colour settings into a PictureAdjust.ColorLook and applies it to a bitmap. The
' constructor declares each setting by name, and Summary, Looked and Changed read them back by
' those same strings, so renaming a setting means renaming it everywhere. Changed builds the look,
' skips neutral work, recolours a pixel copy, blends it over the original by Mode and Opacity,
' then hands both to Finished with Region.
Imports System.Drawing

''' <summary>Colour and tone of a whole picture.</summary>
''' <remarks>Works entirely on whole pictures, and only changes what is
''' in Region.</remarks>
Public NotInheritable Class Operation_Colors : Inherits Operation_Adjusting

  ''' <summary>The channels a gamma curve may be confined to, one per gamma mode.</summary>
  Public Shared ReadOnly GammaModes As String() _
    = {"Normal", "Red", "Green", "Blue"}

  Public Sub New()
    ' Defaults are the neutral values: channels, vibrance, lightness and gamma at 100%, the rest
    ' at 0 or off.
    Settings.Add(Setting.Numbered("Red", 100, 0, 200, "%"))
    Settings.Add(Setting.Numbered("Green", 100, 0, 200, "%"))
    Settings.Add(Setting.Numbered("Blue", 100, 0, 200, "%"))
    Settings.Add(Setting.Numbered("Hue", 0, -180, 180, "°"))
    Settings.Add(Setting.Numbered("Saturation", 0, -100, 100))
    Settings.Add(Setting.Numbered("Vibrance", 100, 0, 200, "%"))
    Settings.Add(Setting.Numbered("Lightness", 100, 0, 200, "%"))
    Settings.Add(Setting.Numbered("Polarization", 0, 0, 100))
    Settings.Add(Setting.Numbered("Brightness", 0, -100, 100))
    Settings.Add(Setting.Numbered("Contrast", 0, -100, 100))
    Settings.Add(Setting.Flagged("Automatic contrast", False))
    Settings.Add(Setting.Numbered("Gamma", 100, 10, 400, "%"))
    ' Gamma mode indexes GammaModes, so its range of 0 to 3 follows the array's length.
    Settings.Add(Setting.Numbered("Gamma mode", 0, 0, GammaModes.Length - 1))
    Settings.Add(Setting.Flagged("Preserve colors", False))
    ' AskBlending appends Opacity and Mode after the colour settings.
    AskBlending()
  End Sub

  Public Overrides ReadOnly Property Caption As String
    Get
      Return "Colors"
    End Get
  End Property

  Public Overrides ReadOnly Property Summary As String
    Get
      Dim Parts As New List(Of String)
      For Each Channel In {"Red", "Green", "Blue"}
        If Number(Channel) <> 100 Then
          ' Only channels moved off 100 are listed; Red at 150 gives "red 150%".
          Parts.Add(Channel.ToLowerInvariant & " " & CStr(Whole(Channel)) & "%")
        End If
      Next
      ' Signed with no digits adds a plus sign to positive values: Hue 12 gives "hue +12", and -30
      ' gives "hue -30".
      If Number("Hue") <> 0 Then Parts.Add("hue " & Signed(Number("Hue"), 0))
      If Number("Saturation") <> 0 Then Parts.Add("saturation " & Signed(Number("Saturation"), 0))
      If Number("Vibrance") <> 100 Then Parts.Add("vibrance " & CStr(Whole("Vibrance")) & "%")
      If Number("Lightness") <> 100 Then Parts.Add("lightness " & CStr(Whole("Lightness")) & "%")
      If Number("Polarization") <> 0 Then Parts.Add("polarization " & Signed(Number("Polarization"), 0))
      If Number("Brightness") <> 0 Then Parts.Add("brightness " & Signed(Number("Brightness"), 0))
      If Number("Contrast") <> 0 Then Parts.Add("contrast " & Signed(Number("Contrast"), 0))
      If Flag("Automatic contrast") Then Parts.Add("automatic contrast")
      If Number("Gamma") <> 100 Then
        Dim GammaMode As Integer =
          Math.Max(0, Math.Min(GammaModes.Length - 1, Whole("Gamma mode")))
        ' Gamma 150 in mode 2 reads "gamma 150% of green"; the keeping-colors note is added only
        ' in mode 0.
        Parts.Add("gamma " & CStr(Whole("Gamma")) & "%" &
          If(GammaMode > 0, " of " & GammaModes(GammaMode).ToLowerInvariant(), "") &
          If(Flag("Preserve colors") AndAlso GammaMode = 0, ", keeping colors", ""))
      End If
      ' Described adds opacity and mode when they are not 100% and 0, then cuts more than four
      ' parts to three plus "N more".
      Return Described("Adjusted colors", Parts, Number("Opacity"), Whole("Mode"))
    End Get
  End Property

  Public Overrides ReadOnly Property IsNeutral As Boolean
    Get
      Return Looked.IsNeutral
    End Get
  End Property

  Friend Function Looked() As PictureAdjust.ColorLook
    Return New PictureAdjust.ColorLook With {
      .Red = Number("Red"), .Green = Number("Green"), .Blue = Number("Blue"),
      .Hue = Number("Hue"), .Saturation = Number("Saturation"),
      .Vibrance = Number("Vibrance"), .Lightness = Number("Lightness"),
      .Polarization = Number("Polarization"),
      .Brightness = Number("Brightness"), .Contrast = Number("Contrast"),
      .AutoContrast = Flag("Automatic contrast"),
      .Gamma = Number("Gamma"), .GammaMode = Whole("Gamma mode"),
      .KeepColors = Flag("Preserve colors"),
      .Opacity = Number("Opacity"), .Mode = Whole("Mode")}
  End Function

  Public Overrides Function Changed(Picture As Bitmap, Region As Mask) As Bitmap
    Dim Look As PictureAdjust.ColorLook = Looked()
    ' A neutral look returns the same bitmap without reading its pixels.
    If Look.IsNeutral Then Return Picture
    Dim Before As Integer() = Pixels.Read(Picture)
    ' Here the recolouring itself receives Region, as well as Finished.
    Dim After As Integer() = PictureAdjust.Colored(Before, Picture.Width, Picture.Height, Look, Region)
    After = PictureAdjust.Over(Before, After, Picture.Width, Picture.Height, Look.Mode, Look.Opacity)
    Return PictureAdjust.Finished(Picture, Before, After, Region)
  End Function

End Class
