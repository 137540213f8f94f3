' The public half of the key that signs every update this copy installs,
' held as base64 of 64 bytes.
Public NotInheritable Class UpdateKeys

    ''' <summary>
    ''' Base64 text of a 64-byte public key, per the comment above.
    ''' </summary>
    Public Const PublicKey As String = "b2tw8AH5b6INqOcGjC/O09i3ncGPSYalgOJX9IEWnE/E0HBwBFTBQBF3PWawM2GbhEOwnlALagLOaSl6fzskAw=="

    ''' <summary>
    ''' Private so the class is never made; it only carries the constant.
    ''' </summary>
    Private Sub New()
    End Sub

End Class
