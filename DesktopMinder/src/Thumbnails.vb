Imports System.IO

''' <summary>
''' A file's small picture of itself, at about a side: a picture file drawn down to the side,
''' keeping its shape. Where no picture of the file is to be had, Of_ gives Nothing and OrIcon
''' the file's icon.
''' </summary>
Public NotInheritable Class Thumbnails
    Private Shared ReadOnly Drawable As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        ".bmp", ".gif", ".jpg", ".jpeg", ".jpe", ".png", ".tif", ".tiff", ".ico"}

    Private Sub New()
    End Sub

    ''' <summary>The file's picture of itself at about Side pixels, or its icon where it has none.</summary>
    Public Shared Function OrIcon(ByVal FullPath As String, ByVal Side As Integer) As Image
        Return Of_(FullPath, Side, True)
    End Function

    ''' <summary>
    ''' The file's picture of itself, at most Side pixels a side; Nothing where it has none, unless
    ''' OrIconToo, when its icon stands in.
    ''' </summary>
    Public Shared Function Of_(ByVal FullPath As String, ByVal Side As Integer, ByVal OrIconToo As Boolean) As Image
        Try
            If Side > 0 AndAlso File.Exists(FullPath) AndAlso Drawable.Contains(Path.GetExtension(FullPath)) Then
                ' Read through a copy in memory, so the file is not held open while it is shown.
                Using Stream As New MemoryStream(File.ReadAllBytes(FullPath)), Whole As Image = Image.FromStream(Stream)
                    Dim Ratio As Double = Math.Min(1.0, Math.Min(Side / Whole.Width, Side / Whole.Height))
                    Dim Small As New Bitmap(Math.Max(1, CInt(Whole.Width * Ratio)), Math.Max(1, CInt(Whole.Height * Ratio)))
                    Using G As Graphics = Graphics.FromImage(Small)
                        G.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                        G.DrawImage(Whole, 0, 0, Small.Width, Small.Height)
                    End Using
                    Return Small
                End Using
            End If
        Catch ex As Exception
        End Try
        Return If(OrIconToo, FileItem.LoadShellIcon(FullPath, Side <= 16), Nothing)
    End Function
End Class
