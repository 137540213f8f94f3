' Holds one hue/saturation point on the colour wheel, plus a primary flag and an optional scheme
' slot.
Option Strict On

Public Class ColorMarker
    Public Property Hue As Double
    Public Property Saturation As Double
    Public Property IsPrimary As Boolean
    Public Property Slot As Integer

    Public Sub New(h As Double, s As Double, primary As Boolean)
        ' A slot of -1 means none, so ToScheme skips this marker when writing slots back.
        Slot = -1
        Hue = h
        Saturation = s
        IsPrimary = primary
    End Sub
End Class
