Partial Friend NotInheritable Class SeamlessSidebar
    Inherits AdjustSidebar


    Public Const TileName As String = "Tile preview"


    Protected Overrides Function OnlyLooks(Name As String) As Boolean
        Return Name = TileName
    End Function

    Public ReadOnly Property TilePreview As Boolean
        Get
            ' Any nonzero setting counts as on, so the stored value acts as a toggle.
            Return Get_(TileName) <> 0
        End Get
    End Property


End Class
