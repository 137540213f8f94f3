'## one ghost band drawn over a layer's lane: its span and the streams it covers
Public NotInheritable Class GhostBand

    Public ReadOnly Property From As Double

    Public ReadOnly Property Till As Double

    Public ReadOnly Property Picture As Boolean

    Public ReadOnly Property Sound As Boolean

    ''' <summary>
    ''' From and Till are not checked against each other; GhostRect still draws a band at least 3
    ''' pixels wide.
    ''' </summary>
    Public Sub New(From As Double, Till As Double, Picture As Boolean, Sound As Boolean)
        Me.From = From
        Me.Till = Till
        Me.Picture = Picture
        Me.Sound = Sound
    End Sub

End Class
