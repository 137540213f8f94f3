Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Imports System.ComponentModel
''' <summary>
''' A drag or clipboard payload -- what moves between a source and a target on
''' drag, drop and paste. It carries Documents of two kinds: "Files" (anything
''' the file system sees as a file or folder) and "Butterflies" (software-owned
''' content such as text or pictures that has no file of its own and is never
''' written to a temp file; it travels as bytes).
''' </summary>
Public NotInheritable Class Handover

    Public ReadOnly Property Documents As IReadOnlyList(Of Document_Base)
    Public ReadOnly Property Leaving As String
    Public ReadOnly Property Again As Action
    Public ReadOnly Property Cut As Boolean

    Private Sub New(Carried As IReadOnlyList(Of Document_Base), FromFolder As String, Redraw As Action, WasCut As Boolean)
        _Documents = Carried
        ' Leaving is never Nothing, so callers can compare it to "" directly.
        _Leaving = If(FromFolder, "")
        _Again = Redraw
        _Cut = WasCut
    End Sub

    ' Files: the paths of what is aboard as a file or folder.
    ' Excludes Butterflies
    Public Function Files() As List(Of String)
        Return Documents.Where(Function(D As Document_Base) Not D.IsButterfly).Select(Function(D As Document_Base) D.Item.ItemPath).ToList
    End Function

    ' Butterflies: what is aboard as software content with no file of its own.
    Public Function Butterflies() As List(Of Document_Base)
        Return Documents.Where(Function(D As Document_Base) D.IsButterfly).ToList
    End Function

    ' The first Aboard file (only) that passes Test.
    Public Function FirstFile(Test As Func(Of String, Boolean)) As String
        ' Returns "" rather than Nothing when no file passes Test.
        Return If(Files().FirstOrDefault(Function(P As String) Test(P)), "")
    End Function

    ' The first carried picture document, if any.
    Public Function FirstPicture() As Document_Image
        Return Documents.OfType(Of Document_Image)().FirstOrDefault()
    End Function

    ' Has Files: anything aboard that is not a Butterfly.
    Public ReadOnly Property HasFiles As Boolean
        Get
            Return Documents.Any(Function(D As Document_Base) Not D.IsButterfly)
        End Get
    End Property

    ' Do the carried documents include Butterflies?
    Public ReadOnly Property HasButterflies As Boolean
        Get
            Return Documents.Any(Function(D As Document_Base) D.IsButterfly)
        End Get
    End Property

    ' What the Load could express in general, narrowed by Limit.
    Public ReadOnly Property Allowed As DragDropEffects
        Get
            Dim Outcome As DragDropEffects = 0
            If HasFiles Then Outcome = Outcome Or DragDropEffects.Move Or DragDropEffects.Copy Or DragDropEffects.Link
            ' A mix of Files and Butterflies keeps Move and Link. A Butterflies-only Load offers
            ' just Copy.
            If HasButterflies Then Outcome = Outcome Or DragDropEffects.Copy   ' Butterflies can only be copied
            ' For example, Butterflies only with Limit = Move gives Copy And Move = 0, so nothing
            ' is allowed.
            Return Outcome And Limit
        End Get
    End Property

    ' The effects currently left open -- the pick narrows it down; initially everything.
    Public Property Limit As DragDropEffects = DragDropEffects.Link Or DragDropEffects.Move Or DragDropEffects.Copy

    ' A handover that carries plain paths. Each Path is folded into its proper
    ' Document form; a path that is neither a file nor a folder right now is
    ' left out. Leaving names the folder the material comes from ("" when
    ' unknown); Again is the redraw the source asks for.
    Public Shared Function OfFiles(Paths As IEnumerable(Of String), Leaving As String, Again As Action) As Handover
        Dim Carried As New List(Of Document_Base)
        ' A Paths of Nothing is treated as empty, which gives a Handover with no Documents.
        For Each PathValue As String In If(Paths, Array.Empty(Of String)())
            If String.IsNullOrWhiteSpace(PathValue) Then Continue For
            Dim Holding As FileItem
            Dim Archiving As Document_Base
            Try
                If IO.Directory.Exists(PathValue) Then
                    Holding = New FileItem(New IO.DirectoryInfo(PathValue))
                ElseIf IO.File.Exists(PathValue) Then
                    Holding = New FileItem(New IO.FileInfo(PathValue))
                Else
                    Continue For
                End If
            Catch E As Exception
                ' A path that makes the file-system checks throw is skipped like a missing one, so
                ' one bad path cannot sink the rest.
                Continue For
            End Try
            Archiving = Document_Type_Registry.CreateFor(Holding)
            ' Every existing path is carried, even when no registered type claims it.
            If Archiving Is Nothing Then Archiving = New Document_Unknown
            Archiving.Stands(Holding)
            Carried.Add(Archiving)
        Next
        ' OfFiles is never cut; FromClipboard builds a new Handover to set that flag.
        Return New Handover(Carried, Leaving, Again, False)
    End Function

    ' A handover that carries Butterflies -- software content with no file dimension.
    Public Shared Function [Of](ParamArray Butterflies() As Document_Base) As Handover
        ' Nothing entries are dropped, so [Of]() or [Of](Nothing) yields an empty Handover.
        Return New Handover(Butterflies.Where(Function(B As Document_Base) B IsNot Nothing).ToList, "", Nothing, False)
    End Function

    Public Function Said() As DataObject
        Dim Outgoing As New DataObject
        ' The object itself rides along, so From hands back this same Handover, with its Cut,
        ' Leaving and Again, when it comes back.
        Outgoing.SetData(GetType(Handover), Me)

        ' Files: the FileDropList for OS consumers. Butterflies are never
        ' exposed as files -- they ride only as the formats in the section below.
        Dim SystemFiles As New System.Collections.Specialized.StringCollection
        For Each FilePath As String In Files()
            SystemFiles.Add(FilePath)
        Next
        ' A FileDropList is set only when real files are aboard, so a Butterflies-only Load offers
        ' no file format.
        If SystemFiles.Count > 0 Then
            ' Set as the array of paths SetFileDropList stores on Windows (Mono's keeps the collection,
            ' which readers of FileDrop do not take).
            Outgoing.SetData(DataFormats.FileDrop, SystemFiles.Cast(Of String).ToArray())
        End If
        ' Files that are not cut also carry their contents.
        If Not Cut AndAlso SystemFiles.Count > 0 Then ItemMenu.AddContents(Outgoing, Files(), 6291456L)

        ' Butterflies: every carried Butterfly writes its own formats into the handover.
        For Each ButterflyDocument As Document_Base In Butterflies()
            ButterflyDocument.Formats(Outgoing)
        Next

        ' The hidden transfer format -- the token that lets a drop of our own
        ' re-create the Butterfly without going through a file. Only the first
        ' Butterfly is carried this way.
        Dim FirstButterfly As Document_Base = Butterflies().FirstOrDefault(Function(B As Document_Base) B.IsButterfly)
        If FirstButterfly IsNot Nothing Then
            Try
                ' If Snapshot or serialising fails, only the token is lost. The formats each
                ' Butterfly already wrote stay in Outgoing.
                Outgoing.SetData(ButterflyFormat, System.Text.Json.JsonSerializer.SerializeToUtf8Bytes(
                    New Dictionary(Of String, String) From {
                        {"Name", FirstButterfly.ButterflyName},
                        {"Origin", FirstButterfly.Origin},
                        {"Data", Convert.ToBase64String(FirstButterfly.Snapshot())}}))
            Catch Ex As Exception
                ' A Butterfly that will not give its bytes rides without the token.
            End Try
        End If
        Return Outgoing
    End Function

    ' The name of the hidden transfer format.
    Public Const ButterflyFormat As String = "DesktopMinder.Butterfly"

    ' Re-creates the Butterfly carried in the hidden transfer format, if any.
    Private Shared Function ButterflyIn(Data As IDataObject) As Document_Base
        ' Returns Nothing when the format is absent or not a byte array. Bad JSON or a missing
        ' property throws, and the callers catch that.
        If Not Data.GetDataPresent(ButterflyFormat) Then Return Nothing
        Dim Raw As Byte() = TryCast(Data.GetData(ButterflyFormat), Byte())
        If Raw Is Nothing Then Return Nothing
        Using Envelope As System.Text.Json.JsonDocument = System.Text.Json.JsonDocument.Parse(Raw)
            Dim Root As System.Text.Json.JsonElement = Envelope.RootElement
            Return DesktopMinder.Butterflies.Revive(New DesktopMinder.Butterflies.Note() With {
                .Name = Root.GetProperty("Name").GetString(),
                .Origin = Root.GetProperty("Origin").GetString(),
                .Bytes = Convert.FromBase64String(Root.GetProperty("Data").GetString())})
        End Using
    End Function

    ' What is in the clipboard as a single Butterfly.
    Public Shared Function ButterflyFromClipboard() As Document_Base
        Try
            ' Any clipboard failure ends in Nothing rather than an exception.
            Dim Data As IDataObject = Clipboard.GetDataObject()
            If Data Is Nothing Then Return Nothing
            Try
                Dim Simple As Document_Base = ButterflyIn(Data)
                If Simple IsNot Nothing Then Return Simple
            Catch
            End Try
            ' A carried picture becomes a picture document.
            Try
                ' Live is True here, so the clipboard's own image is also tried.
                Dim Frozen As Bitmap = PictureIn(Data, True)
                If Frozen IsNot Nothing Then Return Document_Image.Carrying(Frozen)
            Catch
            End Try
            ' Text becomes a text document.
            If Data.GetDataPresent(DataFormats.UnicodeText) OrElse Data.GetDataPresent(DataFormats.Text) Then
                Dim Carrying As String = TryCast(Data.GetData(DataFormats.UnicodeText), String)
                If Carrying Is Nothing Then Carrying = TryCast(Data.GetData(DataFormats.Text), String)
                ' Unlike From, whitespace-only text is kept here, and text is never turned into
                ' file paths.
                If Not String.IsNullOrEmpty(Carrying) Then Return Document_Text_Simple.Carrying(Carrying)
            End If
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The checks run from most to least faithful: own Handover, token, files, text, then picture.
    ''' Each sits in its own Try, so a failing format falls through to the next. Data that holds
    ''' both text and a picture becomes text.
    ''' </summary>
    Public Shared Function From(Data As IDataObject, Optional Live As Boolean = False) As Handover
        If Data Is Nothing Then Return Nothing

        ' A Handover of our own, carried as it is.
        Try
            If Data.GetDataPresent(GetType(Handover)) Then
                Dim Starting As Handover = TryCast(Data.GetData(GetType(Handover)), Handover)
                If Starting IsNot Nothing Then Return Starting
            End If
        Catch
        End Try
        ' The hidden transfer format -- one Butterfly re-created.
        Try
            Dim Simple As Document_Base = ButterflyIn(Data)
            If Simple IsNot Nothing Then Return [Of](Simple)
        Catch
        End Try
        ' Dropped files and folders.
        Try
            If Data.GetDataPresent(DataFormats.FileDrop) Then
                Dim Paths As String() = TryCast(Data.GetData(DataFormats.FileDrop), String())
                If Paths IsNot Nothing AndAlso Paths.Length > 0 Then
                    Dim Printing As Handover = OfFiles(Paths, Origin(Paths), Nothing)
                    ' When none of the dropped paths exists now, the text and picture formats
                    ' still get their turn.
                    If Printing.Documents.Count > 0 Then Return Printing
                End If
            End If
        Catch
        End Try
        Try
            ' Text, carried as unicode or plain text.
            If Data.GetDataPresent(DataFormats.UnicodeText) OrElse Data.GetDataPresent(DataFormats.Text) Then
                Dim Carrying As String = TryCast(Data.GetData(DataFormats.UnicodeText), String)
                If Carrying Is Nothing Then Carrying = TryCast(Data.GetData(DataFormats.Text), String)
                If Not String.IsNullOrWhiteSpace(Carrying) Then
                    ' A text that reads genuine paths is carried as those files.
                    Dim PathsFound As List(Of String) = ItemMenu.PathsIn(Carrying)
                    If PathsFound.Count > 0 Then
                        ' Text that reads as paths becomes those files. A path that does not exist
                        ' is left out by OfFiles, so this Handover may be empty.
                        Return OfFiles(PathsFound, Origin(PathsFound), Nothing)
                    Else
                        Return [Of](Document_Text_Simple.Carrying(Carrying))
                    End If
                End If
            End If
        Catch
        End Try
        Try
            ' A picture, carried as a Butterfly.
            Dim CapturingPicture As Bitmap = PictureIn(Data, Live)
            If CapturingPicture IsNot Nothing Then Return [Of](Document_Image.Carrying(CapturingPicture))
        Catch
        End Try

        Return Nothing
    End Function

    Public Shared Function FromClipboard() As Handover
        ' The clipboard content, with live images, marked as cut when it was cut.
        Try
            Dim Clipping As Handover = From(Clipboard.GetDataObject(), True)
            If Clipping Is Nothing Then Return Nothing
            ' A new Handover is built because Cut is read-only. Limit starts again at all three
            ' effects.
            Return New Handover(Clipping.Documents, Clipping.Leaving, Clipping.Again, ItemMenu.WasCut())
        Catch
            Return Nothing
        End Try
    End Function

    ' Copies the bitmap out of the given Data before returning so Data may
    ' die independently after the take.
    Private Shared Function PictureIn(Data As IDataObject, Optional Live As Boolean = False) As Bitmap
        Try
            ' The order is PNG, then the Bitmap format, then (when Live) the clipboard image.
            If Data.GetDataPresent("PNG") Then
                Dim PNG As IO.Stream = TryCast(Data.GetData("PNG"), IO.Stream)
                If PNG IsNot Nothing Then
                    ' Rewinds the stream so one read earlier still decodes from its start.
                    PNG.Position = 0
                    Using Made As New Bitmap(PNG)
                        ' A Bitmap built from a stream needs that stream kept open, so the copy is
                        ' what leaves the Using.
                        Return New Bitmap(Made)
                    End Using
                End If
            End If
        Catch
        End Try
        Try
            If Data.GetDataPresent(DataFormats.Bitmap) Then
                Dim Pictured As Image = TryCast(Data.GetData(DataFormats.Bitmap), Image)
                If Pictured IsNot Nothing Then Return New Bitmap(Pictured)
            End If
        Catch
        End Try
        Try
            ' Live: the image the clipboard itself holds.
            If Live AndAlso Clipboard.ContainsImage() Then
                Using Clipped As Image = Clipboard.GetImage()
                    If Clipped IsNot Nothing Then Return New Bitmap(Clipped)
                End Using
            End If
        Catch
        End Try
        Return Nothing
    End Function

    ' The folder all the given paths share, or "" when they do not share one.
    Private Shared Function Origin(Paths As IEnumerable(Of String)) As String
        ' For example, C:\A\x.txt and C:\A\y.txt give C:\A. Adding C:\B\z.txt gives "". A root
        ' such as C:\ has no folder, so it gives "". An empty Paths also gives "".
        Dim Common As String = ""
        For Each PathValue As String In Paths
            Dim Folder As String
            Try
                Folder = IO.Path.GetDirectoryName(PathValue)
            Catch
                Return ""
            End Try
            If String.IsNullOrWhiteSpace(Folder) Then Return ""
            If Common = "" Then
                Common = Folder
            ElseIf PaneDrag.Settles(Common) <> PaneDrag.Settles(Folder) Then
                Return ""
            End If
        Next
        Return Common
    End Function

#Region "Taking, giving and receiving a Handover"

    ''' <summary>
    ''' The TickCount64 of the last drag start; 0 until a drag has begun.
    ''' </summary>
    Public Shared Property Began As Long = 0

    ''' <summary>
    ''' Starts a drag of the Load from Source, narrowed to Limit.
    ''' </summary>
    Public Shared Sub Begin(Source As Control, Load As Handover, Optional Limit As DragDropEffects = DragDropEffects.Link Or DragDropEffects.Move Or DragDropEffects.Copy)
        If Source Is Nothing OrElse Load Is Nothing OrElse Load.Documents.Count = 0 Then Return
        ' This narrows the Load itself, so later reads of Allowed see the same Limit.
        Load.Limit = Limit
        ' For example, Butterflies under Limit = Move leave 0, and no drag starts.
        If Load.Allowed = 0 Then Return   ' nothing left that may be done

        Began = FenreVel.Net48.TickCount64
        Dim Carried As String = ""
        Try
            ' A cut Load carries no words, and a WordsOf failure leaves "".
            If Not Load.Cut Then Carried = ItemMenu.WordsOf(Load.Files())
        Catch
        End Try
        CarriedWords = Carried
        LastCarriedWords = Carried
        ' Listeners hear before DoDragDrop, because that call does not return until the drag is
        ' over.
        Tell()
        Try
            Source.DoDragDrop(Load.Said(), Load.Allowed)
        Finally
            CarriedWords = ""
            Tell()
        End Try
    End Sub

    ''' <summary>
    ''' CarriedWords are the words for the files being dragged, "" when no drag is on.
    ''' LastCarriedWords keep the words of the last drag.
    ''' </summary>
    Public Shared Property CarriedWords As String = ""
    Public Shared Property LastCarriedWords As String = ""

    ''' <summary>
    ''' Raised when a drag starts and when it ends.
    ''' </summary>
    Public Shared Event Carrying As EventHandler

    Private Shared Sub Tell()
        ' A failing handler cannot break the drag. Sender is Nothing because the event is Shared.
        Try : RaiseEvent Carrying(Nothing, EventArgs.Empty) : Catch : End Try
    End Sub

#End Region

End Class
