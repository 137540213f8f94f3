Imports System.IO
Imports System.Threading
Imports FenreVel
Imports DesktopMinder
Imports DesktopMinder.Publishing

''' <summary>
''' A Meme that Desktop Minder keeps as a real folder, in the [.meme]
''' convention: inside it sits a [Meme.html], the Meme itself. A picture
''' becomes a [.meme] folder holding the untouched copy of the picture beside
''' a Meme whose canvas is the picture. Words, if they come first, become a
''' [.meme] folder holding nothing but a [Words.txt], until a picture is
''' dropped on it.
''' </summary>
<OpensFolders()>
Public Class Document_Meme
    Inherits Document_Html

    Private Const PageName As String = "Meme.html"

    Private Folder As String = ""
    Private Surface_ As Control
    Private Drop As Panel
    Private DropWords As Label
    Private Controls_ As MemePanel
    Private Tab As SlidePanel
    Private Busy As Boolean = False
    Private ReadOnly PublishButton As New ToolStripButton()

    Public Shared Property Tell As Action(Of IWin32Window, String, String) = AddressOf Told
    Private Shared Sub Told(Owner_ As IWin32Window, Title As String, Words As String)
        MessageBox.Show(Owner_, Words, Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

#Region "The freshly made folder"
    ' The folder is marked fresh the instant it is made, and the mark is lifted
    ' once the page is changed. A fresh folder that is closed again is removed,
    ' so long as it holds nothing but its own Meme parts. An empty folder is
    ' judged fresh as well.
    Private Const FreshMark As String = ".untouched"

    Private Shared Sub MarkFresh(Folder_ As String)
        Try
            Dim Mark As String = Path.Combine(Folder_, FreshMark)
            File.WriteAllText(Mark, "")
            File.SetAttributes(Mark, FileAttributes.Hidden)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Touched()
        Try
            If Folder <> "" Then
                File.Delete(Path.Combine(Folder, FreshMark))
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public ReadOnly Property Untouched As Boolean
        Get
            Try
                If Folder = "" OrElse Not Directory.Exists(Folder) Then Return False
                If File.Exists(Path.Combine(Folder, FreshMark)) Then Return True
                ' A folder with nothing in it counts as fresh even without the mark.
                Return Directory.EnumerateFileSystemEntries(Folder).Count() = 0
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Private Sub Discarded()
        Try
            Dim Folder_ As String = Me.Folder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            For Each Item As String In Directory.EnumerateFileSystemEntries(Folder_)
                Dim Name As String = Path.GetFileName(Item)
                ' Any subfolder, or any file that is not one of the Meme's own parts, keeps the
                ' folder. The method returns at the first one it finds, so a folder someone has
                ' added to is never deleted.
                If Directory.Exists(Item) Then Return
                ' Any file named Original with any extension counts as the Meme's own, whatever
                ' its case.
                If Name <> FreshMark AndAlso Name <> PageName AndAlso Name <> WordsFile AndAlso Not Name.StartsWith("Original.", StringComparison.OrdinalIgnoreCase) Then Return
            Next
            Directory.Delete(Folder_, True)
            FileChanges.Removed(Folder_)
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Function SaveDocument() As Boolean
        ' The fresh mark is lifted only when something changed. Saving an unchanged page leaves a
        ' new folder still removable on close.
        If IsDirty Then Touched()
        Dim Saved As Boolean = MyBase.SaveDocument()
        ' Only a Meme that has a page gives letters to remember.
        If Saved AndAlso Not Bare Then MemeMemory.RememberLetters(MemePage.LettersIn(Text_))
        Return Saved
    End Function

    Private IsDisposed_ As Boolean = False

    Protected Overrides Sub Dispose(disposing As Boolean)
        IsDisposed_ = True
        ' Untouched is read before MyBase.Dispose, while the folder and its mark can still be
        ' checked, but the folder is removed only after the base has been disposed. Nothing is
        ' removed when disposing is False, so a finalizer never deletes folders.
        Dim WasFresh As Boolean = disposing AndAlso Untouched
        MyBase.Dispose(disposing)
        If WasFresh Then Discarded()
    End Sub
#End Region

#Region "Converting, and making from words"
    Public Shared Function ConvertsText() As TextConversions.Entry
        Return New TextConversions.Entry("Meme", AddressOf MadeFromWords)
    End Function

    Public Shared Function ConvertsFile() As FileConversions.Entry
        Return New FileConversions.Entry("Meme", AddressOf MemeCan, AddressOf MadeFromPicture)
    End Function

    Private Shared Function MemeCan(FullPath As String) As Boolean
        Return MemeArt.CanRead(FullPath)
    End Function

    ''' <summary>
    ''' A picture becomes a Meme whose canvas is the picture itself.
    ''' </summary>
    Private Shared Function MadeFromPicture(Source As String) As String
        Dim Reading As MemeArt = MemeArt.Analyze(Source)
        If Reading Is Nothing Then Return ""
        ' It takes the name of the picture and becomes a folder beside it.
        Dim Folder_ As String = FreeName(Path.Combine(Path.GetDirectoryName(Source), Path.GetFileNameWithoutExtension(Source)), ".meme")
        Directory.CreateDirectory(Folder_)
        ' The picture is set down untouched, keeping its own extension.
        Dim OriginalName As String = "Original" & Path.GetExtension(Source).ToLowerInvariant()
        File.Copy(Source, Path.Combine(Folder_, OriginalName))
        Dim Look As MemeLook = MemeLook.For_(Reading, OriginalName)
        Look.Canvas = "picture"
        File.WriteAllText(Path.Combine(Folder_, PageName), MemePage.NewPage(Look, ""), New System.Text.UTF8Encoding(False))
        ' The mark is set last, after the page is written. If marking fails, the folder is not
        ' judged fresh unless it is empty.
        MarkFresh(Folder_)
        Return Folder_
    End Function

    ''' <summary>
    ''' Words become a [.meme] folder holding nothing but the words, until a
    ''' picture is brought to it.
    ''' </summary>
    Private Shared Function MadeFromWords(Words As String, Where_ As String) As String
        ' It takes its name from the first four words.
        Dim Heading As String = String.Join(" ", New String(Words.Where(
            Function(C As Char) As Boolean
                Return Char.IsLetterOrDigit(C) OrElse C = " "c
            End Function).ToArray()).Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Take(4))
        ' Words with no letters or digits still give a folder name.
        If Heading = "" Then Heading = "Meme"
        ' It becomes a folder of its own in the place wished: nothing but the words there for now, there being no picture yet.
        Dim Folder_ As String = FreeName(Path.Combine(Where_, Heading), ".meme")
        Directory.CreateDirectory(Folder_)
        File.WriteAllText(Path.Combine(Folder_, WordsFile), Words, New System.Text.UTF8Encoding(False))
        MarkFresh(Folder_)
        Return Folder_
    End Function

    Private Const WordsFile As String = "Words.txt"

    ''' <summary>
    ''' Whatever words the folder holds to be laid on its picture.
    ''' </summary>
    Private Function WordsWaiting() As String
        Try
            Dim File_ As String = Path.Combine(Folder, WordsFile)
            ' A missing Words.txt, or one that cannot be read, gives "".
            Return If(File.Exists(File_), File.ReadAllText(File_).Trim(), "")
        Catch ex As Exception
            Return ""
        End Try
    End Function
#End Region

#Region "The picture, as it is to be read by its Art settings"
    ''' <summary>
    ''' Conversions land in the folder that holds the [.meme] folder.
    ''' </summary>
    Protected Overrides ReadOnly Property ConvertFolder As String
        Get
            ' The trailing separator is trimmed because Path.GetDirectoryName("C:\a\b.meme\")
            ' gives "C:\a\b.meme", not "C:\a". The same trimming is done wherever the folder's
            ' parent or name is taken.
            Return Path.GetDirectoryName(Folder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar))
        End Get
    End Property

    ''' <summary>
    ''' Whether a given path is the [.meme] folder convention.
    ''' </summary>
    Public Shared Function ClaimsFolder(Path_ As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(Path_) AndAlso
            Path_.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar).EndsWith(".meme", StringComparison.OrdinalIgnoreCase)
    End Function

    Public Overrides Function FolderKindText() As String
        Return "Meme"
    End Function

    Private Shared Function TheCat() As Image
        Try
            Dim Assembly_ As System.Reflection.Assembly = GetType(Document_Meme).Assembly
            Dim Resource As String = Assembly_.GetManifestResourceNames().FirstOrDefault(
                Function(N As String) N.EndsWith("Meme.png", StringComparison.OrdinalIgnoreCase))
            If Resource Is Nothing Then Return Nothing
            ' The bitmap is copied so that the stream and the decoded image can be closed. GDI+
            ' needs the stream kept open for as long as an image made from it is used.
            Using Stream_ As System.IO.Stream = Assembly_.GetManifestResourceStream(Resource), In_ As Image = Image.FromStream(Stream_)
                Return New Bitmap(In_)
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Shared ReadOnly Faces As New Dictionary(Of Integer, Image)

    ''' <summary>
    ''' The Meme icon: the Meme image from the resources, or, when the resource
    ''' could not be read, a drawn badge in its place.
    ''' </summary>
    Public Overrides Function Badge(Side As Integer) As Image
        ' The side is clamped to 16 through 512 before it keys the cache, so at most 497 images
        ' are ever kept.
        Side = Math.Max(16, Math.Min(Side, 512))
        SyncLock Faces
            Dim Face As Image = Nothing
            ' The same cached Image is handed to every caller asking for that side.
            If Faces.TryGetValue(Side, Face) Then Return Face
            Dim Image_ As Image = TheCat()
            If Image_ IsNot Nothing Then
                ' Only the resource image is disposed here. Scaled is kept in the cache.
                Using Image_
                    Dim Scaled As New Bitmap(Side, Side)
                    Using G As Graphics = Graphics.FromImage(Scaled)
                        G.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                        G.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                        G.DrawImage(Image_, 0, 0, Side, Side)
                    End Using
                    Faces(Side) = Scaled
                    Return Scaled
                End Using
            End If
            Dim Drawn As New Bitmap(Side, Side)
            Using G As Graphics = Graphics.FromImage(Drawn)
                G.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                G.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit
                Using Field As New Drawing2D.LinearGradientBrush(New Rectangle(0, 0, Side, Side),
                                                                 Color.FromArgb(31, 78, 121), Color.FromArgb(140, 192, 238), 60.0F)
                    ' The 1-pixel inset leaves a transparent rim around the badge.
                    G.FillRectangle(Field, 1, 1, Side - 2, Side - 2)
                End Using
                ' The mark is centred by actual measure.
                Using Face_ As New Font("Impact", Side * 0.5F, FontStyle.Regular, GraphicsUnit.Pixel)
                    Dim Span As SizeF = G.MeasureString("M", Face_)
                    Dim At_ As New PointF((Side - Span.Width) / 2.0F, (Side - Span.Height) / 2.0F)
                    Using Shade As New SolidBrush(Color.Black)
                        ' The black copy is drawn first, 1 pixel down and to the right, so the
                        ' white letter sits on top of its shadow.
                        G.DrawString("M", Face_, Shade, At_.X + 1.0F, At_.Y + 1.0F)
                    End Using
                    G.DrawString("M", Face_, Brushes.White, At_)
                End Using
            End Using
            Faces(Side) = Drawn
            Return Drawn
        End SyncLock
    End Function

    ''' <summary>
    ''' A [.meme] folder shows the Meme icon rather than a folder's picture.
    ''' </summary>
    Public Overrides Function Thumbnail(FullPath As String, Side As Integer, Optional OrIcon As Boolean = True) As Image
        If String.IsNullOrEmpty(FullPath) OrElse Side <= 0 Then Return Nothing
        Try
            If Directory.Exists(FullPath) AndAlso ClaimsFolder(FullPath) Then Return Badge(Side)
        Catch ex As Exception
            ' If checking the path throws, the badge is still shown.
            Return Badge(Side)
        End Try
        Return FileItem.ShellPicture(FullPath, Side, OrIcon)
    End Function

    Public Overrides Function Blank() As NewFile
        Return New NewFile("Meme", ".meme",
            Sub(FullPath) IO.Directory.CreateDirectory(FullPath), "Text", 4, "Meme")
    End Function

    Public Overrides ReadOnly Property SupportedModes As DocumentMode()
        Get
            Return New DocumentMode() {DocumentMode.View, DocumentMode.Edit, DocumentMode.Source}
        End Get
    End Property

    ''' <summary>
    ''' Browse is called [View].
    ''' </summary>
    Public Overrides Function VerbCaption(Mode As DocumentMode) As String
        If Mode = DocumentMode.View Then Return "View"
        Return MyBase.VerbCaption(Mode)
    End Function

    Private Viewing As Boolean = False

    ''' <summary>
    ''' Viewing shows the editor, held read-only.
    ''' </summary>
    Public Overrides Sub ApplyMode(Mode As DocumentMode)
        Viewing = Mode = DocumentMode.View
        ' The editor runs in Edit mode, and Held makes it read-only for View.
        MyBase.ApplyMode(If(Mode = DocumentMode.View, DocumentMode.Edit, Mode))
        Held()
    End Sub

    Private Sub Held()
        Try
            If Box IsNot Nothing Then Box.ReadOnly = Viewing
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides ReadOnly Property DefaultMode As DocumentMode
        Get
            Return DocumentMode.Edit
        End Get
    End Property
#End Region

#Region "The Meme, wrapped about its words"
    Protected Overrides ReadOnly Property ReadAddress As String
        Get
            Return "about:blank"
        End Get
    End Property

    Protected Overrides ReadOnly Property PageFile As String
        Get
            Return Path.Combine(Folder, PageName)
        End Get
    End Property

    Protected Overrides ReadOnly Property PageFolder As String
        Get
            Return Folder
        End Get
    End Property

    Protected Overrides Function ReadPage(NewItem As FileItem) As String
        Folder = NewItem.FullName
        Return If(File.Exists(PageFile), File.ReadAllText(PageFile), "")
    End Function

    ''' <summary>True so long as there is no Meme here as yet: no folder, or no page there is to show.</summary>
    Private ReadOnly Property Bare As Boolean
        Get
            ' A folder with no Meme.html in it is treated as bare, even if it holds words.
            Return Folder = "" OrElse Not File.Exists(PageFile)
        End Get
    End Property

    Protected Overrides Function Photographed(Html As String) As String
        ' Photographed also sets NamedAfter as a side effect, and ImageBeside reads it.
        ' PublishAsync therefore calls Photographed before it names the finished picture.
        NamedAfter = MemePage.PictureStem(Html, Folder)
        Return MemePage.ForPhotograph(Html)
    End Function

    Protected Overrides ReadOnly Property ImageSize As Size
        Get
            Return CurrentLook().CanvasSize()
        End Get
    End Property

    Protected Overrides ReadOnly Property ImageSeeThrough As Boolean
        Get
            Return CurrentLook().SeeThrough()
        End Get
    End Property

    ' The finished picture sits beside the Meme's folder, named after the
    ' picture the Meme was made from, or else after the folder.
    Private NamedAfter As String = ""
    Protected Overrides Function ImageBeside() As String
        Dim Meme As String = Folder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Return Path.Combine(Path.GetDirectoryName(Meme),
            If(NamedAfter <> "", NamedAfter, Path.GetFileNameWithoutExtension(Meme)))
    End Function

    Protected Overrides ReadOnly Property CanvasWidth As Integer
        Get
            ' The look last bound in the panel is preferred over the one parsed from the page.
            Return If(LatestLook, CurrentLook()).CanvasSize().Width
        End Get
    End Property

    Private Function CurrentLook() As MemeLook
        Return If(MemePage.LookIn(Text_), New MemeLook())
    End Function

    Private LatestLook As MemeLook = Nothing
#End Region

    Protected Overrides Function BuiltDisplay() As System.Windows.Forms.Control
        Surface_ = MyBase.BuiltDisplay()
        AddHandler Box.Changed, AddressOf Fitted
        Controls_ = New MemePanel() With {.Dock = DockStyle.Fill}
        AddHandler Controls_.LookChanged, AddressOf OnLookChanged
        Tab = Slideout.AddPanel("Meme", False)
        Tab.Controls.Add(Controls_)
        With PublishButton
            .Text = "Accept Changes?"
            .Font = New System.Drawing.Font("Segoe UI", 9.0F)
            .DisplayStyle = ToolStripItemDisplayStyle.Text
            .TextAlign = System.Drawing.ContentAlignment.MiddleCenter
            .ImageScaling = ToolStripItemImageScaling.None
            .AutoSize = False
            .Size = New System.Drawing.Size(110, 26)
            .Margin = New Padding(0)
            .AutoToolTip = False
            .Alignment = ToolStripItemAlignment.Right
        End With
        AddHandler PublishButton.Click, Async Sub() Await AcceptOrForgetAsync()
        Box.Toolbar.Items.Add(PublishButton)
        PublishState()
        DropWords = New Label() With {
            .Text = AskForPicture, .AutoSize = False, .Dock = DockStyle.Fill,
            .TextAlign = System.Drawing.ContentAlignment.MiddleCenter, .Font = New System.Drawing.Font(SystemFonts.DefaultFont.FontFamily, 14.0F)}
        Dim BrowseButton As Button = New Button() With {.Text = "Browse", .AutoSize = True, .Anchor = AnchorStyles.None}
        AddHandler BrowseButton.Click, AddressOf BrowseForPicture
        Dim WordsOnly As Button = New Button() With {.Text = "Words only", .AutoSize = True, .Anchor = AnchorStyles.None}
        AddHandler WordsOnly.Click, Sub() UseWords()
        Drop = New Panel() With {.Dock = DockStyle.Fill, .Visible = False, .BackColor = SystemColors.ControlLight}
        Dim MemeButtons As FlowLayoutPanel = New FlowLayoutPanel() With {
            .Dock = DockStyle.Bottom, .Height = 60, .FlowDirection = FlowDirection.LeftToRight, .Padding = New Padding(0, 14, 0, 0)}
        MemeButtons.Controls.Add(BrowseButton)
        MemeButtons.Controls.Add(WordsOnly)
        Drop.Controls.Add(DropWords)
        Drop.Controls.Add(MemeButtons)
        Surface_.Controls.Add(Drop)
        Drop.BringToFront()
        Return Surface_
    End Function

    ''' <summary>A Meme with nothing in it yet is itself the thing under the pointer.</summary>
    Public Overrides Function ThingAt(At As Point) As Thing_Base
        Return If(Bare, Me, MyBase.ThingAt(At))
    End Function

#Region "Something dropped, or the picture picked, and the picture to be used"
    ''' <summary>The words of the Handover: carried by a text document, or read out of a dropped text file.</summary>
    Private Shared Function WordsOf(Load As Handover) As String
        Try
            For Each Document As Document_Base In Load.Butterflies()
                Dim TextDoc As Document_Text_Simple = TryCast(Document, Document_Text_Simple)
                ' A carried text document wins over a dropped .txt file. Empty or white-space text
                ' is passed over.
                If TextDoc IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(TextDoc.Carried) Then Return TextDoc.Carried.Trim()
            Next
            Dim File_ As String = Load.FirstFile(Function(P As String) P.EndsWith(".txt", StringComparison.OrdinalIgnoreCase))
            If File_ <> "" Then Return File.ReadAllText(File_).Trim()
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>Words alone, with no picture among them.</summary>
    Private Shared Function JustWords(Load As Handover) As Boolean
        ' A drop that holds any image document is not "just words", even if it carries text.
        Return Not Load.Documents.OfType(Of Document_Image)().Any() AndAlso WordsOf(Load) <> ""
    End Function

    ''' <summary>A made Meme takes dropped words as its heading; a bare one takes a picture or words for itself.</summary>
    Public Overrides Function Takes(Load As Handover, Held As Keys) As Landing
        If Not Bare Then
            ' A made Meme takes plain words as its heading. A drop with any picture in it goes to
            ' the base instead.
            If JustWords(Load) Then Return Landing.Yes(DragDropEffects.Copy, "")
            Return MyBase.Takes(Load, Held)
        End If
        ' A bare Meme takes either a readable picture or some words. The picture wins when both
        ' are dropped.
        If Load.FirstFile(AddressOf MemeArt.CanRead) <> "" OrElse WordsOf(Load) <> "" Then Return Landing.Yes(DragDropEffects.Copy, "")
        Return Landing.No("A Meme is made of a picture (PNG, JPEG, GIF, BMP or TIFF), or of words alone")
    End Function

    Public Overrides Sub Take(Load As Handover, Held As Keys, Context As MenuContext)
        If Not Bare Then
            If JustWords(Load) Then
                PutWords(WordsOf(Load))
                Return
            End If
            MyBase.Take(Load, Held, Context)
            Return
        End If
        Dim File_ As String = Load.FirstFile(AddressOf MemeArt.CanRead)
        If File_ <> "" Then
            UsePicture(File_)
        Else
            Dim Words As String = WordsOf(Load)
            If Words <> "" Then UseWords(Words)
        End If
    End Sub

    ''' <summary>Words dropped on the page of a made Meme become its heading.</summary>
    Protected Overrides Function TakeDropped(Load As Handover) As Boolean
        If Bare OrElse Not JustWords(Load) Then Return False
        PutWords(WordsOf(Load))
        Return True
    End Function

    Private Sub BrowseForPicture()
        Using Dialog As New OpenFileDialog() With {.Title = "Choose the picture", .Filter = "Pictures|*.png;*.jpg;*.jpeg;*.gif;*.bmp;*.tif;*.tiff", .CheckFileExists = True}
            If Dialog.ShowDialog(Surface_.FindForm()) = DialogResult.OK Then UsePicture(Dialog.FileName)
        End Using
    End Sub

    Private Sub UseWords(Optional Words As String = "")
        ' Busy guards against a second click while one Meme is being made. A Meme that already has
        ' a page is never rebuilt.
        If Busy OrElse Not Bare Then Return
        Busy = True
        Try
            Begin(MemeLook.ForWords(), Words)
        Catch ex As Exception
            Tell.Invoke(Surface_.FindForm(), "Meme", "The words could not be used: " & ex.ToString())
        Finally
            Busy = False
        End Try
    End Sub

    ''' <summary>The page made once the Meme has been given its picture or its words: its words laid on it, and the folder cleared of the Words file once its words are on the page.</summary>
    Private Sub Begin(Look As MemeLook, Words As String)
        ' UsePicture, and UseWords with no words of its own, pass "", so words waiting in Words.txt
        ' are laid on the page here.
        Dim Heading As String = If(Words <> "", Words, WordsWaiting())
        Text_ = MemePage.NewPage(Look, Heading)
        ' Words.txt is deleted only once its words are on the page. A failed delete is ignored.
        If Words = "" AndAlso Heading <> "" Then
            Try
                File.Delete(Path.Combine(Folder, WordsFile))
            Catch ex As Exception
            End Try
        End If
        ' The page is marked dirty so that SaveDocument writes it, since a page that is not dirty
        ' does not lift the fresh mark.
        MarkDirty()
        Box.BaseFolder = Folder
        Box.Html = Text_
        Touched()
        SaveDocument()
        Drop.Visible = False
        Slideout.Visible = True
        LatestLook = Look
        Controls_.Bind(Look)
        Slideout.SelectedIndex = Slideout.IndexOf(Tab)
        Box.FocusEditor()
        Fitted()
    End Sub
#End Region

    Protected Overrides Async Function Present(NewItem As FileItem) As Task(Of Boolean)
        Folder = NewItem.FullName
        If Not Directory.Exists(Folder) Then
            Complain("The Meme's folder is not there.")
            Return False
        End If
        Dim Shown As Boolean = Await MyBase.Present(NewItem)
        If Shown AndAlso Bare Then
            Dim Waiting As String = WordsWaiting()
            DropWords.Text = If(Waiting = "", AskForPicture,
                "Drop a picture here to put these words on it:" & vbCrLf & vbCrLf & """" &
                If(Waiting.Length > 200, Waiting.Substring(0, 200) & "...", Waiting) &
                """" & vbCrLf & vbCrLf & PictureKinds & vbCrLf & "or press Words only")
            Drop.Visible = True
            Drop.BringToFront()
        End If
        Return Shown
    End Function

#Region "Accept Changes"
    ' The button stays on the bar; it is greyed while there is no Meme yet, or
    ' while one is being made, and its tool tip says why.
    Private Sub PublishState()
        Try
            If PublishButton.IsDisposed Then Return
            ' The button is greyed while there is no page yet, and while a Meme is being made or
            ' published.
            PublishButton.Enabled = Not Bare AndAlso Not Busy
            PublishButton.ToolTipText = "Accept Changes?: " & If(Bare,
                "Make the picture, with its words, beside this folder and say what is to become of the folder, or forget the Meme; there is no Meme here yet.",
                If(Busy,
                    "Make the picture, with its words, beside this folder and say what is to become of the folder, or forget the Meme; one is being made now.",
                    "Make the picture, with its words, beside this folder and say what is to become of the folder, or forget the Meme. It asks first."))
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Function BuildContextMenu(Paths As IList(Of String)) As ContextMenuStrip
        Dim Build_ As ContextMenuStrip = MyBase.BuildContextMenu(Paths)
        If Not Bare Then
            Build_.Items.Add(New ToolStripSeparator())
            Dim Finish As New ToolStripMenuItem("Accept Changes?")
            AddHandler Finish.Click, Async Sub() Await AcceptOrForgetAsync()
            Build_.Items.Add(Finish)
        End If
        Return Build_
    End Function

    ''' <summary>
    ''' The rendered picture as a JPEG at quality 92, laid on white, since a
    ''' JPEG has no alpha layer.
    ''' </summary>
    Private Shared Function AsJpeg(Png As Byte()) As Byte()
        Using In_ As New MemoryStream(Png), Pic As Image = Image.FromStream(In_), Copy As New Bitmap(Pic.Width, Pic.Height)
            Using G As Graphics = Graphics.FromImage(Copy)
                ' The white background stands in for any transparency, which JPEG cannot hold.
                G.Clear(Color.White)
                G.DrawImage(Pic, 0, 0, Pic.Width, Pic.Height)
            End Using
            ' First throws when no JPEG encoder is installed, and the caller reports that as a
            ' failure to accept.
            Dim JpegInfo As Imaging.ImageCodecInfo = Imaging.ImageCodecInfo.GetImageEncoders().First(Function(E) E.FormatID = Imaging.ImageFormat.Jpeg.Guid)
            Using Params As New Imaging.EncoderParameters(1)
                Params.Param(0) = New Imaging.EncoderParameter(Imaging.Encoder.Quality, 92L)
                Using Out_ As New MemoryStream()
                    Copy.Save(Out_, JpegInfo, Params)
                    Return Out_.ToArray()
                End Using
            End Using
        End Using
    End Function

    Private Shared ReadOnly Encoder_ As Imaging.Encoder = Imaging.Encoder.Quality

    ''' <summary>
    ''' Tries for twenty seconds to dispose of the Meme's folder, and says why
    ''' it could not, with the files still held open.
    ''' </summary>
    Private Shared Function FolderDeleted(Folder_ As String) As String
        Dim LastWhy As String = ""
        ' This makes 40 attempts 500 ms apart, about twenty seconds in all. The collection and the
        ' finalizers run before each attempt so that handles held by objects no longer referenced
        ' are released first.
        For Attempts As Integer = 1 To 40
            Thread.Sleep(500)
            GC.Collect()
            GC.WaitForPendingFinalizers()
            Try
                Dim Why As String = Disposal.Invoke(Folder_)
                ' Disposal returns "" when the folder is gone. Any other text is the reason it was
                ' not.
                If Why = "" Then Return ""
                LastWhy = Why
            Catch ex As Exception
                LastWhy = ex.Message
            End Try
        Next
        Return "The picture is made, but the Meme's folder was left where it is: " & LastWhy & "." & Holding(Folder_)
    End Function

    ''' <summary>The files of a folder still held open.</summary>
    Private Shared Function Holding(Folder_ As String) As String
        Dim Names As New List(Of String)()
        Try
            For Each File_ As String In IO.Directory.GetFiles(Folder_, "*", IO.SearchOption.AllDirectories)
                Try
                    ' Opening with FileShare.None fails with an IOException while anyone else has
                    ' the file open. Any other exception ends the listing, but the names found so
                    ' far are kept.
                    Using New IO.FileStream(File_, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None)
                    End Using
                Catch ex As IO.IOException
                    Names.Add(IO.Path.GetFileName(File_))
                End Try
            Next
        Catch ex As Exception
        End Try
        Return If(Names.Count > 0, " Held open: " & String.Join(", ", Names) & ".", "")
    End Function

    ''' <summary>Asks whether the Meme is to be accepted or forgotten, and does it.</summary>
    Private Async Function AcceptOrForgetAsync() As Task
        If Busy OrElse Bare Then Return
        Dim Form_ As IWin32Window = Surface_.FindForm()
        Dim Choice As AcceptChoice = ChoiceForFolder(Folder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar), "Meme",
                "makes the picture, with its words, beside the Meme, and asks what is to become of the Meme's folder, with the original picture in it.",
                "")
        Select Case Decide.Invoke(Form_, Choice)
            Case Decision.Accept
                Await PublishAsync()
            Case Decision.Forget
                Await ForgetAsync()
        End Select
    End Function

    ''' <summary>The Meme abandoned: its folder discarded, and the view moved to the folder that held it.</summary>
    Private Async Function ForgetAsync() As Task
        If Busy OrElse Bare Then Return
        Busy = True
        PublishState()
        Dim Form_ As IWin32Window = Surface_.FindForm()
        Try
            Dim Meme As String = Folder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            Dim Parent As String = Path.GetDirectoryName(Meme)
            ' The page lets go of the folder before it is discarded.
            Dim Outcome As (Why As String, Deleted As Boolean, Reason As String) =
                Await DiscardFolderAsync(Meme,
                    Sub()
                        Try
                            Box.Html = ""
                            Box.BaseFolder = ""
                        Catch ex As Exception
                        End Try
                        ' The view moves to the folder that held the Meme only once the page has
                        ' let go.
                        If Parent <> "" Then RaiseNavigated(Parent)
                    End Sub, Nothing, Nothing)
            ' Why holds a failure, and Reason holds a note given even though the discard went
            ' ahead.
            If Outcome.Why <> "" Then
                Tell.Invoke(Form_, "Forget Changes", Outcome.Why)
            ElseIf Outcome.Reason <> "" Then
                Tell.Invoke(Form_, "Forget Changes", "The Meme was discarded. " & Outcome.Reason)
            End If
        Catch ex As Exception
            Tell.Invoke(Form_, "Forget Changes", "The Meme could not be discarded: " & ex.Message)
        Finally
            Busy = False
            PublishState()
        End Try
    End Function

    ''' <summary>
    ''' Accepts the Meme: the picture made beside this folder from the page,
    ''' and the folder kept or deleted as chosen.
    ''' </summary>
    Private Async Function PublishAsync() As Task
        If Busy OrElse Bare Then Return
        Busy = True
        PublishState()
        Dim Form_ As IWin32Window = Surface_.FindForm()
        Try
            Dim Meme As String = Folder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            Dim NameOfMeme As String = Path.GetFileName(Meme)
            ' The editor must be ready, and its unsaved edits must be written into Text_, before
            ' the page is photographed.
            Await Box.WhenReady()
            If Box.Modified Then Await SavedAsync()
            ' The mark is lifted so that a folder kept after publishing is never removed later as
            ' fresh.
            Touched()
            Dim Html As String = Photographed(Text_)
            Dim Look As MemeLook = If(MemePage.LookIn(Html), New MemeLook())
            Dim Canvas As Size = Look.CanvasSize()
            Dim Ask As String = "Accept the changes to """ & NameOfMeme & """?" & vbCrLf & vbCrLf &
                "Desktop Minder will make the picture, " & Canvas.Width & " pixels wide, beside the Meme, as " & Path.GetFileName(FreeName(ImageBeside(), ".png")) &
                ". You choose what becomes of the Meme's folder, with the original picture in it: it is kept as it is, so you can go on editing it, or it is deleted once the picture is in place" &
                If(Binless(Meme), ". This drive has no Recycle Bin, so a folder that is deleted cannot be brought back.", ", to the Recycle Bin.")
            ' Returning here still runs the Finally below, so Busy is cleared and the button comes
            ' back.
            Dim Fate As FolderFate = Publishing.Choose.Invoke(Form_, Ask, Binless(Meme))
            If Fate = FolderFate.Cancel Then Return
            Dim Shot As Byte() = Await PageShot.RenderAsync(Folder, Html, Canvas.Width, Canvas.Height, Look.SeeThrough())
            ' On a single-line If, both statements after Then belong to it: the user is told why,
            ' and the method returns.
            If Shot Is Nothing Then Tell.Invoke(Form_, "Accept Changes", PageShot.LastWhy) : Return
            ' JPEG is used only when the look is opaque and the art is itself a JPEG. Anything
            ' that may be transparent stays PNG.
            Dim Jpeg As Boolean = Not Look.SeeThrough() AndAlso Not Look.ArtTransparent AndAlso (Look.Art.EndsWith(".jpg", StringComparison.OrdinalIgnoreCase) OrElse Look.Art.EndsWith(".jpeg", StringComparison.OrdinalIgnoreCase))
            If Jpeg Then Shot = AsJpeg(Shot)
            Dim ImagePath As String = FreeName(ImageBeside(), If(Jpeg, ".jpg", ".png"))
            File.WriteAllBytes(ImagePath, Shot)
            ' The page lets go of the folder, and the view moves to the new picture.
            Try
                ' The page lets go of the folder before the view moves and before the folder may
                ' be deleted.
                Box.Html = ""
                Box.BaseFolder = ""
            Catch ex As Exception
            End Try
            RaiseNavigated(ImagePath)
            If Fate = FolderFate.Keep Then Return
            ' The folder is given up to 3000 ms to be let go before deletion is tried.
            FileChanges.LettingGoAndWait(Meme, 3000)
            ' The deletion runs on a worker thread, so its sleeps do not freeze the window.
            Dim Why As String = Await Task.Run(Function() FolderDeleted(Meme))
            If Why = "" Then
                FileChanges.Removed(Meme)
            Else
                Tell.Invoke(Form_, "Accept Changes", Why)
            End If
        Catch ex As Exception
            Tell.Invoke(Form_, "Accept Changes", "The changes to the Meme could not be accepted: " & ex.Message)
        Finally
            Busy = False
            PublishState()
        End Try
    End Function

    ''' <summary>The page as the editor holds it, saved.</summary>
    Private Async Function SavedAsync() As Task
        Text_ = Await Box.GetHtmlAsync()
        MarkDirty()
        SaveDocument()
    End Function
#End Region

#Region "Its words laid on a picture"
    Protected Overrides Async Sub OnEditorShown()
        Try
            Held()
            Await Arranged()
            Fitted()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>The drop area for a bare Meme, or the panel bound to the page's look.</summary>
    Private Async Function Arranged() As Task
        If Bare Then
            Drop.Visible = True
            Drop.BringToFront()
            Slideout.Visible = False
            Return
        End If
        Drop.Visible = False
        Slideout.Visible = True
        Dim Look As MemeLook = Nothing
        Try
            Look = MemePage.LookIn(Await Box.GetStylesheetAsync())
        Catch ex As Exception
        End Try
        If Look IsNot Nothing Then
            LatestLook = Look
            Controls_.Bind(Look)
        End If
    End Function

    Private Const PictureKinds As String = "(PNG, JPEG, GIF, BMP or TIFF)"

    Private Const AskForPicture As String = "Drop a picture here to make a Meme" & vbCrLf &
                                            PictureKinds & vbCrLf & vbCrLf &
                                            "or drop just some words"

    ''' <summary>The words become the page's heading.</summary>
    Private Async Sub PutWords(Words As String)
        Try
            If Viewing OrElse Box Is Nothing Then Return
            If Await Box.ReplaceInAsync("h1", MemePage.HeadingHtml(Words)) Then
                MarkDirty()
                Fitted()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>The picture is copied into the folder as the original, and the page is made on it.</summary>
    Private Async Sub UsePicture(Source As String)
        If Busy OrElse Not Bare Then Return
        Busy = True
        Try
            Dim Art As MemeArt = MemeArt.Analyze(Source)
            If Art Is Nothing Then Tell.Invoke(Surface_.FindForm(), "Meme", "That picture could not be read.") : Return
            Dim Original As String = "Original" & Path.GetExtension(Source).ToLowerInvariant()
            ' This overwrites an earlier Original with the same extension left in a bare folder.
            File.Copy(Source, Path.Combine(Folder, Original), True)
            Begin(MemeLook.For_(Art, Original), "")
        Catch ex As Exception
            Tell.Invoke(Surface_.FindForm(), "Meme", "The picture could not be used: " & ex.ToString())
        Finally
            Busy = False
        End Try
    End Sub

    ''' <summary>After a short pause, and only for the latest request, the words are fitted again.</summary>
    Private Async Sub Fitted()
        If Box Is Nothing OrElse IsDisposed_ Then Return
        PublishState()
        ' The counter lets only the latest request go on to fit the words. If three edits come
        ' within 350 ms, only the third one fits.
        FitAsked += 1
        Dim Asked As Integer = FitAsked
        Try
            Await Task.Delay(350)
        Catch ex As Exception
            Return
        End Try
        ' A request that a later one has replaced, or that arrives after disposal, is dropped
        ' here.
        If Asked = FitAsked AndAlso Not IsDisposed_ Then
            Try
                ' The fit is marshalled to the editor's thread when this resumes on another
                ' thread.
                If Box.IsHandleCreated AndAlso Box.InvokeRequired Then
                    Box.BeginInvoke(New Action(AddressOf FitWords))
                Else
                    FitWords()
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Fitting As Boolean = False
    Private FitAsked As Integer = 0
    Private FitTries As Integer = 0

    ''' <summary>
    ''' Measures the words against the page and sets the look's fit, trying
    ''' again a few times while the page is not ready.
    ''' </summary>
    Private Async Sub FitWords()
        ' Fitting stops a second fit from overlapping one that is still waiting on the page. A
        ' request turned away here is not queued.
        If Fitting OrElse Bare OrElse Viewing OrElse IsDisposed_ Then Return
        Fitting = True
        Dim Again As Boolean = False
        Try
            Dim Sheet As String = Await Box.GetStylesheetAsync()
            Dim Look As MemeLook = MemePage.LookIn(Sheet)
            If Look Is Nothing Then
                Again = True
                Exit Try
            End If
            ' Probes return JSON strings, so the surrounding quotes are trimmed before the result
            ' is compared or parsed.
            If Look.Wraps() AndAlso (Await Box.Probe(MemePage.PictureFirst)).Trim(""""c) = "moved" Then MarkDirty()
            ' The share starts at 12 and is lowered to the smallest font size found for the
            ' heading and the text.
            Dim Share As Double = MemePage.MostFit
            Dim Width As Double = 0.0
            Dim Probed As String = If(Await Box.Probe("String(document.getElementById('doc').contentDocument.body.clientWidth)"), "")
            ' If the width cannot be read, it stays 0.
            Double.TryParse(Probed.Trim(""""c), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Width)
            For Each Selector As String In New String() {"h1", "p"}
                Dim Rule As Dictionary(Of String, String) = Await Box.GetStyleRuleAsync(Selector)
                Dim Size_ As Double?
                If Rule IsNot Nothing AndAlso Rule.ContainsKey("font-size") Then
                    Size_ = MemePage.SizeAsShare(Rule("font-size"), Width)
                    If Size_.HasValue AndAlso Size_.Value < Share Then Share = Size_.Value
                End If
            Next
            Dim Measured As Double
            If Not Double.TryParse(If(Await Box.Probe(MemePage.MeasureFrom(Share)), "").Trim(""""c, " "c), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Measured) Then
                Again = True
                Exit Try
            End If
            ' A measure of 12 or more is taken to mean the page is not laid out yet, and it is
            ' tried again. After 12 tries that measure is accepted as it is.
            If Measured >= MemePage.MostFit AndAlso FitTries < 12 Then
                Again = True
                Exit Try
            End If
            FitTries = 0
            ' When no fit has been set (Fit is 0 or less), the default of 9 is compared instead.
            ' For example, Fit 0 and Measured 9.1 differ by less than 0.25, so the stylesheet is
            ' left alone and the page is not marked dirty.
            If Math.Abs(Measured - If(Look.Fit > 0.0, Look.Fit, MemePage.StandardFit)) < 0.25 Then Exit Try
            Look.Fit = Measured
            Await Box.SetStylesheetAsync(MemePage.WithLook(Sheet, Look))
            MarkDirty()
        Catch ex As Exception
            Again = True
        Finally
            Fitting = False
        End Try
        ' FitTries is reset only by a measure that succeeds. Retries stop after 12, which is about
        ' 4.2 seconds of 350 ms pauses.
        If Again AndAlso FitTries < 12 Then
            FitTries += 1
            Fitted()
        End If
    End Sub
#End Region

#Region "The page's look, read by its own hand"
    ''' <summary>
    ''' A setting changed in the panel is remembered, written into the page's
    ''' stylesheet, and the words are fitted again.
    ''' </summary>
    Private Async Sub OnLookChanged(Look As MemeLook)
        LatestLook = Look
        ' The look is remembered before the page is updated, so it is kept even if writing the
        ' stylesheet fails.
        MemeMemory.RememberLook(Look)
        Try
            Dim Sheet As String = Await Box.GetStylesheetAsync()
            Await Box.SetStylesheetAsync(MemePage.WithLook(Sheet, Look))
            MarkDirty()
            Fitted()
        Catch ex As Exception
        End Try
    End Sub
#End Region

End Class
