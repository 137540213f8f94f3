Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>The shape and transparency of the art a picture brings to a card.
''' Reading a picture tells its size and a small map of its see-through parts; the
''' map is kept so nothing is read from disk more than once.</summary>
Public NotInheritable Class MemeArt

    ''' <summary>The kinds of file that GDI+ can read cleanly.</summary>
    Public Shared ReadOnly Readable As String() = {".png", ".jpg", ".jpeg", ".gif", ".bmp", ".tif", ".tiff"}

    ''' <summary>The true width, in pixels.</summary>
    Public Property Width As Integer
    ''' <summary>The true height, in pixels.</summary>
    Public Property Height As Integer
    ''' <summary>True when enough of the picture is see-through.</summary>
    Public Property Transparent As Boolean
    ''' <summary>What fraction of the picture is clear, for each of the nine parts,
    ''' in reading order (top-left first, in thirds).</summary>
    Public Property Clear As Double() = New Double(8) {}

    ' A picture that is clear for at least half a percent of itself counts as
    ' see-through.
    Private Const Enough As Double = 0.005

    ''' <summary>True when the file is a kind worth reading as art.</summary>
    Public Shared Function CanRead(FullPath As String) As Boolean
        If String.IsNullOrWhiteSpace(FullPath) Then Return False
        ' The extension is compared in lower case, so .PNG matches; a path with no extension never
        ' does.
        Return Readable.Contains(Path.GetExtension(FullPath).ToLowerInvariant())
    End Function

    ''' <summary>Looks over the picture at FullPath and says what sort of art it is, or
    ''' Nothing when the picture can not be read.
    ''' A small view is drawn on a clear background, then the clear pixels of each of
    ''' the nine parts are counted.</summary>
    Public Shared Function Analyze(FullPath As String) As MemeArt
        Try
            If Not File.Exists(FullPath) Then Return Nothing
            ' The bytes are read in full and the picture built on them, so the file
            ' is not held open.
            Dim bytes = File.ReadAllBytes(FullPath)
            ' Image.FromStream needs its stream open for the whole life of the image, so the
            ' stream's Using encloses the picture's.
            Using stream As New MemoryStream(bytes)
                Using picture As Image = Image.FromStream(stream)
                    Dim Art As New MemeArt() With {.Width = picture.Width, .Height = picture.Height}
                    ' The view is just big enough for the see-through parts to be told well.
                    Dim edge = 192
                    ' The longer side becomes 192 and the other keeps the ratio: 800x400 gives
                    ' 192x96, 300x900 gives 64x192. Math.Max stops a side rounding to 0, as
                    ' 192*10/10000 would.
                    Dim vw = Math.Max(1, If(picture.Width >= picture.Height,
                                            edge, CInt(edge * picture.Width / picture.Height)))
                    Dim vh = Math.Max(1, If(picture.Height > picture.Width,
                                            edge, CInt(edge * picture.Height / picture.Width)))
                    Using small As New Bitmap(vw, vh, PixelFormat.Format32bppArgb)
                        Using g = Graphics.FromImage(small)
                            ' Starting from fully clear pixels, a picture with no alpha channel,
                            ' such as a JPEG, draws opaque everywhere.
                            g.Clear(Color.Transparent)
                            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBilinear
                            g.DrawImage(picture, 0, 0, vw, vh)
                        End Using
                        Dim locked = small.LockBits(New Rectangle(0, 0, vw, vh), ImageLockMode.ReadOnly,
                                                    PixelFormat.Format32bppArgb)
                        Try
                            ' Stride can exceed vw*4 through row padding, so pixels are found by
                            ' Stride, not by width.
                            Dim pixels(Math.Abs(locked.Stride) * vh - 1) As Byte
                            Marshal.Copy(locked.Scan0, pixels, 0, pixels.Length)
                            Dim cleared(8) As Integer, seen(8) As Integer, clearAll As Integer = 0
                            For y = 0 To vh - 1
                                ' Rows fall into thirds: with vh = 96, y = 31 is in part row 0 and
                                ' y = 32 in part row 1.
                                Dim row3 = Math.Min(2, y * 3 \ vh)
                                For x = 0 To vw - 1
                                    Dim col = Math.Min(2, x * 3 \ vw)
                                    Dim part = row3 * 3 + col : seen(part) += 1
                                    ' In 32bpp ARGB the bytes run B, G, R, A, so offset 3 is
                                    ' alpha; below 128 counts as clear.
                                    If pixels(y * locked.Stride + x * 4 + 3) < 128 Then
                                        cleared(part) += 1 : clearAll += 1
                                    End If
                                Next
                            Next
                            For part = 0 To 8
                                ' A side under 3 pixels leaves some parts with no pixels; they
                                ' count as 0 clear.
                                Art.Clear(part) = If(seen(part) = 0, 0.0, cleared(part) / seen(part))
                            Next
                            ' At 192x96, or 18,432 pixels, 93 clear pixels are enough.
                            Art.Transparent = clearAll / (vw * vh) >= Enough
                        Finally
                            small.UnlockBits(locked)
                        End Try
                    End Using
                    Return Art
                End Using
            End Using
        Catch ex As Exception
            ' Any read or decode failure gives Nothing, the same as a missing file.
            Return Nothing
        End Try
    End Function

    ''' <summary>The roomiest part of the picture, where the most clear space is for the
    ''' words: the four corners, top right first, the top winning a tie. A solid
    ''' picture offers no room anywhere, so it gives the centre.</summary>
    Public Function Roomiest() As Integer
        If Not Transparent Then Return 4 ' a solid picture: the centre
        ' A corner must be over 1.01% clear to win; if none is, top right is returned even for a
        ' see-through picture.
        Dim best As Integer = 2, most As Double = 0.01
        For Each p In {2, 0, 6, 8} ' the top wins a tie
            ' A later corner must beat the best by more than 0.0001, so near ties stay with the
            ' earlier one.
            If Clear(p) > most + 0.0001 Then most = Clear(p) : best = p
        Next
        Return best
    End Function

End Class
