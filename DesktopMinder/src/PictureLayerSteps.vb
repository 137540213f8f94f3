Option Explicit On
Option Strict On

''' <summary>
''' Adds a new layer.
''' </summary>
Public NotInheritable Class NewLayerStep

    Implements IEditStep(Of PictureLayers), IPictureLayerBound

    ''' <summary>
    ''' The Id of the new layer.
    ''' </summary>
    Public ReadOnly Property LayerId As Integer Implements IPictureLayerBound.LayerId

    ''' <summary>
    ''' The name of the new layer.
    ''' </summary>
    Public ReadOnly Property Name As String

    ''' <summary>
    ''' The place of the new layer.
    ''' </summary>
    Public ReadOnly Property At As Integer

    ''' <summary>
    ''' What is drawn on the new layer, or Nothing.
    ''' </summary>
    Private ReadOnly Content As Bitmap

    ''' <summary>
    ''' A layer with nothing drawn on it.
    ''' </summary>
    Public Sub New(Id As Integer, Name As String, At As Integer)

        Me.New(Id, Name, At, Nothing)

    End Sub

    ''' <summary>
    ''' Content is copied, so the caller may dispose of its own bitmap. Every Apply makes its
    ''' picture from this same copy.
    ''' </summary>
    Public Sub New(Id As Integer, Name As String, At As Integer, Pixels_ As Bitmap)

        LayerId = Id
        Me.Name = Name
        Me.At = At

        ' Taken in, to be copied
        If Pixels_ IsNot Nothing Then Content = Pixels.Copied(Pixels_)

    End Sub

    Public ReadOnly Property Summary As String Implements IEditStep(Of PictureLayers).Summary
        Get
            Return $"Made the layer {Name}"
        End Get
    End Property

    Public Function Apply(Before As PictureLayers) As EditResult(Of PictureLayers) Implements IEditStep(Of PictureLayers).Apply

        ' Checked before any bitmap is made, so a taken Id costs nothing.
        If Before.IndexOf(LayerId) >= 0 Then Return EditResult(Of PictureLayers).Lost("there is already a layer with this Id")

        Dim Picture As Bitmap = Nothing
        Try

            ' Content of the right size is copied as it is
            If Content IsNot Nothing AndAlso Content.Width = Before.Width AndAlso Content.Height = Before.Height Then

                ' Copied again so the layer never shares Content, which later Applies still
                ' need.
                Picture = Pixels.Copied(Content)

            Else

                ' Smaller content leaves the rest transparent. Larger content is cut off at
                ' the right and bottom.
                Picture = New Bitmap(Before.Width, Before.Height, Imaging.PixelFormat.Format32bppArgb)

                ' Other content is drawn onto the empty picture at its own size
                If Content IsNot Nothing Then
                    Using Graph = Drawing.Graphics.FromImage(Picture)

                        Graph.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                        ' SourceCopy writes the content's alpha as it is instead of blending
                        ' it onto the empty picture. The explicit pixel rectangles draw it at
                        ' its own pixel size at the top left, whatever its resolution.
                        Graph.DrawImage(Content, New Rectangle(0, 0, Content.Width, Content.Height), 0, 0, Content.Width, Content.Height, GraphicsUnit.Pixel)

                    End Using
                End If

            End If

            ' The resolution is taken from the bottom layer
            Dim BottomPicture = Before.Layers(Before.Count - 1).Picture
            ' Before.Layers is never empty, and its last entry is the bottom layer.
            Pixels.TakeResolution(Picture, BottomPicture)

            ' A new layer is fully opaque and unmarked. Added clamps At.
            Dim After = Before.Added(New PictureLayer(LayerId, Name, Picture, 1, False, False), At)
            If After Is Nothing Then

                ' No layer took the picture, so it is disposed of here.
                Picture.Dispose()
                Return EditResult(Of PictureLayers).Lost("the layer could not be made")

            End If
            Return EditResult(Of PictureLayers).Made(After)

        Catch ex As Exception

            ' Picture is still Nothing if the throw came before it was made.
            Picture?.Dispose()
            Return EditResult(Of PictureLayers).Lost("the layer could not be made")

        End Try

    End Function

End Class

''' <summary>
''' Deletes a layer.
''' </summary>
Public NotInheritable Class DeleteLayerStep

    Implements IEditStep(Of PictureLayers), IPictureLayerBound

    ''' <summary>
    ''' The Id of the deleted layer.
    ''' </summary>
    Public ReadOnly Property LayerId As Integer Implements IPictureLayerBound.LayerId

    ''' <summary>
    ''' The name of the deleted layer.
    ''' </summary>
    Private ReadOnly Called As String

    ''' <param name="Id">The Id of the layer</param>
    ''' <param name="Name">The name of the layer</param>
    Public Sub New(Id As Integer, Name As String)

        LayerId = Id
        Called = Name

    End Sub

    Public ReadOnly Property Summary As String Implements IEditStep(Of PictureLayers).Summary
        Get
            Return $"Deleted the layer {Called}"
        End Get
    End Property

    Public Function Apply(Before As PictureLayers) As EditResult(Of PictureLayers) Implements IEditStep(Of PictureLayers).Apply

        ' Checked first so that a missing layer and a last layer get their own messages.
        If Before.IndexOf(LayerId) < 0 Then Return EditResult(Of PictureLayers).Lost("the layer is no longer there")
        Dim Removed = Before.Removed(LayerId)
        ' Here Nothing can only mean the layer is the last one.
        If Removed Is Nothing Then Return EditResult(Of PictureLayers).Lost("a picture keeps at least one layer")
        Return EditResult(Of PictureLayers).Made(Removed)

    End Function

End Class

''' <summary>
''' Renames a layer.
''' </summary>
Public NotInheritable Class RenameLayerStep

    Implements IEditStep(Of PictureLayers), IPictureLayerBound

    ''' <summary>
    ''' The Id of the renamed layer.
    ''' </summary>
    Public ReadOnly Property LayerId As Integer Implements IPictureLayerBound.LayerId

    ''' <summary>
    ''' The new name.
    ''' </summary>
    Public ReadOnly Property Name As String

    ''' <param name="Id">The Id of the layer</param>
    ''' <param name="Name">The new name</param>
    Public Sub New(Id As Integer, Name As String)

        LayerId = Id
        ' The name is never Nothing.
        Me.Name = If(Name, "")

    End Sub

    Public ReadOnly Property Summary As String Implements IEditStep(Of PictureLayers).Summary
        Get
            Return $"Named a layer {Name}"
        End Get
    End Property

    Public Function Apply(Before As PictureLayers) As EditResult(Of PictureLayers) Implements IEditStep(Of PictureLayers).Apply

        Dim Changed = Before.Renamed(LayerId, Name)
        If Changed Is Nothing Then Return EditResult(Of PictureLayers).Lost("the layer is no longer there")
        Return EditResult(Of PictureLayers).Made(Changed)

    End Function

End Class

''' <summary>
''' Moves a layer to another place.
''' </summary>
Public NotInheritable Class MoveLayerStep

    Implements IEditStep(Of PictureLayers), IPictureLayerBound

    ''' <summary>
    ''' The Id of the moved layer.
    ''' </summary>
    Public ReadOnly Property LayerId As Integer Implements IPictureLayerBound.LayerId

    ''' <summary>
    ''' The new place of the layer.
    ''' </summary>
    Public ReadOnly Property ToIndex As Integer

    ''' <param name="Id">The Id of the layer</param>
    ''' <param name="ToIndex">The new place of the layer</param>
    Public Sub New(Id As Integer, ToIndex As Integer)

        LayerId = Id
        Me.ToIndex = ToIndex

    End Sub

    Public ReadOnly Property Summary As String Implements IEditStep(Of PictureLayers).Summary
        Get
            Return $"Moved a layer"
        End Get
    End Property

    Public Function Apply(Before As PictureLayers) As EditResult(Of PictureLayers) Implements IEditStep(Of PictureLayers).Apply

        Dim Moved = Before.Moved(LayerId, ToIndex)
        If Moved Is Nothing Then Return EditResult(Of PictureLayers).Lost("the layer is no longer there")
        Return EditResult(Of PictureLayers).Made(Moved)

    End Function

End Class

''' <summary>
''' Changes the opacity of a layer.
''' </summary>
Public NotInheritable Class OpacityStep

    Implements IEditStep(Of PictureLayers), IPictureLayerBound

    ''' <summary>
    ''' The Id of the changed layer.
    ''' </summary>
    Public ReadOnly Property LayerId As Integer Implements IPictureLayerBound.LayerId

    ''' <summary>
    ''' The new opacity, between 0 and 1.
    ''' </summary>
    Public ReadOnly Property Opacity As Double

    ''' <param name="Id">The Id of the layer</param>
    ''' <param name="Opacity">The new opacity</param>
    Public Sub New(Id As Integer, Opacity As Double)

        LayerId = Id
        ' Clamped here as well, so Summary shows the opacity Apply sets.
        Me.Opacity = Math.Max(0, Math.Min(1, Opacity))

    End Sub

    Public ReadOnly Property Summary As String Implements IEditStep(Of PictureLayers).Summary
        Get
            ' CInt rounds to the nearest whole number: 0.456 shows as 46%.
            Return $"Made a layer {CInt(Opacity * 100)}% opaque"
        End Get
    End Property

    Public Function Apply(Before As PictureLayers) As EditResult(Of PictureLayers) Implements IEditStep(Of PictureLayers).Apply

        Dim changed = Before.WithOpacity(LayerId, Opacity)
        If changed Is Nothing Then Return EditResult(Of PictureLayers).Lost("the layer is no longer there")
        Return EditResult(Of PictureLayers).Made(changed)

    End Function

End Class

''' <summary>
''' Sets the Exclude and Include marks of a layer.
''' </summary>
Public NotInheritable Class MarksStep

    Implements IEditStep(Of PictureLayers), IPictureLayerBound

    ''' <summary>
    ''' The Id of the marked layer.
    ''' </summary>
    Public ReadOnly Property LayerId As Integer Implements IPictureLayerBound.LayerId

    ''' <summary>
    ''' The new Exclude mark.
    ''' </summary>
    Public ReadOnly Property Exclude As Boolean

    ''' <summary>
    ''' The new Include mark, never True together with Exclude.
    ''' </summary>
    Public ReadOnly Property Include As Boolean

    ''' <param name="Id">The Id of the layer</param>
    ''' <param name="Exclude">The new Exclude mark</param>
    ''' <param name="Include">The new Include mark</param>
    Public Sub New(Id As Integer, Exclude As Boolean, Include As Boolean)

        LayerId = Id
        Me.Exclude = Exclude
        Me.Include = Include AndAlso Not Exclude

    End Sub

    Public ReadOnly Property Summary As String Implements IEditStep(Of PictureLayers).Summary
        Get
            If Exclude Then Return "Left a layer out"
            If Include Then Return "Singled a layer out"
            Return "Put a layer back among the rest"
        End Get
    End Property

    Public Function Apply(Before As PictureLayers) As EditResult(Of PictureLayers) Implements IEditStep(Of PictureLayers).Apply

        Dim marked = Before.WithMarks(LayerId, Exclude, Include)
        If marked Is Nothing Then Return EditResult(Of PictureLayers).Lost("the layer is no longer there")
        Return EditResult(Of PictureLayers).Made(marked)

    End Function

End Class

''' <summary>
''' Copies a layer into a new layer.
''' </summary>
Public NotInheritable Class DuplicateLayerStep

    Implements IEditStep(Of PictureLayers), IPictureLayerBound

    ''' <summary>
    ''' The Id of the new layer.
    ''' </summary>
    Public ReadOnly Property LayerId As Integer Implements IPictureLayerBound.LayerId

    ''' <summary>
    ''' The Id of the copied layer.
    ''' </summary>
    Public ReadOnly Property SourceId As Integer

    ''' <summary>
    ''' The name of the new layer.
    ''' </summary>
    Public ReadOnly Property Name As String

    ''' <param name="Id">The Id of the new layer.</param>
    ''' <param name="SourceId">The Id of the copied layer.</param>
    ''' <param name="Name">The name of the new layer.</param>
    Public Sub New(Id As Integer, SourceId As Integer, Name As String)

        LayerId = Id
        Me.SourceId = SourceId
        Me.Name = Name

    End Sub

    Public ReadOnly Property Summary As String Implements IEditStep(Of PictureLayers).Summary
        Get
            Return $"Copied a layer as {Name}"
        End Get
    End Property

    Public Function Apply(Before As PictureLayers) As EditResult(Of PictureLayers) Implements IEditStep(Of PictureLayers).Apply

        ' The source is looked up in Before, so a source deleted since the step was made ends
        ' the step.
        Dim source = Before.Find(SourceId)
        If source Is Nothing Then Return EditResult(Of PictureLayers).Lost("the layer to copy is no longer there")

        If Before.IndexOf(LayerId) >= 0 Then Return EditResult(Of PictureLayers).Lost("there is already a layer with this Id")

        Dim Picture As Bitmap = Nothing
        Try

            ' A copy, so the two layers never share a bitmap.
            Picture = Pixels.Copied(source.Picture)

            ' The copy goes in at the place of the source
            Dim After = Before.Added(New PictureLayer(LayerId, Name, Picture, source.Opacity, False, False), Before.IndexOf(SourceId))
            If After Is Nothing Then

                ' No layer took the copy, so it is disposed of here.
                Picture.Dispose()
                Return EditResult(Of PictureLayers).Lost("the layer could not be copied")

            End If
            Return EditResult(Of PictureLayers).Made(After)

        Catch ex As Exception

            Picture?.Dispose()
            Return EditResult(Of PictureLayers).Lost("the layer could not be copied")

        End Try

    End Function

End Class
