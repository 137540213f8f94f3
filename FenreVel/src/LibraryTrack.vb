''' <summary>
''' Holds one track as MusicLibrary's Read fills it from a Tracks row joined to its album and
''' artist: Album and Artist come from the joined album title and artist name, Path is rebased
''' through ViewedFrom, and HasCover is true for any nonzero stored value.
''' </summary>
Public Class LibraryTrack

    Public Property Id As Long

    Public Property AlbumId As Long

    Public Property ArtistId As Long

    Public Property Path As String = ""

    Public Property Title As String = ""

    Public Property Album As String = ""

    Public Property Artist As String = ""

    Public Property Number As Integer

    Public Property Disc As Integer

    Public Property Genre As String = ""

    Public Property Seconds As Double

    Public Property Bitrate As Integer

    Public Property Codec As String = ""

    Public Property Size As Long

    Public Property Modified As Long

    Public Property HasCover As Boolean

    Public Property Composer As String = ""

    Public Property Performer As String = ""

End Class
