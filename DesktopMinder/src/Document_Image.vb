Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports FenreVel

<Opens(FileKind.Picture)>
Partial Public Class Document_Image : Inherits Document_Base
    Implements IHistoryOwner

    ''' <summary>
    ''' WithEvents, so the Handles clauses in the other parts of this class (Pointed, Asked,
    ''' Carried, Chose, FrameConfirmed, FrameLetGo) are bound to whichever canvas this field holds.
    ''' </summary>
    Private WithEvents Canvas As PictureCanvas
    Private Bar As Panel
    Private Tray As Panel
    Private Said As Label
    Private Tools As List(Of Button)
    Private Ends As SuperToolStrip
    Private TagsItem As ToolStripButton
    Private AcceptItem As ToolStripButton
    Private ReadOnly Tips As New ToolTip
    Private Strip As PictureLayerStrip
    Private Cropper As CropSidebar
    Private CropOut As SlideBox
    Private Selecter As SelectSidebar
    Private Exposer As ExposureSidebar
    Private Colorer As ColorsSidebar
    Private Seamer As SeamlessSidebar
    ''' <summary>
    ''' The size a crop shape asked the picture to be resized to once cropped; Size.Empty means no
    ''' resize. LeaveFrame puts it back to empty.
    ''' </summary>
    Private FrameScale As Size = Size.Empty

    Private Const TagsTip As String = "Tags...: The picture's tags -- title, description, tags, rating, author and " &
        "copyright -- which its file carries, to be edited here. An edit can be undone."
    Private Const AcceptTip As String = "Accept Changes?: Write the picture to its file now, or forget the changes and " &
        "put the picture back as it was. It asks first."
    Private Saving As Button = Nothing
    Private Trash As Button = Nothing

    Private _History As PictureEdits
    Private _Chosen As Mask
    Private _Active As Integer = 0   ' Id of the layer worked on -- 0 means none, the bottom one then.
    ''' <summary>
    ''' Whether the layers kept beside the picture have been accepted, and the history revision they
    ''' were accepted at. FileStale compares this revision with the history's own.
    ''' </summary>
    Private _Accepted As Boolean = True, _AcceptedRev As Integer = 0

    Public Overrides Function VerbCaption(Mode As DocumentMode) As String
        If Mode = DocumentMode.View Then Return "Look"
        Return MyBase.VerbCaption(Mode)
    End Function

    Public Overrides ReadOnly Property SupportedModes() As DocumentMode()
        Get
            Return {DocumentMode.View, DocumentMode.Edit}
        End Get
    End Property

    ''' <summary>
    ''' Builds the canvas, the bar, the layer strip and the pullout of sidebars, and wires the
    ''' sidebars to the document.
    ''' </summary>
    Protected Overrides Function BuiltDisplay() As Control
        Canvas = New PictureCanvas
        ' The canvas has to exist before Furnish runs, because Furnish ends in Marked, which reads
        ' Canvas.Tool. The sidebars do not exist yet, so Marked leaves the Select tab alone until
        ' Tooled calls it again.
        Furnish()

        Dim Built As New Panel
        Built.Controls.Add(Canvas)
        Canvas.Dock = DockStyle.Fill

        ' The strip stays hidden until Tooled(True) shows it on entering Edit.
        Strip = New PictureLayerStrip(Me) With {.Dock = DockStyle.Bottom, .Visible = False}
        Built.Controls.Add(Strip)

        Selecter = New SelectSidebar
        Exposer = New ExposureSidebar
        Colorer = New ColorsSidebar
        Seamer = New SeamlessSidebar
        Cropper = New CropSidebar
        ' The five sidebars are tabs of one pullout. TabOpen finds out whether an adjuster's tab
        ' is open by looking for the adjuster among the controls of the open panels.
        CropOut = CropSidebar.Pullout(Cropper, Selecter, Exposer, Colorer, Seamer)
        AddHandler Cropper.Chosen, AddressOf CropShapeChosen
        AddHandler Exposer.Tried, AddressOf AdjustTried
        AddHandler Colorer.Tried, AddressOf AdjustTried
        AddHandler Exposer.ApplyAsked, AddressOf AdjustApply
        AddHandler Colorer.ApplyAsked, AddressOf AdjustApply
        AddHandler Seamer.Tried, AddressOf AdjustTried
        AddHandler Seamer.ApplyAsked, AddressOf AdjustApply
        ' Only one adjuster holds a setting at a time. Touching one neutralises the other two, so
        ' two trials never stack on the canvas.
        AddHandler Exposer.Touched,
            Sub()
                Colorer.Neutralize()
                Seamer.Neutralize()
            End Sub
        AddHandler Colorer.Touched,
            Sub()
                Exposer.Neutralize()
                Seamer.Neutralize()
            End Sub
        AddHandler Seamer.Touched,
            Sub()
                Exposer.Neutralize()
                Colorer.Neutralize()
            End Sub
        AddHandler CropOut.SelectionChanged, AddressOf PulloutMoved
        ' Crop from the sidebar only acts while a frame stands, and it crops to the frame as it is
        ' now.
        AddHandler Cropper.CropAsked, Sub() If Canvas IsNot Nothing AndAlso Canvas.Framing Then Canvas_FrameConfirmed(Canvas.FrameArea)
        AddHandler Selecter.ToolChosen, AddressOf PointWith
        AddHandler Selecter.ModeChosen, Sub(How As Mask.Joining) If Canvas IsNot Nothing Then Canvas.Combining = How
        AddHandler Selecter.BrushSizeChosen,
            Sub(Across As Integer)
                If Canvas IsNot Nothing Then
                    Canvas.BrushSize = Across
                    Canvas.Invalidate()
                End If
            End Sub
        ' Select All works on the layer as a whole; the other selectors on the selection there is.
        AddHandler Selecter.AllAsked, Sub() Selecting(Of Operation_SelectAll)(False)
        AddHandler Selecter.InvertAsked, Sub() Selecting(Of Operation_SelectOthers)(True)
        AddHandler Selecter.NoneAsked, Sub() Selecting(Of Operation_SelectNone)(True)
        AddHandler Selecter.GrowAsked, Sub() Selecting(Of Operation_Grow)(True)
        AddHandler Selecter.ShrinkAsked, Sub() Selecting(Of Operation_Shrink)(True)
        AddHandler Selecter.SoftenAsked, Sub() Selecting(Of Operation_Soften)(True)
        ' A brush size changed on the canvas is passed back to the sidebar, so both always show
        ' the same size.
        AddHandler Canvas.BrushResized, Sub(Across As Integer) Selecter.BrushSize = Across
        Built.Controls.Add(CropOut)

        Return Built
    End Function

    Friend ReadOnly Property LayerStrip As PictureLayerStrip
        Get
            Return Strip
        End Get
    End Property

    Friend ReadOnly Property SeamlessPanel As SeamlessSidebar
        Get
            Return Seamer
        End Get
    End Property

    Friend ReadOnly Property ExposurePanel As ExposureSidebar
        Get
            Return Exposer
        End Get
    End Property

    Friend ReadOnly Property ColorsPanel As ColorsSidebar
        Get
            Return Colorer
        End Get
    End Property

    ' The picture an adjuster is trying out, shown on the canvas without being done yet.
    Public ReadOnly Property TryingOut As Image
        Get
            Return Trial
        End Get
    End Property

    ' The thing an adjustment acts on: the selection when there is one that fits, and the layer as a whole when not.
    Private Function AdjustSubject() As Thing_OfPicture
        ' A selection that does not fit the working layer is passed over, and the adjustment then
        ' acts on the whole layer.
        If _Chosen IsNot Nothing AndAlso Working IsNot Nothing AndAlso _Chosen.Fits(Working) Then _
            Return New Thing_Selection(Me, _Chosen)
        Return Layer
    End Function

    ' An adjuster's offer to try itself out, or to drop what it had tried.
    Private Sub AdjustTried(Op As Operation_Adjusting)
        ' Trials are dropped silently when the document is closing, has no history, is not in
        ' Edit, or its file refuses being written.
        If Canvas Is Nothing OrElse Not Here OrElse Mode_ <> DocumentMode.Edit OrElse Refusal <> "" Then Return
        If Op Is Nothing Then
            Unpreviewed()
        Else
            ' Only the seamless adjuster asks for a tiled preview, and only while its TilePreview
            ' is on.
            Previewed(Op, AdjustSubject(), TypeOf Op Is Operation_Seamless AndAlso Seamer IsNot Nothing AndAlso Seamer.TilePreview)
        End If
    End Sub

    ' An adjuster's setting applied, done on the subject.
    Private Sub AdjustApply(Op As Operation_Adjusting)
        ' Done makes its own Fits check and beeps with the reason when the subject does not take
        ' the operation.
        If Op Is Nothing OrElse Not Here OrElse Mode_ <> DocumentMode.Edit OrElse Refusal <> "" Then Return
        Done(Op, AdjustSubject())
        ' Focus goes back to the canvas, so the picture's keys work again after the Apply button
        ' has been clicked.
        If Canvas IsNot Nothing AndAlso Not Canvas.IsDisposed Then Canvas.Focus()
    End Sub

    ' Lets every adjuster's setting go and takes back what it was trying out.
    Private Sub LetGoAdjusting()
        If Exposer IsNot Nothing Then Exposer.Neutralize()
        If Colorer IsNot Nothing Then Colorer.Neutralize()
        If Seamer IsNot Nothing Then Seamer.Neutralize()
        If Trial IsNot Nothing Then Unpreviewed()
    End Sub

    ' An adjuster whose tab was closed lets go of what it tried; one whose tab was opened offers itself again.
    Private Sub PulloutMoved(sender As Object, e As EventArgs)
        ' Closed tabs are dealt with first. An adjuster that loses its tab drops its trial before
        ' a newly opened adjuster offers its own.
        For Each A As AdjustSidebar In Adjusters()
            If A IsNot Nothing AndAlso Not TabOpen(A) AndAlso A.Showing Then
                A.Neutralize()
                If Trial IsNot Nothing Then Unpreviewed()
            End If
        Next
        For Each A As AdjustSidebar In Adjusters()
            If A IsNot Nothing AndAlso TabOpen(A) AndAlso Not A.Showing Then A.Offer()
        Next
    End Sub

    Private Function TabOpen(Side As Control) As Boolean
        If CropOut Is Nothing Then Return False
        ' OpenIndices is checked against Panels, so an index out of range is skipped instead of
        ' throwing.
        For Each Index As Integer In CropOut.OpenIndices
            If Index >= 0 AndAlso Index < CropOut.Panels.Count AndAlso _
                CropOut.Panels(Index).Controls.Contains(Side) Then Return True
        Next
        Return False
    End Function

    ' After the selection changes, every adjuster showing tries itself out again on the new subject.
    Private Sub Reviewed()
        For Each A As AdjustSidebar In Adjusters()
            ' The operation is built again from the adjuster's current setting, so its preview is
            ' made on the new subject.
            If A IsNot Nothing AndAlso A.Showing Then AdjustTried(A.Build())
        Next
    End Sub

    Private Function Adjusters() As AdjustSidebar()
        ' Entries are Nothing until BuiltDisplay has made the sidebars, which is why every caller
        ' checks each one.
        Return {Exposer, Colorer, Seamer}
    End Function

    Public ReadOnly Property CropPanel As CropSidebar
        Get
            Return Cropper
        End Get
    End Property

    Public ReadOnly Property CropPullout As SlideBox
        Get
            Return CropOut
        End Get
    End Property

    Friend ReadOnly Property SelectPanel As SelectSidebar
        Get
            Return Selecter
        End Get
    End Property

    ' Does the selecting operation of the given kind, on the selection or on the layer as a whole.
    Private Sub Selecting(Of T As Operation)(OnSelection As Boolean)
        If Canvas Is Nothing OrElse Working Is Nothing OrElse Refusal <> "" OrElse Mode_ <> DocumentMode.Edit Then Exit Sub
        Dim Subject As Thing_OfPicture
        If OnSelection Then
            ' A command that acts on the selection does nothing when there is no selection, or
            ' when the selection no longer fits the layer.
            If _Chosen Is Nothing OrElse Not _Chosen.Fits(Working) Then Exit Sub
            Subject = New Thing_Selection(Me, _Chosen)
        Else
            Subject = Layer
        End If
        ' The first operation of type T that the subject offers. When the subject offers none,
        ' nothing is done.
        Dim Op As Operation = Operations.For_(Subject).OfType(Of T).FirstOrDefault
        If Op Is Nothing OrElse Not Op.Fits(Subject) Then Exit Sub
        ' This goes through Perform, not Done, so adjuster trials are let go and an operation with
        ' settings asks for them first.
        Perform(Op, Subject)
        Canvas.Focus()
    End Sub

    ' Points with the tool of the given name, and says whether there was one.
    Public Function ChooseTool(Name As String) As Boolean
        If Canvas Is Nothing Then Return False
        ' Tool names match in any case. "Point", the caption on the Pointer button, also names the
        ' Pointer tool.
        For Each W As PictureCanvas.Pointing In [Enum].GetValues(GetType(PictureCanvas.Pointing))
            If String.Equals(W.ToString, Name, StringComparison.OrdinalIgnoreCase) OrElse _
                (W = PictureCanvas.Pointing.Pointer AndAlso String.Equals(Name, "Point", StringComparison.OrdinalIgnoreCase)) Then
                PointWith(W)
                Return True
            End If
        Next
        Return False
    End Function

    ' Starts the crop frame in the chosen shape: over the frame already standing, else over the selection, else
    ' over the whole picture.
    Private Sub CropShapeChosen(Shape As CropShape, ScaleTo As Size)
        ' No crop frame is started unless the picture is being edited and may be written.
        If Working Is Nothing OrElse Canvas Is Nothing OrElse Refusal <> "" OrElse Mode_ <> DocumentMode.Edit Then Exit Sub
        Dim Box As Rectangle = New Rectangle(0, 0, Working.Width, Working.Height)
        If Canvas.Framing Then
            Box = Canvas.FrameArea
        ElseIf _Chosen IsNot Nothing AndAlso _Chosen.Fits(Working) AndAlso Not _Chosen.Bounds.IsEmpty Then
            Box = _Chosen.Bounds
        End If
        ' An existing Framer is kept, so choosing another shape reshapes the same crop instead of
        ' starting a new one.
        If Framer Is Nothing Then Framer = New Operation_CropTo
        Framer.Shape = Shape
        ' Canvas_FrameConfirmed reads this size after cropping and resizes to it.
        FrameScale = ScaleTo
        ' Fitted brings the box to the shape and keeps it within the picture's size.
        Canvas.PutFrame(Shape.Fitted(Box, Working.Size), Shape)
        Told()
        Canvas.Focus()
    End Sub

    Private Sub Furnish()
        ' The bar is 26 high, the same height as every button and word placed on it.
        Bar = New Panel With {.Height = 26, .BackColor = Color.White}

        Tray = New Panel With {.Visible = False, .BackColor = Color.White}
        Said = New Label With {.TextAlign = ContentAlignment.MiddleRight, .AutoSize = False,
                               .ForeColor = Color.DimGray, .Padding = New Padding(0, 0, 8, 0),
                               .Font = New Font("Segoe UI", 8.5!)}

        Tools = New List(Of Button)
        ' Each entry is the tool, its button caption and its tooltip. The tray grows to fit
        ' however many entries there are.
        Dim Makes As New List(Of (W As PictureCanvas.Pointing, Kept As String, Said As String))
        Makes.Add((PictureCanvas.Pointing.Pointer, "Point",
                   "Point at things. Drag to move the picture; right-click anything for what can be done " &
                   "to it. The Select tab on the right has the ways of selecting."))
        Dim UF As New Font("Segoe UI", 9.0!)
        Dim At As Integer = 0
        For Each M In Makes
            ' Each button is its caption's width plus 22 pixels of margin.
            Dim W As Integer = TextRenderer.MeasureText(M.Kept, UF).Width + 22
            ' Tag holds the button's tool. The Click handler and Marked both read it back from
            ' there.
            Dim B As New Button With {.Text = M.Kept, .Font = UF, .FlatStyle = FlatStyle.Flat,
                                      .Tag = M.W, .TabStop = False,
                                      .Location = New Point(At, 0), .Size = New Size(W, 26)}
            B.FlatAppearance.BorderSize = 0
            Tips.SetToolTip(B, M.Said)
            AddHandler B.Click, Sub(Sender, E) PointWith(CType(CType(Sender, Button).Tag, PictureCanvas.Pointing))
            Tray.Controls.Add(B)
            Tools.Add(B)
            At += W
        Next
        ' The tray is exactly as wide as its buttons laid side by side.
        Tray.Size = New Size(At, 26)
        ' Deleting sits at the bar's own left, apart from the tray.
        Trash = DeleteButton.Docked(Tips, "Delete this picture", AddressOf TrashAsked)
        ' Not docked, because Arranged places it by hand on every layout of the bar.
        Trash.Dock = DockStyle.None
        Trash.Size = New Size(30, 26)
        ' A Butterfly is not a file on the disk, so there is nothing of it to delete.
        Trash.Enabled = Not IsButterfly
        Bar.Controls.Add(Trash)
        Bar.Controls.Add(Tray)
        Bar.Controls.Add(Said)
        ' Tagging and accepting changes are words at the right end of the bar.
        Ends = New SuperToolStrip With {.Dock = DockStyle.None, .AutoSize = False, .CanOverflow = False,
                                        .BackColor = Color.White, .GripStyle = ToolStripGripStyle.Hidden,
                                        .Padding = New Padding(0), .Visible = False,
                                        .Renderer = New ToolBarRenderer With {.Corner = 0}}
        TagsItem = EndWord("Tags...", TagsTip, AddressOf TagsAsked)
        AcceptItem = EndWord("Accept Changes?", AcceptTip, AddressOf AcceptAsked)
        Ends.Items.Add(TagsItem)
        Ends.Items.Add(AcceptItem)
        ' The strip is exactly as wide as its two words.
        Ends.Size = New Size(TagsItem.Width + AcceptItem.Width, 26)
        Bar.Controls.Add(Ends)
        If IsButterfly Then
            ' Only a Butterfly, which is not a file yet, offers to be saved as one.
            Saving = New Button With {.Text = "Save As...", .Font = UF, .FlatStyle = FlatStyle.Flat,
                                      .TabStop = False, .Size = New Size(TextRenderer.MeasureText("Save As...", UF).Width + 22, 26)}
            Saving.FlatAppearance.BorderSize = 0
            Tips.SetToolTip(Saving, "Save this picture as a file.")
            AddHandler Saving.Click, Sub() RaiseSaveAsWanted()
            Bar.Controls.Add(Saving)
        End If
        ' The tray and the words are placed whenever the bar is laid out.
        AddHandler Bar.Layout, Sub() Arranged()
        Marked()
    End Sub

    ''' <summary>
    ''' Makes one word for the right end of the bar. It starts disabled, and Lit turns it on, or
    ''' gives the reason it stays off.
    ''' </summary>
    Private Function EndWord(Words As String, Tip As String, Click As Action) As ToolStripButton
        Dim UF As New Font("Segoe UI", 9.0!)
        ' AutoToolTip is off because the tip is set through Ends.SetTip instead.
        Dim Item As New ToolStripButton With {.Text = Words, .Font = UF, .DisplayStyle = ToolStripItemDisplayStyle.Text,
                                              .TextAlign = ContentAlignment.MiddleCenter,
                                              .ImageScaling = ToolStripItemImageScaling.None, .AutoSize = False,
                                              .Margin = New Padding(0), .BackColor = Color.White,
                                              .AutoToolTip = False, .Enabled = False,
                                              .Size = New Size(TextRenderer.MeasureText(Words, UF).Width + 22, 26)}
        AddHandler Item.Click, Sub(sender, e) Click()
        Ends.SetTip(Item, Tip)
        Return Item
    End Function

    Public ReadOnly Property TagsWith As ToolStripButton
        Get
            Return TagsItem
        End Get
    End Property

    Public ReadOnly Property AcceptWith As ToolStripButton
        Get
            Return AcceptItem
        End Get
    End Property

    Public ReadOnly Property EndsStrip As ToolStrip
        Get
            Return Ends
        End Get
    End Property

    ' Asks first when the picture has changes that have not been written, then asks for the picture to be deleted.
    Private Sub TrashAsked()
        ' Only a picture with changes not yet written asks here. Declining leaves the picture
        ' where it is.
        If IsDirty AndAlso Not SuperMessages.AskBox(
            "Delete this picture?" & ControlChars.NewLine & ControlChars.NewLine &
            "Its changes have not been written, and go with it.", "Delete", MessageBoxIcon.Warning) Then Exit Sub
        RaiseDeleteWanted()
    End Sub

    Public ReadOnly Property TrashButton As Button
        Get
            Return Trash
        End Get
    End Property

    ' Deleting sits at the left, the tray beside it, the end words and Save As at the right, and the message in
    ' the room left between them.
    Private Sub Arranged()
        ' Example: with a bar 600 wide, Trash 30, the tray 80 and the end words 200, the words sit
        ' at 400 and the message runs from 110 to 400, 290 wide.
        If Bar Is Nothing OrElse Tray Is Nothing OrElse Said Is Nothing Then Exit Sub
        Dim Keep As Integer = 0
        If Trash IsNot Nothing Then
            Trash.Bounds = New Rectangle(0, 0, Trash.Width, Bar.ClientSize.Height)
            Keep = Trash.Width
        End If
        Tray.Location = New Point(Keep, 0)
        Tray.Height = Bar.ClientSize.Height
        Dim FromAt As Integer = Keep + If(Tray.Visible, Tray.Width, 0)
        Dim ToWidth As Integer = Bar.ClientSize.Width
        If Ends IsNot Nothing AndAlso Ends.Visible Then
            ' Math.Max stops the words from sliding over the tray when the bar is narrow. They run
            ' past the right edge instead.
            Ends.Bounds = New Rectangle(Math.Max(FromAt, ToWidth - Ends.Width), 0, Ends.Width, Bar.ClientSize.Height)
            ToWidth = Ends.Left
        End If
        If Saving IsNot Nothing AndAlso Saving.Visible Then
            Saving.Bounds = New Rectangle(Math.Max(FromAt, ToWidth - Saving.Width), 0, Saving.Width, Bar.ClientSize.Height)
            ToWidth = Saving.Left
        End If
        ' The message's width never goes below zero, even when the words and Save As have pushed
        ' past the tray.
        Said.Bounds = New Rectangle(FromAt, 0, Math.Max(0, ToWidth - FromAt), Bar.ClientSize.Height)
    End Sub

    Public Overrides ReadOnly Property Toolbar As Control
        Get
            Return Bar
        End Get
    End Property

    Private Sub PointWith(Way As PictureCanvas.Pointing)
        If Canvas Is Nothing Then Exit Sub
        Canvas.Tool = Way
        Marked()
        Canvas.Focus()
    End Sub

    Private Sub Marked()
        If Tools Is Nothing OrElse Canvas Is Nothing Then Exit Sub
        For Each B As Button In Tools
            ' The tool kept in Tag is compared with the canvas's tool by value.
            Dim Current As Boolean = CInt(B.Tag) = Canvas.Tool
            B.BackColor = If(Current, Color.FromArgb(204, 228, 247), Color.White)
        Next
        ' The Select tab follows the canvas's tool and how a stroke adds to what is selected.
        If Selecter IsNot Nothing Then
            Selecter.Tool = Canvas.Tool
            Selecter.Mode = Canvas.Combining
        End If
    End Sub

    Public ReadOnly Property Picture As Image
        Get
            ' Engage disposes Opened once a history exists, so the history's picture has to be
            ' looked at first.
            If _History IsNot Nothing Then Return _History.Picture
            Return Opened
        End Get
    End Property

    Friend ReadOnly Property Working As Bitmap
        Get
            ' Nothing until a history exists. Selecting, cropping and adjusting stay off outside
            ' Edit.
            Return ActiveLayer?.Picture
        End Get
    End Property

    Public ReadOnly Property Chosen As Mask
        Get
            Return _Chosen
        End Get
    End Property

    ' The layer worked on, as a thing that menus and commands answer to.
    Public ReadOnly Property Layer As Thing_Layer
        Get
            ' A new Thing_Layer is made on every read.
            Return New Thing_Layer(Me)
        End Get
    End Property

    ' The whole picture, every layer of it.
    Friend ReadOnly Property Whole As Thing_Picture
        Get
            Return New Thing_Picture(Me)
        End Get
    End Property

    ' Raised whenever the layers or the one worked on change.
    Public Event LayersChanged As EventHandler

    ' The edit history's layers; Nothing until a picture is being edited.
    Public ReadOnly Property Layers As PictureLayers
        Get
            Return _History?.Layers
        End Get
    End Property

    Public ReadOnly Property IsLayered As Boolean
        Get
            Return _History IsNot Nothing AndAlso _History.Layers.Count > 1
        End Get
    End Property

    ' Whether the layers are kept as a project beside the picture: more than one layer, or a layer that is not plain.
    Public ReadOnly Property KeepsProject As Boolean
        Get
            Return _History IsNot Nothing AndAlso
                   (_History.Layers.Count > 1 OrElse Not _History.Layers.IsPlain)
        End Get
    End Property

    ' The layer worked on -- the first one when none has been chosen, and Nothing when nothing is being edited.
    Public ReadOnly Property ActiveLayer As PictureLayer
        Get
            If _History Is Nothing Then Return Nothing
            ' When no layer was chosen (0), or the chosen Id is no longer among the layers after a
            ' delete or an undo, the first layer in the list is used. The history always has at
            ' least one layer here.
            Dim Asked As PictureLayer = If(_Active = 0, Nothing, _History.Layers.Find(_Active))
            If Asked Is Nothing Then Asked = _History.Layers.Layers(0)
            Return Asked
        End Get
    End Property

    Public ReadOnly Property ActiveLayerId As Integer
        Get
            Dim Active As PictureLayer = ActiveLayer
            If Active IsNot Nothing Then Return Active.Id
            Return 0
        End Get
    End Property

    Public ReadOnly Property ActiveIndex As Integer
        Get
            If _History Is Nothing Then Return 0
            ' IndexOf gives -1 for an Id it does not know, and that is read as index 0.
            Return Math.Max(0, _History.Layers.IndexOf(ActiveLayerId))
        End Get
    End Property

    Friend Function ActiveLayerName() As String
        Dim Active As PictureLayer = ActiveLayer
        If Active Is Nothing Then Return "The whole picture"
        Return If(Active.Name <> "", Active.Name, "Layer " & Active.Id)
    End Function

    ' Asks for a layer to become the one worked on. False when it is not one of the layers.
    Public Function Activate(Id As Integer) As Boolean
        If _History Is Nothing OrElse _History.Layers.Find(Id) Is Nothing Then Return False
        ' Choosing the layer already worked on changes nothing and raises no event.
        If Id = ActiveLayerId Then Return True
        _Active = Id
        ' Adjuster trials were made on the old layer, so they go.
        LetGoAdjusting()
        Told()
        RaiseEvent LayersChanged(Me, EventArgs.Empty)
        Return True
    End Function

    ' Takes one step on the layers into the history; refused while not editing, refused, or framing a crop.
    Private Function Stepped(One As IEditStep(Of PictureLayers)) As Boolean
        ' Here comes first because it proves Canvas is there before Canvas.Framing is read.
        If Not Here OrElse Refusal <> "" OrElse Mode_ <> DocumentMode.Edit OrElse Canvas.Framing Then Return False
        Dim Did As Boolean
        Using New Busy(False)
            Did = _History.Add(One)
        End Using
        ' Only a step the history took refreshes the canvas and the views.
        If Did Then After()
        Return Did
    End Function

    ' Starts a layer above the active one, named as given or numbered, and makes it the one worked on.
    Public Function NewLayer(Optional Name As String = "", Optional Content As Bitmap = Nothing, Optional At As Integer = -1) As Boolean
        If _History Is Nothing Then Return False
        ' The Id is taken before the step, so the new layer can be made the one worked on
        ' afterwards.
        Dim NewId As Integer = _History.NewLayerId()
        Dim Said As String = If(String.IsNullOrWhiteSpace(Name), "Layer " & NewId, Name)
        ' At -1 means the new layer goes in at the active layer's index.
        If Not Stepped(New NewLayerStep(NewId, Said, If(At < 0, ActiveIndex, At), Content)) Then Return False
        _Active = NewId
        ' Stepped's After ran while the old layer was still active. This call shows the new layer
        ' as the one worked on.
        After()
        Return True
    End Function

    ' Makes a layer out of a picture from elsewhere, laid centred on the canvas and shrunk to fit when it is
    ' bigger, never enlarged.
    Public Function NewLayerFrom(Source As Image, Name As String) As Boolean
        If _History Is Nothing OrElse Source Is Nothing OrElse Source.Width < 1 OrElse Source.Height < 1 Then Return False
        Dim CanvasW As Integer = _History.Layers.Width
        Dim CanvasH As Integer = _History.Layers.Height
        ' Never above 1, so a picture is only ever shrunk. Example: a 1600×900 picture on an
        ' 800×600 canvas gives min(0.5, 0.667) = 0.5, so it is laid at 800×450 from (0, 75).
        Dim Fit As Double = Math.Min(1.0, Math.Min(CanvasW / Source.Width, CanvasH / Source.Height))
        ' At least one pixel each way, so a very thin picture does not shrink to nothing.
        Dim Side As Integer = Math.Max(1, CInt(Source.Width * Fit))
        Dim Tall As Integer = Math.Max(1, CInt(Source.Height * Fit))
        Using Framed As New Bitmap(CanvasW, CanvasH, PixelFormat.Format32bppArgb)
            Using G As Graphics = Graphics.FromImage(Framed)
                ' SourceCopy writes the pixels, alpha included, over the transparent canvas
                ' instead of blending with it.
                G.CompositingMode = CompositingMode.SourceCopy
                If Fit < 1.0 Then
                    ' A picture shrunk is smoothed.
                    G.InterpolationMode = InterpolationMode.HighQualityBicubic
                    G.PixelOffsetMode = PixelOffsetMode.HighQuality
                End If
                Using Edges As New ImageAttributes
                    ' Mirrored edges keep the smoothing from fading the picture's rim.
                    Edges.SetWrapMode(WrapMode.TileFlipXY)
                    ' Integer division centres the picture, leaving any odd pixel on the right or
                    ' bottom.
                    G.DrawImage(Source, New Rectangle((CanvasW - Side) \ 2, (CanvasH - Tall) \ 2, Side, Tall),
                                0, 0, Source.Width, Source.Height, GraphicsUnit.Pixel, Edges)
                End Using
            End Using
            ' Framed is disposed as soon as NewLayer returns.
            Return NewLayer(Name, Framed, 0)
        End Using
    End Function

    ' Makes a layer out of a picture file, named after the file.
    Public Function NewLayerFromFile(FullPath As String) As Boolean
        ' A file of a kind PictureConvert does not know is refused before it is read.
        If PictureConvert.KindOf(FullPath) Is Nothing Then Return False
        Using Read As Image = Decoded(FullPath)
            If Read Is Nothing Then Return False
            Return NewLayerFrom(Read, System.IO.Path.GetFileNameWithoutExtension(FullPath))
        End Using
    End Function

    ' Puts what is on the clipboard -- picture files, a PNG, or a picture -- on a new layer.
    Public Function PasteAsLayer() As Boolean
        If _History Is Nothing OrElse Mode_ <> DocumentMode.Edit OrElse Refusal <> "" Then Return False
        Try
            ' Files come first. Any file that makes a layer counts as pasted, and files that do
            ' not are skipped. When none works, the PNG and the plain picture are tried.
            If Clipboard.ContainsFileDropList() Then
                Dim Laid As Boolean = False
                For Each P As String In Clipboard.GetFileDropList()
                    If NewLayerFromFile(P) Then Laid = True
                Next
                If Laid Then Return True
            End If
            ' The PNG form is tried before the plain picture because it keeps transparency.
            Dim Entry As Image = PastedPng()
            If Entry IsNot Nothing Then
                Using Entry
                    Return NewLayerFrom(Entry, "Pasted")
                End Using
            End If
            If Clipboard.ContainsImage() Then
                Using Further As Image = Clipboard.GetImage()
                    Return NewLayerFrom(Further, "Pasted")
                End Using
            End If
        Catch Ex As Exception
        End Try
        Return False
    End Function

    ' The PNG on the clipboard, which keeps transparency where a plain picture does not.
    Private Shared Function PastedPng() As Image
        Try
            Dim Data As IDataObject = Clipboard.GetDataObject()
            If Data Is Nothing OrElse Not Data.GetDataPresent("PNG") Then Return Nothing
            Dim Entry As Object = Data.GetData("PNG")
            ' The "PNG" format may come as a byte array or as a MemoryStream, and both are read.
            Dim Bytes As Byte() = TryCast(Entry, Byte())
            If Bytes Is Nothing Then
                Dim Read As System.IO.MemoryStream = TryCast(Entry, System.IO.MemoryStream)
                If Read IsNot Nothing Then Bytes = Read.ToArray()
            End If
            ' Empty or missing bytes give Nothing.
            Return DecodedBytes(Bytes)
        Catch Ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function DuplicateLayer(Id As Integer) As Boolean
        If _History Is Nothing Then Return False
        Dim Shown As PictureLayer = _History.Layers.Find(Id)
        If Shown Is Nothing Then Return False
        Dim NewId As Integer = _History.NewLayerId()
        ' The copy is named after its source, with " copy" added: "Sky" becomes "Sky copy", and an
        ' unnamed layer 3 becomes "Layer 3 copy".
        Dim Said As String = If(Shown.Name <> "", Shown.Name, "Layer " & Shown.Id) & " copy"
        If Not Stepped(New DuplicateLayerStep(NewId, Id, Said)) Then Return False
        _Active = NewId
        After()
        Return True
    End Function

    Public Function CanMergeDown(Id As Integer) As Boolean
        If _History Is Nothing Then Return False
        Dim At As Integer = _History.Layers.IndexOf(Id)
        ' The layer at the last index has nothing after it to merge into.
        If At < 0 OrElse At >= _History.Layers.Count - 1 Then Return False
        ' Both layers, the one and the one after it, must be taken by the layers for a merge.
        Return _History.Layers.Takes(_History.Layers.Layers(At)) AndAlso
               _History.Layers.Takes(_History.Layers.Layers(At + 1))
    End Function

    Public Function MergeDown(Id As Integer) As Boolean
        If _History Is Nothing Then Return False
        Dim At As Integer = _History.Layers.IndexOf(Id)
        If At < 0 OrElse At >= _History.Layers.Count - 1 Then Return False   ' Nothing below to merge into
        ' The Id of the layer below is read before the step, while the index still points at it.
        Dim Below As Integer = _History.Layers.Layers(At + 1).Id
        If Not CanMergeDown(Id) Then Return False
        If Not Stepped(New MergeDownStep(Id, Below)) Then Return False
        ' What remains after the merge is the layer below, so it becomes the one worked on.
        _Active = Below
        After()
        Return True
    End Function

    Public Function DeleteLayer(Id As Integer) As Boolean
        If _History Is Nothing Then Return False
        Dim Shown As PictureLayer = _History.Layers.Find(Id)
        If Shown Is Nothing Then Return False
        Dim At As Integer = _History.Layers.IndexOf(Id)
        ' Read before the step, because afterwards the Id is no longer among the layers.
        Dim Including As Boolean = ActiveLayerId = Id
        ' The layer's name goes with the step, so the history can say which layer was taken away.
        Dim Said As String = If(Shown.Name <> "", Shown.Name, "Layer " & Id)
        If Not Stepped(New DeleteLayerStep(Id, Said)) Then Return False
        If Including Then
            ' The layer at the index before the deleted one takes over, kept within range.
            ' Deleting index 2 of 4 leaves 3 layers and picks index 1; deleting index 0 picks the
            ' new index 0. When another layer was active, it stays active.
            _Active = _History.Layers.Layers(Math.Max(0, Math.Min(_History.Layers.Count - 1, At - 1))).Id
            After()
        End If
        Return True
    End Function

    Public Function RenameLayer(Id As Integer, Name As String) As Boolean
        If _History Is Nothing OrElse _History.Layers.Find(Id) Is Nothing Then Return False
        Return Stepped(New RenameLayerStep(Id, Name))
    End Function

    Public Function MoveLayer(Id As Integer, ToIndex As Integer) As Boolean
        If _History Is Nothing OrElse _History.Layers.Find(Id) Is Nothing Then Return False
        ' A move to the index the layer already has is clamped and compared first. It adds no step
        ' and still counts as done.
        If _History.Layers.IndexOf(Id) = Math.Max(0, Math.Min(_History.Layers.Count - 1, ToIndex)) Then Return True
        Return Stepped(New MoveLayerStep(Id, ToIndex))
    End Function

    Public Function SetOpacity(Id As Integer, Opacity As Double) As Boolean
        If _History Is Nothing Then Return False
        Dim Shown As PictureLayer = _History.Layers.Find(Id)
        If Shown Is Nothing Then Return False
        ' The clamped value is compared with a small tolerance, so a change too small to matter
        ' adds no step.
        If Math.Abs(Shown.Opacity - Math.Max(0.0, Math.Min(1.0, Opacity))) < 0.0000001 Then Return True
        Return Stepped(New OpacityStep(Id, Opacity))
    End Function

    Public Function SetExclude(Id As Integer, Value As Boolean) As Boolean
        If _History Is Nothing Then Return False
        Dim Shown As PictureLayer = _History.Layers.Find(Id)
        If Shown Is Nothing Then Return False
        If Shown.Exclude = Value Then Return True
        ' A layer never carries both marks: excluding it takes away its include mark.
        Return Stepped(New MarksStep(Id, Value, Shown.Include AndAlso Not Value))
    End Function

    Public Function SetInclude(Id As Integer, Value As Boolean) As Boolean
        If _History Is Nothing Then Return False
        Dim Shown As PictureLayer = _History.Layers.Find(Id)
        If Shown Is Nothing Then Return False
        If Shown.Include = Value Then Return True
        ' A layer never carries both marks: including it takes away its exclude mark.
        Return Stepped(New MarksStep(Id, Shown.Exclude AndAlso Not Value, Value))
    End Function

    ' Whether the picture file lags behind the layers kept beside it.
    Private ReadOnly Property FileStale As Boolean
        Get
            ' The file lags when layers are kept and they were never accepted, or the history has
            ' moved since they were.
            Return KeepsProject AndAlso (Not _Accepted OrElse Not (_AcceptedRev = _History.Revision))
        End Get
    End Property

    ' Whether anything is still to be written to the file.
    Private ReadOnly Property Owing As Boolean
        Get
            ' Both unwritten changes and layers not yet accepted hold back the commands that work
            ' on the file.
            Return IsDirty OrElse FileStale
        End Get
    End Property

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            _CarriedPicture?.Dispose()
            _CarriedPicture = Nothing
            Try
                Showing?.Dispose()
                Showing = Nothing
            Catch
            End Try
            Try
                ' The canvas lets go of its bitmaps before the history and the opened picture are
                ' disposed, so it never paints one already disposed.
                If Canvas IsNot Nothing AndAlso Not Canvas.IsDisposed Then
                    Canvas.Editing = False
                    Canvas.Preview = Nothing
                    Canvas.Selection = Nothing
                    Canvas.Picture = Nothing
                End If
            Catch
            End Try
            _Chosen = Nothing : Framer = Nothing : Numbers = Nothing
            Trial?.Dispose() : Trial = Nothing
            _History?.Dispose() : _History = Nothing
            Opened?.Dispose() : Opened = Nothing
            ' Tips is made by the field initialiser, so it always exists to be disposed here.
            Tips.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
