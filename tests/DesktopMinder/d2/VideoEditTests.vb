Imports System.IO
Imports System.Windows.Forms
Imports DesktopMinder
Imports FenreVel
Imports Xunit

''' <summary>
''' J40, the video editor: + New Video makes a project, a film dropped on its layer becomes a
''' moment, the moment's own commands split and delete it, its edge is trimmed, and Accept Changes
''' renders the film, whose length ffprobe tells.
''' </summary>
<Collection("Desktop Minder")>
Public Class VideoEditTests

    ''' <summary>The length of a film in seconds, as ffprobe reads it.</summary>
    Private Shared Function SecondsOf(Film As String) As Double
        Dim Run As New Diagnostics.ProcessStartInfo("ffprobe", $"-v error -show_entries format=duration -of csv=p=0 ""{Film}""") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Using Probing = Diagnostics.Process.Start(Run)
            Return Double.Parse(Probing.StandardOutput.ReadToEnd().Trim(), Globalization.CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>Does the command of a moment's menu.</summary>
    Private Shared Sub Command(Document As Document_Video, MomentId As String, Caption As String)
        Call New Thing_Moment(Document, MomentId).Commands.Document_Commands.Named(Caption).Action.Invoke()
    End Sub

    <Fact>
    Public Sub DroppedFilmIsSplitTrimmedAndAccepted()
        Using Bench As New Workbench, Shown As New Form With {.Width = 1000, .Height = 700}
            Dim Footage = Bench.Within("Footage", "take.mp4")
            FilmTests.Film(Footage, 6)
            RenderQueue.WorkRoot = Bench.Within("Renders")
            Dim Blank = Document_Type_Registry.Blanks().Single(Function(B) B.Caption = "Video")
            Dim Project = Bench.Within("Cut" & Blank.Extension)
            Blank.Make.Invoke(Project)

            Dim Document = DirectCast(Document_Type_Registry.CreateFor(New FileItem(Project)), Document_Video)
            Shown.Controls.Add(Document.Display) : Shown.Show()
            Assert.True(Workbench.Awaited(Document.Open(New FileItem(Project))))
            Document.ApplyMode(DocumentMode.Edit)
            Workbench.Awaited(Document.EditReady.ContinueWith(Function(T) True))
            Assert.Equal("", Workbench.Awaited(Document.DropFiles({Footage}, 0, 0), 120))
            Dim Moments = Function() Document.Video.Layers(0).Moments
            Assert.Single(Moments())

            Dim Rate = Document.Video.Rate
            Document.Editor.Playhead = CLng(4 * Rate.Seconds)
            Command(Document, Moments()(0).Id, "Split Here")
            Assert.Equal(2, Moments().Count)
            Command(Document, Moments()(1).Id, "Delete")
            Assert.Single(Moments())
            Assert.Equal("", Document.Perform(MomentVerbs.Trimmed(Document.Video, Moments()(0).Id, True, CLng(3 * Rate.Seconds), AddressOf Document.Session.SpanOf)))

            Publishing.Choose = Function(Owner, Words, Binless) Publishing.FolderFate.Keep
            Dim Chosen As New Menu_Selection({Project}, Shown)
            Document.Commands.Document_Commands.Named("Bring Up to Date").Does_With.Invoke(Chosen)
            Assert.True(Workbench.Pumped(Function() RenderQueue.IsCurrent(Project), 180))
            Document.Commands.Document_Commands.Named("Accept Changes?").Does_With.Invoke(Chosen)
            Dim Film = ProjectFolders.FileOf(Project)
            Assert.True(Workbench.Pumped(Function() File.Exists(Film) AndAlso Not RenderQueue.IsPublishing(Project), 180))
            Assert.Equal(3.0, SecondsOf(Film), 1)
        End Using
    End Sub

End Class
