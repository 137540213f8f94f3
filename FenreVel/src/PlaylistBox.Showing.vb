Imports System.ComponentModel
Imports FenreVel.DataStructures
Imports FenreVel.Library
Imports FenreVel.Music

Partial Public Class PlaylistBox
    Inherits UserControl

    ' ----- Films -----
    ' The film surface is created on first use and added to the slide-out pane.
    ' It is hidden while there is no video, so a music track keeps the art in full
    Private Sub ShowFilm(ByVal Yes As Boolean)
        If Film Is Nothing OrElse Film.IsDisposed Then Exit Sub
        If Yes Then
            ' The film fills the slide-out surface in place of the art
            If Film.Dock <> DockStyle.Fill Then Film.Dock = DockStyle.Fill
            If Sleeve.Visible Then Sleeve.Visible = False
        Else
            ' A cleared surface collapses to nothing, never a black strip
            If Film.Dock <> DockStyle.Top Then Film.Dock = DockStyle.Top
            If Film.Height <> 0 Then Film.Height = 0
            If Not Sleeve.Visible Then Sleeve.Visible = True
        End If
    End Sub

    ' The film surface on demand: created once and wired to the toolbar. Hands back
    ' the surface, nothing on any trouble
    Private Function FilmVoice() As MediaBox
        ' Reuse a live surface
        If Film IsNot Nothing AndAlso Not Film.IsDisposed Then Return Film
        ' Any creation trouble leaves no surface half-built
        Try
            Film = New MediaBox(True) With {.Name = "Film", .Dock = DockStyle.Top, .Height = 0, .AutoPlay = True}
            Pane.Controls.Add(Film)
            ' The film takes Aside's place in the z-order, just ahead of it. WinForms docks from
            ' the back of the z-order forward, so this decides which of the two claims its edge
            ' first.
            Pane.Controls.SetChildIndex(Film, Pane.Controls.GetChildIndex(Aside))
            ' Wire the toolbar, its return, the play toggle and the position nudge
            Film.HostBar = Bar
            Film.HostRestore = AddressOf BarHome
            Film.HostToggle = AddressOf Toggle
            Film.HostNudge = AddressOf Nudge
            ' Touch the handle so the window exists before the host binds its video view to it
            Dim FilmPort As IntPtr = Film.Handle
            ' Raised only after the wiring and the handle, so handlers get a finished surface.
            RaiseEvent FilmMade(Film)
            Return Film
        Catch Trouble As Exception
            ' Clearing the field makes the next call try again from the start instead of reusing a
            ' partial surface.
            Film = Nothing
            Return Nothing
        End Try
    End Function

    ' Puts the toolbar back on the player and lays the player out again
    Private Sub BarHome()
        Try
            ' A callback can arrive after teardown, when the player is already disposed.
            If IsDisposed OrElse PlayerHalf.IsDisposed Then Exit Sub
            Bar.Visible = True
            ' Adding the bar here takes it off whichever parent held it, since a control has one
            ' parent.
            PlayerHalf.Controls.Add(Bar)
            Lay(IsExpanded OrElse _Solo)
        Catch
        End Try
    End Sub

    ' ----- Expand -----

    ' ----- Solo -----
    ' A quiet player for a View to borrow: no list and no inserts, the Room taking
    ' the place of the song list
    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property Solo() As Boolean
        Get
            Return _Solo
        End Get
        Set(ByVal Value As Boolean)
            ' An unchanged value returns early, so the layout is not redone.
            If _Solo = Value Then Exit Property
            _Solo = Value
            Bar.Queue = Not Value
            Joins.Visible = Not Value
            Aside.Visible = Not Value
            Songs.Visible = Not Value
            ' Hidden at first in solo, where ShowWords decides whether it shows.
            Room.Visible = Not Value
            If Value Then
                ' Lays the player out whole and docks the Room across the bottom,
                ' invisible until there are words to show
                Lay(True)
                Room.Dock = DockStyle.Bottom
                Room.Height = 160
                ' At index 0 the player docks last and fills whatever the Room leaves. The Room,
                ' at the last index, docks first along the bottom.
                Me.Controls.SetChildIndex(PlayerHalf, 0)
                Me.Controls.SetChildIndex(Room, Me.Controls.Count - 1)
            Else
                ' Restores the layout and both lists
                Room.Dock = DockStyle.Fill
                Lay(IsExpanded)
                ' Shown explicitly, since Lay only docks.
                Songs.Visible = True
                Joins.Visible = True
                Aside.Visible = True
                ' At the front the Fill-docked Room is laid out last, after the other children
                ' have taken their edges.
                Me.Controls.SetChildIndex(Room, 0)
            End If
            ' Resets the words, so the Room or the Songs show as they should
            ShowWords()
        End Set
    End Property

    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    ReadOnly Property IsExpanded As Boolean
        Get
            ' The playlist counts as expanded exactly while some host holds the player.
            Return Lent IsNot Nothing
        End Get
    End Property

    Function IsLentTo(ByVal Where As Control) As Boolean
        ' Identity comparison, so only the very host control counts.
        Return Where IsNot Nothing AndAlso Lent IsNot Nothing AndAlso Object.ReferenceEquals(Lent, Where)
    End Function

    ''' <summary>
    ''' Moves the player into a host View. Returns True only when the move happened.
    ''' </summary>
    Function Expand(ByVal Into As Control) As Boolean
        Try
            ' Refuses, rather than throws, when already lent, in solo, or torn down.
            If IsDisposed OrElse PlayerHalf.IsDisposed OrElse Lent IsNot Nothing OrElse _Solo Then Return False
            ' A control cannot host itself, so the playlist is refused as a host.
            If Into Is Nothing OrElse Into.IsDisposed OrElse Into Is Me Then Return False
            ' Leaves a full screen first, so its window goes before the surface moves
            EndFullScreen()
            ' Frees the focus while the controls still stand
            ReleaseFocus()
            Me.Controls.Remove(PlayerHalf)
            Into.Controls.Add(PlayerHalf)
            ' Lent must be set before SeeHop, which reads IsExpanded for the button's face.
            Lent = Into
            Lay(True)
            SeeHop()
            RaiseEvent Expanded()
            Return True
        Catch
            Return False
        End Try
    End Function

    ' ----- Contract -----
    Sub Contract()
        Try
            ' Brings the player back from its host. Does nothing when not lent.
            If Lent Is Nothing Then Exit Sub
            ' A player disposed along with its host cannot come back, so the host is only
            ' forgotten.
            If PlayerHalf.IsDisposed Then Lent = Nothing : Exit Sub
            ' Leaves a full screen first, so its window goes before the surface moves
            EndFullScreen()
            ' Frees the focus while the controls still stand
            ReleaseFocus()
            Dim From As Control = Lent
            ' Lent is cleared before the move, so a failure part way leaves IsExpanded false
            ' rather than pointing at the old host.
            Lent = Nothing
            ' A disposed host is not touched.
            If Not From.IsDisposed Then From.Controls.Remove(PlayerHalf)
            ' Back onto the slide-out. When the playlist itself is already disposed
            ' the player is disposed instead of kept
            If IsDisposed Then PlayerHalf.Dispose() : Exit Sub
            Me.Controls.Add(PlayerHalf)
            Lay(False)
            SeeHop()
            RaiseEvent Contracted()
        Catch
        End Try
    End Sub

    Private Sub EndFullScreen()
        ' Leaves a full screen, the film's first, then the stage window
        Try
            If Film IsNot Nothing AndAlso Not Film.IsDisposed AndAlso Film.IsFullScreen Then
                Film.FullScreen()
            End If
            If Stage_ IsNot Nothing AndAlso Not Stage_.IsDisposed Then
                ' Closing the stage also runs its FormClosed handler.
                Stage_.Close()
            End If
        Catch
        End Try
    End Sub

    Private Sub ReleaseFocus()
        ' Takes the focus off the player before its controls move
        Try
            ' When focus is elsewhere the form's active control is left alone.
            If Not PlayerHalf.ContainsFocus Then Exit Sub
            Dim Form As Form = Me.FindForm()
            If Form IsNot Nothing Then Form.ActiveControl = Nothing
        Catch
        End Try
    End Sub

    Private Sub Lay(ByVal Away As Boolean)
        Try
            ' ResumeLayout sits in Finally, so layout always resumes. With no Catch here, an
            ' exception still reaches the caller.
            PlayerHalf.SuspendLayout()
            If Away Then
                ' Fills the whole host, the bar and the playing song at the bottom
                PlayerHalf.Dock = DockStyle.Fill
                Playing_.Dock = DockStyle.Bottom
                Bar.Dock = DockStyle.Bottom
                Pane.Dock = DockStyle.Fill
                Aside.Dock = DockStyle.Right
                ' Index 0 is docked last, so Pane fills what is left. Playing_ docks before Bar
                ' and takes the lowest strip, with Bar above it.
                PlayerHalf.Controls.SetChildIndex(Pane, 0)
                PlayerHalf.Controls.SetChildIndex(Bar, 1)
                PlayerHalf.Controls.SetChildIndex(Playing_, 2)
            Else
                ' Back to the slide-out layout, at the playlist's own sizes
                PlayerHalf.Dock = DockStyle.Top
                ' Fill discards the height, so the slide-out sizes have to be set again on the way
                ' back.
                PlayerHalf.Height = StripHalf
                Playing_.Dock = DockStyle.Top
                Bar.Dock = DockStyle.Top
                Pane.Dock = DockStyle.Top
                Aside.Dock = DockStyle.Left
                Pane.Height = PaneHeight
                ' Docked from the highest index down: Pane takes the top, then Bar below it, then
                ' Playing_ below that.
                PlayerHalf.Controls.SetChildIndex(Playing_, 0)
                PlayerHalf.Controls.SetChildIndex(Bar, 1)
                PlayerHalf.Controls.SetChildIndex(Pane, 2)
                ' Sending the player to the back of the playlist's z-order makes it dock first, so
                ' it takes the top edge before the other children.
                Me.Controls.SetChildIndex(PlayerHalf, Me.Controls.Count - 1)
            End If
        Finally
            PlayerHalf.ResumeLayout(True)
        End Try
    End Sub

    Private Sub SeeHop()
        ' The Hop button's face: expand while on the slide-out, dock while in a View
        Hop.Image = If(IsExpanded, My.Resources.button_dock, My.Resources.button_expand)
        HopTip.SetToolTip(Hop, If(IsExpanded, "Return the player to the slide-out", "Open the player in a View"))
        ' HasWords depends on IsExpanded, so it is recomputed whenever the player moves.
        Bar.HasWords = WordsAvailable()
    End Sub

    Private Sub Hop_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Hop.Click
        ' The host of the View decides; the playlist only asks
        If IsExpanded Then
            RaiseEvent ContractAsked()
        Else
            RaiseEvent ExpandAsked()
        End If
    End Sub

    ' True when the toolbar's lyrics toggle means something right now: subtitles
    ' on a film, or lyrics on music that has some
    Private Function WordsAvailable() As Boolean
        If OnFilm Then
            Return Film IsNot Nothing AndAlso Film.SubtitleCount > 0
        Else
            ' In a View the toggle needs timed lyrics; on the slide-out any lyrics count.
            Return If(IsExpanded, Lyric.IsTimed, Lyric.HasAny)
        End If
    End Function

    ' Reports the playing film to the toolbar, and advances once when it ends
    Private Sub ReportFilm()
        ' Only while a queue position is playing.
        If Film IsNot Nothing AndAlso Not Film.IsDisposed AndAlso At >= 0 Then
            ' The last positive length is kept, so a 0 reported while loading does not replace it.
            If Film.Length > 0 Then FilmLength = Film.Length
            Bar.Show_(Film.IsPlaying, Film.Position, Film.Length)
            Bar.HasWords = Film.SubtitleCount > 0
            Bar.Steps = Film.StepsShown
            Bar.Caption = Film.ParkedCaption
            ShowFilm(Film.HasVideo)
            ' Reports the film's position at the set interval
            If Film.IsPlaying Then
                ' The interval has a floor of one second. A FilmBeatSeconds of 0 or less still
                ' reports at most once a second.
                If Net48.GetElapsedTime(BeatAt).TotalSeconds >= Math.Max(1, FilmBeatSeconds) Then
                    ' The interval is measured from the last report, not from the start of
                    ' playback.
                    BeatAt = Stopwatch.GetTimestamp()
                    RaiseEvent FilmMoved(FilmTrack, Film.Position, Film.Length)
                End If
            End If
            ' Advances once, however the film ends
            If Film.HasEnded AndAlso Not Ending Then
                Ending = True
                Finished()
            End If
        End If
    End Sub

    ' ----- Captions -----
    ' Subtitles on a film, lyrics on music that has words
    Private Sub Captioning()
        If OnFilm Then
            If Film IsNot Nothing Then Film.CaptionsOn(Bar)
        ElseIf WordsAvailable() Then
            LyricsOn = Not LyricsOn
            ShowWords()
        End If
    End Sub

    ' ----- Words -----
    ' The lyrics reader, supplied by the host
    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property Words() As Func(Of String, TrackWords)
        Get
            Return _Words
        End Get
        Set(ByVal Value As Func(Of String, TrackWords))
            _Words = Value
        End Set
    End Property

    ' True while lyrics are shown on music; a film shows subtitles instead
    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property LyricsShown() As Boolean
        Get
            ' LyricsOn alone is not enough: there must be lyrics, and no film.
            Return LyricsOn AndAlso Lyric.HasAny AndAlso Not OnFilm
        End Get
    End Property

    ' ----- Lyrics -----
    ' Shows plain lyrics in place of the song list, or timed lyrics in the two
    ' sung lines, and marks the toolbar's lyrics toggle to match
    Private Sub ShowWords()
        Dim Lyrics As Boolean = LyricsShown
        Bar.WordsLit = Lyrics
        Dim Stored As Boolean = Lyrics AndAlso Not Lyric.IsTimed
        Verses.Visible = Stored
        If Stored Then Verses.Text = Lyric.Flat.Replace(vbLf, vbCrLf)
        ' The song list never shows in solo.
        Songs.Visible = Not Stored AndAlso Not _Solo
        ' In solo the Room shows only while plain lyrics do
        If _Solo Then Room.Visible = Stored
        Dim Big As Boolean = Lyrics AndAlso Lyric.IsTimed
        Sung_.Visible = Big
        Next__.Visible = Big
        ' Cleared so stale lines do not show when the labels come back.
        If Not Big Then
            Sung_.Text = ""
            Next__.Text = ""
        End If
    End Sub

    ' Shows the timed line at the position and the one after it
    Private Sub Sing(ByVal Position As Long)
        Dim Line As Integer = LyricsText.Current(Lyric.Timed, Position)
        Dim Heard As String = If(Line >= 0, Lyric.Timed(Line).Text, "")
        Dim Coming As String = If(Line + 1 < Lyric.Timed.Count, Lyric.Timed(Line + 1).Text, "")
        ' Setting only on change avoids a repaint on every position report.
        If Sung_.Text <> Heard Then Sung_.Text = Heard
        If Next__.Text <> Coming Then Next__.Text = Coming
    End Sub

    ' ----- Full screen -----
    ' A film goes full screen on its own surface; otherwise the art is shown on a
    ' Stage window
    Sub FullScreen()
        If OnFilm AndAlso Film IsNot Nothing Then Film.FullScreen() : Exit Sub
        ' No film loaded yet but one queued: makes the film surface and uses that
        If Not OnFilm AndAlso Not FilmPending Then
            ' The playing track, else the first queued, else "". For example, At = -1 with three
            ' tracks gives Queue(0).
            Dim Track As String = If(At >= 0 AndAlso At < Queue.Count, Queue(At), If(Queue.Count > 0, Queue(0), ""))
            If Track <> "" AndAlso Playback.IsFilm(Track) Then
                Dim Surface As MediaBox = FilmVoice()
                ' When the surface cannot be made, this falls through to the stage window with the
                ' art.
                If Surface IsNot Nothing Then Surface.FullScreen() : Exit Sub
            End If
        End If
        ' Only one stage at a time; an open one is brought forward.
        If Stage_ IsNot Nothing AndAlso Not Stage_.IsDisposed Then
            Stage_.Activate()
            Exit Sub
        End If
        Dim New_ As New Stage(Me) With {.Picture = Sleeve.Image}
        AddHandler New_.Toggled, Sub() Toggle()
        AddHandler New_.Skipped, Sub(Forward As Boolean)
                                     If Forward Then
                                         Ahead()
                                     Else
                                         Back()
                                     End If
                                 End Sub
        AddHandler New_.FormClosed, AddressOf StageClosed
        ' Stored before Show, so IsFullScreen already holds while the window opens.
        Stage_ = New_
        ' Shown owned by the form, so it stays in front of it.
        New_.Show(Me.FindForm())
    End Sub

    ' The stage window has closed, so the next full screen makes a new one
    Private Sub StageClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
        Stage_ = Nothing
    End Sub

    ' True while the playlist fills a screen, on its stage window or its film
    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property IsFullScreen() As Boolean
        Get
            ' An open stage counts as full screen for as long as it is not disposed.
            Return (Film IsNot Nothing AndAlso Not Film.IsDisposed AndAlso Film.IsFullScreen) OrElse
                (Stage_ IsNot Nothing AndAlso Not Stage_.IsDisposed)
        End Get
    End Property

    ' ----- Stage -----
    ' Keeps the open stage window's picture on the current art
    Private Sub Staged()
        Try
            If Stage_ Is Nothing OrElse Stage_.IsDisposed Then Exit Sub
            Stage_.Picture = Sleeve.Image
        Catch
        End Try
    End Sub

    ' ----- Cover -----
    ' Shows the playing track's (or the first one's) album art
    Private Sub Cover()
        ' Covering must set the image before Staged copies it to the stage.
        Covering()
        Staged()
        Said()
    End Sub

    ' The track's artwork: the embedded cover from the host, else the album
    ' folder's art, else the placeholder
    Private Sub Covering()
        ' Same choice of track as FullScreen: playing, else first, else "".
        Dim Track As String = If(At >= 0 AndAlso At < Queue.Count, Queue(At), If(Queue.Count > 0, Queue(0), ""))
        If Track = "" Then
            Sleeve.Image = NoCover : Exit Sub
        End If
        Try
            Dim Embedded As Image = EmbeddedArt(Track)
            If Embedded IsNot Nothing Then
                Sleeve.Image = Embedded : Exit Sub
            End If
            Dim Path As String = AlbumArt.In_(IO.Path.GetDirectoryName(Track))
            If Path = "" Then
                Sleeve.Image = NoCover : Exit Sub
            End If
            ' Reading the whole file first leaves no handle open on the art file.
            Using Source As New IO.MemoryStream(IO.File.ReadAllBytes(Path))
                Using Loaded As Image = Image.FromStream(Source)
                    Sleeve.Image = New Bitmap(Loaded)
                End Using
            End Using
        Catch
            ' Any failure, from the host or the file, ends on the placeholder.
            Sleeve.Image = NoCover
        End Try
    End Sub

    ' ----- EmbeddedArt -----
    ' The embedded artwork of a track, through the host. Nothing on no host, no
    ' art, or any bad data
    Private Function EmbeddedArt(ByVal Track As String) As Image
        ' Read once into a local, so the check and the call use the same delegate.
        Dim Art As Func(Of String, Image) = Sleeves
        If Art Is Nothing Then Return Nothing
        Try
            Return Art(Track)
        Catch
            Return Nothing
        End Try
    End Function

    ' ----- Redraw -----
    ' Refills the Songs box from the queue, keeping the scroll position and the
    ' lasso's selection
    Private Sub Redraw()
        Try
            Dim Lassoed As Boolean = Lasso IsNot Nothing AndAlso Lasso.Active
            ' TopIndex is read before Clear resets it.
            Dim Top As Integer = Songs.TopIndex
            Songs.BeginUpdate()
            Songs.Items.Clear()
            For Each Track As String In Queue
                Songs.Items.Add(Calls(Track))
            Next
            ' Restored only while still in range; 0 needs nothing.
            If Top > 0 AndAlso Top < Songs.Items.Count Then Songs.TopIndex = Top
            ' Scrolls once, when the playing track changes
            If At <> ScrolledFor Then
                ScrolledFor = At
                If At >= 0 AndAlso At < Songs.Items.Count Then
                    ' Brings the playing track into view when it lies outside the visible rows
                    Dim Fit As Integer = Math.Max(1, Songs.ClientSize.Height \ Math.Max(1, Songs.ItemHeight))
                    If At < Songs.TopIndex OrElse At >= Songs.TopIndex + Fit Then Songs.TopIndex = At
                End If
            End If
            ' The list was refilled, so the lasso rebuilds against the new items.
            If Lassoed Then Lasso.Rebuilt()
            Songs.EndUpdate()
            Songs.Invalidate()
            RaiseEvent Changed_()
            Prefetch()
        Catch
        End Try
    End Sub

    ' True for a MIDI track while the MIDI renderer is not ready, drawn in gray
    Private Function Voiceless(ByVal Index As Integer) As Boolean
        Try
            If Index < 0 OrElse Index >= Queue.Count Then Return False
            Return MidiRender.IsMidi(Queue(Index)) AndAlso Not MidiRender.ReadyAsKnown
        Catch
            Return False
        End Try
    End Function

    ' ----- Rows -----
    ' Paints a row: the selection, the playing track in bold, a gray MIDI that
    ' cannot play yet, and the drop rule while dragging
    Private Sub Songs_DrawItem(ByVal sender As Object, ByVal e As DrawItemEventArgs) Handles Songs.DrawItem
        ' An empty list can still ask to draw index -1.
        If e.Index >= 0 AndAlso e.Index < Songs.Items.Count Then
            Dim Playing As Boolean = e.Index = At
            Dim Selected As Boolean = (e.State And DrawItemState.Selected) = DrawItemState.Selected
            Dim Ink As Color
            Using Fill As New SolidBrush(If(Selected, SystemColors.Highlight, Songs.BackColor))
                e.Graphics.FillRectangle(Fill, e.Bounds)
            End Using
            Ink = If(Selected, SystemColors.HighlightText, Songs.ForeColor)
            ' Gray only when unselected, so highlight text stays readable.
            If Not Selected AndAlso Voiceless(e.Index) Then Ink = SystemColors.GrayText
            If Playing Then
                If BoldSong Is Nothing OrElse BoldSong.Name <> Songs.Font.Name OrElse BoldSong.Size <> Songs.Font.Size OrElse BoldSong.Unit <> Songs.Font.Unit Then
                    If BoldSong IsNot Nothing Then BoldSong.Dispose()
                    BoldSong = New Font(Songs.Font, FontStyle.Bold)
                End If
            End If
            TextRenderer.DrawText(e.Graphics, CStr(Songs.Items(e.Index)), If(Playing, BoldSong, Songs.Font),
                New Rectangle(e.Bounds.Left + 6, e.Bounds.Top, e.Bounds.Width - 10, e.Bounds.Height), Ink,
                TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis)
            ' Aiming at a row draws the rule above it. Aiming at Count means the end of the list
            ' and draws it at the last row's bottom. With 5 rows, Aiming 5 draws on row 4.
            If Aiming = e.Index Then Rule(e.Graphics, e.Bounds.Top)
            If Aiming = Songs.Items.Count AndAlso e.Index = Songs.Items.Count - 1 Then Rule(e.Graphics, e.Bounds.Bottom - 2)
        End If
    End Sub

    ' The drop rule drawn where dragged rows would land
    Private Shared Sub Rule(ByVal Canvas As Graphics, ByVal Y As Integer)
        Using Line As New Pen(SystemColors.Highlight, 2.0F)
            ' The 2 px pen centred on Y + 1 covers Y to Y + 2, inside the row.
            Canvas.DrawLine(Line, 2, Y + 1, 400, Y + 1)
        End Using
    End Sub

    Private Sub Songs_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Songs.MouseDoubleClick
        If e.Button = MouseButtons.Left Then
            ' A double-click clears the pressed row, so it cannot turn into a drag.
            Carrying = -1
            Dim Row As Integer = Songs.IndexFromPoint(e.Location)
            If Row >= 0 AndAlso Row < Queue.Count Then GoTo_(Row)
        End If
    End Sub

    ' Plays the track at a row, crossfading into it when a fade applies
    Public Sub GoTo_(ByVal Which As Integer)
        If Which >= 0 AndAlso Which < Queue.Count Then
            Dim Overlap As Double = OverlapTo(Which)
            ' Crossfades only when an overlap applies, no crossing is under way, and the current
            ' side is playing. Otherwise the track just plays.
            If Overlap > 0 AndAlso Not Crossing_ AndAlso Engine IsNot Nothing AndAlso Engine.IsPlaying(Side) Then
                Cue.Stop()
                Begin_(Which, Overlap, 0.0F)
                Exit Sub
            End If
            PlayAt(Which)
        End If
    End Sub

    Private Sub Songs_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Songs.MouseDown
        If e.Button = MouseButtons.Right Then
            ' A right click on an unselected row selects it for the menu
            Dim Row As Integer = Songs.IndexFromPoint(e.Location)
            ' A right click on an already selected row keeps the multiple selection.
            If Row >= 0 AndAlso Not Songs.SelectedIndices.Contains(Row) Then Songs.SelectedIndex = Row
        ElseIf e.Button = MouseButtons.Left Then
            ' A press below the last row gives -1, which MouseMove ignores.
            Carrying = Songs.IndexFromPoint(e.Location)
            Pressed = e.Location
        End If
    End Sub

    Private Sub Songs_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Songs.MouseMove
        If e.Button = MouseButtons.Left AndAlso Carrying >= 0 AndAlso Carrying < Queue.Count Then
            Dim Picked As Integer
            Dim Rows As List(Of Integer)
            ' Starts dragging once the mouse leaves the drag size
            If Math.Abs(e.X - Pressed.X) >= SystemInformation.DragSize.Width OrElse Math.Abs(e.Y - Pressed.Y) >= SystemInformation.DragSize.Height Then
                Picked = Carrying
                ' Cleared before DoDragDrop, which blocks until the drop ends, so each press
                ' starts at most one drag.
                Carrying = -1
                Rows = SelectedRows.ToList()
                ' Dragging an unselected row moves that row alone.
                If Not Rows.Contains(Picked) Then Rows = New List(Of Integer) From {Picked}
                Songs.DoDragDrop(New Moved(Rows), DragDropEffects.Move)
            End If
        End If
    End Sub

    Private Sub Songs_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Songs.KeyDown
        If e.KeyCode = Keys.Delete Then
            ' The key is marked handled and its KeyPress suppressed, so the list does no Delete
            ' handling of its own.
            e.Handled = True
            e.SuppressKeyPress = True
            RemoveSelected()
        End If
    End Sub

    Private Sub Songs_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Songs.MouseUp
        ' Releasing the button ends any press that never became a drag.
        Carrying = -1
    End Sub

End Class
