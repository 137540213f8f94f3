' Puts a moment's footage on the player once Follow has found its path and marshalled the call
' onto the view's thread. Because it runs later than it was asked for, it checks twice (before and
' after awaiting the footage's start) that playing goes on and that the same moment is still the
' one on the player. The start of each file is cached in Starts. Where the footage is absent, only
' in the cloud, or fails to play, the project's background shows instead.
Imports System.IO
Imports System.Threading
Imports FenreVel

Partial Public Class VideoEditView

    ' Puts a moment's footage on the player, from the point the playhead is at
    Private Async Sub Begin(ByVal Asked As VideoMoment, ByVal FullPath As String, ByVal At As Instant, ByVal Sound As Boolean)
        Try
            If Not Playing Then Return
            ' A moment the player has moved past since Follow asked is dropped.
            If IsDisposed OrElse OnPlayer Is Nothing OrElse OnPlayer.Id <> Asked.Id Then Return
            If FullPath = "" OrElse Not File.Exists(FullPath) OrElse FrameStack.IsCloudOnly(FullPath) Then
                ShowBackground()
                Return
            End If
            Dim Beginning As Instant = Instant.Zero
            If FrameFetcher.Ready Then
                Dim Known As Instant = Instant.Zero
                ' Starts is locked because several pending Begin calls can read and fill it.
                SyncLock Starts
                    If Starts.TryGetValue(FullPath, Known) Then Beginning = Known
                End SyncLock
                ' ContainsKey tells a file known to start at zero from one not yet fetched, so the
                ' first is not fetched again.
                If Beginning = Instant.Zero AndAlso Not Starts.ContainsKey(FullPath) Then
                    Dim Fetched As Instant = Await FrameFetcher.Common.StartOfAsync(FullPath, CancellationToken.None)
                    SyncLock Starts
                        Starts(FullPath) = Fetched
                    End SyncLock
                    Beginning = Fetched
                End If
            End If
            ' The await above may have let playing stop or move to another moment.
            If Not Playing OrElse IsDisposed OrElse OnPlayer Is Nothing OrElse OnPlayer.Id <> Asked.Id Then Return
            ' If At is 2 s and PlayerZero gives 0.5 s, the player starts at 1500 ms; a playhead
            ' before that zero starts at 0.
            Dim Offset As Long = Math.Max(0L, (At - FilmStepper.PlayerZero(FullPath, Beginning)).Milliseconds)
            If Player Is Nothing Then
                ' Made on first use, hidden until it plays.
                Player = New MediaBox(True) With {.Dock = DockStyle.Fill, .Visible = False,
                                                  .AutoPlay = False}
                AddHandler Player.Sounding, Sub() RaiseEvent Sounding()
                Pic.Controls.Add(Player)
            End If
            Player.Muted = Not Sound
            Player.Present(FullPath)
            Player.StartAt(Offset)
            Player.Visible = True
            Player.BringToFront()
            Player.Play()
            OnPlayerPath = FullPath
        Catch Trouble As Exception
            ' A moment whose footage cannot be put on the player shows the background instead,
            ' with the player put out of the way so it does not cover it.
            If Playing AndAlso Not IsDisposed AndAlso OnPlayer IsNot Nothing AndAlso OnPlayer.Id = Asked.Id Then
                Try
                    ' A failure while hiding the player is swallowed so the background is still
                    ' shown.
                    If Player IsNot Nothing Then Player.Quiet() : Player.Visible = False
                Catch Hidden As Exception
                End Try
                ShowBackground()
            End If
        End Try
    End Sub

End Class
