''' <summary>
''' An album of music in the library
''' </summary>
Public Class LibraryAlbum
    ''' <summary>
    ''' The ID of the album in the database
    ''' </summary>
    Public Property Id As Long

    ''' <summary>
    ''' The ID of its artist
    ''' </summary>
    Public Property ArtistId As Long

    ''' <summary>
    ''' The name of its artist
    ''' </summary>
    Public Property Artist As String = ""

    ''' <summary>
    ''' The title of the album
    ''' </summary>
    Public Property Title As String = ""

    ''' <summary>
    ''' The year that the album was recorded
    ''' </summary>
    Public Property Year As Integer

    ''' <summary>
    ''' The name of the folder inside the artist's folder
    ''' </summary>
    Public Property Folder As String = ""

    ''' <summary>
    ''' The picture in the folder if any
    ''' </summary>
    Public Property Cover As String = ""

    ''' <summary>
    ''' The number of tracks that it has
    ''' </summary>
    Public Property Tracks As Integer

End Class
