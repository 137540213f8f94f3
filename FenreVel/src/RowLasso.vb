''' <summary>
''' The rubber band pick drag, with the little bit of fiddling a Windows list needs to make it sing. Hold ctrl
''' to add to the picks already in the list.
''' </summary>
Public NotInheritable Class RowLasso : Implements IDisposable
    Private ReadOnly Host As IRowHost
    Private WithEvents Band As RubberBand
    Private From As Point = Point.Empty
    Private OnRow As Integer = -1
    Private Holding As Boolean = False
    Private ReadOnly Kept As New HashSet(Of Integer)
    Private Moved As Boolean = False
    ''' <summary>
    ''' First and Last are the rows the band covered on the last drag event. 0 and -1 is the empty
    ''' range.
    ''' </summary>
    Private First As Integer = 0
    Private Last As Integer = -1
    Private Turn As Integer = 0
    Private Count As Integer = 0
    ''' <summary>
    ''' When the drag or the click is done.
    ''' </summary>
    Public Event Finished()
    Public Sub New(ByVal Host As IRowHost)
        Me.Host = Host
        Band = New RubberBand(Host.Surface)
    End Sub

    ''' <summary>
    ''' If the drag is going on.
    ''' </summary>
    Public ReadOnly Property Active As Boolean
        Get
            Return Band.Active
        End Get
    End Property

    ''' <summary>
    ''' Takes the press, so we know where the drag starts and if it should pile on top of the picks.
    ''' </summary>
    Public Sub Press(ByVal Spot As Point)
        If Band.Active Then Return
        ' Ctrl is read at the press. With it, the picks already in the list are copied into Kept
        ' and survive the whole drag. Without it, Kept stays empty.
        Holding = (RubberBand.Modifiers.Invoke() And Keys.Control) = Keys.Control : Kept.Clear()
        If Holding Then
            For Each i As Integer In Host.PickedRows() : Kept.Add(i) : Next
        End If
        ' The anchor is kept in content coordinates so it stays on the same row while the list
        ' scrolls.
        From = New Point(Spot.X, Spot.Y + Host.ContentTop()) : OnRow = Host.RowAt(Spot)
        ' An index past the end counts as no row, so a release without a drag clears instead of
        ' picking it.
        Count = Host.RowCount : If OnRow >= Count Then OnRow = -1
        Moved = False : First = 0 : Last = -1 : Turn = 0 : Band.Begin()
    End Sub

    Public Sub Release()
        Band.Release()
    End Sub

    ''' <summary>
    ''' When the rows beneath change out of our hands, so we can make good the picks we kept.
    ''' </summary>
    Public Sub Rebuilt()
        If Not Band.Active Then Return
        ' Forgetting the last range makes the next drag event rewrite every row it covers. Kept
        ' picks come back first, skipping rows that no longer exist.
        First = 0 : Last = -1 : Count = Host.RowCount
        Changing(Sub()
                     For Each i As Integer In Kept
                         If i < Host.RowCount Then Host.Pick(i, True)
                     Next
                 End Sub)
    End Sub

    Private Sub Changing(ByVal Work As Action)
        ' EndChanges runs even when the work throws, so the host is never left mid-batch.
        Host.BeginChanges() : Try : Work() : Finally : Host.EndChanges() : End Try
    End Sub

    ''' <summary>
    ''' Picks every row the band has rolled over, and scrolls when the band runs out of list.
    ''' </summary>
    Private Sub Band_Dragged(ByVal Spot As Point) Handles Band.Dragged
        Try
            ' At least one pixel per row, so the divisions below never divide by zero.
            Dim row As Integer = Math.Max(1, Host.RowHeight), total As Integer = Host.RowCount
            Dim list As Control = Host.Surface
            ' If the row count changed since the press or the last rebuild, the rows no longer
            ' match the band, so the drag ends. Moved is set so the end is not taken for a click.
            If total <> Me.Count Then Moved = True : Band.Finish() : Return

            If Moved Then
                ' Edge scrolling moves one row on every third event only, and only once the drag
                ' threshold was passed. It scrolls up above the rows, and down below the client
                ' area while the list has room to go.
                Turn = (Turn + 1) Mod 3
                If Turn = 0 Then
                    If Spot.Y < Host.RowsTop() Then Host.ScrollRows(-1) _
                    Else If Spot.Y > list.ClientSize.Height AndAlso Host.RoomBelow > 0 Then Host.ScrollRows(1)
                End If
            End If

            Dim now As New Point(Spot.X, Spot.Y + Host.ContentTop())
            Dim head As Boolean = False
            If Not Moved Then
                ' Nothing is picked until the pointer leaves the system drag rectangle. The first
                ' event past it is the head, which resets the picks.
                If Math.Abs(now.X - From.X) < SystemInformation.DragSize.Width AndAlso
                   Math.Abs(now.Y - From.Y) < SystemInformation.DragSize.Height Then Return
                Moved = True : head = True
            End If
            Dim top As Integer = Math.Min(From.Y, now.Y), bottom As Integer = Math.Max(From.Y, now.Y)
            ' Content pixels become rows. With a row height of 20, a band from 35 to 95 covers
            ' rows 1 to 4. A band wholly above the content, or starting at or below the last row's
            ' bottom, yields the empty range 0 to -1.
            Dim topRow As Integer = If(bottom < 0, 0, Math.Max(0, top) \ row)
            Dim botRow As Integer = If(bottom < 0, -1, Math.Min(total - 1, bottom \ row))
            If top >= total * row Then botRow = -1

            ' lo to hi spans both the previous and the new range, so rows the band has just left
            ' get unpicked as well as new rows picked.
            Dim lo As Integer = Integer.MaxValue, hi As Integer = -1
            If First <= Last Then lo = Math.Min(lo, First) : hi = Math.Max(hi, Last)
            If topRow <= botRow Then lo = Math.Min(lo, topRow) : hi = Math.Max(hi, botRow)
            If head OrElse topRow <> First OrElse botRow <> Last Then
                Changing(Sub()
                             If head Then
                                 ' On the first move, a drag without Ctrl starts from no picks.
                                 ' Kept picks are put back, skipping rows past the end.
                                 If Not Holding Then Host.PickNone()
                                 For Each i As Integer In Kept
                                     If i < total Then Host.Pick(i, True)
                                 Next
                             End If
                             For i As Integer = Math.Max(0, lo) To Math.Min(total - 1, hi)
                                 ' A row stays picked if it was kept at the press or lies inside
                                 ' the band. Only rows whose state differs are touched.
                                 Dim shouldBe As Boolean = Kept.Contains(i) OrElse
                                                           (i >= topRow AndAlso i <= botRow)
                                 If Host.IsPicked(i) <> shouldBe Then Host.Pick(i, shouldBe)
                             Next
                         End Sub)
            End If
            First = topRow : Last = botRow

            ' The anchor goes back to client coordinates with the current ContentTop, so after
            ' scrolling the drawn band still starts at the anchor row.
            Dim span As Integer = From.Y - Host.ContentTop()
            Band.Show(New Rectangle(Math.Min(From.X, Spot.X), Math.Min(span, Spot.Y),
                                   Math.Abs(Spot.X - From.X), Math.Abs(Spot.Y - span)))
        Catch ex As Exception : End Try
    End Sub

    ''' <summary>
    ''' Finishes the job, so a click on the list does right by it.
    ''' </summary>
    Private Sub Band_Ended() Handles Band.Ended
        Try
            ' No drag means a plain click. With Ctrl it toggles the row, and without Ctrl the row
            ' becomes the only pick. A click off the rows without Ctrl clears all picks.
            If Not Moved Then
                If OnRow >= 0 AndAlso OnRow < Host.RowCount Then
                    Changing(Sub()
                                 If Holding Then
                                     Host.Pick(OnRow, Not Host.IsPicked(OnRow))
                                 Else
                                     Host.PickNone() : Host.Pick(OnRow, True)
                                 End If
                             End Sub)
                    Host.Mark(OnRow)
                ElseIf Not Holding Then
                    Changing(Sub() Host.PickNone())
                End If
            ElseIf First <= Last AndAlso Last < Host.RowCount Then
                Host.Mark(Last)
            End If
        Catch ex As Exception : End Try
        ' Kept is cleared and Finished raised even when the work above failed.
        Kept.Clear() : RaiseEvent Finished()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Band.Dispose()
    End Sub
End Class
