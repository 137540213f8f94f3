' Handles what happens when rows or files are dragged onto the Songs list, along with rubber-band
' presses, edge auto-scrolling, the cross-fade controls, the context menu, teardown and background
' MIDI rendering. DragEnter and DragOver both go through Landing, which works out the insertion
' slot with Between, starts or stops edge scrolling through Crept, and moves the drop marker with
' Aim. DragDrop takes the slot before clearing the marker, then either rearranges internal rows
' carried in a Moved payload or gathers dropped files. Aiming, Creep and the Glanced cache are
' shared by these handlers and the Creeping timer. QueueRows exposes the list box to the band
' selection logic as rows.
Imports System.IO

Partial Public Class PlaylistBox
    Inherits System.Windows.Forms.UserControl

#Region "State"

    'All of PlaylistBox's state

#Region "Settings"

#End Region

#Region "FlexPlayer"

#End Region

    ''' <summary>
    ''' Fires every 100 ms while a drag hovers near the top or bottom edge, and each tick scrolls
    ''' one row in the direction held in Creep.
    ''' </summary>
    Private WithEvents Creeping As New Timer With {.Interval = 100}

#End Region

#Region "Band"

    ''' <summary>
    ''' Clears any pending carry by setting it to -1 before the band press reaches Lasso.
    ''' </summary>
    Private Sub Songs_BandPressed(Spot As Point) Handles Songs.BandPressed
        Carrying = -1
        If Lasso IsNot Nothing Then Lasso.Press(Spot)
    End Sub

    Private Sub Songs_BandReleased() Handles Songs.BandReleased
        If Lasso IsNot Nothing AndAlso Lasso.Active Then Lasso.Release()
    End Sub

    ''' <summary>
    ''' Returns True when the point is not over an item's text: while the lasso is active, outside
    ''' every row, or right of the measured text plus padding. Row At is measured in BoldSong when
    ''' that is set. For example, text 120 px wide and Spot.X of 131 gives 131 &gt; 130, so the
    ''' point counts as blank.
    ''' </summary>
    Private Function BlankAt(Spot As Point) As Boolean
        If Lasso IsNot Nothing AndAlso Lasso.Active Then Return True
        Dim Which As Integer = Songs.IndexFromPoint(Spot)
        If Which < 0 OrElse Which >= Songs.Items.Count Then Return True
        Dim Shown As Font = If(Which = At AndAlso BoldSong IsNot Nothing, BoldSong, Songs.Font)
        Dim Used As Integer = TextRenderer.MeasureText(CStr(Songs.Items(Which)), Shown, New Size(Integer.MaxValue, Songs.ItemHeight), TextFormatFlags.NoPrefix).Width
        Return Spot.X > 6 + Used + 4
    End Function

    ''' <summary>
    ''' Room's coordinates are mapped to Songs through screen space, so Lasso always receives points
    ''' in Songs' own coordinates.
    ''' </summary>
    Private Sub Room_MouseDown(sender As Object, e As MouseEventArgs) Handles Room.MouseDown
        If e.Button <> MouseButtons.Left OrElse Not Songs.Visible Then Return
        Songs.Focus()
        Carrying = -1
        If Lasso IsNot Nothing Then Lasso.Press(Songs.PointToClient(Room.PointToScreen(e.Location)))
    End Sub

#End Region

#Region "Dragging"

    Private Sub Songs_DragEnter(sender As Object, e As DragEventArgs) Handles Songs.DragEnter
        e.Effect = Landing(e)
    End Sub

    Private Sub Songs_DragOver(sender As Object, e As DragEventArgs) Handles Songs.DragOver
        e.Effect = Landing(e)
    End Sub

    ''' <summary>
    ''' -1 is the "no marker" value that Aim uses.
    ''' </summary>
    Private Sub Songs_DragLeave(sender As Object, e As EventArgs) Handles Songs.DragLeave
        Creeping.Stop()
        Aim(-1)
    End Sub

    ''' <summary>
    ''' Sets Creep from the pointer's distance to the list's edges, with a margin of 1.5 rows. With
    ''' ItemHeight 20 the margin is 30: y below 30 gives -1, y above height minus 30 gives 1, and
    ''' anything else gives 0, which stops the timer. The timer is started only when it is not
    ''' already running.
    ''' </summary>
    Private Sub Crept(e As DragEventArgs)
        Try
            Dim Spot As Point = Songs.PointToClient(New Point(e.X, e.Y))
            Dim Margin As Integer = CInt(Songs.ItemHeight * 1.5)
            If Spot.Y < Margin Then
                Creep = -1
            ElseIf Spot.Y > Songs.ClientSize.Height - Margin Then
                Creep = 1
            Else
                Creep = 0
            End If
            If Creep = 0 Then
                Creeping.Stop()
            ElseIf Not Creeping.Enabled Then
                Creeping.Start()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Stops itself when Creep is 0 or the list is empty. If the next top row would fall out of
    ''' range it just skips the tick and keeps running. After scrolling, it aims again from the live
    ''' mouse position, because the rows under a still pointer change as the list moves.
    ''' </summary>
    Private Sub Creeping_Tick(sender As Object, e As EventArgs) Handles Creeping.Tick
        Try
            If Creep = 0 OrElse Songs.Items.Count = 0 Then
                Creeping.Stop()
                Return
            End If
            Dim Top As Integer = Songs.TopIndex + Creep
            If Top < 0 OrElse Top >= Songs.Items.Count Then Return
            Songs.TopIndex = Top
            Dim Spot As Point = Songs.PointToClient(Control.MousePosition)
            Dim Under As Integer = Songs.IndexFromPoint(Spot)
            If Under >= 0 Then
                Dim Bounds As Rectangle = Songs.GetItemRectangle(Under)
                ' This is the same half-row rule Between uses. When no row is under the pointer,
                ' the previous aim stays.
                If Spot.Y > Bounds.Top + Bounds.Height \ 2 Then Under += 1
                Aim(Math.Max(0, Math.Min(Queue.Count, Under)))
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Songs_DragDrop(sender As Object, e As DragEventArgs) Handles Songs.DragDrop
        Creeping.Stop()
        Dim Insert As Integer = Between(e)  'Rows dropped right here, before the aim drops
        Aim(-1)
        ' A Moved payload from an internal drag is checked before any file drop. Its original row
        ' indices go to Rearrange along with the slot.
        Dim Rows As Moved = TryCast(Data(e, GetType(Moved)), Moved)
        If Rows IsNot Nothing Then
            Rearrange(Rows.Rows, Insert)
            Return
        End If
        Dim Names As List(Of String) = Files(e)
        If Names.Count > 0 Then Gather(Names, Insert)
    End Sub

    ''' <summary>
    ''' Returns Move for Moved payloads, Copy for file lists that Worth accepts, and None otherwise.
    ''' The marker is updated on every call and cleared when the drop would be refused.
    ''' </summary>
    Private Function Landing(e As DragEventArgs) As DragDropEffects
        Dim Insert As Integer = Between(e)
        Crept(e)
        If Data(e, GetType(Moved)) IsNot Nothing Then
            Aim(Insert)
            Return DragDropEffects.Move
        End If
        Dim Names As List(Of String) = Files(e)
        If Names.Count = 0 OrElse Not Worth(Names) Then
            Aim(-1)
            Return DragDropEffects.None
        End If
        Aim(Insert)
        Return DragDropEffects.Copy
    End Function

    ''' <summary>
    ''' Caches its verdict for the last "|"-joined name list in Glanced and GlancedWorth, so
    ''' repeated DragOver events for the same set skip the disk checks. It accepts as soon as any
    ''' resolved name is not an existing folder, or is a folder where Under(Path, 1, 1) or StoodFor
    ''' finds something. A dropped plain file is therefore accepted at once.
    ''' </summary>
    Private Function Worth(Coming As List(Of String)) As Boolean
        Dim Names As String = String.Join("|", Coming)
        If Names = Glanced Then Return GlancedWorth
        Dim Willing As Boolean = False
        For Each Name As String In Coming
            Dim Path As String = Stood(Name)
            If Not Directory.Exists(Path) OrElse Under(Path, 1, 1).Count > 0 OrElse StoodFor(Path).Count > 0 Then
                Willing = True
                Exit For
            End If
        Next
        Glanced = Names
        GlancedWorth = Willing
        Return Willing
    End Function

    ''' <summary>
    ''' Gives a slot from 0 to Queue.Count, where a point in a row's lower half means after that
    ''' row. For example, with row 3 at top 60 and height 20, y = 71 is past 70, so the slot is 4. A
    ''' point off the rows, or an exception, gives Queue.Count, the end.
    ''' </summary>
    Private Function Between(e As DragEventArgs) As Integer
        Try
            Dim Spot As Point = Songs.PointToClient(New Point(e.X, e.Y))
            Dim Row As Integer = Songs.IndexFromPoint(Spot)
            If Row < 0 Then Return Queue.Count
            Dim Bounds As Rectangle = Songs.GetItemRectangle(Row)
            If Spot.Y > Bounds.Top + Bounds.Height \ 2 Then Row += 1
            Return Math.Max(0, Math.Min(Queue.Count, Row))
        Catch ex As Exception
            Return Queue.Count
        End Try
    End Function

    ''' <summary>
    ''' Repaints only when the slot changes, so the constant DragOver events don't invalidate the
    ''' list each time.
    ''' </summary>
    Private Sub Aim(Where As Integer)
        If Aiming = Where Then Return
        Aiming = Where
        Songs.Invalidate()
    End Sub

    ''' <summary>
    ''' Returns Nothing both when the format is absent and when reading it throws.
    ''' </summary>
    Private Shared Function Data(e As DragEventArgs, Kind As Type) As Object
        Try
            If e.Data Is Nothing OrElse Not e.Data.GetDataPresent(Kind) Then Return Nothing
            Return e.Data.GetData(Kind)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Never returns Nothing. A missing or unreadable file drop yields an empty list.
    ''' </summary>
    Private Shared Function Files(e As DragEventArgs) As List(Of String)
        Try
            If e.Data Is Nothing OrElse Not e.Data.GetDataPresent(DataFormats.FileDrop) Then Return New List(Of String)
            Dim Paths As String() = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
            If Paths Is Nothing Then Return New List(Of String)
            Return Paths.ToList
        Catch ex As Exception
            Return New List(Of String)
        End Try
    End Function

    ''' <summary>
    ''' Expands dropped paths into track paths in drop order. A folder contributes Under(Item, 2,
    ''' 500), or its shortcuts from StoodFor when that finds nothing. A path that is neither an
    ''' existing folder nor an existing file adds nothing.
    ''' </summary>
    Private Function Spread(Dropped As IEnumerable(Of String)) As List(Of String)
        Dim Names As New List(Of String)
        For Each Item In Dropped
            Try
                If Directory.Exists(Item) Then
                    Dim Tracks As List(Of String) = Under(Item, 2, 500)
                    If Tracks.Count = 0 Then Tracks = StoodFor(Item)
                    Names.AddRange(Tracks)
                ElseIf File.Exists(Item) Then
                    Names.Add(Item)
                End If
            Catch ex As Exception
                'An item that vanished or can't be read just isn't added
            End Try
        Next
        Return Names
    End Function

    ''' <summary>
    ''' Looks only at .lnk files directly in the folder, sorted by name ignoring case in the current
    ''' culture. When Stood returns the path unchanged the shortcut is skipped. A target is kept
    ''' only if it exists and AlbumArt.IsMusic accepts it. On an error, whatever was found so far is
    ''' returned.
    ''' </summary>
    Private Function StoodFor(FolderPath As String) As List(Of String)
        Dim Tracks As New List(Of String)
        Try
            For Each Sorted As String In Directory.EnumerateFiles(FolderPath, "*.lnk").OrderBy(Function(P As String) P, StringComparer.CurrentCultureIgnoreCase)
                Dim Path As String = Stood(Sorted)
                If Path = Sorted Then Continue For
                If File.Exists(Path) AndAlso AlbumArt.IsMusic(Path) Then Tracks.Add(Path)
            Next
        Catch ex As Exception
        End Try
        Return Tracks
    End Function

#End Region

#Region "Layout"

    ''' <summary>
    ''' Centres the three choices as a group, never starting left of 4, and spaces them by Between_.
    ''' The slider and the label are stretched to the client width less 8, but never narrower than
    ''' 80.
    ''' </summary>
    Private Sub Spread_()
        Dim Width As Integer = Never_.Width + Auto_.Width + Always_.Width + 28
        Dim Left As Integer = Math.Max(4, (Joins.ClientSize.Width - Width) \ 2)
        For Each Choice In {Never_, Auto_, Always_}
            Choice.Left = Left
            Left += Choice.Width + Between_
        Next
        Slider.Left = 4
        Slider.Width = Math.Max(80, Joins.ClientSize.Width - 8)
        Says.Left = 4
        Says.Width = Slider.Width
    End Sub

    ''' <summary>
    ''' A positive Join reads as a cross-fade, a negative one as a gap with its sign dropped, and
    ''' zero as neither. For example, Join of -1.5 gives "1.5s gap".
    ''' </summary>
    Private Sub Told_()
        Select Case True
            Case Join > 0
                Says.Text = Spelled(Join) & " cross-fade"
            Case Join < 0
                Says.Text = Spelled(-Join) & " gap"
            Case Else
                Says.Text = "no gap, no fade"
        End Select
    End Sub

    ''' <summary>
    ''' Uses at most two decimals and drops trailing zeros: 2.25 gives "2.25s" and 3 gives "3s". The
    ''' decimal separator follows the current culture.
    ''' </summary>
    Private Shared Function Spelled(Seconds As Double) As String
        Return Seconds.ToString("0.##") & "s"
    End Function

#End Region

#Region "Settings"

    ''' <summary>
    ''' The slider moves in quarter seconds, and "/" divides as floating point, so Value 6 gives
    ''' Join 1.5. While Quiet_ is set, neither Join nor SettingsChanged is touched.
    ''' </summary>
    Private Sub Slider_Changed(sender As Object, e As EventArgs) Handles Slider.ValueChanged
        If Quiet_ Then Return
        Join = Slider.Value / 4
        RaiseEvent SettingsChanged()
    End Sub

    Private Sub Choice_Changed(sender As Object, e As EventArgs) Handles Never_.CheckedChanged, Auto_.CheckedChanged, Always_.CheckedChanged
        If Quiet_ Then Return
        ' Anything neither Never nor Always is Auto.
        Dim Chosen As Crossings = If(Never_.Checked, Crossings.Never, If(Always_.Checked, Crossings.Always, Crossings.Auto))
        ' Switching radio buttons raises CheckedChanged on both the one being cleared and the one
        ' being set. This check lets only the first real change raise SettingsChanged.
        If Chosen = Fades Then Return
        Fades = Chosen
        RaiseEvent SettingsChanged()
    End Sub

#End Region

#Region "Right Click"

    ''' <summary>
    ''' The menu starts empty, and Sheet_Opening fills it each time it opens.
    ''' </summary>
    Private Sub Menu_()
        Dim Menu As New ContextMenuStrip
        AddHandler Menu.Opening, AddressOf Sheet_Opening
        Songs.ContextMenuStrip = Menu
    End Sub

    ''' <summary>
    ''' The menu is filled afresh on each opening, by the host's Verbs for the picked tracks; an
    ''' empty one is not shown.
    ''' </summary>
    Private Sub Sheet_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs)
        Dim Menu = DirectCast(sender, ContextMenuStrip)
        Menu.Items.Clear()
        Dim Paths = SelectedPaths
        If Verbs IsNot Nothing AndAlso Paths.Count > 0 Then Verbs.Invoke(Menu.Items, Paths)
        e.Cancel = Menu.Items.Count = 0
    End Sub

#End Region

#Region "Bar"

    Private Sub Bar_Went(Forward As Boolean) Handles Bar.Went
        If Forward Then
            Ahead()
        Else
            Back()
        End If
    End Sub

    Private Sub Bar_Stirred() Handles Bar.Stirred
        Shuffle()
    End Sub

#End Region

#Region "Window"

    ''' <summary>
    ''' Detaches the handlers from PlayerLevel, ReplayGain and FileChanges first, so those events
    ''' stop calling into this control. The two Try blocks are independent: a failure in the first
    ''' still lets PlayerHalf and HopTip be released, and MyBase.Dispose runs in every case.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            RemoveHandler PlayerLevel.Changed, AddressOf Leveled
            RemoveHandler ReplayGain.Changed, AddressOf Retrimmed
            RemoveHandler FileChanges.Moved, AddressOf Track_Moved
            RemoveHandler FileChanges.Gone, AddressOf Track_Gone
            RemoveHandler FileChanges.Releasing, AddressOf Track_Releasing
            RemoveHandler FileChanges.Stayed, AddressOf Track_Stayed
            Try
                If Lasso IsNot Nothing Then Lasso.Dispose()
                EndFullScreen()
                Quiet()
                Clock.Stop()
                If Engine IsNot Nothing Then Engine.Dispose()
            Catch ex As Exception
            End Try
            Try
                ' PlayerHalf is taken out of Lent, if Lent is still alive, before PlayerHalf is
                ' disposed.
                If Lent IsNot Nothing AndAlso Not PlayerHalf.IsDisposed Then
                    If Not Lent.IsDisposed Then Lent.Controls.Remove(PlayerHalf)
                    PlayerHalf.Dispose()
                End If
                Lent = Nothing
                HopTip.Dispose()
            Catch ex As Exception
            End Try
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

#Region "Room"

    ''' <summary>
    ''' Presents the BandListBox as rows. Each item is a row, the content offset is TopIndex times
    ''' ItemHeight, and rows start at 0.
    ''' </summary>
    Private NotInheritable Class QueueRows : Implements IRowHost
        Private ReadOnly Box As BandListBox

        Public Sub New(Box As BandListBox)
            Me.Box = Box
        End Sub

        Public ReadOnly Property Surface As Control Implements IRowHost.Surface
            Get
                Return Box
            End Get
        End Property

        Public ReadOnly Property RowCount As Integer Implements IRowHost.RowCount
            Get
                Return Box.Items.Count
            End Get
        End Property

        Public ReadOnly Property RowHeight As Integer Implements IRowHost.RowHeight
            Get
                Return Box.ItemHeight
            End Get
        End Property

        Public Function ContentTop() As Integer Implements IRowHost.ContentTop
            Return Box.TopIndex * Box.ItemHeight
        End Function

        Public Function RowsTop() As Integer Implements IRowHost.RowsTop
            Return 0
        End Function

        Public Sub Mark(Row As Integer) Implements IRowHost.Mark
            Box.SetCaret(Row)
        End Sub

        ''' <summary>
        ''' Ignores any delta that would move the top row outside the items.
        ''' </summary>
        Public Sub ScrollRows(Delta As Integer) Implements IRowHost.ScrollRows
            Dim Top As Integer = Box.TopIndex + Delta
            If Top >= 0 AndAlso Top < Box.Items.Count Then Box.TopIndex = Top
        End Sub

        ''' <summary>
        ''' Counts the rows below the visible page: items, minus rows that fit (at least 1), minus
        ''' TopIndex. For example, 50 items with a height of 200 and ItemHeight 20 gives 10 visible
        ''' rows, and TopIndex 5 gives 35. The result can be negative.
        ''' </summary>
        Public Function RoomBelow() As Integer Implements IRowHost.RoomBelow
            Return Box.Items.Count - Math.Max(1, Box.ClientSize.Height \ Math.Max(1, Box.ItemHeight)) - Box.TopIndex
        End Function

        Public Function RowAt(Spot As Point) As Integer Implements IRowHost.RowAt
            Return Box.IndexFromPoint(Spot)
        End Function

        Public Function IsPicked(Row As Integer) As Boolean Implements IRowHost.IsPicked
            Return Box.GetSelected(Row)
        End Function

        Public Sub Pick(Row As Integer, Picked As Boolean) Implements IRowHost.Pick
            Box.SetSelected(Row, Picked)
        End Sub

        Public Sub PickNone() Implements IRowHost.PickNone
            Box.ClearSelected()
        End Sub

        ''' <summary>
        ''' Copies the indices into a new list, so later selection changes don't disturb the
        ''' caller's enumeration.
        ''' </summary>
        Public Function PickedRows() As IEnumerable(Of Integer) Implements IRowHost.PickedRows
            Return Box.SelectedIndices.Cast(Of Integer)().ToList
        End Function

        Public Sub BeginChanges() Implements IRowHost.BeginChanges
            Box.BeginUpdate()
        End Sub

        Public Sub EndChanges() Implements IRowHost.EndChanges
            Box.EndUpdate()
        End Sub
    End Class

    ''' <summary>
    ''' Carries the row indices of an internal drag, which DragDrop and Landing look for before
    ''' files.
    ''' </summary>
    Public NotInheritable Class Moved
        Public ReadOnly Rows As List(Of Integer)

        Public Sub New(Which As IEnumerable(Of Integer))
            Rows = Which.ToList
        End Sub
    End Class

#End Region

#Region "Staging"

    ''' <summary>
    ''' Renders inside a Busy scope, and an empty result or an exception marks the track Unmakeable.
    ''' Playback starts only if the control is alive, At is still Which, and that slot still holds
    ''' the same track ignoring case, since the queue may change during the await.
    ''' </summary>
    Private Async Sub Prepare_(Which As Integer, Track As String)
        Using Lock As New Busy(False)
            Try
                Dim Rendered As String = Await MidiRender.RenderAsync(Track)
                If Rendered = "" Then Unmakeable.Add(Track)
            Catch ex As Exception
                Unmakeable.Add(Track)
            End Try
        End Using
        If IsDisposed OrElse At <> Which OrElse Which >= Queue.Count OrElse Not String.Equals(Queue(Which), Track, StringComparison.OrdinalIgnoreCase) Then Return
        PlayAt(Which)
    End Sub

    ''' <summary>
    ''' Renders the next track early only when the current one is not Unmade and the one given by
    ''' Following(At) is a different, Unmade track. Foreseen.Add returning False stops a second
    ''' render of a track already in progress, and the track is removed from it after the await.
    ''' </summary>
    Private Async Sub Prefetch()
        Try
            If At < 0 OrElse At >= Queue.Count OrElse Unmade(Queue(At)) Then Return
            Dim Upcoming As Integer = Following(At)
            If Upcoming < 0 OrElse Upcoming = At OrElse Not Unmade(Queue(Upcoming)) Then Return
            Dim Track As String = Queue(Upcoming)
            If Not Foreseen.Add(Track) Then Return
            Dim Rendered As String = ""
            Try
                Rendered = Await MidiRender.RenderAsync(Track)
            Catch ex As Exception
            End Try
            Foreseen.Remove(Track)
            If Rendered = "" Then Unmakeable.Add(Track)
        Catch ex As Exception
        End Try
    End Sub

#End Region
End Class
