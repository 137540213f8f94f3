' Loads the website chart's nodes off the UI thread and applies results only while the document is
' still current. Stood loads the roots when needed, then opens the path in a pipe-separated line
' level by level, awaiting Filled at each level, and finally selects a node. FillNow fetches one
' node's children on a worker thread, and Pictured then loads thumbnails one at a time for the
' nodes that set Wants. Each async step captures Opening first and drops its result if Opening has
' changed or the document or chart was disposed.
Imports FenreVel

Partial Public Class Document_Website
    Inherits Document_Base

    '
    ' Load the children. Make this async to not hang the UI
    '
    Private Async Function FillNow(Node As ChartNode) As Task
        ' Opening and Model are captured before the await so that the later check can tell whether
        ' a newer opening has started.
        Dim ticket = Opening, site = Model, info = InfoOf(Node)
        Dim children As List(Of ChartNode)
        Try
            children = Await Task.Run(Function() ChildrenOf(site, info))
        Catch
            ' Any failure in ChildrenOf gives the node an empty child list instead of raising an
            ' error.
            children = New List(Of ChartNode)
        End Try
        If ticket = Opening AndAlso Not IsDisposed AndAlso Chart IsNot Nothing _
        AndAlso Not Chart.IsDisposed Then
            '
            ' Add the children
            '
            Node.Children = children
            Chart.Refill(Node)
            Pictured(children)
        End If
    End Function

    '
    ' Load together the pictures of children that want one
    '
    Private Async Sub Pictured(Nodes As IEnumerable(Of ChartNode))
        Try
            If Nodes Is Nothing OrElse Chart Is Nothing Then Return
            Dim ticket = Opening
            For Each probe In Nodes.ToList
                '
                ' Anyone want to show something?
                '
                Dim info = InfoOf(probe)
                If info Is Nothing OrElse info.Wants = "" Then Continue For
                Dim name = info.Wants
                ' Wants is cleared before loading, even if no picture comes back, so a later pass
                ' does not load it again.
                info.Wants = ""
                '
                ' Load the image
                '
                Dim picture = Await Task.Run(Function() PageThumbnails.Drawn(name, PictureSide))
                '
                ' Show it
                '
                If ticket <> Opening OrElse IsDisposed OrElse Chart Is Nothing _
                OrElse Chart.IsDisposed Then Return
                If picture IsNot Nothing Then Chart.SetPicture(probe, picture)
            Next
        Catch
        End Try
    End Sub

    '
    ' Fill the chart
    '
    Private Async Function Stood(Mine As Integer, Line As String, Chosen As String) As Task
        Try
            If Chart Is Nothing OrElse Model Is Nothing Then Return
            Dim words = If(Line, "").Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim bring = StartIn(Model, words)
            '
            ' Load the roots
            '
            If Chart.Roots.Count = 0 OrElse Not SamePath(bring, Started) Then
                Dim site = Model
                ' Roots are reloaded only when the chart is empty or the start path differs from
                ' Started.
                Dim roots = Await Task.Run(Function() Tops(site, bring))
                If Mine = Opening AndAlso Not IsDisposed AndAlso Chart IsNot Nothing _
                AndAlso Not Chart.IsDisposed Then
                    Started = Took(roots, bring)
                    Chart.Roots = roots
                    Pictured(roots)
                Else
                    Return
                End If
            End If
            Dim went As ChartNode = TopOf(Chart.Roots, words, Started)
            If went Is Nothing Then Return
            '
            ' Open all the way down
            '
            Chart.Open(went)
            Await Filled(went)
            If Mine <> Opening OrElse IsDisposed Then Return
            Dim last = went
            ' For the line "a|b|c", TopOf finds a among the roots, then b and c are matched by
            ' full path among the children, and the loop stops at the first one that is missing.
            For cell = 1 To words.Length - 1
                Dim name = Model.FullPathOf(words(cell))
                Dim child As ChartNode = If(last.Children Is Nothing, Nothing, last.Children.FirstOrDefault(Function(pick) SamePath(InfoOf(pick)?.Path, name)))
                If child Is Nothing Then Exit For
                Chart.Open(child)
                Await Filled(child)
                If Mine <> Opening OrElse IsDisposed Then Return
                last = child
            Next
            Dim over As ChartNode = If(Chosen = "", Nothing, NodeOf(Chosen))
            ' If Chosen is empty or not found, the deepest node that was opened is selected.
            If over Is Nothing Then over = last
            Chart.Selected = over
            Chart.ScrollTo(over)
            Written = ChartLine()
        Catch
        End Try
    End Function

End Class
