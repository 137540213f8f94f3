Imports System.Drawing

''' <summary>Repaints one colour with another, where the given colour
''' shows, and leaves everything it is not.</summary>
''' <remarks>Works on whole pictures like the adjustments: where the region
''' is feathered the change is softened into the picture behind it.</remarks>
<Applies(GetType(Thing_Color), Order:=30)>
Public NotInheritable Class Operation_Replace : Inherits Operation_Change

  ''' <summary>
  ''' Target is set only by Aim from a Thing_Color.
  ''' </summary>
  Private Target As Integer

  Public Sub New()
    ' Remembered is read when the operation is built, so a later change to Remembered does not
    ' alter an operation that already exists.
    Settings.Add(Setting.Colored("With", PixelWork.Remembered))
    Settings.Add(Setting.Numbered("Tolerance", 12, 0, 100, "%"))
  End Sub

  Public Overrides ReadOnly Property Caption As String
    Get
      Return "Replace With"
    End Get
  End Property

  Public Overrides ReadOnly Property Summary As String
    Get
      Return "Replaced " & Pixels.Named(Target) & " with " & PixelWork.Called(Swatch("With"))
    End Get
  End Property

  Public Overrides Sub Aim(Subject As Thing_Base)
    Dim Color As Thing_Color = TryCast(Subject, Thing_Color)
    If Color IsNot Nothing Then Target = Color.Value
  End Sub

  ''' <remarks>A matched pixel takes the new colour; its opacity is scaled
  ''' by how the pixel's opacity compares to the target colour's, so a
  ''' translucent area stays as translucent. A nearly transparent target
  ''' is replaced outright.</remarks>
  Public Overrides Function Changed(Picture As Bitmap, Region As Mask) As Bitmap
    Dim Reach As Integer = Pixels.Reach(Number("Tolerance"))
    Dim Repainted As Integer = Swatch("With").ToArgb()
    ' With a target alpha of 200, a pixel alpha of 100 and an opaque repaint, the new alpha is
    ' 100 × 255 \ 200 = 127. A pixel more opaque than the target would pass 255 before
    ' Pixels.Clamp.
    Dim GivenAlpha As Integer = Pixels.A(Target)
    Return PixelWork.Through(Picture, Region,
      Function(Was As Integer) As Integer
        If Not Pixels.Near(Was, Me.Target, Reach) Then Return Was
        ' Below 24 the colour is taken whole, which also keeps GivenAlpha = 0 out of the
        ' division.
        If GivenAlpha < 24 Then Return Repainted
        Return Pixels.Argb(Pixels.Clamp(Pixels.A(Was) * Pixels.A(Repainted) \ GivenAlpha),
          Pixels.R(Repainted), Pixels.G(Repainted), Pixels.B(Repainted))
      End Function)
  End Function

End Class
