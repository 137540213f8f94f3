Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports DesktopMinder
Imports FenreVel
Imports Xunit

''' <summary>
''' Desktop Minder's own update check: Check Now runs the real Updater beside the
''' program against a signed list of pieces served on 127.0.0.1, and asks about what it found.
''' </summary>
Public Class UpdatingTests

    ''' <summary>
    ''' Served paths and their bytes, filled by the test before the server task starts reading it;
    ''' each connection is answered from it.
    ''' </summary>
    Private ReadOnly Site As New Dictionary(Of String, Byte())

    ''' <summary>A plain HTTP server on a socket, answering with Site.</summary>
    Private Sub Serve(Listener As TcpListener)
        ' Takes one connection after another until the listener is stopped. AcceptTcpClient then
        ' throws, and returning is how Listener.Stop in the Finally ends the serving task.
        Do
            Dim Client As TcpClient
            Try
                Client = Listener.AcceptTcpClient()
            Catch
                Return
            End Try
            ' A new list is passed for each connection, so what was requested is not kept.
            UpdaterJobsTests.Answer(Client, Site, New List(Of String))
        Loop
    End Sub

    <Fact>
    Public Sub CheckNowRunsTheUpdaterAndAsksAboutTheNewPieces()
        Dim Key = UpdaterJobsTests.MadeKey()
        Dim Zip As Byte() = UpdaterJobsTests.Zipped("notes.txt", "new notes")
        ' The list names version 2.0.0 and one component built from the same zip that is served at
        ' /notes.zip.
        Site("/list.json") = Encoding.UTF8.GetBytes("{""ListVersion"": 1, ""Version"": ""2.0.0"", ""Made"": ""2030-01-01T00:00:00Z"", ""Components"": [" &
            UpdaterJobsTests.Component("Notes", "notes.zip", Zip, "notes.txt", "new notes") & "]}")
        ' Signed over the exact bytes served as list.json, with the key whose public half becomes
        ' LocalKey below. Changing the list after this line would leave the signature not matching
        ' it.
        Site("/list.json.sig") = Encoding.ASCII.GetBytes(UpdateSigning.Sign(Site("/list.json"), Key))
        Site("/notes.zip") = Zip
        ' Port 0 lets the system pick a free port, which is read back from LocalEndpoint when the
        ' list's address is built.
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Serving = Task.Run(Sub() Serve(Listener))
        Dim Asked As New List(Of String)
        ' Kept so the Finally can put the program's own asker back.
        Dim WasAsker = Updating.Asker
        Using Place As New Minder()
            Try
                Updating.LocalList = "http://127.0.0.1:" & CType(Listener.LocalEndpoint, IPEndPoint).Port & "/list.json"
                Updating.LocalKey = UpdateSigning.PublicKeyText(Key)
                ' Answering False declines, which is the Declined outcome asserted next.
                Updating.Asker = Function(Owner, Words)
                                     Asked.Add(Words)
                                     Return False
                                 End Function
                ' In Asking mode the asker is called before anything is downloaded.
                Preferences.UpdateMode = Preferences.UpdateWays.Asking
                Assert.Equal(Updating.Outcome.Declined, Minder.Done(Updating.Run(Nothing, False)))
                Assert.Equal("New pieces of Desktop Minder are on the website. Version 2.0.0: 1 piece (1 KB)" & vbCrLf & vbCrLf &
                             "Download them now? Nothing is changed until you restart to finish.", Asked.Single())
            Finally
                Updating.Asker = WasAsker
                Updating.LocalList = ""
                Updating.LocalKey = ""
                Listener.Stop()
                ' The Updater keeps its log in the folder it updates, the program's own.
                Try : Directory.Delete(Path.Combine(AppContext.BaseDirectory, "Update"), True) : Catch : End Try
            End Try
        End Using
    End Sub

End Class
