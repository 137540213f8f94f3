' Page operations for a website document: showing a folder's page in the site chart, making a
' child page, changing a page title, and updating the views after a page folder is removed. Each
' method runs its model work on a background task through Task.Run. After each await it checks
' again that the document and chart are not disposed before touching the UI. Making and deleting
' set QuietUntil ten seconds ahead during the work and five seconds after it, set Stale to 1, and
' then either rebuild the folder tree or reveal a page in the chart. Errors are passed to Complain
' through Later instead of being thrown.
Imports System.Threading
Imports FenreVel

Partial Public Class Document_Website
    Inherits Document_Base
    ''' <summary>Selects and views a page in the site chart.</summary>
    Private Async Function ShownInChart(ByVal Folder As String) As Task
        ' Select the folder's main page in the site chart.
        Try
            ' Kept in a local so the background lambda and the later steps all use the same model.
            Dim Model_ As WebSite_Basic = Model
            If Model_ Is Nothing OrElse Chart Is Nothing OrElse Chart.IsDisposed Then Return
            Dim Page As String = ""
            ' An empty folder, or a chart whose selection is already that folder, skips the
            ' background lookup and leaves Page as "".
            If Folder <> "" AndAlso Not SamePath(InfoOf(Chart.Selected)?.Path, Folder) Then
                Page = Await Task.Run(
                    Function()
                        Return NearestBox(Model_, Folder)
                    End Function)
            End If
            ' Checked again after the await, because the document may have closed or the view may
            ' have left Organization while the lookup ran.
            If IsDisposed OrElse Chart Is Nothing OrElse Chart.IsDisposed OrElse Shown <> SiteView.Organization Then Return
            ' When no new page is found, a nonzero Stale still triggers Reread, so stale chart
            ' data is reloaded.
            If Page <> "" AndAlso Not SamePath(InfoOf(Chart.Selected)?.Path, Page) Then
                Await Reveal(New SitePage(Page, Model_.LineOf(Page)))
            ElseIf Stale <> 0 Then
                Await Reread()
            End If
        Catch
        End Try
    End Function

    ''' <summary>Makes a child page.</summary>
    Public Async Function NewChildPage(ByVal Parent As String, Optional ByVal Title As String = Nothing) As Task(Of String)
        ' Check.
        Dim Model_ As WebSite_Basic = Model
        ' Making blocks a second creation while one is running; it is set before the work and
        ' cleared in the Finally block.
        If Model_ Is Nothing OrElse Making Then Return ""
        If Chart Is Nothing OrElse Chart.IsDisposed Then Return ""
        If Not TakesPages(Model_, Parent) Then Return ""

        ' Choose its title.
        Dim PageTitle$ = If(Title, Asking("The new page's title:", "New Child Page", ""))
        PageTitle = If(PageTitle, "").Trim
        If PageTitle = "" Then Return ""
        Making = True
        Say("Making the page...")
        ' Stored as UTC ticks through Interlocked so other threads read a whole value.
        Interlocked.Exchange(QuietUntil, Date.UtcNow.AddSeconds(10).Ticks)

        ' Make it now.
        Dim Page$ = ""
        Dim ErrorText$ = ""
        Using New Busy(True) ' Disable keyboard and mouse input.
            Try
                ErrorText = Await Task.Run(
                    Function()
                        Return Model_.NewPage(Parent, PageTitle, Page)
                    End Function)
            Catch Problem As Exception
                ErrorText = Problem.Message
            Finally
                Making = False
                ' Clearing the status line is wrapped so that a failure there cannot stop the rest
                ' of the Finally block.
                Try : Say("") : Catch : End Try
            End Try
        End Using
        Interlocked.Exchange(QuietUntil, Date.UtcNow.AddSeconds(5).Ticks)

        ' Start showing it.
        If IsDisposed OrElse Chart Is Nothing OrElse Chart.IsDisposed Then Return Page
        ' Page and ErrorText can both be set, so a page that was made is shown first and the error
        ' is reported after it.
        If Page <> "" Then
            Interlocked.Exchange(Stale, 1)
            If Shown = SiteView.Folder AndAlso Tree IsNot Nothing Then
                Tree.Rebuild()
                Tree.Reveal(Page)
                RememberTree()
                ' Stop and then Start restarts the Settle timer rather than leaving an earlier
                ' countdown running.
                Settle.Stop()
                Settle.Start()
            Else
                Await Reveal(New SitePage(Page, Model_.LineOf(Page)))
            End If
        End If

        ' Done.
        If ErrorText <> "" Then
            ' Copied into a local so that the deferred Complain call gets this message.
            Dim Said$ = ErrorText
            Later(
                Sub()
                    Complain(Said, Model_.Name)
                End Sub)
        End If
        Return Page
    End Function

    ''' <summary>Changes a page title.</summary>
    Public Async Function ChangeTitle(ByVal Page As String, Optional ByVal Title As String = Nothing) As Task(Of String)
        ' Check.
        Dim Model_ As WebSite_Basic = Model
        If Model_ Is Nothing Then Return ""
        If Chart Is Nothing OrElse Chart.IsDisposed Then Return ""
        If Not Model_.IsPage(Page) Then Return ""
        Dim Previous$ = Model_.TitleOf(Page)
        Dim PageTitle$ = If(Title, Asking("The page's title:", "Change Title", Previous))
        PageTitle = If(PageTitle, "").Trim
        ' The comparison is ordinal, so "Home" changed to "home" still goes ahead, while an
        ' identical title returns "" without calling Retitle.
        If PageTitle = "" OrElse String.Equals(PageTitle, Previous, StringComparison.Ordinal) Then Return ""

        ' Change it now.
        Dim ErrorText$
        Try
            ErrorText = Await Task.Run(
                Function()
                    Return Model_.Retitle(Page, PageTitle)
                End Function)
        Catch Problem As Exception
            ErrorText = Problem.Message
        End Try
        ' The error text is still returned to the caller when the chart is gone.
        If IsDisposed OrElse Chart Is Nothing OrElse Chart.IsDisposed Then Return ErrorText
        If ErrorText = "" Then
            ' A page with no chart node gets no rename, but the Settle timer still restarts.
            Dim Node As ChartNode = NodeOf(Page)
            If Node IsNot Nothing Then Chart.Rename(Node, PageTitle)
            Settle.Stop()
            Settle.Start()
        Else
            Dim Said$ = ErrorText
            Later(
                Sub()
                    Complain(Said, Model_.Name)
                End Sub)
        End If
        Return ErrorText
    End Function

    ''' <summary>Deletes a page and then shows the page above it.</summary>
    Private Async Function Deleted(ByVal Model_ As WebSite_Basic, ByVal Page As String, ByVal Above As String) As Task
        ' Delete the page, then bring the chart or the tree up to date.
        Try
            ' Runs only once the page folder no longer exists on disk; the task that follows
            ' updates the project, and its error means the project still lists the page.
            If IO.Directory.Exists(Page) OrElse IsDisposed Then Return
            Interlocked.Exchange(QuietUntil, Date.UtcNow.AddSeconds(10).Ticks)
            Dim ErrorText$
            Using New Busy(True) ' Disable keyboard and mouse input.
                Try
                    ErrorText = Await Task.Run(
                        Function()
                            Return IncludeFolder(Page, False, Model_, True)
                        End Function)
                Catch Problem As Exception
                    ErrorText = Problem.Message
                End Try
            End Using
            Interlocked.Exchange(QuietUntil, Date.UtcNow.AddSeconds(5).Ticks)
            If IsDisposed OrElse Chart Is Nothing OrElse Chart.IsDisposed Then Return
            Interlocked.Exchange(Stale, 1)
            If Shown = SiteView.Folder AndAlso Tree IsNot Nothing Then
                Tree.Rebuild()
                ' An empty Above rebuilds the tree but reveals nothing, and in the chart view it
                ' skips Reveal.
                If Above <> "" Then Tree.Reveal(Above)
                RememberTree()
                Settle.Stop()
                Settle.Start()
            ElseIf Above <> "" Then
                Await Reveal(New SitePage(Above, Model_.LineOf(Above)))
            End If
            If ErrorText <> "" Then
                Dim Said$ = "The page was deleted, but the project still lists it: " & ErrorText
                Later(
                    Sub()
                        Complain(Said, Model_.Name)
                    End Sub)
            End If
        Catch
        End Try
    End Function
End Class
