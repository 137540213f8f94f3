Imports System.ComponentModel
Imports System.Threading
Imports FenreVel

Partial Public Class VideoEditView
    Inherits UserControl

    ''' <summary>
    ''' Raised from Moved(), after the time label is set, with the surface's playhead frame.
    ''' </summary>
    Public Event PlayheadChanged(ByVal Frame As Long)
    ''' <summary>
    ''' Passed on from the player's own Sounding event.
    ''' </summary>
    Public Event Sounding()

    ' Playing started or stopped: the edit bar's Play button changes it
    Public Event PlayingChanged(ByVal Playing As Boolean)

    ' A click in the picture or in the edit area
    Public Event Clicked()

    ' The edit bar's "Accept Changes?" button pressed
    Public Event PublishAsked()

    ' The edit bar's "Tags..." button pressed
    Public Event TagsAsked()

    ''' <summary>
    ''' The surface is made once, with the view. Which kind it is depends on DM_OLDROWS at that
    ''' moment, so changing the variable later has no effect on a view already made.
    ''' </summary>
    Private ReadOnly Surface_ As IVideoSurface = MadeSurface()

    ''' <summary>
    ''' This is Nothing while no video is attached, and most members return early on Nothing.
    ''' </summary>
    Private Session_ As VideoEditSession = Nothing

    Private Faces As MomentFaces = Nothing
    ''' <summary>
    ''' Painting holds the cancellation source of the newest painting. PaintNumber counts paintings,
    ''' so one that finishes after a newer one started throws its picture away. _Settled is the
    ''' newest painting's task, already complete before the first painting.
    ''' </summary>
    Private Painting As CancellationTokenSource = Nothing
    Private PaintNumber As Integer = 0
    Private _Settled As Task = Task.CompletedTask

    ''' <summary>
    ''' Said holds the last words the session told. Saying clears its footage words only while the
    ''' note still shows those words, or when nothing was told.
    ''' </summary>
    Private Said As String = ""
    Private Drawn As String = ""

    Private Playing As Boolean = False
    ''' <summary>
    ''' PlayFrame and PlayStamp are the frame and Stopwatch timestamp that playing last started
    ''' from. Each tick works out the frame from elapsed time, not by counting ticks, so late ticks
    ''' never slow the film.
    ''' </summary>
    Private PlayFrame As Long = 0
    Private PlayStamp As Long = 0
    Private Player As MediaBox = Nothing
    ''' <summary>
    ''' OnPlayer is the moment whose footage is on the player. Setting it to Nothing makes the next
    ''' Follow load footage again instead of treating the moment as continuing.
    ''' </summary>
    Private OnPlayer As VideoMoment = Nothing
    Private OnPlayerPath As String = ""
    ''' <summary>
    ''' Each footage file's start, fetched once and keyed by path ignoring case. It is read and
    ''' written under SyncLock.
    ''' </summary>
    Private ReadOnly Starts As New Dictionary(Of String, Instant)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Held is the id of the moment Copy took, or "" when nothing is held.
    ''' </summary>
    Private Held As String = ""

    Private Const TagsTip As String = "Tags...: The video's tags: what the final film will carry, to be edited here. An edit can be undone."
    Private Const PublishTip As String = "Accept Changes?: Make the final film at full quality and put it where the film is, or forget the changes. It asks first."

    Public Sub New()
        Me.BackColor = Color.White
        Bar.KeyText = KeyMap.TextFor(EditorKind.Video)
        Worded(StartButton, "◀◀", "Segoe UI Symbol", 38, New Padding(2, 2, 0, 2))
        Worded(PlayButton, "Play", "Segoe UI", 56, New Padding(2, 2, 2, 2))
        Worded(BackButton, "|◀", "Segoe UI Symbol", 38, New Padding(2, 2, 2, 2))
        Worded(ForwardButton, "▶|", "Segoe UI Symbol", 38, New Padding(0, 2, 2, 2))
        Bar.Items.Add(StartButton)
        Bar.Items.Add(PlayButton)
        Bar.Items.Add(BackButton)
        Bar.Items.Add(ForwardButton)
        TipPlay()
        Bar.SetTip(StartButton, "To Start: Move the playhead to the start", KeyVerb.Home)
        Bar.SetTip(BackButton, "Back: Back one frame (" & Bar.KeyOf(KeyVerb.StepBack) & "; " & Bar.KeyOf(KeyVerb.SecondBack) & " for a second)")
        Bar.SetTip(ForwardButton, "Forward: Forward one frame (" & Bar.KeyOf(KeyVerb.StepForward) & "; " & Bar.KeyOf(KeyVerb.SecondForward) & " for a second)")
        TimeLabel.TextAlign = ContentAlignment.MiddleLeft
        TimeLabel.Font = New Font("Consolas", 10.5!)
        TimeLabel.AutoSize = False
        Bar.Items.Add(New ToolStripControlHost(TimeLabel) With {.AutoSize = False, .Size = New Size(200, 26), .Margin = New Padding(6, 2, 0, 2)})
        Tips.SetToolTip(TimeLabel, "Playhead: Where the playhead is in the video, in hours:minutes:seconds and +frames")
        Tips.SetToolTip(NoteLine, "Note line: What the last change did, or why it could not be made")
        Worded(PublishButton, "Accept Changes?", "Segoe UI", 110, New Padding(0))
        PublishButton.Height = 30
        PublishButton.Alignment = ToolStripItemAlignment.Right
        Bar.Items.Add(PublishButton)
        Bar.SetTip(PublishButton, PublishTip)
        ' The button only raises the event; the save itself is left to whoever handles
        ' PublishAsked.
        AddHandler PublishButton.Click, Sub() RaiseEvent PublishAsked()
        Worded(TagsButton, "Tags...", "Segoe UI", 70, New Padding(0))
        TagsButton.Height = 30
        TagsButton.Alignment = ToolStripItemAlignment.Right
        Bar.Items.Add(TagsButton)
        Bar.SetTip(TagsButton, TagsTip)
        AddHandler TagsButton.Click, Sub() RaiseEvent TagsAsked()
        ' With no session yet, both buttons start off, with "No video is open." as their reason.
        CanPublish()
        ' Docking lays out the last-added control first. The timeline therefore ends uppermost,
        ' then the note line, then the edit bar, and the picture fills the rest. Changing the
        ' order of these adds moves them.
        Controls.Add(Pic)
        Controls.Add(Bar)
        Controls.Add(NoteLine)
        Controls.Add(Surface_.Area)
        AddHandler StartButton.Click, Sub() ToStart()
        AddHandler PlayButton.Click, Sub() PlayOrPause()
        AddHandler BackButton.Click, Sub() StepBy(-1)
        AddHandler ForwardButton.Click, Sub() StepBy(1)
        AddHandler Surface_.PlayheadMoved, AddressOf RowsMoved
        ' Rows is Nothing when the surface is the layers view, so the exclude and include toggles
        ' are hooked only for the older rows.
        If Rows IsNot Nothing Then
            AddHandler Rows.ExcludeToggled, AddressOf RowsExcluded
            AddHandler Rows.IncludeToggled, AddressOf RowsIncluded
        End If
        AddHandler Surface_.Asked, AddressOf RowsAsked
        AddHandler Surface_.Wanted, AddressOf Perform
        AddHandler Surface_.SelectionChanged, Sub() RaiseEvent SelectionChanged()
        AddHandler Surface_.MenuAsked, Sub(At As Point) RaiseEvent MenuAsked(At)
        ' An exception leaving an Async Sub handler would reach the UI thread's
        ' unhandled-exception path, so it is caught here. A refusal has already been put on the
        ' note line by Perform.
        AddHandler Surface_.StretchAsked, Async Sub(MomentId As String, FromFrame As Long, ToFrame As Long)
                                              Try
                                                  Await StretchAsync(MomentId, FromFrame, ToFrame)
                                              Catch Trouble As Exception
                                              End Try
                                          End Sub
        ' A click on the picture gives the timeline keyboard focus, so key verbs keep reaching it.
        AddHandler Pic.MouseDown, Sub()
                                      Surface_.Area.Focus()
                                      RaiseEvent Clicked()
                                  End Sub
        AddHandler Surface_.Area.MouseDown, Sub() RaiseEvent Clicked()
        ' Restarting the timer on every size change means the repaint comes 150 ms after the last
        ' change, so a drag-resize paints once.
        AddHandler Pic.SizeChanged, Sub()
                                        Resting.Stop()
                                        Resting.Start()
                                    End Sub
    End Sub

    ' One button of the edit bar, worded and sized
    Private Shared Sub Worded(ByVal One As ToolStripButton, ByVal Words As String, ByVal FontName As String, ByVal Width As Integer, ByVal Margin As Padding)
        One.Text = Words
        One.Font = New Font(FontName, 9.0!)
        One.DisplayStyle = ToolStripItemDisplayStyle.Text
        One.TextAlign = ContentAlignment.MiddleCenter
        One.ImageScaling = ToolStripItemImageScaling.None
        One.AutoSize = False
        One.Size = New Size(Width, 26)
        One.Margin = Margin
        One.BackColor = Color.White
        One.AutoToolTip = False
    End Sub

    ' The timeline: the layers view, or the older rows where DM_OLDROWS is 1
    Private Shared Function MadeSurface() As IVideoSurface
        Dim Made As Control
        ' The value is compared exactly with "1". Unset or any other value gives the layers view.
        If Environment.GetEnvironmentVariable("DM_OLDROWS") = "1" Then
            Made = New LayerRows()
        Else
            Made = New VideoLayersView()
        End If
        Made.Dock = DockStyle.Top
        Made.Height = 160
        ' Both kinds must implement IVideoSurface, or this cast throws and the view cannot be
        ' made.
        Return CType(Made, IVideoSurface)
    End Function

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Surface() As IVideoSurface
        Get
            Return Surface_
        End Get
    End Property
    ' The rows, when the surface is the rows (Nothing otherwise)
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Rows() As LayerRows
        Get
            Return TryCast(Surface_, LayerRows)
        End Get
    End Property
    ' The picture stage
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Stage() As EditPicture
        Get
            Return Pic
        End Get
    End Property
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Session() As VideoEditSession
        Get
            Return Session_
        End Get
    End Property
    ' The current painting, for waiting on it
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Settled As Task
        Get
            Return _Settled
        End Get
    End Property

    ' The playhead line's words, as shown
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property ClockText As String
        Get
            Return TimeLabel.Text
        End Get
    End Property

    ' The note line: what the last change did, or why it could not be made
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Note As String
        Get
            Return NoteLine.Text
        End Get
        Set(ByVal Value As String)
            ' Nothing is stored as "", so the StartsWith and EndsWith checks made on Note never
            ' meet Nothing.
            NoteLine.Text = If(Value, "")
        End Set
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property IsPlaying() As Boolean
        Get
            Return Playing
        End Get
    End Property

    ' The edit's playhead, as a frame from the start of the edit; the timeline
    ' keeps it too, and each moves with the other
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Playhead() As Long
        Get
            Return Surface_.Playhead
        End Get
        Set(ByVal Value As Long)
            ' The surface is set first, so Moved() reads the new frame for the label, the repaint
            ' and PlayheadChanged.
            Surface_.Playhead = Value
            Moved()
        End Set
    End Property

    ' Gives the surface the session's seams
    Public Sub Attach(ByVal Made As VideoEditSession)
        ' Detach runs first, so a previous session's handlers and faces are let go before the new
        ' ones are hooked. Attach(Nothing) therefore just detaches.
        Detach()
        Session_ = Made
        If Made Is Nothing Then
            Return
        End If
        AddHandler Made.Changed, AddressOf SessionChanged
        AddHandler Made.Told, AddressOf SessionTold
        AddHandler Made.Checked, AddressOf FootageChecked
        Surface_.Marks = AddressOf Made.MarkOf
        ' The project is read through Session_ on each call rather than captured, so the faces see
        ' the project as it is after each change, and Nothing after Detach.
        Faces = New MomentFaces(AddressOf Made.PathOf, Function()
                                                           If Session_ IsNot Nothing Then Return Session_.Project
                                                           Return Nothing
                                                       End Function, FrameFetcher.Common)
        ' Arrived can come from another thread, so the invalidation is sent through BeginInvoke,
        ' and skipped while no handle exists.
        AddHandler Faces.Arrived, Sub()
                                      Try
                                          If IsHandleCreated AndAlso Not IsDisposed Then
                                              BeginInvoke(New Action(Sub() Surface_.Area.Invalidate()))
                                          End If
                                      Catch Trouble As Exception
                                      End Try
                                  End Sub
        Surface_.Thumbnails = AddressOf Faces.FaceOf
        Surface_.Frames = Faces
        Surface_.Finder = AddressOf Made.PathOf
        Surface_.Footage = AddressOf Made.SpanOf
        Dim Layers = TryCast(Surface_, VideoLayersView)
        If Layers IsNot Nothing Then
            Layers.Begins = AddressOf Made.BeginOf
        End If
        Made.Warm()
        Surface_.Show(Made.Project, True)
        ' The playhead starts at frame 0 for each attached video, and Moved() then paints that
        ' frame.
        Surface_.Playhead = 0
        Fitted()
        Moved()
        CanPublish()
    End Sub

    ' The edit bar's two extra buttons: the tags dialog's, and the save's
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property TagsWith() As ToolStripButton
        Get
            Return TagsButton
        End Get
    End Property
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property PublishWith() As ToolStripButton
        Get
            Return PublishButton
        End Get
    End Property

    ' The save button lights only when a save could happen (not when nothing
    ' is changed), and the tags button only when the video can be changed:
    ' both say why as their tip
    Private Sub CanPublish()
        ' For example, a read-only reason X turns both buttons off with X as tip. A writable but
        ' unchanged video has Tags on and the save off with "Nothing has been changed yet."
        Dim Why = If(Session_ Is Nothing, "No video is open.", Session_.ReadOnlyWhy)
        TagsButton.Enabled = Why = ""
        Bar.SetReason(TagsButton, Why)
        ' Why is "" only when Session_ is set, because no session gives "No video is open.", so
        ' IsPlain is never read on Nothing.
        If Why = "" AndAlso Session_.IsPlain Then Why = "Nothing has been changed yet."
        PublishButton.Enabled = Why = ""
        Bar.SetReason(PublishButton, Why)
    End Sub

    ' Lets go of the film that is on screen, to edit another in the editor
    Public Sub LetGoOfFootage()
        ' The session stays attached here, unlike in Detach, so TakeUpFootage can resume the same
        ' film.
        StopPlaying()
        If Painting IsNot Nothing Then Painting.Cancel()
        If Faces IsNot Nothing Then Faces.Hold()
    End Sub

    ' Gets the film on screen back, for the editor coming back onto the screen
    Public Sub TakeUpFootage()
        If Faces IsNot Nothing Then Faces.GoOn()
        If Session_ IsNot Nothing Then Repaint()
    End Sub

    ' Takes the session away: its events, the surface's seams and the faces
    ' are let go of
    Public Sub Detach()
        StopPlaying()
        If Painting IsNot Nothing Then Painting.Cancel()
        If Session_ IsNot Nothing Then
            RemoveHandler Session_.Changed, AddressOf SessionChanged
            RemoveHandler Session_.Told, AddressOf SessionTold
            RemoveHandler Session_.Checked, AddressOf FootageChecked
        End If
        ' Session_ is cleared before CanPublish, so both buttons get the no-video reason.
        Session_ = Nothing
        CanPublish()
        ' The surface's delegates are cleared before Faces is disposed, so the surface holds
        ' nothing that points at a disposed Faces.
        Surface_.Marks = Nothing
        Surface_.Thumbnails = Nothing
        Surface_.Frames = Nothing
        Surface_.Finder = Nothing
        Surface_.Footage = Nothing
        Dim Layers = TryCast(Surface_, VideoLayersView)
        If Layers IsNot Nothing Then Layers.Begins = Nothing
        If Faces IsNot Nothing Then
            Faces.Dispose()
            Faces = Nothing
        End If
    End Sub

    ' The recipe was changed (whoever changed it): repaint and say so
    Private Sub SessionChanged()
        If Session_ Is Nothing Then Return
        ' Any change stops playing, because the moment on the player may no longer be as it was.
        If Playing Then StopPlaying()
        Surface_.Show(Session_.Project, False)
        Fitted()
        Moved()
        CanPublish()
    End Sub

    Private Sub SessionTold(ByVal Message As String)
        Note = Message
        Said = Message
    End Sub

    ' Saying on the note line whether any footage is gone or changed:
    ' a finished check says what it found, and a check coming back clear
    ' over an old complaint clears the old complaint away with it.
    ' The checking can finish while the view is closing or closed, and
    ' then the note is just not put up
    Private Sub FootageChecked()
        ' The check can finish on another thread, so the method calls itself again on the view's
        ' thread. Missing wins over changed: one missing and two changed files give "Missing: "
        ' with just the missing one. The check's words replace only an empty note or its own
        ' earlier words, so a refusal on the note line is kept.
        Try
            If IsDisposed OrElse Session_ Is Nothing Then Return
            If InvokeRequired Then
                BeginInvoke(New Action(Sub() FootageChecked()))
                Return
            End If
            Dim Gone As New List(Of String)
            Dim Changed As New List(Of String)
            For Each Asset In Session_.Project.Assets
                Select Case Session_.MarkOf(Asset.Id)
                    Case AssetMark.Missing
                        Gone.Add(LayerRows.NameOf_(Asset))
                    Case AssetMark.Changed
                        Changed.Add(LayerRows.NameOf_(Asset))
                End Select
            Next
            Dim Title = If(Gone.Count > 0,
                "Missing: " & String.Join(", ", Gone),
                If(Changed.Count > 0, "Changed: " & String.Join(", ", Changed), ""))
            If Title <> "" Then
                If Note = "" OrElse Note.StartsWith("Missing: ", StringComparison.Ordinal) OrElse Note.StartsWith("Changed: ", StringComparison.Ordinal) Then
                    Note = Title
                End If
            ElseIf Note.StartsWith("Missing: ", StringComparison.Ordinal) OrElse Note.StartsWith("Changed: ", StringComparison.Ordinal) Then
                Note = ""
            End If
            Surface_.Area.Invalidate()
        Catch
        End Try
    End Sub

    ' The edit area is as tall as up to four layers need, but no taller than
    ' half the view (or one layer, if that is more), and never under 90
    Private Sub Fitted()
        ' For example, a view 301 high gives Most as the larger of one layer's height and 150,
        ' since CInt rounds 150.5 to even. Five layers are sized as four, and the result is never
        ' under 90.
        Dim Layers = If(Session_ Is Nothing, 1, Math.Max(1, Session_.Project.Layers.Count))
        Dim Wanted = Surface_.HeightFor(Math.Min(Layers, 4))
        Dim Most = Math.Max(Surface_.HeightFor(1), CInt(Height * 0.5))
        Surface_.Area.Height = Math.Max(90, Math.Min(Wanted, Most))
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        ' This can run before any session is attached; Fitted then sizes for one layer.
        Fitted()
    End Sub

End Class
