' Chooses and paints a small status badge for a file or folder icon from its file attributes.
' MarkFor maps attribute bits to a Mark, and SideFor sizes the badge from the icon side. Draw
' paints the badge at a given position, using Cloud for Online and Disc for Here and Kept. Colours
' and bump geometry are shared read-only values, and drawing puts back the Graphics smoothing mode
' and clip that it changes.
Imports System.Drawing.Drawing2D
Imports System.IO

Public NotInheritable Class CloudMarks
    Private Const OfflineBit As Integer = 4096
    Private Const RecallOnOpenBit As Integer = 262144
    Private Const PinnedBit As Integer = 524288
    Private Const UnpinnedBit As Integer = 1048576
    Private Const RecallOnDataAccessBit As Integer = 4194304
    ''' <summary>
    ''' Fraction of the badge height where the cloud's flat bottom sits; the body is clipped at this
    ''' height, and no outline is drawn below it.
    ''' </summary>
    Private Const BaseLine As Single = 0.8F

    Private Shared ReadOnly Green As Color = Color.FromArgb(28, 156, 70)
    Private Shared ReadOnly Blue As Color = Color.FromArgb(10, 120, 212)

    ' Centre X, centre Y and radius of each bump, relative to the badge side.
    Private Shared ReadOnly Bumps As Single()() = New Single()() {
        New Single() {0.27F, 0.62F, 0.2F},
        New Single() {0.5F, 0.44F, 0.27F},
        New Single() {0.77F, 0.6F, 0.19F}}

    Public Enum Mark As Integer
        None = 0
        Online = 1
        Here = 2
        Kept = 3
    End Enum

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The OfflineBit, RecallOnOpenBit and RecallOnDataAccessBit test runs first, so a file that
    ''' also has PinnedBit is still Online. A folder with none of the bits gets None, and with only
    ''' UnpinnedBit gets Online; a file with neither of the first two tests set gets Here.
    ''' </summary>
    Public Shared Function MarkFor(ByVal Attributes As FileAttributes, ByVal IsFolder As Boolean) As Mark
        Dim bits As Integer = CInt(Attributes)
        If (bits And (OfflineBit Or RecallOnOpenBit Or RecallOnDataAccessBit)) <> 0 Then
            Return Mark.Online
        ElseIf (bits And PinnedBit) <> 0 Then
            Return Mark.Kept
        ElseIf IsFolder Then
            Return If((bits And UnpinnedBit) = 0, Mark.None, Mark.Online)
        Else
            Return Mark.Here
        End If
    End Function

    Public Shared Function SideFor(ByVal IconSide As Integer) As Integer
        ' The badge is 45% of the icon side, clamped to 9..40, and CInt rounds. A 32 icon gives
        ' 14, a 16 icon gives 7, which is raised to 9, and a 100 icon gives 45, which is cut to
        ' 40.
        Return Math.Max(9, Math.Min(40, CInt(IconSide * 0.45)))
    End Function

    Public Shared Sub Draw(ByVal G As Graphics, ByVal X As Integer, ByVal Y As Integer, ByVal Side As Integer, ByVal Which As Mark)
        ' None, and badges smaller than 6 pixels, draw nothing.
        If Which <> Mark.None AndAlso Side >= 6 Then
            Dim oldMode As SmoothingMode = G.SmoothingMode
            G.SmoothingMode = SmoothingMode.AntiAlias
            Try
                Dim box As New RectangleF(CSng(X), CSng(Y), CSng(Side), CSng(Side))
                If Which = Mark.Online Then
                    Cloud(G, box)
                    ' A Return inside Try still runs Finally, so the smoothing mode is restored on
                    ' both paths.
                    Return
                End If
                Disc(G, box, Which = Mark.Kept)
            Finally
                G.SmoothingMode = oldMode
            End Try
        End If
    End Sub

    ''' <summary>
    ''' With Solid true it draws a filled green disc with a white check (Kept); with false, a green
    ''' ring with a green check (Here).
    ''' </summary>
    Private Shared Sub Disc(ByVal G As Graphics, ByVal Box As RectangleF, ByVal Solid As Boolean)
        Dim ringWidth As Single = Math.Max(1.0F, Box.Width * 0.12F)
        Dim circle As New RectangleF(Box.X, Box.Y, Box.Width, Box.Height)
        ' The white backing goes down first, so the mark stays readable over any icon colour.
        Using backBrush As New SolidBrush(Color.White)
            G.FillEllipse(backBrush, circle)
        End Using
        If Solid Then
            Using fillBrush As New SolidBrush(Green)
                G.FillEllipse(fillBrush, circle)
            End Using
        Else
            ' A pen strokes centred on its path, so insetting by half the ring width keeps the
            ' ring inside the box. At side 20 the width is 2.4 and the inset is 1.2.
            Dim ring As New RectangleF(circle.X + ringWidth / 2.0F, circle.Y + ringWidth / 2.0F, circle.Width - ringWidth, circle.Height - ringWidth)
            Using ringPen As New Pen(Green, ringWidth)
                G.DrawEllipse(ringPen, ring)
            End Using
        End If
        Using checkPen As New Pen(If(Solid, Color.White, Green), Math.Max(1.0F, Box.Width * 0.13F)) With {
                .StartCap = LineCap.Round,
                .EndCap = LineCap.Round,
                .LineJoin = LineJoin.Round}
            G.DrawLines(checkPen, New PointF() {
                New PointF(Box.X + Box.Width * 0.28F, Box.Y + Box.Height * 0.52F),
                New PointF(Box.X + Box.Width * 0.44F, Box.Y + Box.Height * 0.68F),
                New PointF(Box.X + Box.Width * 0.74F, Box.Y + Box.Height * 0.34F)})
        End Using
    End Sub

    ''' <summary>
    ''' Collects the outline as two-point segments, then paints a white halo, a white body and a
    ''' blue outline in that order, so the body covers the inner half of the halo.
    ''' </summary>
    Private Shared Sub Cloud(ByVal G As Graphics, ByVal Box As RectangleF)
        Dim lineWidth As Single = Math.Max(1.0F, Box.Width * 0.11F)
        Dim width As Single = Box.Width
        Dim height As Single = Box.Height
        Dim baseY As Single = Box.Y + BaseLine * height
        Dim left As Single = Box.X + Bumps(0)(0) * width
        Dim right As Single = Box.X + Bumps(2)(0) * width
        Dim top As Single = Box.Y + Math.Min(Bumps(0)(1), Bumps(2)(1)) * height
        Dim segments As New List(Of PointF())()

        ' Outline each bump where it is neither covered by another bump nor inside the body.
        For i As Integer = 0 To Bumps.Length - 1
            Dim previous As PointF? = Nothing
            ' Samples each bump every 4 degrees from 0 through 360, so the last point lands on the
            ' first and closes the arc.
            For angle As Integer = 0 To 360 Step 4
                Dim rad As Double = angle * Math.PI / 180.0
                Dim pt As New PointF(Box.X + CSng(Bumps(i)(0) * width + Bumps(i)(2) * width * Math.Cos(rad)),
                                     Box.Y + CSng(Bumps(i)(1) * height + Bumps(i)(2) * width * Math.Sin(rad)))
                ' A point is kept only if it lies on or above the base line and outside the
                ' rectangle that joins the outer bump centres below the higher of them. Radii
                ' scale by width, while vertical centres scale by height.
                Dim visible As Boolean = pt.Y <= baseY AndAlso Not (pt.X > left AndAlso pt.X < right AndAlso pt.Y > top)
                For j As Integer = 0 To Bumps.Length - 1
                    If j <> i Then
                        Dim dx As Single = pt.X - (Box.X + Bumps(j)(0) * width)
                        Dim dy As Single = pt.Y - (Box.Y + Bumps(j)(1) * height)
                        If dx * dx + dy * dy < Bumps(j)(2) * width * (Bumps(j)(2) * width) Then
                            visible = False
                        End If
                    End If
                Next
                ' Only consecutive visible points are joined, so a hidden stretch breaks the
                ' outline instead of being bridged.
                If visible AndAlso previous.HasValue Then
                    segments.Add(New PointF() {previous.Value, pt})
                End If
                If visible Then
                    previous = pt
                Else
                    previous = Nothing
                End If
            Next
        Next

        ' Flat bottom line between the outer bumps.
        Dim first As Single() = Bumps(0)
        Dim last As Single() = Bumps(2)
        ' Reach is half the chord where the bump crosses the base line, sqrt(r² − d²), clamped to
        ' 0 when the line misses the circle. At side 20 the left bump has r 4 and d 3.6, giving a
        ' reach of about 1.74; the right bump has r 3.8 and d 4, giving 0.
        Dim leftReach As Double = Math.Sqrt(Math.Max(0.0, Math.Pow(CDbl(first(2) * width), 2.0) - Math.Pow(CDbl(baseY - (Box.Y + first(1) * height)), 2.0)))
        Dim rightReach As Double = Math.Sqrt(Math.Max(0.0, Math.Pow(CDbl(last(2) * width), 2.0) - Math.Pow(CDbl(baseY - (Box.Y + last(1) * height)), 2.0)))
        segments.Add(New PointF() {New PointF(Box.X + CSng(first(0) * width - leftReach), baseY), New PointF(Box.X + CSng(last(0) * width + rightReach), baseY)})

        ' White halo behind the outline.
        Using haloPen As New Pen(Color.White, lineWidth * 2.4F) With {
                .StartCap = LineCap.Round,
                .EndCap = LineCap.Round}
            For Each segment As PointF() In segments
                G.DrawLine(haloPen, segment(0), segment(1))
            Next
        End Using

        ' White body, cut off at the base line.
        Dim oldClip As Region = G.Clip
        Try
            ' The clip's bottom edge is exactly baseY, since it starts at Box.Y − lineWidth with
            ' height baseY − Box.Y + lineWidth. Intersect keeps any clip the caller already set.
            G.SetClip(New RectangleF(Box.X - lineWidth, Box.Y - lineWidth, width + lineWidth * 2.0F, baseY - Box.Y + lineWidth), CombineMode.Intersect)
            Using fillBrush As New SolidBrush(Color.White)
                For Each bump As Single() In Bumps
                    Dim radius As Single = bump(2) * width
                    G.FillEllipse(fillBrush, Box.X + bump(0) * width - radius, Box.Y + bump(1) * height - radius, radius * 2.0F, radius * 2.0F)
                Next
                G.FillRectangle(fillBrush, left, top, right - left, baseY - top)
            End Using
        Finally
            ' Restores the clip captured before filling, even if a fill throws.
            G.Clip = oldClip
        End Try

        ' Blue outline.
        Using outlinePen As New Pen(Blue, lineWidth) With {
                .StartCap = LineCap.Round,
                .EndCap = LineCap.Round}
            ' Drawn last, so the blue line sits over the edge of the white body.
            For Each segment As PointF() In segments
                G.DrawLine(outlinePen, segment(0), segment(1))
            Next
        End Using
    End Sub

End Class
