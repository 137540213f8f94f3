Partial Public Class Desktop_General
    Inherits Desktop_Base

    ''' <summary>
    ''' Opens the wanted file or folder in the primary view when a viewer
    ''' handles it, then opens the launchers waiting to be opened.
    ''' </summary>
    ''' <param name="Wanted">The file or folder to open.</param>
    Private Async Function Resume_(Wanted As String) As Task
        Try
            Select Case Reach.Look(Wanted)
                Case Reach.Found.AFile, Reach.Found.AFolder
                    Dim L As New FileItem(Wanted)
                    If Document_Type_Registry.HasViewerFor(L) Then
                        Dim ok As Boolean = Await PrimaryView.OpenDocument(L, Nothing, Nothing)
                        ' Launchers are handed on only after the document itself opened.
                        If ok AndAlso WantedOpen <> "" Then OpenLaunchers = WantedOpen
                    End If
            End Select
        Catch
        Finally
            ' Cleared even on failure or an unviewable item, so waiting launchers never carry over
            ' to a later request.
            WantedOpen = ""
        End Try
    End Function

    ''' <summary>
    ''' Opens an app file in the active view, and starts it there,
    ''' reporting whether it opened.
    ''' </summary>
    Public Async Function OpenApp(Item As FileItem) As Task(Of Boolean)
        Try
            Dim N As Document_Host = ActiveView
            If N Is Nothing OrElse Item Is Nothing Then Return False
            Dim ok As Boolean = Await N.OpenDocument(Item, GetType(Document_App), Nothing)
            ' Remembered only when the open succeeded.
            If ok Then Remember()
            If ok Then StartApp(Item)
            Return ok
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Starts the program of an app view and hands the window it opens to that view; with no
    ''' window (none comes, or user32 cannot find it), the view is told it failed.
    ''' </summary>
    Private Async Sub StartApp(Item As FileItem)
        ' Taken before starting, so Arrival can tell the program's window from those already open.
        Dim Seen = WindowWatch.Snapshot()
        Dim Since = Date.Now
        Try
            Dim Started As Process = FileItem.Starting(New ProcessStartInfo(Item.FullName) With {.UseShellExecute = True, .WorkingDirectory = IO.Path.GetDirectoryName(Item.FullName)})
            RegisterProcess(Started)
            Dim Window As IntPtr = Await WindowWatch.Arrival(Seen, Since)
            If Window <> IntPtr.Zero Then Document_App.Arrived(Item.FullName, Window, Started, Me) : Return
        Catch
        End Try
        Document_App.Failed(Item.FullName, Me)
    End Sub

    'PANE NAMES
    ''' <summary>
    ''' Gives the desktop pane its tab name once laid out,
    ''' unless a restore or an earlier name already gave it one.
    ''' </summary>
    Private Async Sub NameItemsTab()
        Try
            If Restored OrElse NamedTabs.ContainsKey(DesktopItems.Name) Then Exit Sub
            ' Copies the laid paths so the background task never reads the live collection.
            Dim Paths As List(Of String) =
                DesktopItems.LaidPaths.ToList
            Dim Turn As Integer = System.Threading.Interlocked.Increment(ItemsTurn)
            Dim TabName As String = Await Task.Run(
                Function() PaneNames.ForItems(Paths))
            ' A newer call bumps ItemsTurn, so this stale name is dropped; a disposed control also
            ' gets no tab.
            If Turn <> ItemsTurn OrElse IsDisposed Then Exit Sub
            AttachTabName(DesktopItems, TabName)
        Catch
        End Try
    End Sub
End Class
