Partial Class WallpaperListView
    Inherits System.Windows.Forms.ListView

    ''' <summary>
    ''' Releases the wallpaper slice along with the list.
    ''' </summary>
    ''' <param name="disposing">True during disposal.</param>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            BackgroundImage = Nothing
            If Slice IsNot Nothing Then
                Slice.Dispose()
                Slice = Nothing
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
