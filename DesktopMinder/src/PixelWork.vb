Imports System.Drawing

''' <summary>The small shared work of operations that act on single colours
''' rather than on regions: applying a change confined to Region and blended
''' with the picture it leaves, and naming colours.</summary>
Friend NotInheritable Class PixelWork
  Private Sub New()
  End Sub

  ''' <summary>The colour that replacement starts from: white until
  ''' something else is remembered.</summary>
  Public Shared Property Remembered As Color = Color.White

  ''' <summary>Blends two colours at a whole weight, 0 to 255.</summary>
  Public Shared Function Mixed(Before As Integer, After As Integer, Weight As Integer) As Integer
    ' Weights above 255 or below 0 saturate to one side.
    If Weight >= 255 Then Return After
    If Weight <= 0 Then Return Before
    Dim Keep As Integer = 255 - Weight
    ' Each side's colour is weighted by its own alpha, so a transparent side adds no colour. For
    ' example, a transparent Before and an opaque red After at weight 128 give alpha 128 with
    ' red 255, not a darkened red.
    Dim AlphaKept As Integer = Pixels.A(Before) * Keep
    Dim AlphaAdded As Integer = Pixels.A(After) * Weight
    Dim Alpha As Integer = AlphaKept + AlphaAdded
    ' When both sides are fully transparent the result is 0, which also avoids dividing by zero.
    If Alpha = 0 Then Return 0
    ' Alpha is at most 255 × 255, so Alpha \ 255 stays between 0 and 255.
    Return Pixels.Argb(Alpha \ 255,
      (Pixels.R(Before) * AlphaKept + Pixels.R(After) * AlphaAdded) \ Alpha,
      (Pixels.G(Before) * AlphaKept + Pixels.G(After) * AlphaAdded) \ Alpha,
      (Pixels.B(Before) * AlphaKept + Pixels.B(After) * AlphaAdded) \ Alpha)
  End Function

  ''' <summary>Applies a per-pixel change to Region of the picture, blending the
  ''' change in with what is already there so that a feathered Region shows
  ''' the change softening into the untouched picture at its edge.</summary>
  ''' <remarks><paramref name="Change"/> receives each pixel as it was and
  ''' gives the pixel after; the same bitmap is given back.</remarks>
  Public Shared Function Through(Picture As Bitmap, Region As Mask,
    Change As Func(Of Integer, Integer)) As Bitmap

    Dim Buffer As Integer() = Pixels.Read(Picture)
    For Index As Integer = 0 To Buffer.Length - 1
      ' A Nothing region means the whole picture at full strength. Region is indexed per pixel
      ' like Buffer, so it must match the picture's size.
      Dim Amount As Integer = If(Region IsNot Nothing, Region.At(Index), 255)
      ' Unselected pixels never reach Change.
      If Amount = 0 Then Continue For
      Buffer(Index) = Mixed(Buffer(Index), Change(Buffer(Index)), Amount)
    Next
    ' The result is written into the bitmap that was passed in, so the caller's picture is
    ' changed.
    Pixels.Write(Picture, Buffer)
    Return Picture
  End Function

  ''' <summary>The name of the colour, as a person would say it.</summary>
  Public Shared Function Called(C As Color) As String
    Return Pixels.Named(C.ToArgb())
  End Function

End Class
