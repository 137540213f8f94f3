Option Explicit On
Option Strict On

Imports System.Threading

''' <summary>
''' The layers of one picture shown in the editor. Every picture has at least one layer, and all layers share one size.
''' </summary>
Public NotInheritable Class PictureLayers : Implements IDisposable

    ''' <summary>
    ''' Index 0 is the top layer and the last is the bottom. Never empty: Assembled refuses an
    ''' empty set and Removed refuses to take the last layer away.
    ''' </summary>
    Private ReadOnly Held As List(Of PictureLayer)

    ''' <summary>
    ''' Whether this has been disposed of.
    ''' </summary>
    Private Disposed As Integer = 0

    ''' <summary>
    ''' Carried unchanged into every set of layers made from this one. Starting leaves it
    ''' Nothing.
    ''' </summary>
    Friend ReadOnly Property RootKept As XElement

#Region "Assembling"

    ''' <summary>
    ''' The list is kept, not copied, so every caller hands over a list no one else changes.
    ''' Each Hold here is matched by one Give_Back in Dispose. Every instance must therefore be
    ''' disposed of on its own, even one sharing layers with another.
    ''' </summary>
    Private Sub New(Layers As List(Of PictureLayer), RootKept As XElement)

        Held = Layers
        Me.RootKept = RootKept

        ' Holds the picture of every layer
        For Each Layer In Held

            Layer.Bits.Hold()

        Next Layer

    End Sub

    ''' <summary>
    ''' The layers of a newly opened picture: one background layer holding the picture.
    ''' </summary>
    ''' <param name="Picture">The opened picture.</param>
    ''' <returns>The layers holding just the one layer.</returns>
    Public Shared Function Starting(Picture As Bitmap) As PictureLayers

        ' The one layer has Id 1, full opacity and neither mark. With a single layer there is
        ' no size or Id to compare, so Assembled is not needed.
        Return New PictureLayers(New List(Of PictureLayer) From {New PictureLayer(1, "Background", Picture, 1, False, False)}, Nothing)

    End Function

    ''' <summary>
    ''' Assembles the layers passed over, which must all have one size.
    ''' </summary>
    ''' <returns>The assembled layers, or Nothing if there is no layer, an Id is held more than once, or the sizes differ.</returns>
    Public Shared Function Assembled(Layers As IEnumerable(Of PictureLayer)) As PictureLayers

        Return Assembled(Layers, Nothing)

    End Function

    ''' <summary>
    ''' A Nothing sequence counts as no layers. ToList makes a fresh list, which the new
    ''' instance then keeps.
    ''' </summary>
    Friend Shared Function Assembled(Layers As IEnumerable(Of PictureLayer), RootKept As XElement) As PictureLayers

        Dim Stock = If(Layers Is Nothing, New List(Of PictureLayer), Layers.ToList)

        ' Without layers there is nothing to assemble
        If Stock.Count = 0 Then Return Nothing

        ' Every Id must be unique
        If Stock.Select(Function(L) L.Id).Distinct.Count <> Stock.Count Then Return Nothing

        ' Every layer must have the size of the first
        Dim Wide = Stock(0).Picture.Width
        Dim Tall = Stock(0).Picture.Height
        If Stock.Any(Function(L) L.Picture.Width <> Wide OrElse L.Picture.Height <> Tall) Then Return Nothing

        Return New PictureLayers(Stock, RootKept)

    End Function

#End Region

#Region "Reading"

    ''' <summary>
    ''' The width of every layer in pixels.
    ''' </summary>
    Public ReadOnly Property Width As Integer
        Get
            ' Held is never empty, so the first layer is always there.
            Return Held(0).Picture.Width
        End Get
    End Property

    ''' <summary>
    ''' The height of every layer in pixels.
    ''' </summary>
    Public ReadOnly Property Height As Integer
        Get
            Return Held(0).Picture.Height
        End Get
    End Property

    ''' <summary>
    ''' A read-only view of the held list, top layer first.
    ''' </summary>
    Public ReadOnly Property Layers As IReadOnlyList(Of PictureLayer)
        Get
            Return Held
        End Get
    End Property

    ''' <summary>
    ''' How many layers are held.
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            Return Held.Count
        End Get
    End Property

    ''' <summary>
    ''' The place of a layer by its Id, or -1 if there is none.
    ''' </summary>
    ''' <param name="Id">The Id of the layer.</param>
    Public Function IndexOf(Id As Integer) As Integer

        For I = 0 To Held.Count - 1

            If Held(I).Id = Id Then Return I

        Next I

        Return -1

    End Function

    ''' <summary>
    ''' The layer the Id belongs to, or Nothing if there is none.
    ''' </summary>
    ''' <param name="Id">The Id of the layer.</param>
    Public Function Find(Id As Integer) As PictureLayer

        Dim Index = IndexOf(Id)
        If Index >= 0 Then Return Held(Index)
        Return Nothing

    End Function

    ''' <summary>
    ''' An Id one above the highest Id held.
    ''' </summary>
    Public Function NextId() As Integer

        ' Gaps are never filled: with Ids 1, 4 and 2 this gives 5. Held is never empty, so Max
        ' always has a value.
        Return Held.Max(Function(L) L.Id) + 1

    End Function

#End Region

#Region "Reading the Compositing"

    ''' <summary>
    ''' Whether any layer is singled out.
    ''' </summary>
    Public ReadOnly Property HasInclude As Boolean
        Get
            Return Held.Any(Function(L) L.Include)
        End Get
    End Property

    ''' <summary>
    ''' Whether a layer takes part in the composite.
    ''' </summary>
    ''' <param name="Layer">The layer to check</param>
    ''' <returns>True if the layer takes part</returns>
    Public Function Takes(Layer As PictureLayer) As Boolean

        ' A layer left out never takes part
        Return Not Layer.Exclude AndAlso (Not HasInclude OrElse Layer.Include)

    End Function

    ''' <summary>
    ''' Whether there is only one layer, it takes part and is fully opaque.
    ''' </summary>
    Public ReadOnly Property IsPlain As Boolean
        Get
            ' Such a picture needs no blending, and Composite copies its one layer as it is.
            Return Held.Count = 1 AndAlso Takes(Held(0)) AndAlso Held(0).Opacity >= 1
        End Get
    End Property

#End Region

#Region "Changing"

    ''' <summary>
    ''' A new instance over a copy of the list with the same layer objects. It holds every
    ''' layer's picture once more, so disposing either instance leaves the other's hold in
    ''' place.
    ''' </summary>
    Public Function Shared_() As PictureLayers

        Return New PictureLayers(New List(Of PictureLayer)(Held), RootKept)

    End Function

    ''' <summary>
    ''' The layers with the picture of the layer the Id belongs to replaced.
    ''' </summary>
    ''' <param name="Id">The Id of the layer.</param>
    ''' <param name="Picture">The new picture.</param>
    ''' <returns>The new layers, or Nothing if no layer has the Id or the Picture is Nothing.</returns>
    Public Function WithPixels(Id As Integer, Picture As Bitmap) As PictureLayers

        Dim Index = IndexOf(Id)
        ' Assembled also gives Nothing when the new picture's size differs from the other
        ' layers. With a single layer, any size is taken.
        If Index < 0 OrElse Picture Is Nothing Then Return Nothing
        Dim Stock As New List(Of PictureLayer)(Held)
        Stock(Index) = Held(Index).With_(New PictureBits(Picture))
        Return Assembled(Stock, RootKept)

    End Function

    ''' <summary>
    ''' The layers with every picture replaced, in layer order.
    ''' </summary>
    ''' <param name="Made">One picture for every layer, in layer order.</param>
    ''' <returns>The new layers, or Nothing if Made doesn't hold one picture for every layer.</returns>
    Public Function WithEveryPixels(Made As IReadOnlyList(Of Bitmap)) As PictureLayers

        ' The pictures only have to agree with one another, not with the old size, so this can
        ' change the size of the whole picture.
        If Made Is Nothing OrElse Made.Count <> Held.Count Then Return Nothing

        Dim Stock As New List(Of PictureLayer)

        For I = 0 To Held.Count - 1

            Stock.Add(Held(I).With_(New PictureBits(Made(I))))

        Next I

        Return Assembled(Stock, RootKept)

    End Function

    ''' <summary>
    ''' The layers with a layer put in at a given place.
    ''' </summary>
    ''' <param name="Layer">The layer to put in.</param>
    ''' <param name="At">The place of the new layer.</param>
    ''' <returns>The new layers, or Nothing if Layer is Nothing or its Id is already held.</returns>
    Public Function Added(Layer As PictureLayer, At As Integer) As PictureLayers

        If Layer Is Nothing OrElse IndexOf(Layer.Id) >= 0 Then Return Nothing

        Dim Stock As New List(Of PictureLayer)(Held)
        ' At is pulled into 0 to Count. With three layers, 9 puts the layer at the bottom and
        ' -2 puts it at the top.
        Stock.Insert(Math.Max(0, Math.Min(Stock.Count, At)), Layer)
        Return Assembled(Stock, RootKept)

    End Function

    ''' <summary>
    ''' The layers without the layer the Id belongs to.
    ''' </summary>
    ''' <param name="Id">The Id of the layer to remove.</param>
    ''' <returns>The new layers, or Nothing if no layer has the Id or only one is held.</returns>
    Public Function Removed(Id As Integer) As PictureLayers

        Dim Index = IndexOf(Id)
        ' Keeps the rule that a picture has at least one layer.
        If Index < 0 OrElse Held.Count < 2 Then Return Nothing

        Dim Stock As New List(Of PictureLayer)(Held)
        Stock.RemoveAt(Index)
        Return Assembled(Stock, RootKept)

    End Function

    ''' <summary>
    ''' The layers with the layer the Id belongs to renamed.
    ''' </summary>
    ''' <param name="Id">The Id of the layer to rename.</param>
    ''' <param name="Name">The new name.</param>
    ''' <returns>The new layers, or Nothing if no layer has the Id.</returns>
    Public Function Renamed(Id As Integer, Name As String) As PictureLayers

        Return Replaced(Id, Function(L) L.With_(If(Name, ""), -1, Nothing))

    End Function

    ''' <summary>
    ''' The layers with the layer the Id belongs to moved to a new place.
    ''' </summary>
    ''' <param name="Id">The Id of the layer to move.</param>
    ''' <param name="ToIndex">The new place, counted after the layer is taken out.</param>
    ''' <returns>The new layers, or Nothing if no layer has the Id.</returns>
    Public Function Moved(Id As Integer, ToIndex As Integer) As PictureLayers

        Dim Index = IndexOf(Id)
        If Index < 0 Then Return Nothing

        Dim Stock As New List(Of PictureLayer)(Held)
        Dim Moving = Stock(Index)
        Stock.RemoveAt(Index)
        ' ToIndex is clamped against the shortened list. With four layers, moving the top one
        ' to 3 or beyond puts it at the bottom.
        Stock.Insert(Math.Max(0, Math.Min(Stock.Count, ToIndex)), Moving)
        Return Assembled(Stock, RootKept)

    End Function

    ''' <summary>
    ''' The layers with the opacity of the layer the Id belongs to changed.
    ''' </summary>
    ''' <param name="Id">The Id of the layer.</param>
    ''' <param name="Opacity">The new opacity, kept between 0 and 1.</param>
    ''' <returns>The new layers, or Nothing if no layer has the Id.</returns>
    Public Function WithOpacity(Id As Integer, Opacity As Double) As PictureLayers

        Return Replaced(Id, Function(L) L.With_(Nothing, Math.Max(0, Math.Min(1, Opacity)), Nothing))

    End Function

    ''' <summary>
    ''' The layers with the Exclude mark of the layer the Id belongs to set; an excluded layer is no longer included.
    ''' </summary>
    ''' <param name="Id">The Id of the layer.</param>
    ''' <param name="Value">The new mark.</param>
    ''' <returns>The new layers, or Nothing if no layer has the Id.</returns>
    Public Function WithExclude(Id As Integer, Value As Boolean) As PictureLayers

        ' Setting Exclude clears Include. Clearing Exclude leaves Include as it was, which is
        ' False whenever Exclude was set.
        Return Replaced(Id, Function(L) L.With_(Nothing, -1, (Value, L.Include AndAlso Not Value)))

    End Function

    ''' <summary>
    ''' The layers with the Include mark of the layer the Id belongs to set; an included layer is no longer excluded.
    ''' </summary>
    ''' <param name="Id">The Id of the layer.</param>
    ''' <param name="Value">The new mark.</param>
    ''' <returns>The new layers, or Nothing if no layer has the Id.</returns>
    Public Function WithInclude(Id As Integer, Value As Boolean) As PictureLayers

        ' Setting Include clears Exclude. Clearing Include leaves Exclude as it was.
        Return Replaced(Id, Function(L) L.With_(Nothing, -1, (L.Exclude AndAlso Not Value, Value)))

    End Function

    ''' <summary>
    ''' The layers with both marks of the layer the Id belongs to set; Exclude wins over Include.
    ''' </summary>
    ''' <param name="Id">The Id of the layer.</param>
    ''' <param name="Exclude">The new Exclude mark.</param>
    ''' <param name="Include">The new Include mark.</param>
    ''' <returns>The new layers, or Nothing if no layer has the Id.</returns>
    Public Function WithMarks(Id As Integer, Exclude As Boolean, Include As Boolean) As PictureLayers

        ' Both marks are never left True together.
        Return Replaced(Id, Function(L) L.With_(Nothing, -1, (Exclude, Include AndAlso Not Exclude)))

    End Function

    ''' <summary>
    ''' The layers with the layer the Id belongs to replaced by what Making makes of it.
    ''' </summary>
    ''' <param name="Id">The Id of the layer.</param>
    ''' <param name="Making">Makes the new layer from the old.</param>
    ''' <returns>The new layers, or Nothing if no layer has the Id.</returns>
    Private Function Replaced(Id As Integer, Making As Func(Of PictureLayer, PictureLayer)) As PictureLayers

        Dim Index = IndexOf(Id)
        If Index < 0 Then Return Nothing
        Dim Stock As New List(Of PictureLayer)(Held)
        ' Assembled checks the made layer again, so a Making that changes the size, or changes
        ' the Id to one already held, gives Nothing.
        Stock(Index) = Making(Stock(Index))
        Return Assembled(Stock, RootKept)

    End Function

    ''' <summary>
    ''' The layers with every picture scaled to the given size.
    ''' </summary>
    ''' <param name="Wide">The new width.</param>
    ''' <param name="Tall">The new height.</param>
    ''' <returns>The scaled layers, or Nothing if the scaling failed.</returns>
    Friend Function Scaled(Wide As Integer, Tall As Integer) As PictureLayers

        Dim Stock As New List(Of PictureLayer)
        Dim Pictures As New List(Of Bitmap)

        Try
            For Each Layer In Held

                ' Every scaled picture is 32-bit ARGB whatever the layer's format. A width or
                ' height of zero or less makes the Bitmap throw, which ends in Nothing.
                Dim Small As New Bitmap(Wide, Tall, Imaging.PixelFormat.Format32bppArgb)
                Pictures.Add(Small)
                Using G = Graphics.FromImage(Small), Attributes As New Imaging.ImageAttributes

                    G.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBilinear
                    ' HighQuality pixel offset samples at pixel centres, so the scaled picture
                    ' is not shifted by half a pixel at its edges.
                    G.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                    ' Mirrored wrapping keeps the outer edge pixels as opaque as the layer.
                    Attributes.SetWrapMode(Drawing2D.WrapMode.TileFlipXY)
                    G.DrawImage(Layer.Picture, New Rectangle(0, 0, Wide, Tall), 0, 0, Layer.Picture.Width, Layer.Picture.Height, GraphicsUnit.Pixel, Attributes)

                End Using
                Stock.Add(Layer.With_(New PictureBits(Small)))

            Next Layer

            Return Assembled(Stock, RootKept)

        Catch ex As Exception

            For Each Picture In Pictures

                Picture.Dispose()

            Next Picture
            Return Nothing

        End Try

    End Function

#End Region

#Region "Rendering"

    ''' <summary>
    ''' Straight-alpha blend of one colour channel, with rounding. Front weighs FrontAlpha ×
    ''' 255, Back weighs BackShare, and Total is the sum of the two. For a front of 200 at alpha
    ''' 128 over an opaque 0, Total is 65025 and the result is (200 × 128 × 255 + 32512) \ 65025
    ''' = 100.
    ''' </summary>
    Private Shared Function Mixed(Front As Integer, FrontAlpha As Integer, Back As Integer, BackShare As Integer, Total As Integer) As Integer

        Return CInt((CLng(Front) * FrontAlpha * 255 + CLng(Back) * BackShare + Total \ 2) \ Total)

    End Function

    ''' <summary>
    ''' Blends the layers that take part into one picture, from the bottom layer up.
    ''' </summary>
    Public Function Composite() As Bitmap

        ' The layers that take part, from the bottom up
        Dim Under = Held.Where(AddressOf Takes).Reverse().ToList()

        ' The bottom layer gives the resolution
        Dim BottomPicture = Held(Held.Count - 1).Picture

        ' No layer takes part, so the picture is empty
        If Under.Count = 0 Then

            ' A new picture of the full size with nothing drawn on it. It still carries the
            ' bottom layer's resolution.
            Dim Plain As New Bitmap(Width, Height, Imaging.PixelFormat.Format32bppArgb)
            Pixels.TakeResolution(Plain, BottomPicture)
            Return Plain

            ' One fully opaque layer is copied as it is
        ElseIf Under.Count = 1 AndAlso Under(0).Opacity >= 1 Then

            ' A copy, so the caller can dispose of the result without touching the layer.
            Return Pixels.Copied(Under(0).Picture)

        End If

        ' One Integer per pixel, filled from the bottom layer up. It starts all zero, before
        ' any layer is laid on.
        Dim Product(Width * Height - 1) As Integer

        For Each Layer In Under

            Dim From = Pixels.Read(Layer.Picture)
            Dim Opacity = Layer.Opacity

            For I = 0 To Product.Length - 1

                Dim LayerPixel = From(I)
                Dim A = Pixels.A(LayerPixel)
                ' A fully transparent pixel leaves what is below unchanged.
                If A = 0 Then Continue For

                ' Opacity is between 0 and 1, so A stays within 0 to 255. Alpha 200 at opacity
                ' 0.5 becomes 100, and alpha 1 at opacity 0.4 becomes 0 and is skipped.
                If Opacity < 1 Then A = CInt(A * Opacity)
                If A = 0 Then Continue For

                Dim BelowPixel = Product(I)
                Dim BelowA = Pixels.A(BelowPixel)
                If A = 255 OrElse BelowA = 0 Then

                    ' Nothing shows through, so the layer's pixel is taken as it is
                    Product(I) = Pixels.Argb(A, Pixels.R(LayerPixel), Pixels.G(LayerPixel), Pixels.B(LayerPixel))

                Else

                    ' The pixel below shows through and is blended in
                    Dim Remaining = BelowA * (255 - A)
                    ' Sum is the total weight: the layer's A × 255 plus the share of the pixel
                    ' below that still shows. A is above 0 here, so Sum is never zero.
                    Dim Sum = A * 255 + Remaining
                    ' Sum \ 255, rounded. Alpha 128 over an opaque pixel gives (65025 + 127) \
                    ' 255 = 255.
                    Dim NewA = CInt((Sum + 127) \ 255)
                    Product(I) = Pixels.Argb(NewA, Mixed(Pixels.R(LayerPixel), A, Pixels.R(BelowPixel), Remaining, Sum), Mixed(Pixels.G(LayerPixel), A, Pixels.G(BelowPixel), Remaining, Sum), Mixed(Pixels.B(LayerPixel), A, Pixels.B(BelowPixel), Remaining, Sum))

                End If

            Next I

        Next Layer

        Return Pixels.Made(Width, Height, Product, BottomPicture)

    End Function

#End Region

#Region "Disposing"

    ''' <summary>
    ''' Gives the pictures of the layers back, only once.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        ' Done only once
        If Interlocked.Exchange(Disposed, 1) <> 0 Then Exit Sub

        ' Gives back what the constructor held, one Give_Back per layer.
        For Each Layer In Held

            Layer.Bits.Give_Back()

        Next Layer

    End Sub

#End Region

End Class
