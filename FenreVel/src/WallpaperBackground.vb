Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

''' <summary>
''' Shared drawing for translucent backings.
''' </summary>
Public Module WallpaperBackground

    ''' <summary>
    ''' How many scaled wallpapers to keep before all are released.
    ''' </summary>
    Private Const KeepAtMost As Integer = 2

    ''' <summary>
    ''' Scaled copies of an ancestor's wallpaper, keyed by the source image.
    ''' </summary>
    Private ReadOnly Scaled As New Dictionary(Of Image, Bitmap)

    ''' <summary>
    ''' The client size the copies in Scaled are scaled to fill.
    ''' </summary>
    Private ScaledAt As Size = Size.Empty

    ''' <summary>
    ''' Paints the nearest ancestor wallpaper behind Target at the given
    ''' tint strength.
    ''' </summary>
    ''' <param name="Target">The control whose background is being drawn.</param>
    ''' <param name="e">The paint event drawn against.</param>
    ''' <param name="Opacity">Tint strength, 0 untouched through 100 hidden.</param>
    Public Sub Paint(ByVal Target As Control, ByVal e As PaintEventArgs, ByVal Opacity As Integer)
        If Target Is Nothing OrElse e Is Nothing Then Return

        ' The tint strength is clamped here too, since callers may pass any integer.
        Dim Strength As Integer = Math.Max(0, Math.Min(100, Opacity))

        '' The offset that translates the control's space into the ancestor's,
        '' kept as a pair of locals rather than an allocated Point.
        Dim Shift As Integer, Drop As Integer
        Shift = Target.Left : Drop = Target.Top
        Dim Ancestor As Control = Target.Parent
        ' This loop finds the nearest ancestor that has a wallpaper. Shift and Drop accumulate
        ' the target's offset inside that ancestor's client.
        Do While Ancestor IsNot Nothing AndAlso Ancestor.BackgroundImage Is Nothing
            Shift += Ancestor.Left
            Drop += Ancestor.Top
            Ancestor = Ancestor.Parent
        Loop

        ' Draw from the ancestor's own top-left, holding the matrix once.
        Dim Held As Matrix = e.Graphics.Transform
        ' Clearing the transform makes drawing happen in the target's own client pixels
        ' whatever the caller applied. Finally restores the matrix even when drawing throws.
        e.Graphics.ResetTransform()
        Try
            If Ancestor IsNot Nothing AndAlso Ancestor.BackgroundImage IsNot Nothing AndAlso Ancestor.BackgroundImageLayout = ImageLayout.None Then
                '' An unscaled wallpaper stays pinned top-left of the
                '' ancestor's own origin, so in the control's space the
                '' same image crops off and scrolls with it.
                e.Graphics.DrawImageUnscaled(Ancestor.BackgroundImage, -Shift, -Drop)
            ElseIf Ancestor IsNot Nothing AndAlso Ancestor.BackgroundImage IsNot Nothing AndAlso Ancestor.BackgroundImageLayout <> ImageLayout.Stretch Then
                '' A tiled, centered or zoomed wallpaper is laid as the ancestor
                '' lays it, over the ancestor's own color.
                Dim Picture As Image = Ancestor.BackgroundImage
                Dim Room As Size = Ancestor.ClientSize
                e.Graphics.Clear(Ancestor.BackColor)
                Select Case Ancestor.BackgroundImageLayout
                    Case ImageLayout.Tile
                        Using Tiles As New TextureBrush(Picture)
                            Tiles.TranslateTransform(-Shift, -Drop)
                            e.Graphics.FillRectangle(Tiles, -Shift, -Drop, Room.Width, Room.Height)
                        End Using
                    Case ImageLayout.Center
                        e.Graphics.DrawImage(Picture, -Shift + Math.Max(0, Room.Width - Picture.Width) \ 2, -Drop + Math.Max(0, Room.Height - Picture.Height) \ 2, Picture.Width, Picture.Height)
                    Case Else
                        Dim Fit As Double = Math.Min(Room.Width / Picture.Width, Room.Height / Picture.Height)
                        Dim Wide As Integer = CInt(Picture.Width * Fit), High As Integer = CInt(Picture.Height * Fit)
                        e.Graphics.DrawImage(Picture, -Shift + (Room.Width - Wide) \ 2, -Drop + (Room.Height - High) \ 2, Wide, High)
                End Select
            ElseIf Ancestor IsNot Nothing AndAlso Ancestor.BackgroundImage IsNot Nothing Then
                '' A larger image fills the ancestor's client in the
                '' control's space before the tint takes the top.
                Dim Whole As Rectangle = New Rectangle(-Shift, -Drop, Ancestor.ClientSize.Width, Ancestor.ClientSize.Height)
                ' Nothing comes back for an empty client or a failed scale. The wallpaper is
                ' then scaled on the fly, and the caller's interpolation mode is put back
                ' afterwards.
                Dim PreparedCopy As Bitmap = Prepared(Ancestor)
                If PreparedCopy Is Nothing Then
                    Dim WasInterpolation As InterpolationMode = e.Graphics.InterpolationMode
                    e.Graphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
                    e.Graphics.DrawImage(Ancestor.BackgroundImage, Whole)
                    e.Graphics.InterpolationMode = WasInterpolation
                Else
                    ' The cached copy already has the ancestor's client size, so it is drawn
                    ' without scaling.
                    e.Graphics.DrawImageUnscaled(PreparedCopy, Whole.Left, Whole.Top)
                End If
            Else
                '' Nothing to show through, a flat fill keeps the target
                '' legible.
                e.Graphics.Clear(If(Target.Parent IsNot Nothing, Target.Parent.BackColor, Target.BackColor))
            End If

            '' A strength above nothing lays a wash of BackColor over
            '' the wallpaper.
            If Strength > 0 Then
                ' The alpha is Strength scaled to 0..255: 30 gives CInt(76.5) = 76, and 100
                ' gives 255, which fully hides the wallpaper.
                Using Veil As New SolidBrush(Color.FromArgb(CInt(Strength * 255 / 100), Target.BackColor))
                    ' ClientRectangle is in the target's coordinates, which match the reset
                    ' transform.
                    e.Graphics.FillRectangle(Veil, Target.ClientRectangle)
                End Using
            End If
        Finally
            e.Graphics.Transform = Held
            Held.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the source's background image scaled to fill its client, or nothing
    ''' when there is nothing to scale.
    ''' </summary>
    Private Function Prepared(ByVal Source As Control) As Bitmap
        Dim ViewSize As Size = Source.ClientSize
        If ViewSize.Width <= 0 OrElse ViewSize.Height <= 0 Then Return Nothing

        Dim Captured As Image = Source.BackgroundImage
        If Captured Is Nothing Then Return Nothing

        '' A change in client size retires every scaled copy and marks the
        '' next as the current.
        If ScaledAt <> ViewSize Then Forget() : ScaledAt = ViewSize

        '' A copy already scaled lends itself at once.
        Dim Copy As Bitmap = Nothing
        ' The key is the Image reference, so a background changed in place still hits the old
        ' copy until Reset is called.
        If Scaled.TryGetValue(Captured, Copy) Then Return Copy

        Try
            '' Hold at most KeepAtMost scaled copies before all are thrown away.
            If Scaled.Count >= KeepAtMost Then Forget()

            ' The premultiplied-alpha format is what GDI+ draws fastest.
            Dim Filled As New Bitmap(ViewSize.Width, ViewSize.Height, PixelFormat.Format32bppPArgb)
            Using G As Graphics = Graphics.FromImage(Filled)
                '' The wallpaper is scaled to fill the client while keeping
                '' its true colors, rather than either hugging the corner or
                '' leaving a band of the source's background (Also give clean
                '' transparency).
                G.InterpolationMode = InterpolationMode.HighQualityBilinear
                G.PixelOffsetMode = PixelOffsetMode.HighQuality
                G.DrawImage(Captured, New Rectangle(0, 0, ViewSize.Width, ViewSize.Height))
            End Using

            ' The cache owns this bitmap: callers only draw it, and Forget disposes it.
            Scaled(Captured) = Filled
            ScaledAt = ViewSize
            Return Filled
        Catch ex As Exception
            '' A failed scale leaves nothing to lend.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Releases and lets go every retained scaled copy.
    ''' </summary>
    Private Sub Forget()
        For Each retiring As Bitmap In Scaled.Values
            Try
                retiring.Dispose()
            Catch ex As Exception
                '' Release what can be, a bitmap that refuses merely waits for
                '' the garbage collector.
            End Try
        Next
        Scaled.Clear()
    End Sub

    ''' <summary>
    ''' Lets go the scaled copies so a changed background draws fresh.
    ''' </summary>
    Public Sub Reset()
        Forget()
        ' Clearing the size as well makes the next paint rescale even when the client size is
        ' unchanged.
        ScaledAt = Size.Empty
    End Sub
End Module
