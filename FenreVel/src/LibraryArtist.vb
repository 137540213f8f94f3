''' <summary>
''' A person or group in the music library
''' </summary>
Public Class LibraryArtist
    ''' <summary>
    ''' The primary key of the person in the database
    ''' </summary>
    Public Property Id As Long

    ''' <summary>
    ''' The person's name
    ''' </summary>
    Public Property Name As String = ""

    ''' <summary>
    ''' The name of the person's folder
    ''' </summary>
    Public Property Folder As String = ""

    ''' <summary>
    ''' The name of the picture in that folder if any
    ''' </summary>
    Public Property Cover As String = ""

    ''' <summary>
    ''' The number of albums that they have there
    ''' </summary>
    Public Property Albums As Integer

    ''' <summary>
    ''' The number of tracks they have over all their albums
    ''' </summary>
    Public Property Tracks As Integer

End Class
