Imports System.Globalization
Imports System.IO
Imports System.Xml.Linq

''' <summary>
''' The connective between a layered picture and its instructions: the file kept beside the layers that names each layer,
''' the picture it is drawn from, its opacity and whether it is withheld or put in. This reads and writes the instructions
''' and the layers, and touches nothing else.
''' </summary>
Public NotInheritable Class PictureProject

    ''' <summary>
    ''' Only shared members are used, and no instance is made.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' This is the one version for now of what is written in the instructions, and what can be read back.
    ''' Any other number marks something newer, something this version of Minder is not to write over.
    ''' </summary>
    Public Const Known As Integer = 1

    ''' <summary>Where the instructions and layers belong for this file, or "" if the file has no place to keep them.</summary>
    Public Shared Function FolderFor(FinishedFile As String) As String

        Return ProjectFolders.ProjectOf(FinishedFile)

    End Function

    ''' <summary>The project's instructions file, in the folder.</summary>
    Public Shared Function InstructionsIn(ProjectFolder As String) As String

        Return ProjectFile.PathFor(ProjectFolder)

    End Function

    ''' <summary>True if the file has layered picture instructions to be read.</summary>
    Public Shared Function Exists(FinishedFile As String) As Boolean

        Try
            Dim Folder As String = FolderFor(FinishedFile)
            ' Any failure in finding the folder or the file counts as no instructions.
            Return Folder <> "" AndAlso File.Exists(InstructionsIn(Folder))
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>True if the folder has the name of a picture project and the instructions of one within.</summary>
    Public Shared Function ClaimsFolder(Folder As String) As Boolean

        Try
            ' Any failure in checking counts as not a picture project.
            Return ProjectFolders.IsPictureProjectName(Folder) AndAlso Directory.Exists(Folder) AndAlso
                   File.Exists(InstructionsIn(Folder))
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' True if what is drawn shall stay with the layers in this folder: no instructions last accepted (nothing to compare with),
    ''' instructions not readable, or kept at the size of what is drawn right now (<paramref name="Wide"/>
    ''' x <paramref name="Tall"/>). False only when the instructions plainly belong to a picture of a different size.
    ''' </summary>
    Public Shared Function Belongs(FinishedFile As String, Wide As Integer, Tall As Integer) As Boolean

        Try
            Dim InstructionsFile As String = AcceptedCopy(FolderFor(FinishedFile))
            If InstructionsFile = "" OrElse Not File.Exists(InstructionsFile) Then Return True
            Dim Root As XElement = XDocument.Parse(File.ReadAllText(InstructionsFile, System.Text.Encoding.UTF8)).Root
            If Root Is Nothing Then Return True
            Dim KeptWide As Integer = Whole(Root, "Width", 0)
            Dim KeptTall As Integer = Whole(Root, "Height", 0)
            ' The accepted copy is compared, not the current instructions. With 800 x 600 kept,
            ' 800 x 600 drawn gives True and 1024 x 768 gives False. A missing or unreadable Width
            ' or Height gives True.
            Return KeptWide <= 0 OrElse KeptTall <= 0 OrElse (KeptWide = Wide AndAlso KeptTall = Tall)
        Catch ex As Exception
            Return True
        End Try

    End Function

    ''' <summary>
    ''' The name of the picture changed since the layers were kept: rename the instructions, the copy last accepted and the
    ''' note to the new name. Empty string if it is done or there is nothing to do, else why not. <paramref name="WasCalled"/>
    ''' is what the picture was called before.
    ''' </summary>
    Friend Shared Function CatchUp(Folder As String, WasCalled As String) As String

        Try
            ' Trailing separators are cut so that the last part of the path is the folder itself.
            Folder = Folder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            Dim Instructions_ As String = ProjectFolders.FileNameOf(Folder)
            If Instructions_ = "" OrElse String.IsNullOrEmpty(WasCalled) OrElse Not Directory.Exists(Folder) Then Return ""
            ' Ordinal comparison, so a change of case alone goes on to the note below.
            If String.Equals(WasCalled, Instructions_, StringComparison.Ordinal) Then Return ""
            Dim Yet As String = InstructionsIn(Folder)
            Dim Was As String = Path.Combine(Folder, WasCalled & ".xml")
            ' The move is skipped when the two paths differ only in case, and instructions already
            ' under the new name are never written over.
            If File.Exists(Was) AndAlso
               Not String.Equals(Was, Yet, StringComparison.OrdinalIgnoreCase) AndAlso Not File.Exists(Yet) Then
                File.Move(Was, Yet)
            End If
            ' The copy of the instructions last accepted goes along in the same manner.
            Dim WasCopy As String = Path.Combine(Folder, WasCalled & " (accepted).xml")
            Dim AcceptedNow As String = AcceptedCopy(Folder)
            If File.Exists(WasCopy) AndAlso
               Not String.Equals(WasCopy, AcceptedNow, StringComparison.OrdinalIgnoreCase) AndAlso
               Not File.Exists(AcceptedNow) Then
                File.Move(WasCopy, AcceptedNow)
            End If
            ' A note that speaks of the file by another name speaks of it by the new name, keeping its time.
            Dim Note As String = ProjectFolders.AcceptedNotePath(Folder)
            If File.Exists(Note) Then
                ' The time is taken before writing, so it can be put back afterwards.
                Dim Taken As DateTime = File.GetLastWriteTimeUtc(Note)
                Dim Noted As String() = File.ReadAllLines(Note)
                Dim Spoken As Boolean = False
                For Line As Integer = 0 To Noted.Length - 1
                    ' Only "File=" lines that differ are rewritten. If none differ, the note is
                    ' not touched.
                    If Noted(Line).StartsWith("File=", StringComparison.OrdinalIgnoreCase) AndAlso
                       Noted(Line) <> "File=" & Instructions_ Then
                        Noted(Line) = "File=" & Instructions_
                        Spoken = True
                    End If
                Next
                If Spoken Then
                    File.WriteAllLines(Note, Noted)
                    File.SetLastWriteTimeUtc(Note, Taken)
                End If
            End If
            Return ""
        Catch ex As Exception
            ' Moves done before a failure stay done, and the message is returned rather than
            ' thrown.
            Return ex.Message
        End Try

    End Function

    ''' <summary>True if the project of the file is pending.</summary>
    Public Shared Function IsPending(FinishedFile As String) As Boolean

        Dim Folder As String = FolderFor(FinishedFile)
        Return Folder <> "" AndAlso ProjectFolders.IsPending(Folder)

    End Function

#Region "Reading the instructions"

    ''' <summary>
    ''' The result of reading the instructions: the layers, or an explanation of why not.
    ''' </summary>
    Public NotInheritable Class Reading

        ''' <summary>
        ''' The layers, or <c>Nothing</c>
        ''' </summary>
        Public Property Layers As PictureLayers

        ''' <summary>
        ''' An explanation of why the layers could not be read or may not be changed ("" if there is none).
        ''' </summary>
        Public Property Why As String = ""

        ''' <summary>
        ''' True if the layers were written by a newer version of Minder and are not to be written over.
        ''' </summary>
        Public Property IsReadOnly As Boolean

        ''' <summary>
        ''' True if at least one layer was marked both withheld and put in.
        ''' </summary>
        Public Property Corrected As Boolean

    End Class

    ''' <summary>Reads the instructions of the project in the folder.</summary>
    Public Shared Function Read(ProjectFolder As String) As Reading

        Return ReadFrom(InstructionsIn(ProjectFolder), ProjectFolder)

    End Function

    ''' <summary>
    ''' Reads the instructions at <paramref name="Instructions"/>, with the layers they name in <paramref name="ProjectFolder"/>.
    ''' </summary>
    Public Shared Function ReadFrom(Instructions As String, ProjectFolder As String) As Reading

        Dim Done As New Reading
        Dim Found As New List(Of PictureLayer)
        Try
            Dim Root As XElement = XDocument.Parse(File.ReadAllText(Instructions, System.Text.Encoding.UTF8)).Root
            If Root Is Nothing OrElse Root.Name.LocalName <> "PictureProject" Then
                Done.Why = "This is not the instructions of a layered picture."
                Return Done
            End If
            ' A missing or unparsable Format counts as 1. A newer format is still read in full; it
            ' is only marked read-only.
            If Whole(Root, "Format", 1) > Known Then
                Done.IsReadOnly = True
                Done.Why = "These layers were written by a newer version of Desktop Minder, so they can be looked at but not changed."
            End If
            Dim PictureWide As Integer = Whole(Root, "Width", 0)
            Dim PictureTall As Integer = Whole(Root, "Height", 0)
            Dim Container As XElement = Root.Element("Layers")
            ' A Layers element without any Layer is treated as no Layers at all.
            If Container Is Nothing OrElse Not Container.Elements("Layer").Any() Then
                Done.Why = "The instructions name no layers."
                Return Done
            End If
            For Each LayerElement As XElement In Container.Elements("Layer")
                Dim Id As Integer = Whole(LayerElement, "Id", 0)
                Dim FileName As String = Text_(LayerElement, "File")
                ' The file must be a bare name with no separator, drive colon or "..", so the path
                ' built below stays inside ProjectFolder.
                If Id <= 0 OrElse FileName = "" OrElse FileName.IndexOfAny({"\"c, "/"c, ":"c}) >= 0 OrElse
                   FileName.Contains("..") Then
                    Throw New InvalidDataException("a layer has no usable Id or file")
                End If
                ' All the bytes are read and the file is closed before decoding, so the loaded
                ' picture does not hold the layer file open.
                Dim Bitmap As Bitmap = Pixels_(Path.Combine(ProjectFolder, FileName))
                If Bitmap Is Nothing Then Throw New FileNotFoundException(
                    "the picture of the layer " & Text_(LayerElement, "Name") & " could not be read (" & FileName & ")")
                ' AndAlso binds tighter than OrElse, so each side is checked on its own, and a
                ' Width or Height of 0 or missing skips that side. For example, Width="0"
                ' Height="600" accepts an 800 x 600 layer, but a 800 x 500 one fails.
                If PictureWide > 0 AndAlso Bitmap.Width <> PictureWide OrElse
                   PictureTall > 0 AndAlso Bitmap.Height <> PictureTall Then
                    Bitmap.Dispose()
                    Throw New InvalidDataException("the layer " & Text_(LayerElement, "Name") & " is not the size of the picture")
                End If
                Dim Excluded As Boolean = Flag(LayerElement, "Exclude")
                Dim Included As Boolean = Flag(LayerElement, "Include")
                ' Both flags are passed on as they were. Corrected only reports the clash.
                If Excluded AndAlso Included Then Done.Corrected = True
                Dim Bits As New PictureBits(Bitmap) With {
                    .StoredAs = FileName,
                    .Token = Path.GetFileNameWithoutExtension(FileName)}
                ' The element is kept, so that attributes this version does not know are written back along with ours.
                Found.Add(New PictureLayer(Id, Text_(LayerElement, "Name"), Bits, Number(LayerElement, "Opacity", 1),
                                           Excluded, Included, New XElement(LayerElement)))
            Next
            ' A copy of the root is kept, so that attributes and elements this version does not
            ' know are written back.
            Dim Assembled As PictureLayers = PictureLayers.Assembled(Found, New XElement(Root))
            If Assembled Is Nothing Then Throw New InvalidDataException(
                "the layers are not all the size of the picture, or two share an Id")
            Done.Layers = Assembled
            Return Done
        Catch ex As Exception
            ' On any failure every picture already loaded is disposed, and Layers is left Nothing.
            ' The layer that failed its size check was disposed before the throw.
            For Each Layer_ As PictureLayer In Found
                Try
                    Layer_.Bits.Picture.Dispose()
                Catch ex2 As Exception
                    ' nothing more to do
                End Try
            Next
            Done.Layers = Nothing
            Done.Why = "The layers could not be read: " & ex.Message
            Return Done
        End Try

    End Function

    ''' <summary>Reads the picture at <paramref name="FullPath"/>, or <c>Nothing</c> if it could not.</summary>
    Private Shared Function Pixels_(FullPath As String) As Bitmap

        Try
            If Not File.Exists(FullPath) Then Return Nothing
            Using Slab As New MemoryStream(File.ReadAllBytes(FullPath)),
                  Loaded As Image = Image.FromStream(Slab)
                Return Pixels.Freed(CType(Loaded, Bitmap))
            End Using
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

#End Region

#Region "Reading what is written"

    ''' <summary>The text of an attribute, or "" if it has no attribute called so.</summary>
    Private Shared Function Text_(From_ As XElement, Name As String) As String

        Dim Attribute_ As XAttribute = From_.Attribute(Name)
        Return If(Attribute_ IsNot Nothing, Attribute_.Value, "")

    End Function

    Private Shared Function Whole(From_ As XElement, Name As String, Otherwise As Integer) As Integer

        Dim Asked As Integer
        ' The default is returned when the attribute is missing or not an invariant-culture
        ' integer. Surrounding spaces and a leading sign are allowed.
        Return If(Integer.TryParse(Text_(From_, Name), NumberStyles.Integer, CultureInfo.InvariantCulture, Asked),
                  Asked, Otherwise)

    End Function

    Private Shared Function Number(From_ As XElement, Name As String, Otherwise As Double) As Double

        Dim Asked As Double
        ' The default is returned when the attribute is missing or not an invariant-culture
        ' number. The value is not limited here.
        Return If(Double.TryParse(Text_(From_, Name), NumberStyles.Float, CultureInfo.InvariantCulture, Asked),
                  Asked, Otherwise)

    End Function

    Private Shared Function Flag(From_ As XElement, Name As String) As Boolean

        ' Only "true", in any case, counts. "1" or "yes" read as False.
        Return String.Equals(Text_(From_, Name), "true", StringComparison.OrdinalIgnoreCase)

    End Function

#End Region

#Region "Writing the instructions"

    ''' <summary>The instructions as a file, for the layers as they are held in the project folder.</summary>
    Friend Shared Function Instructions(Layers As PictureLayers) As Byte()

        Dim Root As XElement
        ' The root read last is kept, so that what this version does not know is written back.
        If Layers.RootKept IsNot Nothing Then
            Root = New XElement(Layers.RootKept)
        Else
            Root = New XElement("PictureProject")
        End If
        ' Format is always written as Known, and the size is taken from Layers, whatever the kept
        ' root said.
        Root.SetAttributeValue("Format", Known.ToString(CultureInfo.InvariantCulture))
        Root.SetAttributeValue("Width", Layers.Width.ToString(CultureInfo.InvariantCulture))
        Root.SetAttributeValue("Height", Layers.Height.ToString(CultureInfo.InvariantCulture))
        Dim Container As XElement = Root.Element("Layers")
        If Container Is Nothing Then
            Container = New XElement("Layers")
            ' A new Layers element goes first among the root's children.
            Root.AddFirst(Container)
        End If
        ' The layers as they are now.
        Container.Elements("Layer").Remove()
        For Each Layer_ As PictureLayer In Layers.Layers
            Dim LayerElement As XElement = If(Layer_.Kept IsNot Nothing, New XElement(Layer_.Kept), New XElement("Layer"))
            LayerElement.SetAttributeValue("Id", Layer_.Id.ToString(CultureInfo.InvariantCulture))
            LayerElement.SetAttributeValue("Name", Layer_.Name)
            ' "R" writes the opacity so that it reads back as the same Double.
            LayerElement.SetAttributeValue("Opacity", Layer_.Opacity.ToString("R", CultureInfo.InvariantCulture))
            LayerElement.SetAttributeValue("Exclude", If(Layer_.Exclude, "true", "false"))
            LayerElement.SetAttributeValue("Include", If(Layer_.Include, "true", "false"))
            LayerElement.SetAttributeValue("File", FileOf(Layer_))
            Container.Add(LayerElement)
        Next
        Dim Document As New XDocument(New XDeclaration("1.0", "utf-8", Nothing), Root)
        Using Slab As New MemoryStream()
            ' The encoding has no byte order mark. The writer is disposed before ToArray so
            ' everything buffered reaches the stream, and ToArray still works on the closed
            ' MemoryStream.
            Using Writer As New StreamWriter(Slab, New System.Text.UTF8Encoding(False))
                Document.Save(Writer)
            End Using
            Return Slab.ToArray()
        End Using

    End Function

    Private Shared Function FileOf(One As PictureLayer) As String

        ' On reading, Token is the stored file name without ".png", so a layer that was read keeps
        ' its file name.
        Return One.Bits.Token & ".png"

    End Function

    ''' <summary>
    ''' Writes <paramref name="Layers"/> as the layered picture of <paramref name="FinishedFile"/>.
    ''' Returns "" if it is done, else why not.
    ''' </summary>
    Public Shared Function Write(Layers As PictureLayers, FinishedFile As String) As String

        Try
            Dim Folder As String = FolderFor(FinishedFile)
            If Folder = "" Then Return "The picture has no folder to keep layers in."
            Dim PictureFolder As String = Path.GetDirectoryName(FinishedFile)
            If String.IsNullOrEmpty(PictureFolder) OrElse Not Directory.Exists(PictureFolder) Then
                Return "The picture's folder is no longer where it was."
            End If
            Dim Yet As String = InstructionsIn(Folder)
            ' Instructions that cannot be read count as format 0 and are written over. A missing
            ' Format counts as 1.
            If File.Exists(Yet) AndAlso FormatOnDisk(Yet) > Known Then
                Return "The layers were written by a newer version of Desktop Minder and are not written over."
            End If
            Dim MadeFolder As Boolean = False
            If Not Directory.Exists(Folder) Then
                Directory.CreateDirectory(Folder)
                MadeFolder = True
            End If
            Try
                For Each Layer_ As PictureLayer In Layers.Layers
                    Dim LayerFile As String = FileOf(Layer_)
                    ' A layer already kept under its own file name is not encoded again.
                    If Layer_.Bits.StoredAs <> LayerFile OrElse Not File.Exists(Path.Combine(Folder, LayerFile)) Then
                        Dim Picture As Byte()
                        Using Slab As New MemoryStream()
                            Layer_.Picture.Save(Slab, Imaging.ImageFormat.Png)
                            Picture = Slab.ToArray()
                        End Using
                        Dim LayerPath As String = Path.Combine(Folder, LayerFile)
                        ' The picture is written in full under ".part" before SideFile.Swapped
                        ' touches the final name.
                        Dim LayerPart As String = LayerPath & ".part"
                        Dim Hindered As String = SideFile.Written(LayerPart, Picture)
                        If Hindered <> "" Then Return "A layer could not be written: " & Hindered
                        Hindered = SideFile.Swapped(LayerPart, LayerPath, "A layer")
                        If Hindered <> "" Then Return Hindered
                        ' StoredAs changes only after the swap succeeds, so a layer that failed is
                        ' written again next time.
                        Layer_.Bits.StoredAs = LayerFile
                    End If
                Next
                ' The instructions are written only after every layer is in place, so they never
                ' name a layer that is not yet there.
                Dim InstructionsPart As String = Yet & ".part"
                Dim Trouble As String = SideFile.Written(InstructionsPart, Instructions(Layers))
                If Trouble <> "" Then Return "The instructions could not be written: " & Trouble
                Trouble = SideFile.Swapped(InstructionsPart, Yet, "The instructions")
                If Trouble <> "" Then Return Trouble
            Catch ex As Exception
                ' Only a thrown failure reaches here. The returns above that give a reason leave a
                ' newly made folder as it is. The folder is removed only if no instructions came
                ' to be in it.
                If MadeFolder Then
                    Try
                        If Not File.Exists(Yet) Then Directory.Delete(Folder, True)
                    Catch ex2 As Exception
                        ' nothing more to do
                    End Try
                End If
                Throw
            End Try
            ' Tidying runs only once the instructions are in place. Its failures are swallowed and
            ' never change the result.
            Tidied(Folder, Layers)
            Return ""
        Catch ex As Exception
            Return "The layers could not be written: " & ex.Message
        End Try

    End Function

    Private Shared Function FormatOnDisk(Instructions_ As String) As Integer

        Try
            Dim Root As XElement = XDocument.Parse(File.ReadAllText(Instructions_, System.Text.Encoding.UTF8)).Root
            Return If(Root Is Nothing, 0, Whole(Root, "Format", 1))
        Catch ex As Exception
            Return 0
        End Try

    End Function

#End Region

#Region "Keeping the kept and the left"

    ''' <summary>The path of the instructions last accepted, in <paramref name="ProjectFolder"/>.</summary>
    Public Shared Function AcceptedCopy(ProjectFolder As String) As String

        Return ProjectFolders.AcceptedInstructionsPath(ProjectFolder)

    End Function

    ''' <summary>
    ''' Deletes the layer pictures in <paramref name="Folder"/> that neither <paramref name="Layers"/> nor the
    ''' instructions last accepted use.
    ''' </summary>
    ''' <param name="Folder">The folder of a project.</param>
    ''' <param name="Layers">The layers just written.</param>
    Friend Shared Sub Tidied(Folder As String, Layers As PictureLayers)

        Try
            Dim Keep As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each Layer_ As PictureLayer In Layers.Layers
                Keep.Add(FileOf(Layer_))
            Next
            ' A layer named by the instructions last accepted is kept too, so that they can still be read.
            Dim Accepted As String = AcceptedCopy(Folder)
            ' If the accepted copy cannot be parsed, the exception ends the tidying before
            ' anything is deleted.
            If File.Exists(Accepted) Then
                Dim Root As XElement = XDocument.Parse(File.ReadAllText(Accepted, System.Text.Encoding.UTF8)).Root
                If Root Is Nothing Then Return
                ' Descendants finds Layer elements at any depth, and a missing File attribute adds
                ' "", which matches no file.
                For Each Layer_ As XElement In Root.Descendants("Layer")
                    Keep.Add(Text_(Layer_, "File"))
                Next
            End If
            ' Only .png files at the top of the folder are looked at, and names are compared
            ' ignoring case. ".part" files are left alone.
            For Each Pixels_ As String In Directory.GetFiles(Folder, "*.png")
                If Not Keep.Contains(Path.GetFileName(Pixels_)) Then
                    Try
                        File.Delete(Pixels_)
                    Catch ex2 As Exception
                        ' nothing more to do
                    End Try
                End If
            Next
        Catch ex As Exception
            ' The layers can stay.
        End Try

    End Sub

#End Region

End Class
