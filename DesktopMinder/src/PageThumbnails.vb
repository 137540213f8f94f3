Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' Square thumbnails cut from the centre of a picture file, kept per path,
''' side and last write time.
''' </summary>
Public NotInheritable Class PageThumbnails

    ''' <summary>The cut thumbnails by key; cleared whole once it holds more than 4096.</summary>
    Private Shared ReadOnly Made As New Dictionary(Of String, Image)(StringComparer.OrdinalIgnoreCase)

    Private Sub New()
    End Sub

    ''' <summary>The key of a file at a side: its path, the side and its last write time; Nothing when the file does not exist.</summary>
    Private Shared Function KeyOf(ByVal FullPath As String, ByVal Side As Integer) As String
        Dim Info As New FileInfo(FullPath)
        If Not Info.Exists Then Return Nothing
        ' The write time in the key makes an edited file miss the cache and be cut anew; its old
        ' entry stays until the cache is cleared.
        Return FullPath & "|" & Side & "|" & Info.LastWriteTimeUtc.Ticks
    End Function

    ''' <summary>A kept thumbnail, or Nothing; never cuts one.</summary>
    Public Shared Function Kept(ByVal FullPath As String, ByVal Side As Integer) As Image
        Try
            ' Only a lookup; an entry kept as Nothing for a file that could not be cut also comes
            ' back as Nothing.
            If String.IsNullOrEmpty(FullPath) OrElse Side <= 0 Then Return Nothing
            Dim Key As String = KeyOf(FullPath, Side)
            If Key Is Nothing Then Return Nothing
            SyncLock Made
                Dim Result As Image = Nothing
                Made.TryGetValue(Key, Result)
                Return Result
            End SyncLock
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>A kept thumbnail, or one cut anew and kept; Nothing when the file is only in the cloud or cannot be read.</summary>
    Public Shared Function Drawn(ByVal FullPath As String, ByVal Side As Integer) As Image
        Try
            If String.IsNullOrEmpty(FullPath) OrElse Side <= 0 Then Return Nothing
            Dim Key As String = KeyOf(FullPath, Side)
            If Key Is Nothing Then Return Nothing
            ' The lock is released before cutting, so a slow file does not hold up other lookups.
            SyncLock Made
                Dim Result As Image = Nothing
                If Made.TryGetValue(Key, Result) Then Return Result
            End SyncLock
            ' Nothing is kept for a cloud-only file, so a later call checks it again.
            If FrameStack.IsCloudOnly(FullPath) Then Return Nothing
            Dim Fresh As Image = Nothing
            Try
                Fresh = Middle(FullPath, Side)
            Catch
                Fresh = Nothing
            End Try
            SyncLock Made
                If Made.Count > 4096 Then Made.Clear()
                ' A failed cut is kept as Nothing, so an unchanged file is not retried until the
                ' cache is cleared.
                Made(Key) = Fresh
            End SyncLock
            Return Fresh
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>Draw the picture's centre square at Side by Side.</summary>
    Private Shared Function Middle(ByVal FullPath As String, ByVal Side As Integer) As Image
        ' Others may keep writing or deleting the file while it is read.
        Using Stream As New FileStream(FullPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
            Using Original As Image = Image.FromStream(Stream, False, False)
                ' For an 800x600 picture, Crop is 600 and the source square starts at (100, 0).
                Dim Crop As Integer = Math.Min(Original.Width, Original.Height)
                If Crop <= 0 Then Return Nothing
                Dim Thumb As New Bitmap(Side, Side, PixelFormat.Format32bppArgb)
                Try
                    Using Canvas As Graphics = Graphics.FromImage(Thumb)
                        Using Wrap As New ImageAttributes()
                            Canvas.InterpolationMode = InterpolationMode.HighQualityBicubic
                            Canvas.PixelOffsetMode = PixelOffsetMode.HighQuality
                            Canvas.CompositingQuality = CompositingQuality.HighQuality
                            Canvas.Clear(Color.Transparent)
                            ' Mirrored edges stop the bicubic filter from blending transparent
                            ' pixels into the thumbnail's border.
                            Wrap.SetWrapMode(WrapMode.TileFlipXY)
                            Canvas.DrawImage(Original, New Rectangle(0, 0, Side, Side), (Original.Width - Crop) \ 2, (Original.Height - Crop) \ 2, Crop, Crop, GraphicsUnit.Pixel, Wrap)
                        End Using
                    End Using
                Catch
                    ' Disposed only on failure; on success the cache holds the bitmap.
                    Thumb.Dispose()
                    Throw
                End Try
                Return Thumb
            End Using
        End Using
    End Function

End Class
