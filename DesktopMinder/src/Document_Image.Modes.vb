' Switches between looking and editing, and starts the edit history on the opened picture or on
' the layers kept beside it. Operations arrive through Perform. Crops become a frame, and
' operations with settings are previewed first. Done then changes the selection or adds a step to
' the history, and After brings the canvas up to date after each history change. Told works out
' the bar's message and the state of the sidebars from _History, Refusal, Mode_ and the crop
' frame. The IHistoryOwner members pass the history commands on to the same methods.
Imports FenreVel

Partial Public Class Document_Image

    Private Mode_ As DocumentMode = DocumentMode.View       ' The mode the document was last put in

    Public Overrides Sub ApplyMode(Mode As DocumentMode)
        ' The mode is kept even without a canvas, so a later load can engage when the mode is
        ' Edit.
        Mode_ = Mode
        If Canvas Is Nothing Then Exit Sub
        If Mode = DocumentMode.Edit Then
            Engage()
        Else
            ' Leaving Edit puts away the tools and whatever was being tried out.
            If CropOut IsNot Nothing Then CropOut.Visible = False
            LetGoAdjusting()
            Unpreviewed()
            Canvas.Editing = False
            Tooled(False)
            Told()
        End If
    End Sub

    ' Starts editing: the layers kept beside the picture are read back when there are any, else a history begins
    ' on the picture as it was opened.
    Private Sub Engage()
        If Canvas Is Nothing OrElse (Opened Is Nothing AndAlso _History Is Nothing) Then Exit Sub
        Dim Layered As PictureLayers = Nothing
        ' The project is read only on first engaging a writable file whose project exists and
        ' matches the opened picture's size.
        If _History Is Nothing AndAlso Refusal = "" AndAlso Not IsButterfly AndAlso Item IsNot Nothing AndAlso
           Not Item.IsShellItem AndAlso Opened IsNot Nothing AndAlso
           PictureProject.Exists(Item.FullName) AndAlso PictureProject.Belongs(Item.FullName, Opened.Width, Opened.Height) Then
            Dim Read As PictureProject.Reading = PictureProject.Read(PictureProject.FolderFor(Item.FullName))
            ' Layers that are unreadable or read-only make the picture refused for editing, and
            ' the layers read are disposed.
            If Read.Layers Is Nothing OrElse Read.IsReadOnly Then
                Read.Layers?.Dispose()
                Refusal = If(Read.Why <> "", Read.Why, "The layers beside this picture could not be read.")
            Else
                Layered = Read.Layers
            End If
        End If
        ' A picture that may not be written is not edited.
        If Refusal <> "" Then
            Canvas.Editing = False
            If CropOut IsNot Nothing Then CropOut.Visible = False
            LetGoAdjusting()
            Tooled(False)
            Told()
            Exit Sub
        End If
        If _History Is Nothing Then
            If Layered IsNot Nothing Then
                _History = New PictureEdits(Layered)
                _Active = Layered.Layers(0).Id
                ' Layers read back count as accepted unless the project says their changes are
                ' still pending.
                _Accepted = Not PictureProject.IsPending(Item.FullName)
                _AcceptedRev = _History.Revision
            Else
                ' Without a project, the history begins with one layer owned apart from Opened.
                _History = New PictureEdits(Pixels.Own(Opened))
            End If
            ' The canvas is moved to the history's picture before Opened is disposed; with Opened
            ' Nothing, Picture comes from the history from now on.
            Canvas.Picture = _History.Picture : Opened.Dispose() : Opened = Nothing
        End If
        Canvas.Picture = _History.Picture : Canvas.Selection = _Chosen
        Canvas.Editing = True
        If CropOut IsNot Nothing Then CropOut.Visible = True
        Tooled(True)
        Told()
    End Sub

    Private Sub Tooled(Showing As Boolean)
        If Strip IsNot Nothing Then
            Strip.Visible = Showing
            ' The layer strip is brought up to date only as it shows.
            If Showing Then Strip.Reconcile()
        End If
        If Tray IsNot Nothing Then Tray.Visible = Showing : Arranged() : Marked()
    End Sub

    ' Brings the sidebars, the end words and the message on the bar up to date.
    Private Sub Told()
        ' Each side of the bar is brought up to date before the message.
        If Cropper IsNot Nothing Then Cropper.Framing = Canvas IsNot Nothing AndAlso Canvas.Framing
        If Selecter IsNot Nothing Then
            ' Selecting is offered only while editing a writable picture.
            Selecter.Working = Working IsNot Nothing AndAlso Refusal = "" AndAlso Mode_ = DocumentMode.Edit
            Selecter.HasSelection = _Chosen IsNot Nothing AndAlso Working IsNot Nothing AndAlso _Chosen.Fits(Working)
        End If
        If Ends IsNot Nothing Then
            Dim Editing As Boolean = Mode_ = DocumentMode.Edit AndAlso Canvas IsNot Nothing
            If Ends.Visible <> Editing Then Ends.Visible = Editing : Arranged()
            Lit()
        End If
        If Said Is Nothing Then Exit Sub
        Dim Saying As String = ""
        ' The first case that holds sets the message: a standing frame, then a failed write, then
        ' a refusal in Edit, then a Butterfly, then layered changes not yet accepted, then plain
        ' changes, and finally "Written" once any change has been saved.
        If Canvas IsNot Nothing AndAlso Canvas.Framing Then
            Saying = "Drag the frame into place, then press Enter to crop -- Escape lets it go"
        ElseIf _Trouble <> "" AndAlso _History IsNot Nothing AndAlso _History.IsDirty Then
            Saying = "Not written: " & _Trouble
        ElseIf Mode_ = DocumentMode.Edit AndAlso Refusal <> "" Then
            Saying = Refusal
        ElseIf IsButterfly Then
            Saying = If(_History IsNot Nothing AndAlso _History.IsDirty,
                        "Changed -- not saved as a file yet", "Not saved as a file yet")
        ElseIf KeepsProject AndAlso Owing Then
            Dim Count As Integer = _History.Count
            ' For example, 2 layers and 1 change read "2 layers, 1 change -- kept beside the
            ' picture; Accept Changes writes the picture".
            Saying = _History.Layers.Count & If(_History.Layers.Count = 1, " layer, ", " layers, ") &
                If(Count = 1, "1 change", Count & " changes") & " -- kept beside the picture; Accept Changes writes the picture"
        ElseIf _History IsNot Nothing AndAlso _History.IsDirty Then
            Dim Count As Integer = _History.Count
            Saying = If(Count = 1, "1 change", Count & " changes") &
                If(Binless(), " -- you are asked before they are written to the file",
                   " -- written to the file when the picture is put down")
        ElseIf _History IsNot Nothing AndAlso _History.Count > 0 Then
            Saying = "Written"
        End If
        Said.Text = Saying
        ' The tooltip is chosen by how the message ends, so it shows only for the two plain-change
        ' messages.
        Tips.SetToolTip(Said, If(Saying.EndsWith("put down"), "Opening something else, switching desktops or closing the program writes the picture. " & Keeping(),
            If(Saying.EndsWith("to the file"), "Leaving the Edit tab, opening something else, switching desktops or closing the program asks first. " & Keeping(), "")))
    End Sub

    ' Where the file as it was goes when the picture is written over.
    Private Function Keeping() As String
        If IsButterfly Then Return ""
        ' A binless drive is reported first, since nothing is kept there.
        If Binless() Then Return "This drive has no Recycle Bin, so the picture is not written without asking, " &
            "and what is written is permanent."
        If Kept Then
            ' Once written, the tooltip says where the file as it was went. Before that, it says
            ' where it will go the first time.
            If KeptAt = "Recycle Bin" Then Return "The file as it was is in the Recycle Bin."
            Return If(KeptAt <> "", "The file as it was is kept beside it, as " & KeptAt & ".", "")
        End If
        If Item Is Nothing Then Return ""
        Return If(PictureFile.Bins(Item.FullName), "The first time, the file as it was goes to the Recycle Bin.",
                  "The first time, the file as it was is kept beside it, as a copy named ""(before changes)"".")
    End Function

    ''' <summary>
    ''' Trial is the preview on the canvas and Showing the last menu shown. Each is disposed when it
    ''' is replaced.
    ''' </summary>
    Private Trial As Image, Showing As ContextMenuStrip

    ' A right-click on the picture: the crop frame's menu while framing, else the menu of the layer pointed at.
    Private Sub Canvas_Pointed(At As Point, OnScreen As Point) Handles Canvas.Pointed
        If _History Is Nothing OrElse Canvas Is Nothing Then Exit Sub
        If Canvas.Framing Then
            ' While framing, a right-click gives the frame's menu wherever it falls.
            Showing?.Dispose() : Showing = FrameMenu() : Showing.Show(Canvas, OnScreen) : Exit Sub
        End If
        Shown(ChainMenu.Built(Layer.Pointed(At), Canvas, Nothing), OnScreen)
    End Sub

    ' The thing under a point of the view: the layer there, or this document when the point is off the picture.
    Public Overrides Function ThingAt(At As Point) As Thing_Base
        If Canvas Is Nothing OrElse Working Is Nothing Then Return Me
        ' The point is given in the display's coordinates. It goes through the screen into the
        ' canvas and then into the picture, and a point off the picture gives Nothing.
        Dim Where As Point? = Canvas.PointInPicture(Canvas.PointToClient(Display.PointToScreen(At)))
        If Not Where.HasValue Then Return Me
        Return Layer.Pointed(Where.Value)
    End Function

    ' A right-click on the canvas outside the picture gives the document's own menu.
    Private Sub Canvas_Asked(OnScreen As Point) Handles Canvas.Asked
        If Item Is Nothing OrElse Canvas Is Nothing Then Exit Sub
        Shown(ChainMenu.Built(Me, Canvas, Nothing), OnScreen)
    End Sub

    ' The selection dragged away as a picture of its own.
    Private Sub Canvas_Carried() Handles Canvas.Carried
        If _Chosen Is Nothing Then Exit Sub
        Dim Part As Document_Image = Carrying(Cut(_Chosen))
        If Part.CarriedPng() Is Nothing Then Exit Sub
        ' The drag hands on a picture document of its own, cut with the selection's softness.
        Handover.Begin(Canvas, Handover.Of(New Document_Base() {Part}), DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link)
    End Sub

    Private Sub Shown(Menu As ContextMenuStrip, OnScreen As Point)
        Showing?.Dispose()
        Showing = Menu
        ' With a selection, the menu also offers to open it as a picture of its own.
        If _Chosen IsNot Nothing Then
            ' A separator is added only when the menu already has items.
            If Menu.Items.Count > 0 Then Menu.Items.Add(New ToolStripSeparator)
            Menu.Items.Add(ItemMenu.Verb("Edit Selection", AddressOf EditSelection, True, "Open what is selected as a picture of its own, in this View."))
        End If
        Menu.Show(Canvas, OnScreen)
    End Sub

    Private Sub Canvas_Chose(Made As Mask, How As Mask.Joining) Handles Canvas.Chose
        If Made Is Nothing Then
            ' An empty stroke clears the selection only when it replaces; adding or taking away
            ' nothing leaves it as it is.
            If How = Mask.Joining.Replacing Then Choose(Nothing)
        Else
            Choose(Mask.Joined(_Chosen, Made, How))
        End If
    End Sub

    Friend Sub Choose(Made As Mask)
        ' Selecting lets go of a crop frame.
        If Framer IsNot Nothing Then LeaveFrame()
        ' A mask that does not fit the working layer, or selects nothing, is treated as no
        ' selection.
        If Made IsNot Nothing AndAlso (Working Is Nothing OrElse Not Made.Fits(Working) OrElse Not Made.Any()) _
            Then Made = Nothing
        _Chosen = Made
        If Canvas IsNot Nothing Then Canvas.Selection = _Chosen
        Told()
        ' Every adjuster showing tries itself again on the new selection.
        Reviewed()
    End Sub

    Friend Sub Perform(Op As Operation, Subject As Thing_OfPicture)
        If _History Is Nothing OrElse Canvas Is Nothing OrElse Op Is Nothing Then Exit Sub
        ' A changing operation first drops what the adjusters were trying.
        If TypeOf Op Is Operation_Change Then LetGoAdjusting()
        ' A crop begins a frame on the canvas rather than being done at once.
        Dim Crops As Operation_CropTo = TryCast(Op, Operation_CropTo)
        If Crops IsNot Nothing Then BeginFrame(Crops, Subject) : Exit Sub
        ' An operation with settings asks for them first, trying them out on the canvas meanwhile.
        If Op.Settings.Count > 0 Then
            Dim Frame As Rectangle = Canvas.RectangleToScreen(Canvas.ClientRectangle)
            Dim Settled As Boolean
            Try
                ' Each setting tried is previewed. Finally makes sure the preview goes even if the
                ' dialog throws.
                Settled = SettingsDialog.Ask(Canvas.FindForm(), Op, Frame, Sub(Trying) Previewed(Trying, Subject))
            Finally
                Unpreviewed()   ' What was tried out goes, whether settled or not
            End Try
            If Not Settled Then Exit Sub
        End If
        Done(Op, Subject)
    End Sub

    Private ReadOnly Property Here As Boolean
        Get
            Return Not IsDisposed AndAlso _History IsNot Nothing AndAlso Canvas IsNot Nothing AndAlso Not Canvas.IsDisposed
        End Get
    End Property

    ' Does an operation on its subject: a selecting one changes the selection, a changing one goes into the history.
    Private Sub Done(Op As Operation, Subject As Thing_OfPicture)
        If Not Here OrElse Op Is Nothing Then Exit Sub
        ' An operation that does not fit gets a beep and its reason on the bar.
        If Not Op.Fits(Subject) Then Warned(Op.WhyNot(Subject)) : Exit Sub
        Dim Sel As Operation_Select = TryCast(Op, Operation_Select)
        If Sel IsNot Nothing Then
            Dim Made As Mask
            Using New Busy(False)
                Made = Sel.Selected(Layer, _Chosen)
            End Using
            Choose(Made)
            Exit Sub
        End If
        Dim Change As Operation_Change = TryCast(Op, Operation_Change)
        If Change Is Nothing Then Exit Sub
        ' The history gets a copy made by Change.Copy() and not the operation that was offered.
        Dim PerformOp As Operation_Change = CType(Change.Copy(), Operation_Change)
        Dim Did As Boolean
        Using New Busy(False)
            Did = _History.Add(New PictureStep(PerformOp, Subject.Region, ActiveLayerId))
        End Using
        If Not Did Then MessageBox.Show(Canvas.FindForm(), "That could not be done to this picture.", Op.Caption, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Exit Sub
        ' A color given to the operation is remembered in PixelWork.Remembered; Nothing is taken
        ' as Color.Empty.
        Dim TookColor As Setting = PerformOp.Settings.FirstOrDefault(Function(One) One.Kind = SettingKind.Color)
        If TookColor IsNot Nothing Then PixelWork.Remembered = CType(If(TookColor.Value, Color.Empty), Color)
        After()
    End Sub

    ' Says why something could not be done, with a beep.
    Private Sub Warned(Why As String)
        If Said IsNot Nothing AndAlso Why <> "" Then Said.Text = Why
        System.Media.SystemSounds.Beep.Play()
    End Sub

    ' Shows on the canvas what an operation would do, without doing it.
    Private Sub Previewed(Trying As Operation, Subject As Thing_OfPicture, Optional Tiled As Boolean = False)
        If Canvas Is Nothing OrElse _History Is Nothing Then Exit Sub
        If Trying Is Nothing Then Unpreviewed() : Exit Sub
        Dim Sel As Operation_Select = TryCast(Trying, Operation_Select)
        If Sel IsNot Nothing Then Canvas.Selection = Sel.Selected(Layer, _Chosen) : Exit Sub
        Dim Change As Operation_Change = TryCast(Trying, Operation_Change)
        If Change IsNot Nothing Then
            ' The preview is asked for at 640 when tiled and 1600 otherwise; a tiled preview is
            ' then laid out three by three.
            Dim T As Bitmap = _History.Preview(New PictureStep(Change, Subject.Region, ActiveLayerId), If(Tiled, 640, 1600))
            If T IsNot Nothing Then
                If Tiled Then
                    Dim Sprawled As Bitmap = PictureSeamless.Tiled(T, 3, 3) : T.Dispose() : T = Sprawled
                End If
                ' The canvas takes the new preview before the old one is disposed.
                Canvas.Preview = T : Trial?.Dispose() : Trial = T
            End If
        End If
    End Sub

    Private Sub Unpreviewed()
        ' The selection on the canvas goes back to _Chosen, undoing any selection shown while
        ' previewing.
        If Canvas IsNot Nothing AndAlso Not Canvas.IsDisposed Then Canvas.Preview = Nothing : Canvas.Selection = _Chosen
        Trial?.Dispose() : Trial = Nothing
    End Sub

    ' After the history changes: the canvas shows the picture as it now is.
    Private Sub After()
        If _History Is Nothing Then Return
        ' A history change drops what the adjusters were trying and lets go of any crop frame.
        LetGoAdjusting()
        If Framer IsNot Nothing Then LeaveFrame()
        ' A selection that no longer fits the picture, for example after a crop, is dropped.
        If _Chosen IsNot Nothing AndAlso Not _Chosen.Fits(_History.Picture) Then _Chosen = Nothing
        If Canvas IsNot Nothing Then Canvas.Picture = _History.Picture : Canvas.Selection = _Chosen
        Told()
        RaiseEvent LayersChanged(Me, EventArgs.Empty)
    End Sub

    Public Function Undo() As Boolean Implements IHistoryOwner.Undo
        ' False when there is no history or nothing to undo, and then nothing changes.
        If _History Is Nothing OrElse Not _History.CanUndo Then Return False
        Using New Busy(False) : _History.Undo() : End Using
        After() : Return True
    End Function

    Public Function Redo() As Boolean Implements IHistoryOwner.Redo
        If _History Is Nothing OrElse Not _History.CanRedo Then Return False
        Using New Busy(False) : _History.Redo() : End Using
        After() : Return True
    End Function

    Friend Sub Rewind(ToCount As Integer)
        If _History Is Nothing Then Exit Sub
        Using New Busy(False) : _History.Rewind(ToCount) : End Using
        After()
    End Sub

    Private Sub IHistoryOwner_Rewind(ToCount As Integer) Implements IHistoryOwner.Rewind
        Rewind(ToCount)
    End Sub

    Friend Sub TakeOut(Index As Integer)
        If _History Is Nothing Then Exit Sub
        ' Takes a step out by its index; After shows the picture as it then stands.
        Using New Busy(False) : _History.Remove(Index) : End Using
        After()
    End Sub

    Private Sub IHistoryOwner_TakeOut(Index As Integer) Implements IHistoryOwner.TakeOut
        TakeOut(Index)
    End Sub

    Private ReadOnly Property IHistoryOwner_History As IHistory Implements IHistoryOwner.History
        Get
            Return _History
        End Get
    End Property

    Private ReadOnly Property IHistoryOwner_Holder As Thing_Base Implements IHistoryOwner.Holder
        Get
            Return Me
        End Get
    End Property

    Private ReadOnly Property IHistoryOwner_Subject As String Implements IHistoryOwner.Subject
        Get
            Return "Picture"
        End Get
    End Property

    Private ReadOnly Property IHistoryOwner_OffersWrite As Boolean Implements IHistoryOwner.OffersWrite
        Get
            ' Writing is offered for anything but a Butterfly, which has no file.
            Return Not IsButterfly
        End Get
    End Property

    Private Sub IHistoryOwner_WriteNow() Implements IHistoryOwner.WriteNow
        ' Writing from the history goes the same way as saving, and its result is not used.
        SaveDocument()
    End Sub
End Class
