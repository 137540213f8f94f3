' Runs the crop frame and the editing keys. A crop operation waits in Framer while its frame
' stands, and FrameScale holds any size to resize to after the crop. Perform or CropShapeChosen
' starts the frame. It ends in Canvas_FrameConfirmed, or in LeaveFrame when let go or kept as a
' selection. Keyed maps the key verbs onto the history and the selection, but only while editing.
Imports FenreVel

Partial Public Class Document_Image

#Region "Crop frame"

    ''' <summary>
    ''' Set only while a frame stands; Told reads it through Canvas.Framing.
    ''' </summary>
    Private Framer As Operation_CropTo

    ' Starts a crop frame over the subject, or over the whole picture when the subject has no bounds.
    Private Sub BeginFrame(Op As Operation_CropTo, Subject As Thing_OfPicture)
        If Working Is Nothing OrElse Canvas Is Nothing Then Exit Sub
        Dim All As New Rectangle(0, 0, Working.Width, Working.Height)
        Dim Start As Rectangle = If(Subject.Region Is Nothing, All, Subject.Region.Bounds())
        ' A region with empty bounds falls back to the whole layer.
        If Start.IsEmpty Then Start = All
        Framed(Op, Start)
    End Sub

    ' Asks for the frame's shape and puts the frame on the canvas.
    Private Sub Framed(Op As Operation_CropTo, Start As Rectangle)
        Dim Shape As CropShape = CropDialog.Ask(Canvas.FindForm(), Canvas.RectangleToScreen(Canvas.ClientRectangle), Working.Size, Start.Size)
        ' The dialog is modal. The document may have been closed meanwhile, so Here is checked
        ' before anything is touched.
        If Shape Is Nothing OrElse Not Here Then Exit Sub
        Op.Shape = Shape
        Framer = Op
        Canvas.PutFrame(Shape.Fitted(Start, Working.Size), Shape)
        Told()
        Canvas.Focus()
    End Sub

    Private Sub Reframe()
        If Framer IsNot Nothing AndAlso Canvas IsNot Nothing AndAlso Canvas.Framing AndAlso Working IsNot Nothing Then
            Framed(Framer, Canvas.FrameArea)
        End If
    End Sub

    Friend Function FrameMenu() As ContextMenuStrip
        Dim Menu As New ContextMenuStrip With {.ShowItemToolTips = True}
        Menu.Items.Add(ItemMenu.Verb("Crop", Sub() Canvas_FrameConfirmed(Canvas.FrameArea), True, "Cut the picture down to the frame. Enter does the same."))
        Menu.Items.Add(ItemMenu.Verb("Ratio or Size...", Sub() Reframe(), True, "Hold the frame to another aspect ratio or size."))
        Menu.Items.Add(New ToolStripSeparator)
        Menu.Items.Add(ItemMenu.Verb("Keep as Selection", Sub() KeepFrame(), True, "Let the frame go and select what it covers."))
        Menu.Items.Add(ItemMenu.Verb("Cancel",
                                     Sub()
                                         LeaveFrame()
                                         Told()
                                     End Sub, True, "Let the frame go and change nothing. Escape does the same."))
        Return Menu
    End Function

    ' Crops to the frame, then resizes to the size asked for with the shape, if any.
    Private Sub Canvas_FrameConfirmed(Area As Rectangle) Handles Canvas.FrameConfirmed
        Dim Op As Operation_CropTo = Framer
        ' The operation and the scale are taken before LeaveFrame clears them.
        Dim ScaleTo As Size = FrameScale
        LeaveFrame()
        If Op Is Nothing OrElse Working Is Nothing Then Exit Sub
        Op.Area = Area
        Done(Op, New Thing_Selection(Me, Mask.Box(Working.Width, Working.Height, Area)))
        ' The resize happens only when the crop actually made the layer as wide as the frame, and
        ' the size asked for differs.
        If Not ScaleTo.IsEmpty AndAlso Working IsNot Nothing AndAlso Working.Size <> ScaleTo AndAlso Working.Width = Area.Width Then
            Done(New Operation_ResizeTo With {.Wide = ScaleTo.Width, .Tall = ScaleTo.Height}, Layer)
        End If
    End Sub

    Private Sub Canvas_FrameLetGo() Handles Canvas.FrameLetGo
        Framer = Nothing
        Told()
    End Sub

    ' Lets the frame go and selects what it covered.
    Private Sub KeepFrame()
        If Canvas Is Nothing OrElse Not Canvas.Framing OrElse Working Is Nothing Then Exit Sub
        Dim Area As Rectangle = Canvas.FrameArea
        LeaveFrame()
        ' The selection is a box of the frame's area over the whole layer.
        Choose(Mask.Box(Working.Width, Working.Height, Area))
    End Sub

    Private Sub LeaveFrame()
        Framer = Nothing
        FrameScale = Size.Empty
        If Canvas IsNot Nothing AndAlso Not Canvas.IsDisposed Then Canvas.EndFrame()
    End Sub

#End Region

#Region "Keys"

    Public Overrides ReadOnly Property KeyMapKind As EditorKind
        Get
            If Canvas Is Nothing OrElse Not Canvas.Editing Then Return EditorKind.None
            Return EditorKind.Image
        End Get
    End Property

    Public Overrides Function Keyed(Verb As KeyVerb) As Boolean
        If Canvas Is Nothing OrElse Not Canvas.Editing Then Return False
        ' While a crop frame stands, deleting, copying and cutting do nothing.
        If Canvas.Framing AndAlso (Verb = KeyVerb.Delete OrElse Verb = KeyVerb.Copy OrElse Verb = KeyVerb.Cut) Then Return True
        Select Case Verb
            Case KeyVerb.Undo : Undo()
            Case KeyVerb.Redo : Redo()
            Case KeyVerb.Paste : Return PasteAsLayer()
            Case KeyVerb.SelectAll : If Working IsNot Nothing Then Choose(Mask.Everything(Working.Width, Working.Height))
            ' False when nothing is selected, so the key is left for others.
            Case KeyVerb.Deselect : If _Chosen Is Nothing Then Return False Else Choose(Nothing)
            Case KeyVerb.Delete : If _Chosen Is Nothing Then Return False Else Done(New Operation_Clear, New Thing_Selection(Me, _Chosen))
            Case KeyVerb.Copy : Copied(_Chosen)
            Case KeyVerb.Cut : If _Chosen Is Nothing Then Return False Else Copied(_Chosen) : Done(New Operation_Clear, New Thing_Selection(Me, _Chosen))
            ' Any other verb goes to the canvas's viewing, which says whether it was handled.
            Case Else : Return Canvas.Viewed(Verb)
        End Select
        Return True
    End Function

#End Region
End Class
