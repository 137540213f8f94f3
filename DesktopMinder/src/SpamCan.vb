' Draws a waste-bin icon on a flat button using three paths: body, lid and tab. Each path is built
' from straight lines and quadratic curves on a 20-unit grid. OnPaint centres that grid, scales it
' by DPI, strokes each path with a round-capped pen and disposes it, so the paths are rebuilt on
' every paint.
Imports System.Drawing.Drawing2D

''' <summary>
''' A flat, borderless button that draws a rounded waste bin with a lid and a
''' handle, scaled to the screen's DPI and greyed out when disabled.
''' </summary>
Public Class SpamCan
    Inherits Button

    Public Sub New()
        Me.FlatStyle = FlatStyle.Flat
        Me.FlatAppearance.BorderSize = 0
        Me.UseVisualStyleBackColor = True
        Me.TabStop = False
        Me.CausesValidation = False
        Me.Size = New Size(30, 26)
        SetStyle(ControlStyles.UserPaint, True)
    End Sub

    ' A quadratic curve from From to To around Control_, drawn as the equivalent
    ' cubic Bezier that a GraphicsPath takes.

    Private Shared Sub Quad(Path_ As GraphicsPath, From As PointF, Control_ As PointF, [To] As PointF)

        ' Putting the cubic's inner points two thirds of the way from each end toward the
        ' quadratic control point reproduces the quadratic exactly; for example, From (4,14) with
        ' control (4,16) gives A = (4, 15.33).
        Dim A = New PointF(From.X + 2.0F / 3.0F * (Control_.X - From.X), From.Y + 2.0F / 3.0F * (Control_.Y - From.Y))
        Dim B = New PointF([To].X + 2.0F / 3.0F * (Control_.X - [To].X), [To].Y + 2.0F / 3.0F * (Control_.Y - [To].Y))

        Path_.AddBezier(From, A, B, [To])

    End Sub

    Private Shared Function P(X As Single, Y As Single) As PointF
        Return New PointF(X, Y)
    End Function

    Private Shared Function Body() As GraphicsPath

        Dim Path_ As New GraphicsPath

        ' This traces a square from 4 to 16 on both axes with corners rounded to radius 2, ending
        ' where it began.
        Path_.AddLine(P(4, 6), P(4, 14))
        Quad(Path_, P(4, 14), P(4, 16), P(6, 16))
        Path_.AddLine(P(6, 16), P(14, 16))
        Quad(Path_, P(14, 16), P(16, 16), P(16, 14))
        Path_.AddLine(P(16, 14), P(16, 6))
        Quad(Path_, P(16, 6), P(16, 4), P(14, 4))
        Path_.AddLine(P(14, 4), P(6, 4))
        Quad(Path_, P(6, 4), P(4, 4), P(4, 6))

        Return Path_

    End Function

    Private Shared Function Lid() As GraphicsPath

        Dim Path_ As New GraphicsPath
        ' The lid's midpoint falls at y 4.85 (0.25·6.2 + 0.5·3.5 + 0.25·6.2).
        Quad(Path_, P(4, 6.2F), P(10, 3.5F), P(16, 6.2F))

        Return Path_

    End Function

    Private Shared Function Tab() As GraphicsPath

        Dim Path_ As New GraphicsPath

        ' These five curves end where the first begins, closing a small loop near the lid's right
        ' end.
        Quad(Path_, P(12.8F, 5.4F), P(13.8F, 5.8F), P(14.2F, 6.6F))
        Quad(Path_, P(14.2F, 6.6F), P(14.6F, 7.4F), P(13.8F, 7.8F))
        Quad(Path_, P(13.8F, 7.8F), P(13, 8.2F), P(12.4F, 7.4F))
        Quad(Path_, P(12.4F, 7.4F), P(11.8F, 6.6F), P(12.2F, 5.8F))
        Quad(Path_, P(12.2F, 5.8F), P(12.4F, 5.5F), P(12.8F, 5.4F))

        Return Path_

    End Function

    Protected Overrides Sub OnPaint(pevent As PaintEventArgs)

        MyBase.OnPaint(pevent)

        Dim G = pevent.Graphics
        G.SmoothingMode = SmoothingMode.AntiAlias

        ' Factor is never below 1, so the 20-unit grid is 20 pixels at 96 DPI and 30 at 144 DPI;
        ' on the default 30-pixel width at 96 DPI, the shift is 5.
        Dim Factor = Math.Max(1, G.DpiX / 96)

        G.TranslateTransform((Me.Width - 20 * Factor) / 2, (Me.Height - 20 * Factor) / 2)
        G.ScaleTransform(Factor, Factor)

        Dim Tint = If(Me.Enabled, Color.FromArgb(102, 102, 102), Color.Silver)

        Dim Items As (Path_ As GraphicsPath, Weight As Single)() = {
            (Body(), 1.4F), (Lid(), 1.2F), (Tab(), 1.1F)}

        For Each Item In Items

            Using Quill As New Pen(Tint, Item.Weight)

                Quill.StartCap = LineCap.Round
                Quill.EndCap = LineCap.Round
                Quill.LineJoin = LineJoin.Round

                G.DrawPath(Quill, Item.Path_)

            End Using

            ' The pen's Using block does not cover the path, so each path is disposed here.
            Item.Path_.Dispose()

        Next

    End Sub

End Class
