Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports DesktopMinder
Imports FenreVel
Imports Xunit

''' <summary>
''' The video editor: + New Video makes a project, a film dropped on its layer becomes a
''' moment, the moment's own commands split and delete it, its edge is trimmed, and Accept Changes
''' renders the film, whose length ffprobe tells.
''' </summary>
<Collection("Desktop Minder")>
Public Class VideoEditTests

    ''' <summary>The length of a film in seconds, as ffprobe reads it.</summary>
    Private Shared Function SecondsOf(Film As String) As Double
        ' -show_entries with csv=p=0 makes ffprobe print the duration alone, without its key, on
        ' standard output, which is redirected for reading.
        Dim Run As New Diagnostics.ProcessStartInfo("ffprobe", $"-v error -show_entries format=duration -of csv=p=0 ""{Film}""") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Using Probing = Diagnostics.Process.Start(Run)
            ' Trim removes the line end. The invariant culture reads the decimal point the same on
            ' every machine locale.
            Return Double.Parse(Probing.StandardOutput.ReadToEnd().Trim(), Globalization.CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>Does the command of a moment's menu.</summary>
    Private Shared Sub Command(Document As Document_Video, MomentId As String, Caption As String)
        ' A Thing_Moment built for the moment's id gives the commands of its menu, and the caption
        ' picks one. Call is needed because the statement begins with New.
        Call New Thing_Moment(Document, MomentId).Commands.Document_Commands.Named(Caption).Action.Invoke()
    End Sub

    ''' <summary>
    ''' Drops a six-second film on a new video project, splits, joins, deletes, closes a gap and
    ''' trims, then renders and measures the result.
    ''' </summary>
    <Fact>
    Public Sub DroppedFilmIsSplitTrimmedAndAccepted()
        Using Bench As New Workbench, Shown As New Form With {.Width = 1000, .Height = 700}
            Dim Footage = Bench.Within("Footage", "take.mp4")
            FilmTests.Film(Footage, 6)
            ' Renders go under the bench folder, and Workbench.Dispose puts WorkRoot back.
            RenderQueue.WorkRoot = Bench.Within("Renders")
            ' The blank captioned Video is taken from the registry, and its Make writes an empty
            ' project at the given path.
            Dim Blank = Document_Type_Registry.Blanks().Single(Function(B) B.Caption = "Video")
            Dim Project = Bench.Within("Cut" & Blank.Extension)
            Blank.Make.Invoke(Project)

            Dim Host As New Document_Host With {.Dock = DockStyle.Fill, .Visible = True}
            Shown.Controls.Add(Host) : Shown.Show()
            Assert.True(Workbench.Awaited(Host.OpenDocument(New FileItem(Project))))
            Dim Document = DirectCast(Host.CurrentDocument, Document_Video)
            Host.UseMode(DocumentMode.Edit)
            ' ContinueWith gives a task that completes however EditReady ends, so Awaited only
            ' waits and never rethrows a fault of EditReady.
            Workbench.Awaited(Document.EditReady.ContinueWith(Function(T) True))

            ' The film is dropped where the user lets go of it: on the first layer's lane.
            Dim Surface = Document.Editor.Surface, Area = Surface.Area
            ' This scans down the middle column for the first row over layer 0, then moves 5
            ' pixels further down into that lane.
            Dim Lane = Enumerable.Range(0, Area.Height).First(Function(Y) Surface.LayerAt(New Point(Area.Width \ 2, Y)) = 0) + 5
            ' The aim is 2 pixels right of the first column on that lane that is over layer 0 and
            ' maps to a frame of 0 or more.
            Dim Aim As New Point(Enumerable.Range(0, Area.Width).First(Function(X) Surface.LayerAt(New Point(X, Lane)) = 0 AndAlso Surface.FrameAtX(X) >= 0) + 2, Lane)
            Dim Under As Control = Area
            ' The drop goes to the innermost control under the aim, as a real drop would.
            ' GetChildAtPoint is repeated through screen coordinates until no child is found.
            Do
                Dim Inner = Under.GetChildAtPoint(Under.PointToClient(Area.PointToScreen(Aim)))
                If Inner Is Nothing Then Exit Do
                Under = Inner
            Loop
            Dim Carried As New DataObject(DataFormats.FileDrop, {Footage})
            ' DragEventArgs take screen coordinates, so the aim is converted from the area's
            ' client coordinates.
            Dim Screened = Area.PointToScreen(Aim)
            ' OnDragDrop is protected, so reflection calls it on that control as if the user had
            ' dropped the file there. The key state is 0, every effect is allowed, and Link is the
            ' chosen effect.
            GetType(Control).GetMethod("OnDragDrop", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Under,
                {New DragEventArgs(Carried, 0, Screened.X, Screened.Y, DragDropEffects.All, DragDropEffects.Link)})
            ' DropTaken must be set before it is awaited, and the result expected is an empty
            ' string.
            Assert.NotNull(Document.DropTaken)
            Assert.Equal("", Workbench.Awaited(Document.DropTaken, 120))
            ' The function reads the layer's moments again on each call, so each count reflects
            ' every edit so far.
            Dim Moments = Function() Document.Video.Layers(0).Moments
            Assert.Single(Moments())

            Dim Rate = Document.Video.Rate.Seconds, Begins = Moments()(0).Start.Seconds
            ' At gives the frame for a time after the moment's start. With Begins 0 and a Rate of
            ' 25, At(3.5) = CLng(87.5), which rounds to the even 88.
            Dim At = Function(Seconds As Double) CLng((Begins + Seconds) * Rate)
            Document.Editor.Playhead = At(4)
            Command(Document, Moments()(0).Id, "Split Here")
            Assert.Equal(2, Moments().Count)
            Command(Document, Moments()(1).Id, "Join with Previous")
            ' The join is checked with a pump, as the count may settle after the command returns.
            Assert.True(Workbench.Pumped(Function() Moments().Count = 1))
            ' Splitting the last moment at 2 and then at 4 leaves three moments: 0–2, 2–4 and 4–6
            ' seconds after Begins.
            For Each Place In {2, 4}
                Document.Editor.Playhead = At(Place)
                Command(Document, Moments().Last().Id, "Split Here")
            Next
            Command(Document, Moments()(1).Id, "Delete")
            ' After the middle moment is deleted, the gap on layer 0 that covers the 3-second
            ' frame is found.
            Dim Gap = MomentVerbs.GapAt(Document.Video, 0, True, At(3))
            ' Close Up pulls the last moment back, so it starts at 2 seconds.
            Call New Thing_Gap(Document, Gap).Commands.Document_Commands.Named("Close Up").Action.Invoke()
            Assert.Equal(At(2), CLng(Moments()(1).Start.Seconds * Rate))
            ' This moves an edge of the second moment to 3.5 seconds. The length Begins + 3.5
            ' checked at the end follows from it, as 0–2 plus 2–3.5.
            Assert.Equal("", Document.Perform(MomentVerbs.Trimmed(Document.Video, Moments()(1).Id, True, At(3.5), AddressOf Document.Session.SpanOf)))

            ' Publishing.Choose now always answers Keep, so no question is asked.
            ' Workbench.Dispose puts the old function back.
            Publishing.Choose = Function(Owner, Words, Binless) Publishing.FolderFate.Keep
            Dim Chosen As New Menu_Selection({Project}, Shown)
            Document.Commands.Document_Commands.Named("Bring Up to Date").Does_With.Invoke(Chosen)
            ' Bring Up to Date queues the render, and the test waits up to 180 seconds for the
            ' queue to call the project current.
            Assert.True(Workbench.Pumped(Function() RenderQueue.IsCurrent(Project), 180))
            Document.Commands.Document_Commands.Named("Accept Changes?").Does_With.Invoke(Chosen)
            Dim Film = ProjectFolders.FileOf(Project)
            ' The published film must exist and publishing must have ended, so the file measured
            ' is complete.
            Assert.True(Workbench.Pumped(Function() File.Exists(Film) AndAlso Not RenderQueue.IsPublishing(Project), 180))
            ' The last argument compares the ffprobe length to one decimal place.
            Assert.Equal(Begins + 3.5, SecondsOf(Film), 1)
        End Using
    End Sub

End Class
