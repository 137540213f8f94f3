Imports System.Threading

''' <summary>
''' The pixels of a layer, which layers and working states may share.  Each holder takes a hold
''' on them and gives it back; the last to give it back lets the pixels go.
''' </summary>
Friend NotInheritable Class PictureBits

    Private _Picture As Bitmap
    ''' <summary>
    ''' The pixels these bits are, to be looked at but not touched.
    ''' </summary>
    Public ReadOnly Property Picture As Bitmap
        Get
            Return _Picture
        End Get
    End Property

    ''' <summary>
    ''' Where the pixels are stored, or "" while they are not.
    ''' </summary>
    Friend Property StoredAs As String = ""

    ''' <summary>
    ''' A short name for these bits, made when they are.
    ''' </summary>
    Friend Property Token As String = Guid.NewGuid().ToString("N").Substring(0, 8)

    ''' <summary>
    ''' Starts at 0, so bits nobody holds are let go at the first Give_Back.
    ''' </summary>
    Private Holders As Integer = 0
    ''' <summary>
    ''' Set to 1 once the pixels are let go.
    ''' </summary>
    Private Gone As Integer = 0

    Friend Sub New(Picture As Bitmap)
        _Picture = Picture
    End Sub

    ''' <summary>
    ''' Takes a hold on the pixels.
    ''' </summary>
    Friend Sub Hold()
        Interlocked.Increment(Holders)
    End Sub

    ''' <summary>
    ''' Gives back a hold on the pixels; when none is left the pixels are let go, once only, so
    ''' that giving back once too often does no harm.
    ''' </summary>
    Friend Sub Give_Back()
        ' The Exchange lets only one caller dispose, even when two reach zero together; a Hold
        ' after that brings nothing back.
        If Interlocked.Decrement(Holders) <= 0 AndAlso Interlocked.Exchange(Gone, 1) = 0 Then
            Try
                Picture.Dispose()
            Catch ex As Exception
            End Try
        End If
    End Sub

End Class
