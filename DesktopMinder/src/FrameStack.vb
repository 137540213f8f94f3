Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>The whole picture at one instant of a project's timeline: the
'''    backdrop settled, then each layer's active frame painted in stacking
'''    order, every layer scaled by the same factor that fits the project's
'''    area to the picture.</summary>
Public NotInheritable Class FrameStack

    ''' <summary>The picture at one frame. Nothing only if something genuinely
    '''    cannot be made; a single film that is missing, still in the cloud, or has
    '''    yielded no frame is simply left out and named in the lists, the whole
    '''    never failing because of one.</summary>
    Public NotInheritable Class Outcome
        Public Property Picture As Bitmap
        Public ReadOnly Property Missing As New List(Of String)
        Public ReadOnly Property InTheCloud As New List(Of String)
        Public Property NoFfmpeg As Boolean
    End Class

    ''' <summary>One layer's painted picture and the part of the whole it covers.</summary>
    Private NotInheritable Class Layered
        Public Picture As Bitmap
        Public Area As Rectangle
    End Class

    ''' <summary>The picture at frame N.</summary>
    Public Shared Async Function StackAsync(ByVal Project As VideoProject,
                                            ByVal PathOf As Func(Of VideoAsset, String),
                                            ByVal N As Long, ByVal Size As Size,
                                            ByVal Fetcher As FrameFetcher,
                                            ByVal Cancel As Threading.CancellationToken) As Task(Of Outcome)
        Dim Made As New Outcome
        ' Both sides are held at 2 or more, so the Bitmap is never built with a zero or negative
        ' size.
        Size = New Size(Math.Max(2, Size.Width), Math.Max(2, Size.Height))
        Dim Picture As New Bitmap(Size.Width, Size.Height, PixelFormat.Format32bppArgb)
        Try
            Using G As Graphics = Graphics.FromImage(Picture)
                ' Alpha is forced to 255, so the backdrop is opaque whatever alpha
                ' Project.Background carries.
                G.Clear(Color.FromArgb(255, Project.Background))
            End Using

            If Not FrameFetcher.Ready Then

                ' The backdrop still shows; the frames come from ffmpeg, which
                ' is not ready yet. Set the notice and leave the rest alone.

                Made.NoFfmpeg = Project.Layers.Any(Function(One) Project.Takes(One) AndAlso
                                                       One.Moments.Any(Function(M) M.Picture))
                ' The notice is raised only when some layer the project takes has a moment with a
                ' picture; otherwise the plain backdrop is the expected picture.
                Made.Picture = Picture
                Return Made
            End If

            Dim Shown = Planner.Showing(Project, N, Nothing)
            ' One factor serves both axes so the project keeps its shape; e.g. a 960x540 picture
            ' of a 1920x1080 project gives 0.5.
            Dim Scale_ = Math.Min(Size.Width / Project.Width, Size.Height / Project.Height)
            Dim Works As New List(Of Task(Of Layered))
            For Each One In Shown

                ' Each layer is drawn by a task of its own.

                Works.Add(LayerAsync(Project, PathOf, One, N, Scale_, Fetcher, Cancel, Made))
            Next
            ' WhenAll keeps the order of Works, so Layers(C) belongs to the C-th shown layer.
            Dim Layers = Await Task.WhenAll(Works).ConfigureAwait(False)
            If Cancel.IsCancellationRequested Then
                For Each One In Layers
                    One.Picture?.Dispose()
                Next
                Picture.Dispose()
                ' A cancelled run yields a fresh Outcome with no picture and empty lists.
                Return New Outcome
            End If

            ' The layer pictures go down last first, each drawn onto the area
            ' it takes and nowhere else; a layer that drew nothing is passed
            ' over. A picture already of its area's size is copied pixel for
            ' pixel, any other is resampled.

            Using G As Graphics = Graphics.FromImage(Picture)
                G.InterpolationMode = InterpolationMode.HighQualityBicubic
                G.PixelOffsetMode = PixelOffsetMode.Half
                ' Walking backwards paints the last shown layer first, leaving index 0 on top.
                For C = Layers.Length - 1 To 0 Step -1
                    Dim One As Layered = Layers(C)
                    If One.Picture IsNot Nothing Then
                        ' Edges are scaled one by one rather than width and height, so two areas
                        ' sharing an edge land on the same pixel; e.g. Left 100 and Right 303 at
                        ' 0.25 give X 25, Right 76, width 51.
                        Dim X As Integer = CInt(One.Area.Left * Scale_)
                        Dim Y As Integer = CInt(One.Area.Top * Scale_)
                        Dim Right As Integer = CInt(One.Area.Right * Scale_)
                        Dim Bottom As Integer = CInt(One.Area.Bottom * Scale_)
                        ' A width or height of at least 1 keeps a very small area drawn.
                        Dim Rect As New Rectangle(X, Y,
                                                  Math.Max(1, Right - X),
                                                  Math.Max(1, Bottom - Y))
                        G.InterpolationMode =
                            If(One.Picture.Size = Rect.Size,
                               InterpolationMode.NearestNeighbor,
                               InterpolationMode.HighQualityBicubic)
                        G.DrawImage(One.Picture, Rect, 0, 0,
                                    One.Picture.Width, One.Picture.Height, GraphicsUnit.Pixel)
                    End If
                Next
            End Using

            ' Each layer picture is disposed here once drawn into the whole.
            For Each One In Layers
                One.Picture?.Dispose()
            Next

            Made.Picture = Picture
            Return Made
        Catch Ex As Exception
            ' Any failure here gives no picture, but the Missing and InTheCloud names gathered so
            ' far are kept.
            Picture.Dispose()
            Made.Picture = Nothing
            Return Made
        End Try
    End Function

    ''' <summary>The one layer's picture as of the moment given to it of the 
    ''' timeline occupying the spot given to it. </summary>
    Private Shared Async Function LayerAsync(ByVal Project As VideoProject,
                                             ByVal PathOf As Func(Of VideoAsset, String),
                                             ByVal One As Planner.Shown, ByVal N As Long,
                                             ByVal Scale_ As Double,
                                             ByVal Fetcher As FrameFetcher,
                                             ByVal Cancel As Threading.CancellationToken,
                                             ByVal Made As Outcome) As Task(Of Layered)
        ' A Layered with an area but no picture is the "drew nothing" result the caller passes
        ' over.
        Dim Layer As New Layered With {.Area = One.Area}
        Try
            Dim Film = Project.AssetById(One.Moment.Asset)
            If Film Is Nothing Then Return Layer
            Dim Path = PathOf(Film)
            ' Several layers may use one film; its name is listed once.
            If Path = "" OrElse Not File.Exists(Path) Then
                ' The lists belong to the shared Outcome, so every change to them is made under
                ' its lock.
                SyncLock Made.Missing
                    If Not Made.Missing.Contains(Film.Name) Then Made.Missing.Add(Film.Name)
                End SyncLock
                Return Layer
            End If
            ' A cloud placeholder passes File.Exists, so this check has to come after it; reading
            ' such a file would start a download.
            If IsCloudOnly(Path) Then
                SyncLock Made.InTheCloud
                    If Not Made.InTheCloud.Contains(Film.Name) Then Made.InTheCloud.Add(Film.Name)
                End SyncLock
                Return Layer
            End If

            Dim Section = One.Moment, Stretch = Planner.StretchOf(Project, Section)
            Dim Moments = Planner.SplitInstant(Section, Stretch, Project.Rate, N)

            ' Each layer is fetched at the size its area takes on the picture.

            Dim Box As New Size(Math.Max(16, CInt(One.Area.Width * Scale_)),
                                Math.Max(16, CInt(One.Area.Height * Scale_)))
            Dim Fetched As FrameStretch = Await Fetcher.FetchAsync(Path, Moments, Box, Cancel,
                                                                 ProcessPriorityClass.Normal).ConfigureAwait(False)

            If Fetched Is Nothing OrElse Cancel.IsCancellationRequested Then Return Layer
            Dim Ticks As New List(Of Instant)
            For C As Integer = 0 To Fetched.Count - 1
                Ticks.Add(Fetched.TimeOf(C))
            Next
            ' A negative index means none of the fetched frames belongs at N.
            Dim At As Integer = Planner.FrameShown(Section, Stretch, Project.Rate, N, Ticks)
            If At < 0 Then Return Layer
            Return New Layered With {.Picture = Fetcher.CopyOf(Fetched, At),
                                     .Area = One.Area}
        Catch
            Return Layer
        End Try
    End Function

    ''' <summary>Whether the path given to it describes a file that Windows still 
    ''' keeps in the cloud rather than as a downloaded local file; false if the
    ''' attributes cannot be read.</summary>
    Public Shared Function IsCloudOnly(ByVal FullPath As String) As Boolean
        Try
            ' Any one of the three bits is enough to count the file as cloud-only.
            Return (File.GetAttributes(FullPath) And
                    CType(Offline Or RecallOnOpen Or RecallOnDataAccess, FileAttributes)) <> 0
        Catch ex As Exception
            ' Unreadable attributes count as local, so the frame fetch is still tried.
            Return False
        End Try
    End Function

    ''' <summary>The box bounded by Space becomes the size which keeps with 
    ''' the shape (aspect) of Project's world box.</summary>
    Public Shared Function FittedSize(ByVal Project As VideoProject,
                                      ByVal Space As Size) As Size
        ' Too small a space or an empty project gives 2x2, which also avoids dividing by zero.
        If Space.Width < 2 OrElse Space.Height < 2 OrElse
           Project.Width < 1 OrElse Project.Height < 1 Then Return New Size(2, 2)
        ' E.g. an 800x600 space and a 1920x1080 project give 800/1920, hence 800x450; Floor keeps
        ' the result within Space.
        Dim Scale_ = Math.Min(Space.Width / Project.Width, Space.Height / Project.Height)
        Return New Size(Math.Max(2, CInt(Math.Floor(Project.Width * Scale_))),
                        Math.Max(2, CInt(Math.Floor(Project.Height * Scale_))))
    End Function

    Private Const RecallOnDataAccess = &H400000
    Private Const RecallOnOpen = &H40000
    Private Const Offline = &H1000

    ''' <summary>
    ''' Only shared members; no instance is made.
    ''' </summary>
    Private Sub New()
    End Sub
End Class
