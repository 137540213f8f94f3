Partial Friend NotInheritable Class SeamlessSidebar
    Inherits AdjustSidebar


    Public Const TileName As String = "Tile preview"

    Public Sub New()
        MyBase.New("Make Seamless", Function() New Operation_Seamless)
        ' Making seamless always changes the edges, so the sidebar keeps showing once its tab is
        ' opened, and it has no blending options.
        KeepsShowing = True
        Slider("Blend width", 1, 0, "How much of the picture, from each edge, is blended into the other side.")
        Choice("Direction", "Direction", PictureSeamless.WayNames, "Which edges are made to meet: both ways, across only or down only.")
        Tick(TileName, "Show the picture tiled, so you can see the edges meet. Only the preview is tiled.")
        Finish(False)
    End Sub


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
