' Keeps the picture a document carries as PNG bytes, writes it to files, and cuts a selection out
' into a picture of its own. Saving starts at SaveDocument. When layers are kept, ProjectKept
' writes only the layers. Otherwise Settled may ask first, and WrittenOver writes the file and
' then keeps or puts away the layer project beside it. Discard goes the other way, through
' ProjectForgotten or a revert or Reloaded. The methods share _History, Opened, Refusal, Kept and
' KeptAt, the OnDisk stamp, _Trouble and the tag dictionaries. A freshly decoded picture only
' replaces the old one after Forgotten has let the old one go.
Imports System.Drawing.Imaging
Imports FenreVel

Partial Public Class Document_Image

    ''' <summary>
    ''' NumbersAt is -1 until the first read, so Values always reads on the first call; Forgotten
    ''' and Reloaded set it back to -1 to force a fresh read.
    ''' </summary>
    Private Numbers As Integer(), NumbersAt As Integer = -1, NumbersFor As Integer = 0  ' The active layer's pixels, and the revision and layer they were read at
    Private _CarriedPicture As Bitmap = Nothing      ' A picture carried by a document made from a selection or a paste
    ''' <summary>
    ''' The last reason a write failed, or "". Told shows it only while the history still has
    ''' unwritten changes.
    ''' </summary>
    Private _Trouble As String = ""

    Public Shared Function Carrying(Picture As Bitmap) As Document_Image
        Return Carrying(Picture, "")
    End Function

    ' A document carrying a picture of its own, such as a selection cut out.
    Public Shared Function Carrying(Picture As Bitmap, Source As String) As Document_Image
        ' The bitmap is held as given and not copied; Dispose disposes it, so the document owns it
        ' from here on.
        Dim Made As New Document_Image With {._CarriedPicture = Picture}
        ' The field is set by the initializer before Becomes runs, so CarriedPng already has a
        ' picture to encode here.
        Made.Becomes("Pasted Image.png", Made.CarriedPng(), Source)
        Return Made
    End Function

    ' The picture carried, as PNG bytes.
    Public Function CarriedPng() As Byte()
        ' A Butterfly that has been opened encodes what is shown now, so any edits made to it go
        ' along; this is checked before the carried picture.
        If IsButterfly AndAlso Opened IsNot Nothing Then Return LivePng()
        ' Without a carried picture, a Butterfly gives its Buffer as it stands and any other
        ' document gives Nothing; EditSelection, Copied and Canvas_Carried stop on Nothing.
        If _CarriedPicture Is Nothing Then Return If(IsButterfly, Buffer, Nothing)
        Using Held As New IO.MemoryStream
            _CarriedPicture.Save(Held, ImageFormat.Png)
            Return Held.ToArray()
        End Using
    End Function

    Private Function LivePng() As Byte()
        ' Once editing has begun, the history's picture is encoded; before that, the picture as
        ' opened.
        Dim Face As Image = If(_History IsNot Nothing, _History.Picture, Opened)
        If Face Is Nothing Then Return Nothing
        Using Held As New IO.MemoryStream
            Face.Save(Held, ImageFormat.Png)
            Return Held.ToArray()
        End Using
    End Function

    Public Overrides ReadOnly Property AcceptsButterfly As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Function Snapshot() As Byte()
        ' If with two arguments gives the first one that is not Nothing, so the base snapshot is
        ' used only when there is no carried or live PNG.
        Return If(CarriedPng(), MyBase.Snapshot())
    End Function

    ' Reads picture bytes into a free bitmap, turned the way its camera orientation says.
    Public Shared Function DecodedBytes(Bytes As Byte()) As Image
        Try
            ' Nothing or zero bytes give Nothing, and so does anything that fails to decode,
            ' because the Catch swallows it.
            If Bytes Is Nothing OrElse Bytes.Length = 0 Then Return Nothing
            Using Src As New IO.MemoryStream(Bytes), Read As Image = Image.FromStream(Src)
                ' The copy is made inside the Using, while the stream and the decoded image are
                ' still alive. Righted reads the orientation tag from Read and turns Full.
                Dim Full As Bitmap = Pixels.Freed(CType(Read, Bitmap)) : Righted(Full, Read) : Return Full
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ' Writes the picture as it now stands to a file of its own.
    Public Overrides Function WriteAsFile(FullPath As String) As Boolean
        Try
            ' The picture written is the history's picture while editing, else the opened picture
            ' when it is a Bitmap, else the carried picture.
            Dim Face As Bitmap = If(_History Is Nothing, If(TryCast(Opened, Bitmap), _CarriedPicture), _History.Picture)
            If Face Is Nothing Then Return False
            Dim KeptAs As String = ""
            Dim Fault As String
            Using New Busy(False) : Fault = PictureFile.Write(Face, FullPath, False, KeptAs, Nothing) : End Using
            ' Any non-empty fault string counts as a failure, and the file name leads the warning.
            If Fault <> "" Then
                MessageBox.Show(IO.Path.GetFileName(FullPath) & " was not written." & ControlChars.NewLine & ControlChars.NewLine &
                                Fault, "Write Picture", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If
            Return True
        Catch
            Return False
        End Try
    End Function

    ' Once saved as a file, the picture is written and its layers kept beside it when it has any.
    Protected Overrides Sub SavedAs()
        Try
            ' After Save As, Kept is True and KeptAt is "". In WrittenOver this makes the next
            ' write keep the old file only when it was changed elsewhere, and Keeping reports
            ' nothing kept.
            Kept = True : KeptAt = ""
            Refusal = PictureFile.Unwritable(Item.FullName)
            ' The new file is stamped so that ChangedElsewhere compares against what was just
            ' written.
            OnDisk = Stamped(Item.FullName)
            Dim KeptFault As String = ""
            ' Only a file document whose layers need a project keeps one; a Butterfly never does.
            If KeepsProject AndAlso Not IsButterfly Then
                KeptFault = PictureProject.Write(_History.Layers, Item.FullName)
                ' After the layers are kept, the folder is remembered as accepted and _AcceptedRev
                ' is set to the current revision, so FileStale becomes False.
                If KeptFault = "" Then Publishing.RememberAccepted(PictureProject.FolderFor(Item.FullName)) : _Accepted = True : _AcceptedRev = _History.Revision
            End If
            If KeptFault = "" Then _History?.Saved() : _Trouble = "" Else _Trouble = "The layers could not be kept: " & KeptFault
            ' The Save As button is hidden once there is a file, and the bar is laid out again.
            If Saving IsNot Nothing Then Saving.Visible = False : Arranged()
            ' Now that the picture is a file on the disk, there is something to delete.
            If Trash IsNot Nothing Then Trash.Enabled = True
            Told()
        Catch
        End Try
    End Sub

    ' Opens what is selected as a picture of its own.
    Private Sub EditSelection()
        Try
            If _Chosen Is Nothing OrElse Canvas Is Nothing Then Exit Sub
            ' The source text names the picture the selection came from: a Butterfly, a shell item
            ' or the item's title.
            Dim Name As String = If(IsButterfly, "a selection", If(Item Is Nothing OrElse Item.IsShellItem, "this picture", Item.Title))
            Dim Part As Document_Image = Carrying(Cut(_Chosen), "selection from " & Name)
            ' An empty cut gives Nothing bytes, and nothing is opened.
            If Part.CarriedPng() Is Nothing Then Exit Sub
            ' BeginInvoke runs the opening later, on the canvas's message loop, after the menu
            ' click that called this has returned.
            Canvas.BeginInvoke(New Action(Sub()
                                              Dim Over As Desktop_General = Desktop_General.Around(Canvas)
                                              If Over IsNot Nothing Then Over.OpenButterfly(Part)
                                          End Sub))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Only a document carrying a picture adds data. The Bitmap can be converted to other formats,
    ''' while the "PNG" stream keeps transparency for PastedPng to read back.
    ''' </summary>
    Protected Friend Overrides Sub Formats(Into As DataObject)
        If _CarriedPicture IsNot Nothing Then
            Into.SetData(DataFormats.Bitmap, True, _CarriedPicture)
            Into.SetData("PNG", False, New IO.MemoryStream(CarriedPng()))
        End If
    End Sub

    Public Overrides Function Written(ToFolder As String) As String
        ' Gives "" when nothing is carried; otherwise it returns whatever ItemMenu.PastedImage
        ' gives for the bytes and folder.
        If _CarriedPicture Is Nothing Then Return ""
        Return ItemMenu.PastedImage(CarriedPng(), ToFolder)
    End Function

    ' How many changes the history holds.
    Public ReadOnly Property Changes As Integer
        Get
            ' Before editing begins there is no history, so the count is 0.
            Return If(_History IsNot Nothing, _History.Count, 0)
        End Get
    End Property

    Public ReadOnly Property Trouble As String
        Get
            Return _Trouble
        End Get
    End Property

    ' Why the picture may not be written, or "" when it may.
    Public ReadOnly Property Refused As String
        Get
            Return Refusal
        End Get
    End Property

    Public Shared Property Binning As Boolean = True

    Public Function MenuAt(At As Point) As ContextMenuStrip
        ' A standing crop frame takes precedence. Editing gives the menu of the layer at the
        ' point, and otherwise the document's own menu is built.
        If Canvas IsNot Nothing AndAlso Canvas.Framing Then Return FrameMenu()
        ' While editing, the menu is the one of the layer at the point.
        If Canvas IsNot Nothing AndAlso Canvas.Editing AndAlso _History IsNot Nothing Then Return ChainMenu.Built(Layer.Pointed(At), Canvas, Nothing)
        Return ChainMenu.Built(Me, Canvas, Nothing)
    End Function

    ' The active layer's pixels, read again only when the revision or the layer has changed.
    Friend Function Values() As Integer()
        ' Before editing there are no layers, and an empty array is returned rather than Nothing.
        If _History Is Nothing Then
            Return Array.Empty(Of Integer)()
        Else
            ' The pixels are read again when the revision or the layer changes. For example,
            ' pixels read at revision 5 for layer 3 are reused until a step makes the revision 6
            ' or another layer becomes active.
            If Numbers Is Nothing OrElse NumbersAt <> _History.Revision OrElse NumbersFor <> ActiveLayerId Then
                Numbers = Pixels.Read(ActiveLayer.Picture) : NumbersAt = _History.Revision : NumbersFor = ActiveLayerId
            End If
            Return Numbers
        End If
    End Function

    ' Lets go of the picture read and everything done to it.
    Private Sub Forgotten()
        ' The trial preview goes first, and the canvas lets go of its picture before the history
        ' and the opened picture are disposed below.
        Unpreviewed()
        If Canvas IsNot Nothing Then Canvas.Selection = Nothing : Canvas.Picture = Nothing
        _Chosen = Nothing
        _History?.Dispose() : _History = Nothing : Opened?.Dispose() : Opened = Nothing
        ' The accepted state goes back to True at revision 0, and Kept to False, so the next
        ' picture starts as one never written here.
        Numbers = Nothing : NumbersAt = -1 : _Active = 0 : _Accepted = True : _AcceptedRev = 0 : Kept = False : KeptAt = ""
        OpenedTags = Nothing : HeldTags = Nothing   ' The tags belong to the file as it was read
    End Sub

    ' The part of the picture under a selection, its pixels as transparent as the selection is weak there.
    Public Function Cut(Region As Mask) As Bitmap
        Dim Source As Bitmap = _History?.Picture
        If Source Is Nothing Then Return Nothing
        ' With no region the whole picture is cut, so Copied(Nothing) copies everything.
        Dim Box As Rectangle = If(Region Is Nothing, New Rectangle(0, 0, Source.Width, Source.Height), Region.Bounds())
        ' A selection with empty bounds gives Nothing.
        If Box.IsEmpty Then Return Nothing
        Try
            ' The clone is 32-bit ARGB so that every pixel has an alpha to scale.
            Dim Piece As Bitmap = Source.Clone(Box, PixelFormat.Format32bppArgb)
            If Region IsNot Nothing Then
                Dim Cells As Integer() = Pixels.Read(Piece)
                For Y As Integer = 0 To Box.Height - 1
                    For X As Integer = 0 To Box.Width - 1
                        ' Cells is row by row, Box.Width to a row, while the mask is indexed in
                        ' picture coordinates, hence the Box offset.
                        Dim At As Integer = Y * Box.Width + X
                        Dim Weight As Integer = Region(Box.X + X, Box.Y + Y)
                        Dim Was As Integer = Cells(At)
                        ' Alpha is scaled by the mask weight with integer division. For example,
                        ' alpha 200 under weight 128 becomes 200*128\255 = 100; weight 255 keeps
                        ' it, and weight 0 makes the pixel clear.
                        Cells(At) = Pixels.Argb(Pixels.A(Was) * Weight \ 255, Pixels.R(Was), Pixels.G(Was), Pixels.B(Was))
                    Next
                Next
                Pixels.Write(Piece, Cells)
            End If
            Return Piece
        Catch
            Return Nothing
        End Try
    End Function

    ' Puts the part of the picture under a selection on the clipboard.
    Friend Sub Copied(Region As Mask)
        ' Keyed passes _Chosen, which may be Nothing, and then the whole picture is copied.
        Dim Part As Document_Image = Carrying(Cut(Region))
        If Part.CarriedPng() Is Nothing Then Exit Sub
        Try
            ' The True argument keeps the data on the clipboard after the program exits; any
            ' clipboard failure is swallowed.
            Clipboard.SetDataObject(Handover.Of(New Document_Base() {Part}).Said(), True)
        Catch
        End Try
    End Sub

    Protected Overrides Async Function LoadButterfly() As Task(Of Boolean)
        ' Decoding runs on a worker thread so that the UI is not held up.
        Dim Read As Image = Await Task.Run(Function() DecodedBytes(Buffer))
        If Read Is Nothing Then Return False
        ' The document or its canvas may have gone while decoding; the picture read is disposed
        ' rather than kept.
        If IsDisposed OrElse Canvas Is Nothing OrElse Canvas.IsDisposed Then
            Read.Dispose()
            Return False
        End If
        ' Forgotten lets go of any earlier history and picture before the new one is set.
        Forgotten()
        Opened = Read
        Refusal = ""
        ' A Butterfly has no file, so it gets the same stamp Stamped gives when a file cannot be
        ' read.
        OnDisk = (DateTime.MinValue, -1L)
        Canvas.Picture = Opened
        ' When the document is already in Edit, the history starts straight away.
        If Mode_ = DocumentMode.Edit Then Engage()
        Told()
        Return True
    End Function

    Public Overrides ReadOnly Property IsDirty As Boolean
        Get
            ' Only the history can be dirty, so a document that has not started editing never is.
            Return _History IsNot Nothing AndAlso _History.IsDirty
        End Get
    End Property

    Public Overrides Function SaveDocument() As Boolean
        If Not IsDirty Then Return True
        ' A Butterfly counts as saved without being written; it stays in memory until Save As.
        If IsButterfly Then Return True
        If Item Is Nothing OrElse Item.IsShellItem Then Return False
        ' With layers, only the project beside the picture is written, and the picture file is
        ' left until the changes are accepted.
        If KeepsProject Then Return ProjectKept()
        Dim Permanent As Boolean = False
        ' Settled may ask. An answer of No discards the changes, which is why IsDirty is checked
        ' again before writing.
        If Not Settled(Permanent) Then Return False
        If Not IsDirty Then Return True
        Return WrittenOver(Permanent)
    End Function

    ' Whether the picture's drive has no Recycle Bin, so that writing over it is for good.
    Private Function Binless() As Boolean
        If IsButterfly OrElse Item Is Nothing OrElse Item.IsShellItem Then Return False
        ' Only a file on the disk can be binless; a Butterfly or shell item gives False.
        Return SaveAsking.Binless(Item.FullName)
    End Function

    ' Whether the file was changed by something else since it was read or written here.
    Private Function ChangedElsewhere() As Boolean
        If Item Is Nothing OrElse Item.IsShellItem Then Return False
        ' The stamp compares the last write time and the length together, so a change to either
        ' counts.
        Return Not Stamped(Item.FullName).Equals(OnDisk)
    End Function

    Private Function Asked() As DialogResult
        ' Whether the file changed elsewhere goes to SaveAsking so the question can say so.
        Return SaveAsking.Ask(Me, Canvas, IO.Path.GetFileName(Item.FullName), ChangedElsewhere())
    End Function

    ' Asks before the picture is written over for good; False when the user cancels.
    Private Function Settled(ByRef Permanent As Boolean) As Boolean
        Permanent = False
        ' No question is asked when the picture is clean, when its layers are kept, or when the
        ' drive has a Recycle Bin.
        If Not IsDirty OrElse KeepsProject OrElse Not Binless() Then Return True
        Select Case Asked()
            Case DialogResult.Yes
                Permanent = True
                Return True
            ' No throws the changes away but still returns True, so the caller goes on, now with
            ' nothing to write.
            Case DialogResult.No
                Discard()
                Return True
            Case DialogResult.Cancel
                Return False
        End Select
        ' Any other answer goes on as though the write were not permanent.
        Return True
    End Function

    Public Overrides Function AllowMode(Mode As DocumentMode) As Boolean
        ' Only leaving Edit for another mode is checked; every other move is allowed.
        If Mode_ <> DocumentMode.Edit OrElse Mode = DocumentMode.Edit Then Return True
        Return MayLeave()
    End Function

    Public Overrides Function MayLeave() As Boolean
        If Not IsDirty OrElse IsButterfly OrElse Item Is Nothing OrElse Item.IsShellItem Then Return True
        Dim Permanent As Boolean = False
        If Not Settled(Permanent) Then Return False
        ' The picture is written here only after a Yes. Otherwise leaving goes on with the changes
        ' still held in the history.
        If Permanent AndAlso IsDirty Then WrittenOver(Permanent)
        Return True
    End Function

    ' Puts every change away and goes back to the picture as last written or accepted.
    Private Sub Discard()
        If _History Is Nothing Then Exit Sub
        ' With a layer project, going back is done through the accepted layers and not through the
        ' history.
        If KeepsProject OrElse HasProject() Then
            ProjectForgotten()
            _Trouble = ""
            After()
            Exit Sub
        End If
        Using New Busy(False)
            ' When the history cannot revert by itself, the file is read again.
            If Not _History.Reverted() Then Reloaded(Nothing)
        End Using
        _Trouble = ""
        After()
    End Sub

    ' Starts the history again from the given layers, or from the file when none are given.
    Private Sub Reloaded(Optional Back As PictureLayers = Nothing)
        If Item Is Nothing Then Exit Sub
        Dim Fresh As PictureEdits
        If Back IsNot Nothing Then
            Fresh = New PictureEdits(Back)
        Else
            Dim Read As Image = Decoded(Item.FullName)
            If Read Is Nothing Then Exit Sub
            ' Pixels.Own takes its own copy, so the image read can be disposed straight after.
            Fresh = New PictureEdits(Pixels.Own(Read))
            Read.Dispose()
        End If
        ' The new history is put in place before the old one is disposed, so _History never points
        ' at a disposed history.
        Dim Was As PictureEdits = _History
        _History = Fresh
        Numbers = Nothing : NumbersAt = -1
        ' The first layer becomes the active one, and the cached pixels are dropped so they are
        ' read again.
        _Active = _History.Layers.Layers(0).Id
        _Accepted = True : _AcceptedRev = _History.Revision
        ' The tags are read again from the file the next time they are needed.
        OpenedTags = Nothing : HeldTags = Nothing
        If Canvas IsNot Nothing AndAlso Not Canvas.IsDisposed Then Canvas.Picture = _History.Picture
        Was.Dispose()
    End Sub

    ' Writes the picture over its file, with its changed tags, and keeps or puts away the layers beside it.
    Private Function WrittenOver(Permanent As Boolean) As Boolean
        Dim KeptAs As String = ""
        Dim Fault As String
        ' The old file is kept aside only when it was written before, or the write is permanent,
        ' and it changed elsewhere since.
        Dim KeepOld As Boolean = (Kept OrElse Permanent) AndAlso ChangedElsewhere()
        ' Tags are compared only when they were read from the file; if they never were, none are
        ' written.
        Dim Tags As Dictionary(Of String, String) = If(OpenedTags Is Nothing, Nothing, CurrentTags())
        Dim TagChanges As Dictionary(Of String, String) = If(Tags Is Nothing, Nothing, PictureTags.Changed(HeldTags, Tags))
        ' An empty set of changes becomes Nothing, so no tags are written.
        If TagChanges IsNot Nothing AndAlso TagChanges.Count = 0 Then TagChanges = Nothing
        Using New Busy(False)
            ' The keep argument for each case: the first ordinary write, with Kept False, passes
            ' True and keeps the file as it was. Later writes, and permanent ones, pass KeepOld.
            Fault = PictureFile.Write(_History.Picture, Item.FullName, If(Permanent, KeepOld, If(Not Kept, True, KeepOld)), KeptAs, TagChanges)
        End Using
        ' _Trouble takes the fault, empty or not, before Told shows it.
        _Trouble = Fault
        Told()
        If Fault <> "" Then
            Complained(IO.Path.GetFileName(Item.FullName) & " was not written." & ControlChars.NewLine & ControlChars.NewLine & Fault)
            Return False
        End If
        Kept = True
        If KeptAs <> "" Then KeptAt = KeptAs
        OnDisk = Stamped(Item.FullName)
        ' The tags just written become the base that the next write is compared against.
        If Tags IsNot Nothing Then HeldTags = Tags
        ' The layers are written after the picture. If that fails, False is returned even though
        ' the picture was written, and the history stays dirty.
        If KeepsProject Then
            Dim Fail As String = PictureProject.Write(_History.Layers, Item.FullName)
            If Fail <> "" Then
                _Trouble = "The layers could not be kept: " & Fail
                Complained("The picture was written, but its layers were not kept beside it." & ControlChars.NewLine & ControlChars.NewLine & Fail)
                Return False
            End If
            ' Failing to remember the accepted state is reported, but the write still counts as
            ' done.
            Fail = Publishing.RememberAccepted(PictureProject.FolderFor(Item.FullName))
            If Fail <> "" Then
                _Trouble = Fail
                Complained(Fail)
            End If
            _Accepted = True
            _AcceptedRev = _History.Revision
        ElseIf HasProject() Then
            Dim Gone As String = Publishing.Disposal.Invoke(PictureProject.FolderFor(Item.FullName))
            If Gone <> "" Then
                _Trouble = "The layers kept beside the picture could not be put away: " & Gone
                Complained(_Trouble)
            End If
        End If
        _History.Saved()
        Told()
        Return True
    End Function

    ' Shows a complaint, but only while the window is on a screen to be seen.
    Private Sub Complained(Words As String)
        ' The message is dropped when there is no window or the window is on no screen; callers
        ' set _Trouble before calling.
        Dim Window As Form = If(Canvas Is Nothing OrElse Canvas.IsDisposed, Nothing, Canvas.FindForm())
        If Window IsNot Nothing AndAlso Screen.AllScreens.Any(Function(One) One.Bounds.IntersectsWith(Window.Bounds)) Then
            MessageBox.Show(Window, Words, "Write Picture", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    Private Function HasProject() As Boolean
        Return Not IsButterfly AndAlso Item IsNot Nothing AndAlso Not Item.IsShellItem AndAlso PictureProject.Exists(Item.FullName)
    End Function

    ' Keeps the layers beside the picture without writing the picture itself.
    Private Function ProjectKept() As Boolean
        ' Only the layers are written; the picture file is not touched, so FileStale keeps Owing
        ' True.
        Dim Fault As String
        Using New Busy(False)
            Fault = PictureProject.Write(_History.Layers, Item.FullName)
        End Using
        _Trouble = Fault
        If Fault <> "" Then
            Told()
            Complained("The layers of " & IO.Path.GetFileName(Item.FullName) & " were not kept." & ControlChars.NewLine & ControlChars.NewLine & Fault)
            Return False
        End If
        _History.Saved()
        Told()
        Return True
    End Function

    ' Goes back to the layers as last accepted, or to the file alone when none were accepted.
    Private Sub ProjectForgotten()
        Dim Folder As String = If(Item Is Nothing, "", PictureProject.FolderFor(Item.FullName))
        If Folder = "" Then Exit Sub
        Using New Busy(False)
            ' The accepted copy of the instructions is tried first.
            Dim Copy As String = PictureProject.AcceptedCopy(Folder)
            If IO.File.Exists(Copy) Then
                Dim Read As PictureProject.Reading = PictureProject.ReadFrom(Copy, Folder)
                If Read.Layers IsNot Nothing Then
                    Try
                        ' Copying it over the instructions makes the project on the disk match the
                        ' accepted layers again. If the copy fails, the layers read are disposed
                        ' and the history is left as it was.
                        IO.File.Copy(Copy, PictureProject.InstructionsIn(Folder), True)
                        Publishing.RememberAccepted(Folder)
                    Catch Ex As Exception
                        Read.Layers.Dispose()
                        _Trouble = "The picture could not be put back: " & Ex.Message
                        Return
                    End Try
                    ' The history starts again from the accepted layers, and then the folder is
                    ' tidied to match them.
                    Reloaded(Read.Layers)
                    PictureProject.Tidied(Folder, _History.Layers)
                    Return
                End If
            End If
            ' With no accepted copy, or one that could not be read, the project is put away and
            ' the picture is read again from its file.
            Dim Fault As String = Publishing.Disposal.Invoke(Folder)
            If Fault <> "" Then _Trouble = "The layers kept beside the picture could not be put away: " & Fault
            Reloaded(Nothing)
        End Using
    End Sub
End Class
