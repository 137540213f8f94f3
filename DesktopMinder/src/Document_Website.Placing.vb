Imports System.Threading
Imports FenreVel
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class Document_Website
    Inherits Document_Base


    ''' <summary>
    ''' Moves a Page one step toward the end or the start of its folder. The pages are numbered
    ''' anew on a threadpool thread. Returns the path it landed on, an empty string if nothing
    ''' moved, or the text of the error that stopped it.
    ''' </summary>
    Public Async Function MovePage(Node As ChartNode, TowardEnd As Boolean) As Task(Of String)

        Dim Info As NodeInfo = InfoOf(Node)
        ' The threadpool work uses this copy, so it stays on one model even if Model changes
        ' during the await.
        Dim TheModel As WebSite_Basic = Model
        If Info Is Nothing OrElse Info.Kind <> NodeKind.Page OrElse TheModel Is Nothing OrElse Chart Is Nothing OrElse Chart.IsDisposed Then Return ""

        Dim OldPath As String = Info.Path

        '   The pages are numbered anew on a threadpool thread, to sit off from the User. No
        '   folder is renamed, so a page that moved lands on its own path.
        Dim FoundPath As String
        Try
            FoundPath = Await Task.Run(Function()
                                           Dim Touched As List(Of String) = Nothing
                                           Dim Problem As String = TheModel.MovePage(OldPath, TowardEnd, Touched)
                                           Return If(Problem <> "", Problem, If(Touched.Count > 0, OldPath, ""))
                                       End Function)
        Catch ex As Exception
            ' The error's text takes the place of the path, so the caller gets one string either
            ' way.
            FoundPath = ex.Message
        End Try

        ' Once the document or Chart is gone, the result is returned without touching the tree.
        If IsDisposed OrElse Chart Is Nothing OrElse Chart.IsDisposed Then Return FoundPath

        '   If nothing has moved, the content is shown again from where it was.
        If FoundPath = "" Then
            Interlocked.Exchange(Stale, 1)
            If Shown = SiteView.Organization Then Await Reveal(New SitePage(OldPath, TheModel.LineOf(OldPath)))
        Else
            '   The document follows its own Page.
            Dim Landed As String = FoundPath
            Later(Sub()
                      NowPlaced(OldPath, Landed)
                  End Sub)
        End If

        Return FoundPath

    End Function


    ''' <summary>
    ''' Restores the open branches below this node, and the chosen page if it sits below it.
    ''' </summary>
    Public Async Function StartAt(Node As ChartNode) As Task

        Dim Info As NodeInfo = InfoOf(Node)
        If Info Is Nothing OrElse Info.Kind = NodeKind.File OrElse Model Is Nothing OrElse Chart Is Nothing OrElse Chart.IsDisposed Then Return

        ' If RelativeTo gives "docs" for Node and "docs/a" for a branch after it, the line is
        ' ">docs|docs/a".
        Dim Parts As New List(Of String) From {">" & Model.RelativeTo(Info.Path)}
        Dim Past As Boolean = False
        ' Only branches after Node in OpenChain are added; Node itself already leads the line as
        ' the ">" part.
        For Each Open As ChartNode In Chart.OpenChain
            Dim OpenInfo As NodeInfo = InfoOf(Open)
            If Past AndAlso OpenInfo IsNot Nothing Then Parts.Add(Model.RelativeTo(OpenInfo.Path))
            If Open Is Node Then Past = True
        Next

        Dim Chosen As String = Info.Path
        Dim Walk As ChartNode = Chart.Selected
        ' Climbs from the chosen node; if Node is on that chain, the chosen page stays chosen,
        ' otherwise Node's own path is used.
        Do While Walk IsNot Nothing
            If Walk Is Node Then
                Chosen = If(InfoOf(Chart.Selected)?.Path, Info.Path)
                Exit Do
            End If
            Walk = Walk.Parent
        Loop

        Await Restood(String.Join("|", Parts), Chosen)

    End Function


    ''' <summary>
    ''' Restores the open branches from the top of the site, and the chosen page.
    ''' </summary>
    Public Async Function StartAtTop() As Task

        If Started = "" OrElse Model Is Nothing OrElse Chart Is Nothing OrElse Chart.IsDisposed Then Return

        Dim Top As String = Started
        Dim Chain As IReadOnlyList(Of ChartNode) = Chart.OpenChain
        ' RemoveEmptyEntries makes an empty line give no parts.
        Dim Parts As New List(Of String)(Model.LineOf(Top).Split({"|"c}, StringSplitOptions.RemoveEmptyEntries))
        ' Top is added as a branch only when it is not a root and the first open node has
        ' children.
        If Not Model.Roots().Any(Function(Root) Root = Top) AndAlso Chain.Count > 0 AndAlso Chain(0).HasChildren Then
            Parts.Add(Model.RelativeTo(Top))
        End If

        ' Starts at 1, since Chain(0) is covered by the check above.
        For Index As Integer = 1 To Chain.Count - 1
            Dim Info As NodeInfo = InfoOf(Chain(Index))
            If Info IsNot Nothing Then Parts.Add(Model.RelativeTo(Info.Path))
        Next

        Await Restood(String.Join("|", Parts), If(InfoOf(Chart.Selected)?.Path, Top))

    End Function


    ''' <summary>
    ''' Stands the tree up again from a line of open branches, one caller at a time.
    ''' </summary>
    Private Async Function Restood(Line As String, Chosen As String) As Task

        ' Released in Finally, so every early Return also frees it.
        Await RevealGate.WaitAsync
        Try
            Try
                If IsDisposed OrElse Reading OrElse Model Is Nothing OrElse Chart Is Nothing OrElse Chart.IsDisposed Then Return

                ' Written is put back after Stood, so the restore leaves it as it found it.
                Dim Was As String = Written
                ' Opening is read before Stood and compared after it, so a restore overtaken by a
                ' newer opening makes no further changes.
                Dim Ticket As Integer = Opening
                Await Stood(Ticket, Line, Chosen)

                '   Another opening has started in the meantime, so this one is left as it is.
                If Ticket <> Opening OrElse IsDisposed OrElse Chart Is Nothing OrElse Chart.IsDisposed Then Return

                Written = Was
                Remember()
                ' Stopped before started so Settle begins afresh from here.
                Settle.Stop()
                Settle.Start()
            Catch ex As Exception
            End Try
        Finally
            RevealGate.Release()
        End Try

    End Function


    ''' <summary>
    ''' Places a Page beside another by numbering the pages anew on a threadpool thread. Returns
    ''' the path it landed on, an empty string if nothing moved, or the text of the error that
    ''' stopped it.
    ''' </summary>
    Public Async Function PlacePage(Node As ChartNode, Beside As ChartNode, After As Boolean) As Task(Of String)

        Dim Info As NodeInfo = InfoOf(Node)
        Dim Anchor As NodeInfo = InfoOf(Beside)
        Dim TheModel As WebSite_Basic = Model
        If Info Is Nothing OrElse Anchor Is Nothing OrElse Info.Kind <> NodeKind.Page OrElse Anchor.Kind <> NodeKind.Page OrElse TheModel Is Nothing OrElse Chart Is Nothing OrElse Chart.IsDisposed Then Return ""

        Dim OldPath As String = Info.Path
        Dim BesideOf As String = Anchor.Path

        '   Against the disk the numbering is put on a threadpool thread; the page keeps its path.
        Dim FoundPath As String
        Try
            FoundPath = Await Task.Run(Function()
                                           Dim Touched As List(Of String) = Nothing
                                           Dim Problem As String = TheModel.PlacePage(OldPath, BesideOf, After, Touched)
                                           Return If(Problem <> "", Problem, If(Touched.Count > 0, OldPath, ""))
                                       End Function)
        Catch ex As Exception
            FoundPath = ex.Message
        End Try

        If IsDisposed OrElse Chart Is Nothing OrElse Chart.IsDisposed Then Return FoundPath

        If FoundPath = "" Then
            Interlocked.Exchange(Stale, 1)
            If Shown = SiteView.Organization Then Await Reveal(New SitePage(OldPath, TheModel.LineOf(OldPath)))
        Else
            Dim Landed As String = FoundPath
            Later(Sub()
                      NowPlaced(OldPath, Landed)
                  End Sub)
        End If

        Return FoundPath

    End Function

    ''' <summary>
    ''' Reveals this page on screen, and returns whether that was done.
    ''' </summary>
    Public Async Function Reveal(Page As SitePage) As Task(Of Boolean)

        '   Can't be revealed without a Page to name it, or a Chart to reveal it in.
        If Page Is Nothing OrElse Chart Is Nothing OrElse Chart.IsDisposed Then Return False
        If Shown = SiteView.Folder AndAlso Tree IsNot Nothing Then
            ListTree()

            '   While the Tree has an update pending, nothing is revealed.
            If Tree.Pending Then Return False

            '   Now reveal the Page's folder in the Tree.
            If Not Tree.Reveal(Page.Folder) Then Return False

            ' Remembered only after the folder was revealed.
            RememberTree()

            Settle.Stop()
            Settle.Start()
            Return True

        Else

            ' This gate is shared with Restood, so a page reveal and a restore never run at once;
            ' the folder view above does not wait on it.
            Await RevealGate.WaitAsync
            Try
                Return Await Revealed(Page)
            Finally
                RevealGate.Release()
            End Try
        End If

    End Function

    ''' <summary>
    ''' Shows a page where a move or a place left it: the site read again and the page revealed at
    ''' its path. Landed holds the words of the error instead when one stopped the move.
    ''' </summary>
    Private Async Sub NowPlaced(OldPath As String, Landed As String)
        Try
            Dim Model_ As WebSite_Basic = Model
            If IsDisposed OrElse Model_ Is Nothing Then Return
            If Not IO.Directory.Exists(Landed) Then
                Complain(Landed, Model_.Name)
                Return
            End If
            Interlocked.Exchange(Stale, 1)
            Await Reveal(New SitePage(Landed, Model_.LineOf(Landed)))
        Catch
        End Try
    End Sub
End Class
