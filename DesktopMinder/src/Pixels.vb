''' <summary>
'''  Bitmaps' pixels read and changed one whole line at a time, colours parted one channel at a time,
''' and the likeness of colours measured against the widest parting there is.
''' </summary>
Friend NotInheritable Class Pixels

    ''' <summary>
    ''' The distance between colours differing by 255 in all four channels: the root of 4 x 255²,
    ''' which is 510.
    ''' </summary>
    Private Shared ReadOnly Farthest As Double = Math.Sqrt(255.0R * 255.0R * 4)

    Private Sub New()
    End Sub

#Region "Bitmaps"

    '''  A picture as a bitmap of its own to change, at the same size and resolution.
    Public Shared Function Own(ByVal Picture As Image) As Bitmap
        Dim Existing As Bitmap = TryCast(Picture, Bitmap)
        If Existing IsNot Nothing Then Return Copied(Existing)
        Dim Own_ As New Bitmap(Picture.Width, Picture.Height, Drawing.Imaging.PixelFormat.Format32bppArgb)
        TakeResolution(Own_, Picture)
        Using Draughtsman As Graphics = Graphics.FromImage(Own_)
            ' SourceCopy writes the picture's alpha as it is instead of blending it over the empty
            ' bitmap.
            Draughtsman.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            Draughtsman.DrawImage(Picture, New Rectangle(0, 0, Picture.Width, Picture.Height), 0, 0,
                                  Picture.Width, Picture.Height, GraphicsUnit.Pixel)
        End Using
        Return Own_
    End Function

    '''  A duplicate of a bitmap free to write pixels into, taken while the bitmap is locked against
    ''' other users.
    Public Shared Function Copied(ByVal Picture As Bitmap) As Bitmap
        ' Read and Write lock the same object, so the clone is not taken while one of them holds
        ' the bits locked.
        SyncLock Picture
            Return Picture.Clone(New Rectangle(0, 0, Picture.Width, Picture.Height), Drawing.Imaging.PixelFormat.Format32bppArgb)
        End SyncLock
    End Function

    '''  A copy holding nothing but the same pixels, size and resolution, so it may be changed
    ''' freely.
    Public Shared Function Freed(ByVal Picture As Bitmap) As Bitmap
        ' Built from the pixel values alone, so only size, resolution and pixels are carried over
        ' from the source.
        Return Made(Picture.Width, Picture.Height, Read(Picture), Picture)
    End Function

    '''  Gives a bitmap the resolution of another picture. A picture that tells no resolution (a BMP
    ''' from ffmpeg, a JPEG without density, read by Mono's GDI+ as 0 dpi) leaves the default, which
    ''' SetResolution would refuse.
    Public Shared Sub TakeResolution(ByVal Picture As Bitmap, ByVal Like_ As Image)
        If Like_ IsNot Nothing AndAlso Like_.HorizontalResolution > 0 AndAlso Like_.VerticalResolution > 0 Then Picture.SetResolution(Like_.HorizontalResolution, Like_.VerticalResolution)
    End Sub

#End Region

#Region "Pixels"

    '''  Every colour of the bitmap in order of its lines, one whole line at a time: the array holds
    ''' width times height values, empty should there be none.
    Public Shared Function Read(ByVal Picture As Bitmap) As Integer()
        Dim Pixels_ As Integer() = New Integer(Picture.Width * Picture.Height - 1) {}
        ' An empty bitmap skips LockBits entirely.
        If Pixels_.Length = 0 Then Return Pixels_
        SyncLock Picture
            Dim Whole As Drawing.Imaging.BitmapData = Picture.LockBits(New Rectangle(0, 0, Picture.Width, Picture.Height),
                                                               Drawing.Imaging.ImageLockMode.ReadOnly, Drawing.Imaging.PixelFormat.Format32bppArgb)
            Try
                For Row As Integer = 0 To Picture.Height - 1
                    ' Each line is copied from Scan0 plus Row times Stride, so the layout of lines
                    ' in memory is followed rather than assumed.
                    Runtime.InteropServices.Marshal.Copy(IntPtr.Add(Whole.Scan0, Row * Whole.Stride), Pixels_, Row * Picture.Width, Picture.Width)
                Next Row
            Finally
                Picture.UnlockBits(Whole)
            End Try
        End SyncLock
        Return Pixels_
    End Function

    '''  Every colour of the bitmap as the given array holds them in order of its lines, the array's
    ''' length being the number of pixels.
    Public Shared Sub Write(ByVal Picture As Bitmap, ByVal Values As Integer())
        If Values.Length <> Picture.Width * Picture.Height Then
            Throw New ArgumentException("The pixels are not this picture's size.")
        End If
        If Values.Length = 0 Then Return
        SyncLock Picture
            Dim Whole As Drawing.Imaging.BitmapData = Picture.LockBits(New Rectangle(0, 0, Picture.Width, Picture.Height),
                                                               Drawing.Imaging.ImageLockMode.WriteOnly, Drawing.Imaging.PixelFormat.Format32bppArgb)
            Try
                For Row As Integer = 0 To Picture.Height - 1
                    Runtime.InteropServices.Marshal.Copy(Values, Row * Picture.Width, IntPtr.Add(Whole.Scan0, Row * Whole.Stride), Picture.Width)
                Next Row
            Finally
                Picture.UnlockBits(Whole)
            End Try
        End SyncLock
    End Sub

    '''  A bitmap of the given pixels taken in order of its lines, with the resolution of another
    ''' picture when one is given.
    Public Shared Function Made(ByVal Width As Integer, ByVal Height As Integer, ByVal Values As Integer(),
                                Optional ByVal Like_ As Image = Nothing) As Bitmap
        ' A Bitmap takes no zero size, so width and height are at least 1. Values must still match
        ' the size actually made, or Write throws.
        Dim Picture As New Bitmap(Math.Max(1, Width), Math.Max(1, Height), Drawing.Imaging.PixelFormat.Format32bppArgb)
        TakeResolution(Picture, Like_)
        Write(Picture, Values)
        Return Picture
    End Function

#End Region

#Region "Colours"

    Public Shared Function A(ByVal Value As Integer) As Integer
        ' The shift carries the sign of a negative colour down, and the mask keeps only the eight
        ' bits.
        Return (Value >> 24) And &HFF
    End Function

    Public Shared Function R(ByVal Value As Integer) As Integer
        Return (Value >> 16) And &HFF
    End Function

    Public Shared Function G(ByVal Value As Integer) As Integer
        Return (Value >> 8) And &HFF
    End Function

    Public Shared Function B(ByVal Value As Integer) As Integer
        Return Value And &HFF
    End Function

    '''  A colour from its four parts, each held between 0 and 255.
    Public Shared Function Argb(ByVal Alpha As Integer, ByVal Red As Integer, ByVal Green As Integer, ByVal Blue As Integer) As Integer
        ' An alpha of 128 or more sets the top bit, giving a negative Integer with the same bits
        ' Color.ToArgb gives.
        Return (Clamp(Alpha) << 24) Or (Clamp(Red) << 16) Or (Clamp(Green) << 8) Or Clamp(Blue)
    End Function

    Public Shared Function Clamp(ByVal Value As Integer) As Integer
        If Value < 0 Then Return 0
        If Value > &HFF Then Return &HFF
        Return Value
    End Function

#End Region

#Region "Likeness"

    '''  The parting of two colours over their four channels, as a percentage of the widest there is.
    Public Shared Function Distance(ByVal One As Integer, ByVal Other As Integer) As Double
        Dim DA As Integer = A(One) - A(Other)
        Dim DR As Integer = R(One) - R(Other)
        Dim DG As Integer = G(One) - G(Other)
        Dim DB As Integer = B(One) - B(Other)
        ' As a percent of 510. Opaque black and opaque white differ by 255 in three channels,
        ' about 441.7, which gives 86.6.
        Return Math.Sqrt(DA * DA + DR * DR + DG * DG + DB * DB) / Farthest * 100.0R
    End Function

    '''  The squared parting a tolerance in percent will reach, for use with Near.
    Public Shared Function Reach(ByVal Tolerance As Double) As Integer
        Dim Longest As Double = Math.Max(0.0R, Math.Min(100.0R, Tolerance)) / 100.0R * Farthest
        ' Squared and floored so Near compares whole numbers without a root. At 10 percent the
        ' reach is 51, giving 2601; at 100 it is 260100, well inside Integer.
        Return CInt(Math.Floor(Longest * Longest))
    End Function

    '''  Whether two colours stand no farther apart than the given reach, measured as the squared
    ''' parting of their channels.
    Public Shared Function Near(ByVal One As Integer, ByVal Other As Integer, ByVal Reach_ As Integer) As Boolean
        Dim DA As Integer = A(One) - A(Other)
        Dim DR As Integer = R(One) - R(Other)
        Dim DG As Integer = G(One) - G(Other)
        Dim DB As Integer = B(One) - B(Other)
        Return DA * DA + DR * DR + DG * DG + DB * DB <= Reach_
    End Function

    '''  A colour as one of the ordinary words for colours, with dark or light where it fits.
    Public Shared Function Named(ByVal Value As Integer) As String
        ' Nearly transparent colours are named by their alpha alone.
        If A(Value) < 24 Then Return "see-through"
        Dim Colour As Color = System.Drawing.Color.FromArgb(Value)
        Dim Hue As Single = Colour.GetHue()
        Dim Saturation As Single = Colour.GetSaturation()
        Dim Brightness As Single = Colour.GetBrightness()
        ' Colours with little saturation, or almost black or white, get a grey word, and the inner
        ' thresholds decide how light it is.
        If Saturation < 0.12F OrElse Brightness < 0.08F OrElse Brightness > 0.95F Then
            If Brightness < 0.18F Then Return "black"
            If Brightness > 0.88F Then Return "white"
            If Brightness < 0.4F Then Return "dark gray"
            If Brightness > 0.7F Then Return "light gray"
            Return "gray"
        End If
        ' Dark hues from red to orange read as brown before the hue words are tried.
        If Hue >= 10.0F AndAlso Hue < 45.0F AndAlso Brightness < 0.42F Then Return "brown"
        Dim Word As String
        ' Cases are tried in order, so each bound is the upper end of its word, and hues from 335
        ' wrap back to red.
        Select Case Hue
            Case Is < 12.0F : Word = "red"
            Case Is < 40.0F : Word = "orange"
            Case Is < 66.0F : Word = "yellow"
            Case Is < 160.0F : Word = "green"
            Case Is < 196.0F : Word = "cyan"
            Case Is < 252.0F : Word = "blue"
            Case Is < 288.0F : Word = "purple"
            Case Is < 335.0F : Word = "pink"
            Case Else : Word = "red"
        End Select
        If Brightness < 0.3F Then Return "dark " & Word
        ' Yellow is never called light.
        If Brightness > 0.72F AndAlso Word <> "yellow" Then Return "light " & Word
        Return Word
    End Function

#End Region

End Class
