''' <summary>Selects every way a colour appears, not just the one that was
''' clicked on, within a stated tolerance.</summary>
<Applies(GetType(Thing_Color), Order:=10)>
Public NotInheritable Class Operation_SelectLike : Inherits Operation_Select

  ''' <summary>
  ''' Target is set only by Aim from a Thing_Color.
  ''' </summary>
  Private Target As Integer

  Public Sub New()
    ' A small tolerance used by default, as it selects pixels that the
    ' viewer will expect to be included that a larger one would not.
    Settings.Add(Setting.Numbered("Tolerance", 12, 0, 100, "%"))
  End Sub

  Public Overrides ReadOnly Property Caption As String
    Get
      Return "Select All Like This"
    End Get
  End Property

  Public Overrides Sub Aim(Subject As Thing_Base)
    Dim Color As Thing_Color = TryCast(Subject, Thing_Color)
    If Color IsNot Nothing Then Target = Color.Value
  End Sub

  ''' <summary>
  ''' Current is not used, so the result replaces any earlier selection. Matches are found across
  ''' the whole layer, not only near the click, and Tolerance goes through as a percentage from 0
  ''' to 100.
  ''' </summary>
  Public Overrides Function Selected(Layer As Thing_Layer, Current As Mask) As Mask
    Return Mask.Similar(Layer.Values(), Layer.Width, Layer.Height,
                        Target, Number("Tolerance"))
  End Function

End Class
