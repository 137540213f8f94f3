Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Windows.Forms
Imports DesktopMinder
Imports FenreVel
Imports Xunit

''' <summary>
''' The helper tools: Settings > Helpers fetches ffmpeg from its site, here a folder on
''' this computer, checks the zip against the site's hash list and puts it on the shelf.
''' </summary>
Public Class HelpersTests

    <Fact>
    Public Sub GetFetchesACheckedHelperOntoTheShelfAndRefusesOneThatDoesNotMatch()
        Dim WasSource As String = HelperFetch.Source
        Using Place As New Minder()
            Dim Site As String = Path.Combine(Place.Home, "site")
            Directory.CreateDirectory(Site)
            Dim Zip As String = Path.Combine(Site, HelperFetch.ZipName())
            Using Pack As ZipArchive = ZipFile.Open(Zip, ZipArchiveMode.Create)
                Using Entry As New StreamWriter(Pack.CreateEntry("ffmpeg-7.1/bin/ffmpeg.exe").Open())
                    Entry.Write("the program")
                End Using
            End Using
            Dim Published As String = Net48.ToHexString(Net48.Sha256Data(File.ReadAllBytes(Zip))).ToLowerInvariant() & "  " & HelperFetch.ZipName() & vbLf
            File.WriteAllText(Path.Combine(Site, HelperFetch.HashList), Published.Replace(Published.Substring(0, 8), "00000000"))
            HelperFetch.Source = Site
            Try
                Dim Home As Desktop_General = Place.Desktops().Single()
                Assert.True(Minder.Done(Home.OpenPreferences()))
                Dim Sheet As Document_Settings = Assert.IsType(Of Document_Settings)(Home.ActiveView.CurrentDocument)
                Sheet.OpenAllSections()
                Assert.True(Minder.Pumped(Function() Helpers.Known.All(Function(H) Sheet.HelperRowSays(H.Key) <> "Looking...")))
                Dim Getting As Button = Minder.Found(Of Button)(Sheet.SectionOf("Helpers").Body, "Get")
                Assert.Equal("ffmpeg", Getting.Tag)
                Dim Fetched As String = Path.Combine(Helpers.ShelfFor("ffmpeg"), "ffmpeg.exe")
                ' A zip that is not what the site's list says is thrown away, and nothing is put on the shelf.
                Getting.PerformClick()
                Assert.True(Minder.Pumped(Function() Getting.Text = "Get" AndAlso Sheet.HelperRowSays("ffmpeg").Contains("SHA-256")))
                Assert.False(File.Exists(Fetched))
                File.WriteAllText(Path.Combine(Site, HelperFetch.HashList), Published)
                Getting.PerformClick()
                Assert.True(Minder.Pumped(Function() Getting.Text = "Get" AndAlso File.Exists(Fetched)))
                Assert.Equal("the program", File.ReadAllText(Fetched))
            Finally
                HelperFetch.Source = WasSource
            End Try
        End Using
    End Sub

End Class
