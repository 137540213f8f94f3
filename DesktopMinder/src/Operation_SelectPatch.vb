''' <summary>Selects the patch of pixels around one point of a picture that
''' are the same colour as it, within a stated tolerance &#x2014; "what is
''' connected to the place I touched".</summary>
<Applies(GetType(Thing_Color), Order:=20)>
Public NotInheritable Class Operation_SelectPatch : Inherits Operation_Select

  ''' <summary>
  ''' Seed is the point taken from Aim. If Aim was given something that is not a Thing_Color, it
  ''' stays at (0, 0).
  ''' </summary>
  Private Seed As Point

  Public Sub New()
    ' A small tolerance used by default, as it selects pixels that the
    ' viewer will expect to be included that a larger one would not.
    Settings.Add(Setting.Numbered("Tolerance", 12, 0, 100, "%"))
  End Sub

  Public Overrides ReadOnly Property Caption As String
    Get
      Return "Select This Patch"
    End Get
  End Property

  Public Overrides Sub Aim(Subject As Thing_Base)
    Dim Color As Thing_Color = TryCast(Subject, Thing_Color)
    If Color IsNot Nothing Then Seed = Color.At
  End Sub

  Public Overrides Function Selected(Layer As Thing_Layer, Current As Mask) As Mask
    ' Current is not used, so the result replaces any earlier selection. Only pixels connected
    ' to Seed can be chosen.
    Return Mask.Patch(Layer.Values(), Layer.Width, Layer.Height,
                      Seed, Number("Tolerance"))
  End Function

End Class
