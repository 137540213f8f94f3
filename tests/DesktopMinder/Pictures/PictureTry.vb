Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports DesktopMinder

''' <summary>
''' A picture made for a try, opened as the program opens a file: in a document view on a form, and
''' the menus a right-click on it brings up, clicked as a user clicks them.
''' </summary>
Public NotInheritable Class PictureTry
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "picturetry-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Window As New Form With {.Size = New Size(900, 650)}
    Public Host As Document_Host

    ' 40 x 30: the left half blue, the right half red with a blue square of 6 x 6 at (30, 10).
    Public Shared ReadOnly Blue As Color = Color.FromArgb(255, 0, 0, 255)
    Public Shared ReadOnly Red As Color = Color.FromArgb(255, 255, 0, 0)

    ' The program's own answers, put back after a test has answered in their place.
    Private ReadOnly Decide As Func(Of IWin32Window, Publishing.AcceptChoice, Publishing.Decision) = Publishing.Decide
    Private ReadOnly Asker As Func(Of IWin32Window, String, Dictionary(Of String, String), Dictionary(Of String, String)) = PictureTagsDialog.Asker

    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    Public Function Made(Name As String) As String
        Dim Made_ As String = Path.Combine(Folder, Name)
        Using Picture As New Bitmap(40, 30)
            Using Ink As Graphics = Graphics.FromImage(Picture)
                Ink.Clear(Red)
                Using Brush As New SolidBrush(Blue)
                    Ink.FillRectangle(Brush, 0, 0, 20, 30)
                    Ink.FillRectangle(Brush, 30, 10, 6, 6)
                End Using
            End Using
            Picture.Save(Made_, Imaging.ImageFormat.Png)
        End Using
        Return Made_
    End Function

    ''' <summary>Opens the file in a document view of its own, as a desktop's view does.</summary>
    Public Function Opened(FullPath As String, Optional Into As Document_Host = Nothing) As Document_Image
        If Into Is Nothing Then
            Host = New Document_Host With {.Dock = DockStyle.Fill}
            Window.Controls.Add(Host)
            Window.Show()
        Else
            Host = Into
        End If
        Dim Opening As Task(Of Boolean) = Host.OpenDocument(New FileItem(FullPath))
        Pumped(Function() Opening.IsCompleted)
        Return TryCast(Host.CurrentDocument, Document_Image)
    End Function

    ''' <summary>Opens the file and goes to its Edit tab.</summary>
    Public Function Edited(FullPath As String) As Document_Image
        Dim Doc As Document_Image = Opened(FullPath)
        Host.ClickTab("Edit")
        Application.DoEvents()
        Return Doc
    End Function

    ''' <summary>Right-clicks the picture at a pixel and clicks the menu entry down the captions
    ''' given (a caption matches with or without its "...").</summary>
    Public Shared Sub Click(Doc As Document_Image, At As Point, ParamArray Captions As String())
        Dim Items As ToolStripItemCollection = Doc.MenuAt(At).Items
        Dim Item As ToolStripItem = Nothing
        For Each Caption As String In Captions
            Item = Items.Cast(Of ToolStripItem).First(Function(One) One.Text = Caption OrElse One.Text = Caption & "...")
            If TypeOf Item Is ToolStripMenuItem Then Items = CType(Item, ToolStripMenuItem).DropDownItems
        Next
        If Not Item.Enabled Then Throw New InvalidOperationException(Item.Text & " is off: " & Item.ToolTipText)
        Item.PerformClick()
        Application.DoEvents()
    End Sub

    Public Shared Function Pixel(Doc As Document_Image, X As Integer, Y As Integer) As Color
        Return CType(Doc.Picture, Bitmap).GetPixel(X, Y)
    End Function

    Public Shared Sub Pumped(Done As Func(Of Boolean), Optional Seconds As Integer = 20)
        Dim Till As Date = Date.Now.AddSeconds(Seconds)
        While Not Done() AndAlso Date.Now < Till
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Operations.AnswerFor = Nothing
        SaveAsking.Answering = Nothing
        SaveAsking.BinlessFor = Nothing
        Document_Image.Binning = True
        CropDialog.AnswerFor = Nothing
        ConvertOptions.AnswerFor = Nothing
        Publishing.Decide = Decide
        PictureTagsDialog.Asker = Asker
        Window.Dispose()
        Try : Directory.Delete(Folder, True) : Catch : End Try
    End Sub

End Class
