Imports System.Threading
Imports FenreVel

Partial Public Class Document_Website
    Inherits Document_Base

    ' Watching for reveals (a window mapped onto the screen) shouldn't hold the
    ' picture back: map the rebuilt drawing straight after reading the site.
    Private Async Function Revealed(ByVal Page As SitePage) As Threading.Tasks.Task(Of Boolean)

        ' Waits at most 15 seconds in 50 ms steps for reading to finish, about 300 checks.
        Dim Deadline As Date = Date.UtcNow.AddSeconds(15)
        While Reading AndAlso Date.UtcNow < Deadline
            Await Threading.Tasks.Task.Delay(50)
            If (IsDisposed OrElse Chart Is Nothing OrElse Chart.IsDisposed) Then Return False
        End While
        If Reading OrElse (Model Is Nothing OrElse Chart Is Nothing OrElse Chart.IsDisposed) Then Return False
        'The listener has been waiting while we read, so the reveal is likely
        'newer than the site we just read: read it again, so the drawing catches
        'up rather than snapping back to how it was
        If Stale <> 0 Then Await Reread()
        If (IsDisposed OrElse Chart Is Nothing OrElse Chart.IsDisposed OrElse Reading) Then Return False

        Dim Start As Integer = Opening
        Dim Was As ChartNode = Chart.Selected

        ' Written is read before the chain is stood and the node picked, and put back after both.
        Dim Keep As String = Written
        'Bring the page chain up to date with what reached the screen
        Await Stood(Start, LineFrom(Page), Page.Folder)
        If (Start <> Opening OrElse IsDisposed OrElse Chart Is Nothing OrElse Chart.IsDisposed) Then Return False

        Dim NewNode As ChartNode = NodeOf(Page.Folder)
        If NewNode Is Nothing OrElse Not SamePath(InfoOf(Chart.Selected)?.Path, Page.Folder) Then
            ' The earlier selection is put back only if it is still the node the chart holds for
            ' its path.
            If Was IsNot Nothing Then If Was Is NodeOf(InfoOf(Was)?.Path) Then Chart.Selected = Was
            Return False
        End If
        Pick(NewNode)
        Written = Keep
        Remember()
        Return True

    End Function

    Public Async Function Including(ByVal Node As ChartNode, ByVal Wanted As Boolean) As Task(Of String)
        Dim Info As NodeInfo = InfoOf(Node)
        Dim Web As WebSite_Basic = Model
        If Info Is Nothing OrElse Web Is Nothing Then Return "There is no project to change."
        If Info.Kind = NodeKind.Root Then Return System.IO.Path.GetFileName(Info.Path) & " is part of the site itself."
        Dim Start As Integer = Opening
        Dim Folder As String = Info.Path
        'Including or excluding a whole folder touches every project inside it,
        'so watch the folder for a while afterwards, in case the producer is
        'slow; it can rebuild anything it has changed without waiting to be asked
        Interlocked.Exchange(QuietUntil, Date.UtcNow.AddSeconds(10).Ticks)
        Dim Failure As String
        Using Working As New Busy(True)
            Try
                ' An exception from the background work becomes the returned message rather than
                ' escaping to the caller.
                Failure = Await Task.Run(Function() IncludeFolder(Folder, Wanted, Web, True))
            Catch ex As Exception
                Failure = ex.Message
            End Try
        End Using
        'When the work ends, watch for a while longer
        Interlocked.Exchange(QuietUntil, Date.UtcNow.AddSeconds(5).Ticks)
        If IsDisposed OrElse Start <> Opening OrElse Chart Is Nothing Then Return Failure
        'Redraw in the background, so the wait lands on the panel rather than
        'holding the screen still
        Redimmed(Node, Web)
        ' In Visual Basic, Nothing = "" is True, so a Nothing result also counts as success here.
        If Not Failure = "" Then Later(Sub() Say("Some projects didn't change: " & Failure))
        Return Failure
    End Function

    Protected Overrides Async Function LoadDocument(ByVal NewItem As FileItem) As Threading.Tasks.Task(Of Boolean)

        If NewItem Is Nothing OrElse NewItem.IsShellItem OrElse String.IsNullOrEmpty(NewItem.FullName) Then
            Say("There is no website here.") : Return True
        End If
        Dim Base As String = Websites.SiteOf(NewItem.FullName)
        ' Example: "C:\site\" becomes "C:\site".
        If Base = "" Then Base = NewItem.FullName.TrimEnd(IO.Path.DirectorySeparatorChar)
        _Site = Base
        ' Every load and reread bumps Opening, and each awaiting step compares it with its
        ' captured Start, so work begun for an older site or chart gives up instead of drawing
        ' over the newer one.
        Opening += 1
        Dim Start As Integer = Opening
        Model = Nothing : Written = Nothing : Started = ""
        If Chart IsNot Nothing Then Chart.Roots = New List(Of ChartNode)
        Say("Opening the website...")
        Interlocked.Exchange(Stale, 0)
        Listen(Base)

        Loading = True
        Try
            Dim Read As WebSite_Basic = Nothing
            Dim Cached As String = ""
            Dim View As String = ""
            Dim Chain As String = ""

            Try
                Await Threading.Tasks.Task.Run(Sub() Read = WebSite_Basic.Open(Base))
            Catch ex As Exception
                Read = Nothing
            End Try
            If Start <> Opening OrElse IsDisposed OrElse Chart Is Nothing Then Return True

            If Read Is Nothing Then
                Say("The website's project file could not be read, so there is nothing to chart. Open in Visual Studio still works.")
                Return True
            End If
            Model = Read
            Say("")
            ' What the site's settings keep: the chart's line, the layer, the tree's open folders
            ' and the sort.
            Dim Kept As New Folder_Settings(Read.Root)
            Cached = Kept.Chart() : View = Kept.SiteView() : Chain = Kept.SiteTree()
            Read.Shows = WebSite_Basic.SortNamed(Kept.SiteSort())

            ' Show the cached start of the drawing at once, if there is any, so
            ' the wait for the rest reads as loading rather than as broken.
            ' Shown with the rest hidden, so that it stays in step with the
            ' model just settled in.
            Dim Known As String = If(Restoring, Cached)
            Dim Place As String = If(Restoring Is Nothing, "", RestoringSelected)
            ' Restoring state is cleared so it is used for one load only.
            Restoring = Nothing : RestoringSelected = ""
            Await Stood(Start, Known, Place)
            If Start <> Opening OrElse IsDisposed OrElse Chart Is Nothing Then Return True
            TreeLine = If(Chain, "")
            If Tree IsNot Nothing AndAlso Not SamePath(Tree.FolderPath, Base) Then DropTree()
            Switched(If(String.Equals(View, "Folder", StringComparison.OrdinalIgnoreCase), SiteView.Folder, SiteView.Organization), False)
            Return True
        Finally
            ' Cleared on every return, including the early ones, because Reread does nothing while
            ' Loading is set.
            Loading = False
        End Try
    End Function

    ' Read the site again, rebuild the drawing from it, and draw it.
    Private Async Function Reread() As System.Threading.Tasks.Task
        ' Rereading stops a second reread from overlapping one already running.
        If Rereading OrElse Loading OrElse Chart Is Nothing OrElse Chart.IsDisposed OrElse Model Is Nothing OrElse _Site = "" Then Exit Function
        Rereading = True
        Dim Start As Integer = Opening
        Try
            Using Working As New Busy(True)
                Dim Ran As Integer = 1
                Do
                    ' Cleared before reading, so a change arriving during the read leaves Stale
                    ' set and forces another pass.
                    Interlocked.Exchange(Stale, 0)
                    Dim Line As String = ChartLine()
                    Dim Selection As String = If(InfoOf(Chart.Selected)?.Path, "")
                    ' Windows Forms reports AutoScrollPosition as negative offsets but takes
                    ' positive ones when set, so the sign is flipped here to restore it later.
                    Dim There As Integer = -Chart.AutoScrollPosition.Y
                    Dim SiteBase As String = _Site
                    Say("Reading the site...")

                    Chart.Enabled = False
                    Dim Built As Rebuilt = Nothing
                    Try
                        Built = Await Threading.Tasks.Task.Run(
                            Function()
                                Return Rebuild(SiteBase, Line)
                            End Function)
                    Catch ex As Exception
                        Built = Nothing
                    End Try
                    If Start <> Opening OrElse IsDisposed OrElse Chart Is Nothing OrElse Chart.IsDisposed Then Exit Function
                    If Built Is Nothing Then Say("The website's project file could not be read, so the chart is as it was.") : Exit Function

                    Say("")
                    Model = Built.Model
                    Started = Built.Start

                    ' A new generation begins with the new roots, so any wait captured against the
                    ' old chart returns without touching this one.
                    Opening += 1
                    Start = Opening

                    Chart.Roots = Built.Roots
                    Pictured(Built.Roots)
                    For Each Node As ChartNode In Built.Chain
                        Chart.Open(Node)
                        Pictured(Node.Children)
                    Next
                    'Put the selection back where it was --- or at least as
                    'near to it as a plain click could put it
                    Dim Found As ChartNode = If(Selection = "", Nothing, NodeOf(Selection))
                    ' With no earlier selection found, falls back to the deepest node of the
                    ' chain, or to none if the chain is empty.
                    Chart.Selected = If(Found, If(Built.Chain.Count > 0, Built.Chain(Built.Chain.Count - 1), Nothing))
                    If Found IsNot Nothing Then
                        Chart.AutoScrollPosition = New Point(0, There)
                    Else
                        Chart.ScrollTo(Chart.Selected)
                    End If
                    Settle.Stop()
                    ' Stopping first restarts the full interval.
                    Settle.Start()
                    'And read it again only if it has changed since
                    If Stale = 0 Then Exit Do
                    Ran += 1
                    ' At most three passes, so a site that keeps changing cannot hold the chart
                    ' disabled indefinitely.
                    If Ran > 3 Then Exit Do
                Loop
            End Using
        Catch

        Finally
            Rereading = False
            Try
                If Chart IsNot Nothing AndAlso Not Chart.IsDisposed Then Chart.Enabled = True
            Catch

            End Try
        End Try
    End Function


    Private Async Function Filled(ByVal Node As ChartNode) As Task
        If Node Is Nothing OrElse Node.Children IsNot Nothing Then Exit Function
        Try
            Dim Already As Task = Nothing
            ' Callers arriving while a fill is running wait on the same task instead of starting
            ' another.
            If Filling.TryGetValue(Node, Already) Then Await Already : Exit Function
            Dim Fresh As Task = FillNow(Node)
            Filling(Node) = Fresh
            Try
                Await Fresh
            Finally
                ' Removed even on failure, so a later call can try again.
                Filling.Remove(Node)
            End Try
        Catch

        End Try
    End Function

    ''' <summary>
    ''' Puts a folder or a file into the web project (Wanted) or takes it out, and writes the
    ''' project when Saving. Gives "" when that went, else the problem.
    ''' </summary>
    Private Shared Function IncludeFolder(Folder As String, Wanted As Boolean, Web As WebSite_Basic, Saving As Boolean) As String
        Dim Problem As String = If(Wanted, Web.Include(Folder), Web.Exclude(Folder))
        ' What was changed before a problem is written all the same.
        If Not Saving Then Return Problem
        Dim Written As String = Web.Save()
        Return If(Problem <> "", Problem, Written)
    End Function
End Class
