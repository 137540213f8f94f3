''' <summary>
''' Draws a pie chart
''' </summary>
Public Class PieChart

    ''' <summary>
    ''' The stored overlay is used only by the Image(UShort) overload. Image(Size) uses its own
    ''' argument, which defaults to Nothing.
    ''' </summary>
    Public Sub New(Optional Overlay As Image = Nothing)
        Me._Overlay = Overlay
    End Sub

    '''<summary>
    ''' A single slice of the pie
    '''</summary>
    Public Class Slice
        ''' <summary>
        ''' The numerical value of this slice
        ''' </summary>
        Public Value As Single
        ''' <summary>
        ''' The color of this slice
        ''' </summary>
        Public Color As Color
        ''' <summary>
        ''' Optional label
        ''' </summary>
        Public Label As String
        ''' <summary>
        ''' These three are rewritten by every Image call and stay 0 until the first one.
        ''' </summary>
        Public StartAngle As Single = 0F
        Public SweepAngle As Single = 0F
        Public Percentage As Single = 0F

        Public Sub New(Color As Color, Optional Label As String = "", Optional Value As Single = 0F)
            Me.Color = Color
            Me.Label = Label
            Me.Value = Value
        End Sub
    End Class

    ''' <summary>
    ''' The slices of the pie
    ''' </summary>
    Public Slices As New List(Of Slice)


    Public Sub Add(Color As Color, Optional Label As String = "", Optional Value As Single = 0F)
        Me.Slices.Add(New Slice(Color, Label, Value))
    End Sub

    ''' <summary>
    ''' Total of all slice values
    ''' </summary>
    Public ReadOnly Property Total As Single
        Get
            Dim Sum As Single = 0F
            For Each Slice As Slice In Me.Slices
                Sum += Slice.Value
            Next
            Return Sum
        End Get
    End Property

    ''' <summary>
    ''' Optional overlay image for a shiny look
    ''' </summary>
    Public ReadOnly Property Overlay As Image

    ''' <summary>
    ''' Applied as a multiplier on the overlay's alpha.
    ''' </summary>
    Const OverlayOpacity As Single = 0.3F

    ''' <summary>
    ''' The generated pie chart image
    ''' </summary>
    Public ReadOnly Property Image(Size As UShort) As Image
        Get
            Return Me.Image(New Drawing.Size(Size, Size), Me.Overlay)
        End Get
    End Property

    ''' <summary>
    ''' The generated pie chart image
    ''' </summary>
    Public ReadOnly Property Image(Size As Drawing.Size, Optional Overlay As Image = Nothing) As Image
        Get

            Const DPI As Single = 96.0F

            ' Each read returns a new bitmap that the caller must dispose.
            Dim Result As New Bitmap(Size.Width, Size.Height, Imaging.PixelFormat.Format32bppArgb)
            Result.SetResolution(DPI, DPI)

            Using Implement As Graphics = Graphics.FromImage(Result)

                Implement.Clear(Color.Transparent)

                ' A zero total yields a fully transparent image, and the slice angles are left
                ' unchanged.
                If Me.Total = 0F Then
                    ' Nothing to do.
                    Return Result
                End If

                ' Update slices
                Dim Begin As Single = 0F
                For Each Slice As Slice In Me.Slices
                    ' Example: values 1 and 3 give a total of 4. The first slice is 25%, starting
                    ' at 0° and sweeping 90°; the second is 75%, starting at 90° and sweeping
                    ' 270°.
                    Slice.Percentage = Slice.Value / Me.Total * 100.0F
                    Slice.StartAngle = Begin
                    Slice.SweepAngle = Slice.Value / Me.Total * 360.0F
                    Begin += Slice.SweepAngle
                Next

                Implement.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                Implement.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                Implement.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                Implement.CompositingQuality = Drawing2D.CompositingQuality.HighQuality

                ' One pixel smaller, so the right and bottom edges of the ellipse fall inside the
                ' bitmap.
                Dim Rect As New Rectangle(0, 0, Size.Width - 1, Size.Height - 1)

                For Each Slice As Slice In Me.Slices
                    ' Slices with zero or negative values are not drawn.
                    If Slice.SweepAngle <= 0F Then Continue For
                    Using Brush As New SolidBrush(Slice.Color)
                        If Slice.SweepAngle >= 360F Then
                            Implement.FillEllipse(Brush, Rect)
                        Else
                            Implement.FillPie(Brush, Rect, Slice.StartAngle, Slice.SweepAngle)
                        End If
                    End Using
                Next

                If Overlay IsNot Nothing Then
                    DrawOverlay(Implement, Overlay, Rect)
                End If

            End Using

            Return Result

        End Get
    End Property

    ''' <summary>
    ''' Draw the overlay image over the pie
    ''' </summary>
    ''' <param name="Implement">Graphics implementer of the chart</param>
    ''' <param name="Overlay">Overlay image</param>
    ''' <param name="Rect">Rectangle area to draw the pie in. Use this same rectangle when drawing the pie slices </param>
    Private Shared Sub DrawOverlay(Implement As Graphics, Overlay As Image, Rect As Rectangle)

        ' Matrix33 scales alpha; the rest stays identity, so the overlay keeps its colours.
        Dim Fade As New Drawing.Imaging.ColorMatrix
        Fade.Matrix33 = OverlayOpacity

        Using ImageAttr As New Drawing.Imaging.ImageAttributes()
            ImageAttr.SetColorMatrix(Fade, Drawing.Imaging.ColorMatrixFlag.Default, Drawing.Imaging.ColorAdjustType.Bitmap)
            Using Path As New Drawing2D.GraphicsPath()
                Path.AddEllipse(Rect)
                ' The state is restored in Finally so the ellipse clip does not outlive this call.
                Dim Layer As Drawing2D.GraphicsState = Implement.Save()
                Try
                    Implement.SetClip(Path, Drawing2D.CombineMode.Intersect)
                    ' The overlay is stretched to Rect and clipped to the pie's ellipse.
                    Implement.DrawImage(Overlay, Rect, 0, 0, Overlay.Width, Overlay.Height, _
                        GraphicsUnit.Pixel, ImageAttr)
                Finally
                    Implement.Restore(Layer)
                End Try
            End Using
        End Using
    End Sub

    Public Overrides Function ToString() As String
        If Me.Total = 0F Then Return ""
        Dim Result As String = ""
        For Each Slice As Slice In Me.Slices
            ' CInt rounds to the nearest value with ties to even, so the listed percentages may
            ' not sum to 100. Slices at or under half a percent are omitted.
            Dim Percent As Integer = CInt(Slice.Value / Me.Total * 100.0F)
            If Percent <= 0 Then Continue For
            If Result.Length > 0 Then Result &= "; "
            Result &= Slice.Label & ": " & Percent & "%"
        Next
        Return Result
    End Function

End Class
