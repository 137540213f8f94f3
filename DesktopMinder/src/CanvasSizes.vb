Option Explicit On
Option Strict On

Public NotInheritable Class CanvasSizes
    Private Sub New()
    End Sub

    Public Shared Function PointsShown(EditorPoints As Single, BodyWidth As Single, CanvasWidth As Integer) As Single
        ' A zero or negative width leaves the size unscaled. For example, 12 points with a body of
        ' 800 and a canvas of 400 gives 6.
        Return If(BodyWidth <= 0 OrElse CanvasWidth <= 0, EditorPoints, CSng(Math.Round(EditorPoints * CanvasWidth / BodyWidth, 2)))
    End Function

    Public Shared Function Written(Points As Decimal, CanvasWidth As Integer) As String
        ' Points divided by 0.75 give CSS pixels, then a percentage of the canvas width. For
        ' example, 9 points on a 600 canvas gives 12px, written as "2cqw". A zero or negative width
        ' writes the unscaled pixels instead.
        If CanvasWidth <= 0 Then Return (CDbl(Points) / 0.75).ToString("0.###", Globalization.CultureInfo.InvariantCulture) & "px"
        Return (CDbl(Points) / 0.75 / CanvasWidth * 100).ToString("0.###", Globalization.CultureInfo.InvariantCulture) & "cqw"
    End Function
End Class
