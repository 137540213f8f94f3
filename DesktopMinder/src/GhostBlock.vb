''' <summary>
''' A block on a layer, from one point to another, carrying picture, sound or both.
''' </summary>
Public NotInheritable Class GhostBlock
    Public ReadOnly Property Layer As Integer
    Public ReadOnly Property [From] As Long
    Public ReadOnly Property Till As Long
    Public ReadOnly Property Picture As Boolean
    Public ReadOnly Property Sound As Boolean

    ''' <summary>
    ''' Nothing is checked here: Till may come before From, and a block may carry neither picture
    ''' nor sound.
    ''' </summary>
    Public Sub New(ByVal Layer As Integer, ByVal [From] As Long, ByVal Till As Long,
                   ByVal Picture As Boolean, ByVal Sound As Boolean)
        Me.Layer = Layer
        Me.From = [From]
        Me.Till = Till
        Me.Picture = Picture
        Me.Sound = Sound
    End Sub
End Class
