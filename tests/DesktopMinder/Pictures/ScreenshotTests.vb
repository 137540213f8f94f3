Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports DesktopMinder
Imports Xunit

''' <summary>
''' A screenshot: the screen as a PNG in Pictures\Screenshots, on the clipboard, and the note that
''' says where it went.
''' </summary>
Public Class ScreenshotTests
    Implements IDisposable

    Private ReadOnly Before As String() = If(Directory.Exists(Screenshots.Folder), Directory.GetFiles(Screenshots.Folder), {})

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Made As String In Directory.GetFiles(Screenshots.Folder).Except(Before)
            File.Delete(Made)
        Next
    End Sub

    <Fact>
    Public Sub TheScreenIsKeptAsAPngAndSaidWhere()
        ' The names of the next seconds are taken already, so the shot gets a numbered one.
        Directory.CreateDirectory(Screenshots.Folder)
        For Second As Integer = 0 To 3
            Dim Taken As String = Path.Combine(Screenshots.Folder, "Screenshot " & Date.Now.AddSeconds(Second).ToString("yyyy-MM-dd HH-mm-ss") & ".png")
            If Not File.Exists(Taken) Then File.WriteAllBytes(Taken, {})
        Next
        Dim Kept As String = Screenshots.Take(False)
        Assert.EndsWith(" (2).png", Kept)
        Using Shot As New Bitmap(Kept)
            Assert.Equal(SystemInformation.VirtualScreen.Size, Shot.Size)
        End Using
        Assert.True(Clipboard.ContainsImage())

        Dim Note As ShotToast = ShotToast.Say(ShotToast.Describe(Kept))
        Assert.Equal("Screenshot saved, and copied" & vbCrLf & "Pictures\Screenshots\" & Path.GetFileName(Kept), Note.Words)
        Note.Close()
    End Sub

End Class
