Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports FenreVel

''' <summary>The audio editing surface: a toolbar of actions above the
'''   layers of the sound. It plays, monitors and records, through
'''   <see cref="LayerReader"/> and <see cref="AudioRecorder"/>; every change
'''   it makes goes through <see cref="AudioEditSession.Take"/>, so every
'''   change is an undo step.</summary>
<DesignerCategory("Code")>
Public NotInheritable Class AudioEditView
    Inherits Panel

    ' ===== The sound in view =====
    Private Session_ As AudioEditSession

    Private ReadOnly _Wave As WaveformView

    ''' <summary>The folder, inside the session's folder, that sounds
    ''' dropped on the surface are copied into.</summary>
    Private Const DroppedName As String = "Sounds"
    Private Dropping As Boolean

    ' The play level, as heard: its amplifier on the sound going to the
    ' output, and its peak tap, the sound going through the meter.
    Private Playing_Loudness As VolumeSampleProvider
    Private Playing_Peaks As PeakTap
    Private Const KeyPlayLevel As String = "AudioEditPlayLevel"
    Private LevelsQuiet As Boolean

    Private ReadOnly Buttons As Dictionary(Of String, ToolStripButton)
    Private ReadOnly Tips As Dictionary(Of String, String)

    ' ===== Playing and recording the audio =====
    Private Output As IWavePlayer
    ' Whether the sound that is playing has raised the editor's priority
    ' (SoundPriority.Raise), so that it is lowered once.
    Private PlayRaised As Boolean

    ' While playing, one reading of the sound; the tick moves the play
    ' head to what has been heard. PlayFrom and PlayTo are in frames of
    ' the project; PausedAt is the selection the play was paused at.
    Private Reader As LayerReader
    Private PlayFrom As Long
    Private PausedAt As (Start As Long, [End] As Long)
    Private PlayTo As Long
    Private PlayChannels As Integer

    ' While a take goes: the microphone it comes from, the frame it
    ' starts at, and the system sounds turned down for it
    Private Recorder, Listener As AudioRecorder
    Private TakeAt As Long
    Private Hushed As QuietSounds
    ' The file the take is being written to
    Private TakePath As String
    Private Quiet_ As Boolean
    ' The layer the take is going onto
    Private TakeLayer As Integer

    ''' <summary>Raised when playing or recording begins.</summary>
    Friend Event Sounding()

    ''' <summary>Raised when the selection, the cursor, or the chosen
    ''' layers change.</summary>
    Friend Event SelectionChanged()

    ''' <summary>Raised when the project changes: recording, an
    ''' edit.</summary>
    Friend Event Reshaped()

    ''' <summary>Raised when Tags... is pressed, so the owner chooses the
    ''' recording's labels.</summary>
    Friend Event TagsAsked()

    ''' <summary>Raised when Accept Changes? is pressed.</summary>
    Friend Event PublishAsked()

    ''' <summary>Tells whether the recording's changes are being
    ''' accepted.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Friend WriteOnly Property Publishing As Boolean
        Set(Value As Boolean)
            Publishing_ = Value
            Shown()
        End Set
    End Property
    Private Publishing_ As Boolean

    ''' <summary>Raised when Normalize Loudness... is pressed, so the owner
    ''' measures the loudness and writes it in the recording's tags.</summary>
    Friend Event LoudnessAsked()

    ''' <summary>Tells whether the loudness is being measured.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Friend WriteOnly Property Measuring As Boolean
        Set(Value As Boolean)
            Measuring_ = Value
            Shown()
        End Set
    End Property
    Private Measuring_ As Boolean

    Private Sub Add(Caption As String, Tip As String, Draw As Action(Of Graphics),
                    Click As Action, Optional Word As String = "", Optional Verb As KeyVerb = Nothing)
        ' A button without a Word shows only its picture; one with a Word
        ' shows only the Word
        Dim Made As New ToolStripButton With {
            .AutoSize = False, .Size = New Size(If(Word = "", 32, 84), 28),
            .Margin = New Padding(2), .BackColor = Tone, .ImageScaling = ToolStripItemImageScaling.None,
            .ImageAlign = ContentAlignment.MiddleCenter, .TextAlign = ContentAlignment.MiddleCenter,
            .AutoToolTip = False, .AccessibleName = Caption}
        If Word = "" Then
            Made.DisplayStyle = ToolStripItemDisplayStyle.Image
            Made.Image = Picture(Draw)
        Else
            Made.DisplayStyle = ToolStripItemDisplayStyle.Text
            Made.Text = Word
            Made.Font = New Font("Segoe UI", 9)
            ' A button with a Word is at least 84 wide, or as wide as its text plus 16 when
            ' that is wider.
            Made.Width = Math.Max(84, TextRenderer.MeasureText(Word, Made.Font).Width + 16)
        End If
        AddHandler Made.Click, Sub() Click()
        Bar.Items.Add(Made)
        ' Buttons is keyed by Caption, and Shown looks buttons up by it, so every caption
        ' Shown names must have been added. A caption added twice leaves both buttons on the
        ' bar but only the last in Buttons.
        Buttons(Caption) = Made
        SetTip(Caption, Caption & ": " & Tip, Verb)
    End Sub

    ' A menu opens under the button it belongs to
    Private Sub ShowUnder(Menu As ContextMenuStrip, Caption As String)
        With Buttons(Caption)
            Menu.Show(Bar, New Point(.Bounds.Left, .Bounds.Bottom))
        End With
    End Sub

    ' A tip is set only when it changes
    Private Sub SetTip(Caption As String, Text As String, Optional Verb As KeyVerb = Nothing)
        Dim Old As String = Nothing
        ' Shown runs on every selection change and calls this for each button. An unchanged
        ' tip returns before the bar is touched.
        If Tips.TryGetValue(Caption, Old) AndAlso Old = Text Then Return
        Tips(Caption) = Text
        If Verb = Nothing Then
            Bar.SetTip(Buttons(Caption), Text)
        Else
            Bar.SetTip(Buttons(Caption), Text, Verb)
        End If
    End Sub

    ' The why of a disabled button, given only while it is disabled
    Private Sub SetReason(Caption As String, Why As String)
        Dim Button = Buttons(Caption)
        Dim Gave = Bar.ReasonOf(Button)
        ' An enabled button always gives an empty reason, and a reason of Nothing is taken as
        ' empty.
        Dim Want = If(Not Button.Enabled, If(Why, ""), "")
        If Gave = Want Then Return
        Bar.SetReason(Button, Want)
    End Sub

    ' A small gap between buttons
    Private Sub Spacer()
        Bar.Items.Add(New ToolStripLabel With {
            .AutoSize = False, .Size = New Size(8, 4), .Margin = New Padding(3, 0, 3, 0)})
    End Sub

    Private Sub Hosted(Item As Control)
        Dim Host As New ToolStripControlHost(Item) With {.AutoSize = Item.AutoSize, .Margin = Item.Margin}
        ' The host takes the control's size only when the control does not size itself.
        If Not Item.AutoSize Then Host.Size = Item.Size
        Bar.Items.Add(Host)
    End Sub

    ' The colors of the pictures and the buttons
    Private Shared ReadOnly Ink As Color = Color.FromArgb(64, 64, 64)
    Private Shared ReadOnly Tone As Color = Color.FromArgb(232, 232, 232)
    Private Shared ReadOnly PressedTone As Color = Color.FromArgb(200, 200, 200)

    ' A picture for a button, drawn in GDI+
    Private Shared Function Picture(Draw As Action(Of Graphics)) As Bitmap
        ' Every picture is 20 by 20 on a clear ground, and ImageScaling None shows it at that
        ' size.
        Dim Made As New Bitmap(20, 20)
        Using G = Graphics.FromImage(Made)
            G.SmoothingMode = SmoothingMode.AntiAlias
            G.Clear(Color.Transparent)
            Draw(G)
        End Using
        Return Made
    End Function

    Private Shared Sub Draw_Record(G As Graphics)
        ' The red light
        Using Red As New SolidBrush(Color.FromArgb(204, 30, 30))
            G.FillEllipse(Red, 3, 3, 14, 14)
        End Using
    End Sub

    Private Shared Sub Draw_ToStart(G As Graphics)
        Using B As New SolidBrush(Ink)
            G.FillRectangle(B, 3, 4, 2, 12)
            G.FillPolygon(B, {New PointF(11, 4), New PointF(5, 10), New PointF(11, 16)})
            G.FillPolygon(B, {New PointF(17, 4), New PointF(11, 10), New PointF(17, 16)})
        End Using
    End Sub

    Private Shared Sub Draw_Stop(G As Graphics)
        Using B As New SolidBrush(Ink)
            G.FillRectangle(B, 4, 4, 12, 12)
        End Using
    End Sub

    Private Shared Sub Draw_Play(G As Graphics)
        ' Play and Pause wear the same green
        Using B As New SolidBrush(Color.FromArgb(34, 150, 70))
            G.FillPolygon(B, {New PointF(5, 3), New PointF(17, 10), New PointF(5, 17)})
        End Using
    End Sub

    Private Shared Sub Draw_Pause(G As Graphics)
        Using B As New SolidBrush(Color.FromArgb(34, 150, 70))
            G.FillRectangle(B, 5, 4, 4, 12)
            G.FillRectangle(B, 11, 4, 4, 12)
        End Using
    End Sub

    Private Shared Sub Draw_Monitor(G As Graphics)
        ' Level bars: two green, the tallest dark
        Using B As New SolidBrush(Color.FromArgb(34, 150, 70)), Out As New SolidBrush(Ink)
            G.FillRectangle(B, 3, 11, 3, 6)
            G.FillRectangle(B, 8, 6, 3, 11)
            G.FillRectangle(Out, 13, 3, 3, 14)
        End Using
    End Sub

    Private Shared Sub Draw_Cut(G As Graphics)
        Using P As New Pen(Ink, 1.5F)
            G.DrawEllipse(P, 2, 12, 6, 6)
            G.DrawEllipse(P, 12, 12, 6, 6)
            G.DrawLine(P, 5, 12, 14, 3)
            G.DrawLine(P, 15, 12, 6, 3)
        End Using
    End Sub

    Private Shared Sub Draw_Copy(G As Graphics)
        Using P As New Pen(Ink, 1.5F), Fill As New SolidBrush(Color.White)
            G.DrawRectangle(P, 2, 2, 10, 12) ' the sheet behind
            G.FillRectangle(Fill, 7, 6, 11, 12) ' the sheet in front
            G.DrawRectangle(P, 7, 6, 11, 12)
        End Using
    End Sub

    Private Shared Sub Draw_Paste(G As Graphics)
        ' A clipboard
        Using P As New Pen(Ink, 1.5F), B As New SolidBrush(Ink)
            G.DrawRectangle(P, 3, 4, 14, 14)
            G.FillRectangle(B, 7, 2, 6, 4) ' the clamp
        End Using
    End Sub

    Private Shared Sub Draw_Delete(G As Graphics)
        ' A bin with its lid and handle
        Using P As New Pen(Ink, 1.5F), B As New SolidBrush(Ink)
            G.DrawLine(P, 3, 5, 17, 5)
            G.DrawRectangle(P, 5, 7, 10, 11)
            G.DrawLine(P, 9, 9, 9, 16)
            G.DrawLine(P, 11, 9, 11, 16)
            G.FillRectangle(B, 8, 2, 4, 3)
        End Using
    End Sub

    ' Silence: a loudspeaker beside a cross
    Private Shared Sub Draw_Silence(G As Graphics)
        Using P As New Pen(Ink, 1.5F), B As New SolidBrush(Ink)
            G.FillPolygon(B, {New PointF(3, 8), New PointF(7, 8), New PointF(12, 4),
                              New PointF(12, 16), New PointF(7, 12), New PointF(3, 12)})
            G.DrawLine(P, 14, 7, 18, 13)
            G.DrawLine(P, 18, 7, 14, 13)
        End Using
    End Sub

    ' A fade: the level climbing from nothing (fade in) or sinking to it
    ' (fade out), the sound drawn grey
    Private Shared Sub Draw_FadeIn(G As Graphics)
        Using B As New SolidBrush(Color.FromArgb(160, 160, 160)), P As New Pen(Ink, 1.5F)
            G.FillPolygon(B, {New PointF(2, 16), New PointF(18, 4), New PointF(18, 18), New PointF(2, 18)})
            G.DrawLine(P, 2, 16, 18, 4)
        End Using
    End Sub

    Private Shared Sub Draw_FadeOut(G As Graphics)
        Using B As New SolidBrush(Color.FromArgb(160, 160, 160)), P As New Pen(Ink, 1.5F)
            G.FillPolygon(B, {New PointF(2, 4), New PointF(18, 16), New PointF(18, 18), New PointF(2, 18)})
            G.DrawLine(P, 2, 4, 18, 16)
        End Using
    End Sub

    Private Shared Sub Draw_Volume(G As Graphics)
        ' The loudspeaker: louder and quieter alter the volume
        Using P As New Pen(Ink, 1.5F), B As New SolidBrush(Ink)
            G.FillPolygon(B, {New PointF(3, 8), New PointF(7, 8), New PointF(11, 4),
                              New PointF(11, 16), New PointF(7, 12), New PointF(3, 12)})
            G.DrawArc(P, 9.0F, 4.0F, 8.0F, 12.0F, -50.0F, 100.0F)
        End Using
    End Sub

    Private Shared Sub Draw_ZoomIn(G As Graphics)
        Using P As New Pen(Ink, 1.5F)
            G.DrawEllipse(P, 2, 2, 11, 11)
            G.DrawLine(P, 12, 12, 18, 18)
            G.DrawLine(P, 5.0F, 7.5F, 10.0F, 7.5F)
            G.DrawLine(P, 7.5F, 5.0F, 7.5F, 10.0F)
        End Using
    End Sub

    Private Shared Sub Draw_ZoomOut(G As Graphics)
        Using P As New Pen(Ink, 1.5F)
            G.DrawEllipse(P, 2, 2, 11, 11)
            G.DrawLine(P, 12, 12, 18, 18)
            G.DrawLine(P, 5.0F, 7.5F, 10.0F, 7.5F)
        End Using
    End Sub

    Private Shared Sub Draw_Fit(G As Graphics)
        ' The corners of a square: the whole fit in view
        Using P As New Pen(Ink, 1.5F)
            G.DrawLine(P, 2, 7, 2, 2) : G.DrawLine(P, 2, 2, 7, 2)
            G.DrawLine(P, 13, 2, 18, 2) : G.DrawLine(P, 18, 2, 18, 7)
            G.DrawLine(P, 2, 13, 2, 18) : G.DrawLine(P, 2, 18, 7, 18)
            G.DrawLine(P, 18, 13, 18, 18) : G.DrawLine(P, 18, 18, 13, 18)
        End Using
    End Sub

    Private Shared Sub Draw_Selection(G As Graphics)
        ' A marked part of the sound, its edge dashed
        Using Mark As New SolidBrush(Color.FromArgb(70, 60, 120, 220)), P As New Pen(Ink, 1.2F)
            P.DashStyle = DashStyle.Dash
            G.FillRectangle(Mark, 3, 5, 14, 10)
            G.DrawRectangle(P, 3, 5, 14, 10)
        End Using
    End Sub

    Private Shared Sub Draw_NewLayer(G As Graphics)
        ' Three lines and a blue plus: a layer being added
        Using P As New Pen(Ink, 1.5F),
              Blue As New Pen(Color.FromArgb(34, 120, 190), 2.0F)
            G.DrawLine(P, 2, 5, 12, 5)
            G.DrawLine(P, 2, 10, 12, 10)
            G.DrawLine(P, 2, 15, 12, 15)
            G.DrawLine(Blue, 15, 7, 15, 17)
            G.DrawLine(Blue, 10, 12, 20, 12)
        End Using
    End Sub

    ' ===== The waveform =====

    ''' <summary>The sound in view, or nothing when none is open.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Friend ReadOnly Property Session As AudioEditSession
        Get
            Return Session_
        End Get
    End Property

    ''' <summary>Writes a short message down, under the waveform.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Friend WriteOnly Property Note As String
        Set(Value As String)
            Said.Text = If(Value, "")
        End Set
    End Property

    ''' <summary>Puts a sound on the surface.</summary>
    Friend Sub Attach(Made As AudioEditSession)
        ' The old session's handlers come off first, so its events no longer reach this view.
        If Session_ IsNot Nothing Then
            RemoveHandler Session_.Changed, AddressOf SessionChanged
            RemoveHandler Session_.Told, AddressOf Told
            RemoveHandler Session_.Converting, AddressOf SessionConverting
        End If
        Session_ = Made
        AddHandler Session_.Changed, AddressOf SessionChanged
        AddHandler Session_.Told, AddressOf Told
        AddHandler Session_.Converting, AddressOf SessionConverting
        ' Where the surface finds the file of each source
        Surface.Locate(Function(One) Made.PathOf(One))
        Redrawn()
        Surface.ZoomFit()
        ' The cursor starts at the end of the sound, where a take would go on.
        Surface.Select_(Made.Project.Length, Made.Project.Length)
        Shown()
    End Sub

    Private Sub Told(Message As String)
        Note = Message
    End Sub

    ' Stop the sound before the session converts its files
    Private Sub SessionConverting()
        StopPlaying()
    End Sub

    ' Whatever changed the sound: stop it, draw it again, and tell the
    ' owner
    Private Sub SessionChanged()
        StopPlaying()
        Redrawn()
        RaiseEvent Reshaped()
    End Sub

    Private Sub Redrawn()
        If Session_ Is Nothing Then Return
        ' Mine holds this session for the peaks function, which the surface may call after
        ' Session_ has changed.
        Dim Mine = Session_
        Surface.Show_(Session_.Project, Function(One) PeaksFor(Mine, One))
        Shown()
    End Sub

    ' The waveform of one source; Nothing while its file cannot be found
    Private Shared Function PeaksFor(Mine As AudioEditSession, One As AudioSource) As FenreVel.PeakSet
        Try
            Dim Path As String = Mine.PathOf(One)
            ' A source whose file is gone or unreadable draws as nothing, rather than failing
            ' the whole surface.
            If Path = "" OrElse Not IO.File.Exists(Path) Then Return Nothing
            Return AudioPeaks.Of(Path, One.Rate, One.Channels)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>The selected sound: not empty when its end is further
    ''' than its start.</summary>
    Friend Function Selected() As (Start As Long, [End] As Long)
        Return Surface.Selection
    End Function

    ' What was copied, and the recording it was copied from
    Private Shared ClipFolder As String = ""
    Private Shared ClipLayers As List(Of List(Of AudioClip)) = Nothing

    ' ===== Show how things are =====

    ' Whether a take is going
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Friend ReadOnly Property IsRecording As Boolean
        Get
            Return Recorder IsNot Nothing
        End Get
    End Property

    ' Whether the sound is playing
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Friend ReadOnly Property IsPlaying As Boolean
        Get
            Return Output IsNot Nothing
        End Get
    End Property

    Private Sub Shown()
        Dim State = Session_
        ' A lock, an accepting or a measuring each stops every change; the buttons below each
        ' add their own conditions.
        Dim CanChange As Boolean = State IsNot Nothing AndAlso State.ReadOnlyWhy = "" AndAlso Not Publishing_ AndAlso Not Measuring_
        Dim RecordingTakes As Boolean = Recorder IsNot Nothing
        Dim Chosen As Boolean = Surface.Selection.End > Surface.Selection.Start
        Dim SoundMade As Boolean = State IsNot Nothing AndAlso State.Project.Length > 0

        Dim Blocked As String = WhyNot("")
        Dim StopWhy As String = If(State Is Nothing, "Nothing is open.", "There is no sound yet.")
        ' StartWhy is asked only when nothing general blocks and nothing plays, so its text
        ' never hides those reasons.
        Dim StartWhy As String = If(Blocked = "" AndAlso Output Is Nothing, WhyNot("Split"), "")

        Buttons("Record").Enabled = CanChange AndAlso Not RecordingTakes
        Buttons("To Start").Enabled = SoundMade AndAlso Not RecordingTakes
        SetReason("To Start", If(RecordingTakes, Blocked, StopWhy))
        ' Stop stays enabled when there is sound but nothing is playing, because it then goes
        ' to the start.
        Buttons("Stop").Enabled = RecordingTakes OrElse Output IsNot Nothing OrElse SoundMade
        ' A recording shows on the Record and Stop buttons
        Buttons("Record").BackColor = If(RecordingTakes, PressedTone, Tone)
        Buttons("Stop").BackColor = If(RecordingTakes, Color.FromArgb(246, 200, 200), Tone)
        SetReason("Record", Blocked)
        ' While recording, Stop finishes the take
        SetTip("Stop", If(RecordingTakes, "Stop Recording: Finish the take and put it on the layer; the cursor stays after it", "Stop: Stop, and go back to the start"), If(RecordingTakes, KeyVerb.Play, Nothing))
        SetReason("Stop", StopWhy)

        Dim Playing As Boolean = Output IsNot Nothing AndAlso Output.PlaybackState = PlaybackState.Playing
        Dim PlayWhy As String = If(Playing, "It is playing.", "It is paused.")
        ' Play plays the sound; while playing it pauses it
        Buttons("Play").Enabled = SoundMade AndAlso Not RecordingTakes
        ' PlayFace and PauseFace are shared bitmaps, so comparing references sets Image only
        ' when it changes.
        If Buttons("Play").Image IsNot If(Playing, PauseFace, PlayFace) Then Buttons("Play").Image = If(Playing, PauseFace, PlayFace)
        SetTip("Play", If(Playing, "Pause: Pause where it is; press again to go on",
                          If(Output Is Nothing, "Play: Play the selection, or from the cursor; press again to pause",
                             If(MarkedWhilePaused(), "Play: Play from the mark made since it paused", "Play: Go on from where it paused"))),
               KeyVerb.Play)
        SetReason("Play", If(RecordingTakes, Blocked, StopWhy))
        ' Monitor hears the input without recording it; lit while it listens
        Buttons("Monitor").Enabled = CanChange AndAlso Not RecordingTakes AndAlso Output Is Nothing
        Buttons("Monitor").BackColor = If(Listener IsNot Nothing, PressedTone, Tone)
        SetTip("Monitor", If(Listener IsNot Nothing, "Monitor: Stop listening to the input",
                             "Monitor: Listen to the input and watch its level, without recording"), KeyVerb.Monitor)
        SetReason("Monitor", If(Blocked <> "", Blocked, PlayWhy))
        Buttons("Split").Enabled = CanChange AndAlso Not RecordingTakes AndAlso Output Is Nothing AndAlso StartWhy = ""
        SetReason("Split", If(Blocked <> "", Blocked, If(Output IsNot Nothing, PlayWhy, StartWhy)))
        ' Copy copies a selection, never while recording
        Buttons("Copy").Enabled = Chosen AndAlso Not RecordingTakes
        SetReason("Copy", If(RecordingTakes, Blocked, If(State Is Nothing, "Nothing is open.", NothingSelected)))
        ' Paste only what was copied from this recording
        Buttons("New Layer").Enabled = CanChange AndAlso Not RecordingTakes
        SetReason("New Layer", Blocked)
        ' Paste needs clips copied from a session with the same Key, compared ignoring case.
        ' Copied clips name their sources by SourceId in that project.
        Buttons("Paste").Enabled = CanChange AndAlso Not RecordingTakes AndAlso ClipLayers IsNot Nothing AndAlso
                                   Session_ IsNot Nothing AndAlso String.Equals(ClipFolder, Session_.Key, StringComparison.OrdinalIgnoreCase)
        SetReason("Paste", WhyNot("Paste"))
        ' Deleting is for a selection, or a chosen clip
        Buttons("Delete").Enabled = CanChange AndAlso (Chosen OrElse Surface.SelectedClipDeletion IsNot Nothing) AndAlso Not RecordingTakes
        SetReason("Delete", If(Blocked <> "", Blocked, "Neither part of the layer nor a clip is selected."))
        Buttons("Silence").Enabled = CanChange AndAlso Chosen AndAlso Not RecordingTakes
        SetReason("Silence", WhyNot("Silence"))
        Buttons("Fade In").Enabled = CanChange AndAlso Chosen AndAlso Not RecordingTakes
        SetReason("Fade In", WhyNot("FadeIn"))
        Buttons("Fade Out").Enabled = CanChange AndAlso Chosen AndAlso Not RecordingTakes
        SetReason("Fade Out", WhyNot("FadeOut"))
        Buttons("Volume").Enabled = CanChange AndAlso SoundMade AndAlso Not RecordingTakes
        SetReason("Volume", WhyNot("Louder"))

        Buttons("Tags...").Enabled = CanChange AndAlso Not RecordingTakes
        SetReason("Tags...", Blocked)
        ' Accepting the changes is refused while playing
        Buttons("Accept Changes?").Enabled = CanChange AndAlso Not RecordingTakes AndAlso Output Is Nothing AndAlso Not Publishing_ AndAlso State IsNot Nothing AndAlso Not State.IsPlain
        SetReason("Accept Changes?", If(Blocked <> "", Blocked, If(Output IsNot Nothing, PlayWhy, "Nothing has been changed yet, so there is nothing to accept or forget.")))

        InputName.Text = InputLabel()
        Readout.Text = Reading()
    End Sub

    ' The input that would be recorded from, and its recording level;
    ' -1 where it has no level of its own
    Private Shared Function CurrentInputFacts() As (Name As String, Level As Single)
        Try
            Dim Current = AudioInput.Current()
            If Current Is Nothing Then Return (Name:="none found", Level:=-1)
            Return (Current.Name, Current.RecordingLevel)
        Catch ex As Exception
            Return (Name:="unknown", Level:=-1)
        End Try
    End Function

    ' The input's name, asked off the UI thread at most every 30 seconds
    Private InputKnown As String
    Private InputAskedAt As Long
    Private InputAsking As Boolean

    Private Function InputLabel() As String
        If InputKnown = "" Then InputKnown = "..."
        If Not InputAsking Then
            ' An InputAskedAt of 0 means the input was never asked for. TickCount64 counts
            ' milliseconds, so 30000 is 30 seconds.
            If InputAskedAt = 0 OrElse FenreVel.Net48.TickCount64 - InputAskedAt > 30000L Then
                AskInput()
            End If
        End If
        Return "Input: " & InputKnown & "  ▾"
    End Function

    Private Async Sub AskInput()
        ' InputAsking allows one question at a time, since Shown calls InputLabel often.
        InputAsking = True
        Try
            Try
                Dim Facts = Await Task.Run(Function() CurrentInputFacts())
                ' The view may be gone by the time the answer comes.
                If IsDisposed Then Return
                InputKnown = Facts.Name
                ' The time is set only when an answer comes; after a failure, the next Shown
                ' asks again.
                InputAskedAt = FenreVel.Net48.TickCount64
                InputName.Text = "Input: " & InputKnown & "  ▾"
                ShowRecordLevel(Facts.Level)
            Catch ex As Exception
            End Try
        Finally
            InputAsking = False
        End Try
    End Sub

    ' The readout: what is being recorded, the selection, or the cursor
    Private Function Reading() As String
        If Session_ Is Nothing Then Return ""
        ' Rate is at least 1, so a rate of 0 does not divide by zero. 88200 frames at 44100
        ' read as 2 seconds.
        Dim Rate = CDbl(Math.Max(1, Session_.Project.Rate))
        Dim Mark = Surface.Selection
        If Recorder IsNot Nothing Then Return "Recording  " & WaveformView.Stamp(Recorder.Frames / Rate, 0.01)
        If Mark.End > Mark.Start Then
            Return "Selection  " & WaveformView.Stamp(Mark.Start / Rate, 0.01) &
                   " - " & WaveformView.Stamp(Mark.End / Rate, 0.01) &
                   "   (" & WaveformView.Stamp((Mark.End - Mark.Start) / Rate, 0.01) & ")"
        End If
        Return "Cursor  " & WaveformView.Stamp(Mark.Start / Rate, 0.01) & "   of  " & WaveformView.Stamp(Session_.Project.Length / Rate, 0.01)
    End Function

    Private Sub Wave_SelectionChanged() Handles Surface.SelectionChanged
        Shown()
        RaiseEvent SelectionChanged()
    End Sub

    Private Sub Wave_ViewChanged() Handles Surface.ViewChanged
        ' Quiet_ is shared with the scroll handlers. Any ViewChanged raised while a bar
        ' scrolls the surface returns at once, so the bar is not set back under the drag. A
        ' Scroll that comes while the bars are being set here is ignored.
        If Quiet_ Then Return
        Quiet_ = True
        Try
            ' The horizontal bar counts in steps of frames, at most 30000
            ' steps over the whole sound
            Dim Whole As Long = Math.Max(1, Surface.TotalFrames)
            Dim View As Long = Math.Max(1, Surface.VisibleFrames)
            ' Whole and View are at least 1, so nothing below divides by zero. For 3,000,000
            ' frames FramesPerStep is 100, and the bar's 30000 steps cover the sound. Under 60000
            ' frames FramesPerStep is 1, so a step is one frame.
            Dim FramesPerStep As Long = Math.Max(1, Whole \ 30000) ' frames per scroll step
            Scroll.Minimum = 0
            ' A view of 441,000 frames at a FramesPerStep of 100 gives a LargeChange of 4410. The Min
            ' keeps it at 30000 or under, and SmallChange is a tenth of it.
            Scroll.LargeChange = CInt(Math.Max(1, Math.Min(30000L, View \ FramesPerStep)))
            Scroll.SmallChange = Math.Max(1, Scroll.LargeChange \ 10)
            ' A scroll bar reaches only Maximum - LargeChange + 1, so Maximum is the whole
            ' sound in steps plus one LargeChange: 30000 and 4410 give 34410. The cap of
            ' 1073741823 keeps the sum inside an Integer.
            Scroll.Maximum = CInt(Math.Max(CLng(Scroll.LargeChange), Math.Min(1073741823L, Whole \ FramesPerStep + Scroll.LargeChange)))
            ' Value stays between 0 and the highest step the bar can reach, 30001 in that
            ' example. A first frame of 1,500,000 sits at step 15000.
            Scroll.Value = CInt(Math.Max(0L, Math.Min(Surface.FirstFrame \ FramesPerStep, CLng(Scroll.Maximum - Scroll.LargeChange + 1))))
            Scroll.Enabled = Whole > View

            ' The vertical bar counts in pixels of the layers
            Dim Tall As Integer = Surface.ContentHeight
            Dim High As Integer = Surface.ViewHeight
            Down.Minimum = 0
            Down.LargeChange = Math.Max(1, High)
            Down.SmallChange = 30
            ' LargeChange equals High here, so Maximum comes out as the height of the layers.
            ' 600 pixels of layers in a view of 200 give a Maximum of 600 and values 0 to 401.
            Down.Maximum = Math.Max(Down.LargeChange, Tall + Down.LargeChange - High)
            Down.Value = Math.Max(0, Math.Min(Surface.Scrolled, Down.Maximum - Down.LargeChange + 1))
            Down.Enabled = Tall > High
            Down.Visible = Tall > High
        Catch ex As Exception
        Finally
            Quiet_ = False
        End Try
    End Sub

    Private Sub Down_Scrolled(sender As Object, e As ScrollEventArgs) Handles Down.Scroll
        If Quiet_ Then Return
        Quiet_ = True
        Try
            Surface.ScrollDown(e.NewValue)
        Finally
            Quiet_ = False
        End Try
    End Sub

    Private Sub Scroll_Scrolled(sender As Object, e As ScrollEventArgs) Handles Scroll.Scroll
        If Quiet_ Then Return
        ' The same frames per step as Wave_ViewChanged set
        Dim FramesPerStep As Long = Math.Max(1, Math.Max(1, Surface.TotalFrames) \ 30000)
        Quiet_ = True
        Try
            ' At 100 frames a step, step 15000 is frame 1,500,000. This holds only while FramesPerStep
            ' matches the one Wave_ViewChanged used.
            Surface.ScrollTo(CLng(e.NewValue) * FramesPerStep)
        Finally
            Quiet_ = False
        End Try
    End Sub

    ' Zooms by Factor, keeping the middle of the selection, or of the
    ' view, in place
    Private Sub ZoomBy(Factor As Double)
        Dim Mark = Surface.Selection
        ' The anchor is the middle of the selection, or else of the view: 1000 to 3000
        ' selected gives 2000.
        Dim Anchor As Long = If(Mark.End > Mark.Start, (Mark.Start + Mark.End) \ 2, Surface.FirstFrame + (Surface.VisibleFrames \ 2))
        ' Factor multiplies the frames per pixel, so 100 by 1.25 becomes 125.
        Surface.ZoomTo(Surface.FramesPerPixel * Factor, Anchor)
    End Sub

    ' A change, taken as an undo step; what the session says is written
    ' down
    Private Sub Do_(Doing As AudioStep)
        If Session_ Is Nothing Then Return
        Dim Why As String = Session_.Take(Doing)
        Note = Why
    End Sub

    ' ===== Choices on the surface =====

    ' The layers chosen on the surface
    Private Function Targets() As List(Of Integer)
        Return Surface.SelectedLayers
    End Function

    ' Delete removes the selection from the chosen layers, or, with no
    ' selection, the chosen clip
    Private Sub Delete_()
        Dim Chosen = Surface.Selection
        ' An empty selection falls back to the clip chosen on the surface.
        If Chosen.End <= Chosen.Start Then
            Dim Cleared = Surface.SelectedClipDeletion
            If Cleared IsNot Nothing AndAlso WhyNot("DeleteClip") = "" Then Do_(Cleared)
        Else
            Do_(AudioStep.OnLayers("Delete", Targets,
                                   Function(P, T) AudioOps.Delete(P, Chosen.Start, Chosen.End, T)))
            ' The cursor goes to where the deleted part began.
            Surface.Select_(Chosen.Start, Chosen.Start)
        End If
    End Sub

    ' Copies the range of each chosen layer, and remembers the recording
    ' it came from
    Private Sub Taken(R As (Start As Long, [End] As Long))
        ' ClipLayers and ClipFolder are shared by every AudioEditView, so a copy can be pasted
        ' in another view whose session has the same Key.
        ClipLayers = New List(Of List(Of AudioClip))
        For Each T In Targets()
            ClipLayers.Add(AudioOps.Copy(Session_.Project, R.Start, R.End, T))
        Next
        ClipFolder = Session_.Key
    End Sub

    ' Cut copies the selection, then deletes it
    Private Sub Cut_()
        Dim Chosen = Surface.Selection
        If Chosen.End > Chosen.Start AndAlso Session_ IsNot Nothing Then
            ' The copy is taken before the delete, while the project still holds the
            ' selection.
            Taken(Chosen)
            Do_(AudioStep.OnLayers("Cut", Targets,
                                   Function(P, T) AudioOps.Delete(P, Chosen.Start, Chosen.End, T)))
            Surface.Select_(Chosen.Start, Chosen.Start)
        End If
    End Sub

    ' Copy copies the selection; nothing in the sound is changed
    Private Sub Copy_()
        Dim Chosen = Surface.Selection
        If Chosen.End > Chosen.Start AndAlso Session_ IsNot Nothing Then
            Taken(Chosen)
            Shown()
        End If
    End Sub

    ' Paste puts what was copied in place of the selection, or at the
    ' cursor; one copied layer goes onto every chosen layer
    Private Sub Paste_()
        If Session_ Is Nothing OrElse ClipLayers Is Nothing OrElse ClipLayers.Count = 0 OrElse
           Not String.Equals(ClipFolder, Session_.Key, StringComparison.OrdinalIgnoreCase) Then Return
        Dim Chosen = Surface.Selection
        Dim OnLayers = Targets()
        Dim Clips = ClipLayers
        ' After pasting, the selection is as long as the longest copied layer. Layers of
        ' 1000+2000 and of 4000 frames select 4000.
        Dim Length = Clips.Max(Function(C) C.Sum(Function(P) P.Length))
        Do_(AudioStep.OnLayers("Paste", OnLayers,
                Function(P, T)
                    Dim Index As Integer = OnLayers.IndexOf(T)
                    ' One copied layer goes onto every chosen layer. Otherwise the layers pair
                    ' up by position, and a chosen layer past the copied ones is left as it
                    ' was.
                    Dim Boxes As List(Of AudioClip) = If(Clips.Count = 1, Clips(0), If(Index < Clips.Count, Clips(Index), Nothing))
                    If Boxes Is Nothing OrElse Boxes.Count = 0 Then Return P
                    Dim Made As AudioProject = P
                    ' Any selection is deleted first, so the paste replaces it.
                    If Chosen.End > Chosen.Start Then Made = AudioOps.Delete(Made, Chosen.Start, Chosen.End, T)
                    Return AudioOps.Insert(Made, Chosen.Start, Boxes, T)
                End Function))
        ' What was pasted is selected
        Surface.Select_(Chosen.Start, Chosen.Start + Length)
    End Sub

    Private Sub Silence_()
        Dim Chosen = Surface.Selection
        If Chosen.End > Chosen.Start Then Do_(AudioStep.OnLayers("Silence", Targets, Function(P, T) AudioOps.Silence(P, Chosen.Start, Chosen.End, T)))
    End Sub

    Private Sub FadeIn_()
        Dim Chosen = Surface.Selection
        If Chosen.End > Chosen.Start Then Do_(AudioStep.OnLayers("Fade In", Targets, Function(P, T) AudioOps.Fade(P, Chosen.Start, Chosen.End, True, T)))
    End Sub

    Private Sub FadeOut_()
        Dim Chosen = Surface.Selection
        If Chosen.End > Chosen.Start Then Do_(AudioStep.OnLayers("Fade Out", Targets, Function(P, T) AudioOps.Fade(P, Chosen.Start, Chosen.End, False, T)))
    End Sub

    ' A new layer at the end, chosen and shown
    Private Sub NewLayer_()
        If Session_ Is Nothing Then Return
        Do_(AudioStep.AddingLayer())
        ' The new layer is the last one. If the step was refused, this is the last layer there
        ' already was.
        Dim Index = Session_.Project.Layers.Count - 1
        Surface.SelectLayers(New Integer() {Index})
        Surface.EnsureLayerVisible(Index)
    End Sub

    Private Function VolumeItems(R As (Start As Long, [End] As Long)) As List(Of ToolStripItem)
        ' The steps in dB
        Dim Steps As Integer() = {12, 6, 3, -3, -6, -12}
        Dim Items As New List(Of ToolStripItem)
        For Each Add As Integer In Steps
            ' Amount and Louder are declared inside the loop, so each item's click handler
            ' keeps its own step.
            Dim Amount As Integer = Add
            Dim Louder = Add > 0
            Dim Stepped As New ToolStripMenuItem((If(Louder, "Louder  +", "Quieter  ")) & Amount & " dB")
            Stepped.ToolTipText = "Make the selection, or the whole recording when nothing is selected, " & Math.Abs(Amount) & " dB " & If(Louder, "louder", "quieter") & ", on the layers chosen"
            ' R is fixed when the menu is built. A click acts on the range the menu was opened
            ' for, not on a selection made since.
            AddHandler Stepped.Click, Sub()
                                          ' 10 ^ (dB / 20) turns the step into a gain: +6 is
                                          ' about 1.995, +3 about 1.413, and -12 about 0.251.
                                          Dim Factor As Double = 10 ^ (Amount / 20)
                                          Do_(AudioStep.OnLayers(If(Louder, "Louder", "Quieter"), Targets,
                                                                 Function(P, T) AudioOps.Amplify(P, R.Start, R.End, Factor, T)))
                                      End Sub
            Items.Add(Stepped)
        Next
        Items.Add(New ToolStripSeparator)
        ' Normalize brings the loudest sound of each chosen layer up to full
        Dim Raised As New ToolStripMenuItem("Normalize Layer  (loudest sound to full)")
        Raised.ToolTipText = "Bring the loudest sound of each layer chosen up to full, over the whole layer, whatever part of it is selected."
        AddHandler Raised.Click, Sub() Normalize()
        Items.Add(Raised)
        Dim WhyNormalize = WhyNot("Normalize")
        ' The loudness is measured by the owner and written in the tags;
        ' the sound itself is not changed
        Dim Measured As New ToolStripMenuItem("Normalize Loudness...") With {
            .Enabled = Loudness.Ready AndAlso WhyNormalize = ""}
        Measured.ToolTipText = If(Not Loudness.Ready, "Needs " & AudioConvert.Missing,
            If(WhyNormalize <> "", WhyNormalize, "Hear the whole recording and write its loudness into the tags, aimed at a loudness you choose; a player then levels it. The sound itself is not changed."))
        AddHandler Measured.Click, Sub() RaiseEvent LoudnessAsked()
        Items.Add(Measured)
        Return Items
    End Function

    Private Sub Volume_()
        If Session_ Is Nothing Then Return
        ' The selection, or the whole recording when nothing is selected
        Dim R = Surface.Selection
        If R.End <= R.Start Then R = (0L, Session_.Project.Length)
        Dim Menu = ToolTips.Serve(New ContextMenuStrip)
        For Each Item In VolumeItems(R)
            Menu.Items.Add(Item)
        Next
        ShowUnder(Menu, "Volume")
    End Sub

    ' Normalize brings the loudest sound of each chosen layer to full,
    ' over the whole layer; nothing is done while a waveform is still
    ' being read
    Private Sub Normalize()
        If Session_ Is Nothing Then Return
        Dim Place = (Start:=0L, [End]:=Session_.Project.Length)
        Dim Gains As New Dictionary(Of Integer, Double)
        Dim Reading As Boolean = False
        For Each T In Targets()
            Dim Loudest As Double = 0.0
            For Each P In AudioOps.Copy(Session_.Project, Place.Start, Place.End, T)
                If P.IsSilence Then Continue For
                Dim One = Session_.Project.SourceOf(P.SourceId)
                Dim Peaks = If(One Is Nothing, Nothing, PeaksFor(Session_, One))
                If Peaks Is Nothing Then Continue For
                ' One unfinished waveform holds back every layer, because the loudest point
                ' could lie in the part not yet read.
                If Not Peaks.IsComplete Then Reading = True
                ' The clip's frames, at the rate of its source
                Dim Stretch = CDbl(One.Rate) / CDbl(Session_.Project.Rate)
                Dim Heard = Peaks.PeakOf(CLng(P.Start * Stretch), CLng((P.Start + P.Length) * Stretch))
                ' The clip's own gain scales what the file holds. The larger of its two ends
                ' is taken, so a fade counts at its loudest.
                Loudest = Math.Max(Loudest, Heard * Math.Max(Math.Abs(P.GainFrom), Math.Abs(P.GainTo)))
            Next
            ' 0.98 of full leaves a little room below clipping, so a layer whose loudest point
            ' is 0.49 gets a gain of 2.0. A layer with nothing louder than 0.000001 gets no
            ' gain and takes no part in the step.
            If Loudest > 0.000001 Then Gains(T) = 0.98 / Loudest
        Next
        If Reading Then
            Note = "The waveform is still being read, and the loudest sound is not known yet. Try again in a moment."
            Return
        End If
        If Gains.Count = 0 Then
            Note = "There is no sound there to bring up."
            Return
        End If
        ' Only layers that got a gain are changed, each by its own factor, all in one undo
        ' step.
        Do_(AudioStep.OnLayers("Normalize", Gains.Keys, Function(P, T) AudioOps.Amplify(P, Place.Start, Place.End, Gains(T), T)))
    End Sub

    Private Sub Wave_MixAsked(Layer As Integer, What As String, Value As Double) Handles Surface.MixAsked
        ' Layer is checked against the layers, because the surface may ask with any index.
        If Session_ Is Nothing OrElse Session_.ReadOnlyWhy <> "" OrElse Recorder IsNot Nothing OrElse Layer < 0 OrElse Layer >= Session_.Project.Layers.Count Then Return
        Dim Recorded = Session_.Project.Layers(Layer)
        Select Case What
            ' A Value above 0.5 reads as on.
            Case "exclude" : Do_(AudioStep.Excluding(Layer, Value > 0.5))
            Case "include" : Do_(AudioStep.Including(Layer, Value > 0.5))
            ' Volume and pan are set together, so each keeps the other's current value.
            Case "volume" : Do_(AudioStep.Mixing(Layer, Value, Recorded.Pan))
            Case "pan" : Do_(AudioStep.Mixing(Layer, Recorded.Volume, Value))
        End Select
    End Sub

    Private Sub Wave_TrimAsked(Layer As Integer, AtEnd As Boolean, Edge As Long, NewEdge As Long) Handles Surface.TrimAsked
        If Session_ Is Nothing OrElse Session_.ReadOnlyWhy <> "" OrElse Recorder IsNot Nothing OrElse Publishing_ OrElse Measuring_ Then Return
        Do_(AudioStep.Trimming(Layer, AtEnd, Edge, NewEdge))
    End Sub

    ''' <summary>Takes the change the surface asks for; what is refused
    ''' is written down and the surface drawn again.</summary>
    Private Sub Surface_StepAsked(Doing As AudioStep) Handles Surface.StepAsked
        If Session_ Is Nothing Then Return
        Dim Why As String = WhyNot("Step")
        If Why = "" Then Why = Session_.Take(Doing)
        If Why <> "" Then
            Note = Why
            ' After a refusal, the surface is drawn from the project the refused step left
            ' unchanged.
            Redrawn()
        End If
    End Sub

    ''' <summary>A surface's message is the editor's message.</summary>
    Private Sub Surface_Said(Message As String) Handles Surface.Said
        Note = Message
    End Sub

    ''' <summary>Raised when the surface asks for a layer's menu, at a
    ''' point of the owner control.</summary>
    Friend Event MenuAsked(Layer As Integer, InSelection As Boolean, Owner As Control, At As Point)

    Private Sub Wave_LayerMenuAsked(Layer As Integer, At As Point, InSelection As Boolean) Handles Surface.LayerMenuAsked
        RaiseEvent MenuAsked(Layer, InSelection, DirectCast(Surface, Control), At)
    End Sub

    ' ===== What can be done =====
    Private Const NothingSelected As String = "Nothing is selected."
    Private Const NoClipChosen As String = "No clip is chosen."
    Private Const ClipBeingMade As String = "A clip is being made now."
    Private Pitching_, Joining_ As Boolean ' while a stretch, a shift or a join is being made

    ''' <summary>Why Verb cannot be done now; empty when it can.</summary>
    Friend Function WhyNot(Verb As String, Optional Layer As Integer = -1) As String
        ' The general reasons come first, in this order, so a locked recording's reason wins
        ' over any reason of the verb.
        If Session_ Is Nothing Then Return "Nothing is open."
        Dim Locked = Session_.ReadOnlyWhy
        If Locked <> "" Then Return Locked
        If Publishing_ Then Return "The recording's changes are being accepted."
        If Measuring_ Then Return "The loudness is being measured."
        If Recorder IsNot Nothing Then Return "A take is being made."
        Dim Mark = Surface.Selection
        Dim Selected As Boolean = Mark.End > Mark.Start
        Dim LayerCount = Session_.Project.Layers.Count
        Select Case Verb
            Case "Cut", "Delete", "Silence", "FadeIn", "FadeOut"
                If Not Selected Then Return NothingSelected
            Case "Copy"
                If Not Selected Then Return NothingSelected
            Case "Paste"
                If ClipLayers Is Nothing OrElse Not String.Equals(ClipFolder, Session_.Key, StringComparison.OrdinalIgnoreCase) Then Return "Nothing has been copied from this recording."
            Case "Louder", "Normalize"
                If Session_.Project.Length = 0 Then Return "There is no sound yet."
            Case "DeleteLayer" ' the only layer stays
                If LayerCount <= 1 Then Return "A recording always has a layer."
            Case "MoveLayerUp", "MoveLayerTop"
                If Layer <= 0 Then Return "It is the top layer."
            Case "MoveLayerDown", "MoveLayerBottom"
                If Layer >= LayerCount - 1 Then Return "It is the bottom layer."
            Case "Split"
                ' A split needs a clip that runs across one of the places on one of the
                ' layers.
                If SplitLayers(Layer).Count = 0 OrElse Not Splits(SplitLayers(Layer), SplitPlaces) Then Return If(Selected, "No clip runs across either end of the selection.", "Your cursor isn't on a clip.")
            Case "PitchShift"
                If Joining_ OrElse Pitching_ Then Return ClipBeingMade
                If Surface.SelectedClip = "" Then Return NoClipChosen
            Case "JoinPrevious", "JoinNext"
                If Joining_ Then Return "A join is being made."
                Dim Chosen As String = Surface.SelectedClip
                If Chosen = "" Then Return NoClipChosen
                ' The join plan's own reason is the answer, and it may be empty.
                Return MomentVerbs.Joining(Session_.Project.Script, Chosen, Verb = "JoinPrevious").Why
        End Select
        Return ""
    End Function

    ' Does Verb, or writes down why it cannot be done
    Friend Sub Perform(Verb As String, Optional Layer As Integer = -1, Optional Amount As Double = 0)
        Dim Why As String = WhyNot(Verb, Layer)
        If Why <> "" Then
            Note = Why
            Return
        End If
        ' The selection, or the whole recording when nothing is selected
        Dim Chosen = Surface.Selection
        ' When nothing is selected, Chosen stands for the whole sound; only Louder uses it
        ' here.
        If Chosen.End <= Chosen.Start Then Chosen = (0L, Session_.Project.Length)
        Select Case Verb
            Case "Cut" : Cut_()
            Case "Copy" : Copy_()
            Case "Paste" : Paste_()
            Case "Delete" : Delete_()
            Case "Silence" : Silence_()
            Case "FadeIn" : FadeIn_()
            Case "FadeOut" : FadeOut_()

            Case "Louder"
                ' Amount is in decibels, so -6 gives a gain of about 0.501.
                Dim Factor As Double = CDbl(10) ^ (Amount / 20)
                Do_(AudioStep.OnLayers(If(Amount > 0, "Louder", "Quieter"), Targets,
                                       Function(P, T) AudioOps.Amplify(P, Chosen.Start, Chosen.End, Factor, T)))
            Case "Normalize" : Normalize()

            Case "NewLayer" : NewLayer_()
            Case "RenameLayer" : RenameLayer(Layer)
            Case "DeleteLayer" : Do_(AudioStep.RemovingLayer(Layer))
            Case "ExcludeLayer" : Do_(AudioStep.Excluding(Layer, Not Session_.Project.Layers(Layer).Excluded))
            Case "IncludeLayer" : Do_(AudioStep.Including(Layer, Not Session_.Project.Layers(Layer).Included))
            Case "MoveLayerUp", "MoveLayerDown"
                Dim Up As Boolean = Verb = "MoveLayerUp"
                Do_(AudioStep.MovingLayer(Layer, Up))
                ' The choice follows the layer that moved.
                Surface.SelectLayers(New Integer() {If(Up, Layer - 1, Layer + 1)})
            Case "MoveLayerTop", "MoveLayerBottom"
                Dim Up As Boolean = Verb = "MoveLayerTop"
                Do_(AudioStep.MovingLayerToEnd(Layer, Up))
                Surface.SelectLayers(New Integer() {If(Up, 0, Session_.Project.Layers.Count - 1)})

            Case "JoinPrevious", "JoinNext" : JoinAsync(Surface.SelectedClip, Verb = "JoinPrevious")
            Case "Split" : Split_(Layer)
            Case "PitchShift" : PitchAsked()
        End Select
    End Sub

    ' The places a split is made at: both ends of a selection, or the
    ' cursor alone
    Private Function SplitPlaces() As Long()
        Dim Chosen = Surface.Selection
        If Chosen.End <= Chosen.Start Then Return {Chosen.Start}
        Return {Chosen.Start, Chosen.End}
    End Function

    ' The layer asked for, or else the chosen ones
    Private Function SplitLayers(Layer As Integer) As List(Of Integer)
        If Session_ Is Nothing Then Return New List(Of Integer)
        ' A layer outside the project falls back to the chosen layers.
        If Layer >= 0 AndAlso Layer < Session_.Project.Layers.Count Then Return New List(Of Integer) From {Layer}
        Return Targets()
    End Function

    ' Whether a clip on the layers runs across one of the places
    Private Function Splits(Layers As List(Of Integer), Places As Long()) As Boolean
        Dim Project = Session_.Project.Script
        For Each T In Layers
            If T < 0 OrElse T >= Project.Layers.Count Then Continue For
            For Each M In Project.Layers(T).Moments
                Dim Starts = SoundOps.StartOf(Project, M)
                Dim Ends = SoundOps.EndOf(Project, M)
                ' Only a place strictly inside a clip counts; a place on a clip's edge splits
                ' nothing.
                If Places.Any(Function(P) P > Starts AndAlso P < Ends) Then Return True
            Next
        Next
        Return False
    End Function

    ' Cuts the clips of the layers at the split places, as one undo step
    Private Sub Split_(Optional Layer As Integer = -1)
        Dim Why As String = WhyNot("Split", Layer)
        If Why <> "" Then
            Note = Why
            Return
        End If
        Dim Places = SplitPlaces()
        Do_(AudioStep.OnLayers("Split", SplitLayers(Layer), Function(P, T)
                                                                 Dim Script As VideoProject = P.Script
                                                                 For Each Place In Places
                                                                     ' Each place cuts the script left by the one before,
                                                                     ' and the whole run is one step.
                                                                     Script = SoundOps.Cut(Script, T, Place)
                                                                 Next
                                                                 Return P.WithScript(Script)
                                                             End Function))
    End Sub

    ' ===== The project's files =====

    ' The audio file of an asset of the project, and its channels
    Private Shared Function PathOfAsset(Mine As AudioEditSession, Project As AudioProject, AssetId As String) As String
        Dim One = Project.SourceOf(AssetId)
        Return If(One IsNot Nothing, Mine.PathOf(One), "")
    End Function

    Private Shared Function ChannelsOfAsset(Project As AudioProject, AssetId As String) As Integer
        Dim One = Project.SourceOf(AssetId)
        ' A source that is not found takes the project's channels.
        Return If(One IsNot Nothing, One.Channels, Project.Channels)
    End Function

    ' Renames layer Layer
    Friend Sub RenameLayer(Layer As Integer)
        If Session_ Is Nothing OrElse Layer < 0 OrElse Layer >= Session_.Project.Layers.Count Then Return
        Dim Current = Session_.Project.Layers(Layer).Name
        Dim Name = InputBox("What is this layer called?", "Rename Layer", Current)
        ' InputBox gives an empty string on Cancel, which ends here just like a blank name.
        If Name.Trim = "" OrElse Name = Current Then Return
        Do_(AudioStep.Naming(Layer, Name.Trim))
    End Sub

    ' The selection and the chosen layers, in words for the menus
    Friend Function ChosenWords() As String
        If Session_ Is Nothing Then Return ""
        Dim Rate = CDbl(Math.Max(1, Session_.Project.Rate))
        Dim Mark = Surface.Selection
        Dim Layers = Targets()
        ' Layers(0) is held to the last layer; with two or more chosen, their count is said
        ' instead.
        Dim Name = If(Layers.Count > 1, Layers.Count & " layers", Session_.Project.Layers(Math.Min(Layers(0), Session_.Project.Layers.Count - 1)).Name)
        If Mark.End > Mark.Start Then
            Return WaveformView.Stamp(Mark.Start / Rate, 0.01) & " - " & WaveformView.Stamp(Mark.End / Rate, 0.01) & " on " & Name
        End If
        Return Name
    End Function

    ' The chosen layers
    Friend Function ChosenLayers() As List(Of Integer)
        Return Targets()
    End Function

    ' ===== Playing and recording =====

    ''' <summary>A level meter of two bars: green while playing, red while
    ''' recording or listening, white above the too-loud mark.</summary>
    Private NotInheritable Class LevelMeter
        Inherits Control

        ' The bars fall back slowly, so a peak stays visible a moment
        Private LeftSize As Single = 0
        Private RightSize As Single = 0
        Private Recording As Boolean = False
        ' Above this the bar turns white: too loud
        Private Const TooLoud As Single = 0.95F

        Friend Sub New()
            SetStyle(ControlStyles.UserPaint _
                     Or ControlStyles.AllPaintingInWmPaint _
                     Or ControlStyles.OptimizedDoubleBuffer, True)
        End Sub

        ''' <summary>Pushes the latest peaks.</summary>
        Friend Sub Push(Left As Single, Right As Single, Recording As Boolean)
            ' Switching between playing and recording empties the bars, so a play peak is
            ' never shown in red as if it were recorded.
            If Recording <> Me.Recording Then
                Me.Recording = Recording
                LeftSize = 0 : RightSize = 0
            End If
            ' On each push the bar falls to 85% of itself unless the new peak is higher. A
            ' full bar shows 0.85, 0.72 and 0.61 on the next quiet pushes, and it is under 0.1
            ' after 14.
            LeftSize = Math.Max(Left, LeftSize * 0.85F)
            RightSize = Math.Max(Right, RightSize * 0.85F)
            Invalidate()
        End Sub

        ''' <summary>Empties the meter.</summary>
        Friend Sub Clear()
            LeftSize = 0 : RightSize = 0
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim G = e.Graphics
            G.Clear(Color.FromArgb(40, 40, 40))
            ' The two bars share the height, with 2 pixels above, between and below them. A
            ' meter 30 high gives bars 12 high, at 2 and at 16.
            Dim High As Integer = (Height - 6) \ 2
            Bar(G, 2, High, LeftSize)
            Bar(G, 4 + High, High, RightSize)
        End Sub

        Private Sub Bar(G As Graphics, Top As Integer, High As Integer, Size As Single)
            Dim Length As Integer = Width - 4
            ' Size is clipped at 1. With a Width of 104, Length is 100: up to 95 pixels are
            ' drawn in the bar's colour, and anything past 95 is white.
            Dim Done As Integer = CInt(Length * Math.Min(1.0F, Size))
            Dim Green As Integer = Math.Min(Done, CInt(Length * TooLoud))
            Using B As New SolidBrush(If(Recording, Color.Red, Color.LimeGreen))
                G.FillRectangle(B, 2, Top, Green, High)
            End Using
            If Done > Green Then
                G.FillRectangle(Brushes.White, 2 + Green, Top, Done - Green, High)
            End If
        End Sub
    End Class

    ''' <summary>A pass-through of the sound being played that keeps its
    ''' peaks for the meter.</summary>
    Private NotInheritable Class PeakTap
        Implements ISampleProvider

        Private ReadOnly Source As ISampleProvider
        Private ReadOnly Gate As New Object
        Private LeftPeak As Single = 0
        Private RightPeak As Single = 0

        Friend Sub New(Source As ISampleProvider)
            Me.Source = Source
        End Sub

        Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
            Get
                Return Source.WaveFormat
            End Get
        End Property

        Public Function Read(Buffer As Single(), Offset As Integer, Count As Integer) As Integer Implements ISampleProvider.Read
            Dim Got As Integer = Source.Read(Buffer, Offset, Count)
            Dim Channels As Integer = Math.Max(1, Source.WaveFormat.Channels)
            Dim Left As Single = 0, Right As Single = 0
            For I As Integer = 0 To Got - 1
                Dim Level As Single = Math.Abs(Buffer(Offset + I))
                ' The samples are interleaved by channel, so I Mod Channels picks the channel:
                ' 0 is the left and 1 the right. Any further channels are not measured.
                If I Mod Channels = 0 Then
                    If Level > Left Then Left = Level
                ElseIf I Mod Channels = 1 AndAlso Level > Right Then
                    Right = Level
                End If
            Next
            ' A mono sound fills both bars with its one channel.
            If Channels = 1 Then Right = Left
            ' Read runs on the thread that feeds the output, and Take runs on the UI tick, so
            ' both touch the peaks only under Gate. Read keeps the highest peak seen since the
            ' last Take.
            SyncLock Gate
                If Left > LeftPeak Then LeftPeak = Left
                If Right > RightPeak Then RightPeak = Right
            End SyncLock
            Return Got
        End Function

        ''' <summary>Gives the peaks since the last call, and empties them.</summary>
        Friend Sub Take(ByRef Left As Single, ByRef Right As Single)
            SyncLock Gate
                Left = LeftPeak : Right = RightPeak
                LeftPeak = 0 : RightPeak = 0
            End SyncLock
        End Sub
    End Class

    ' ===== Playing =====
    ' Play plays the selection, or from the cursor; while playing it
    ' pauses, and pressed again it goes on, or plays a selection made
    ' while it was paused
    Private Sub Play_()
        If Session_ Is Nothing OrElse Recorder IsNot Nothing Then Return
        If Output IsNot Nothing Then
            Dim MarkAgain As Boolean = False
            Try
                If Output.PlaybackState = PlaybackState.Playing Then
                    Output.Pause()
                    ' PausedAt keeps the selection at the moment of the pause, so a later
                    ' press can tell whether a new mark was made since.
                    PausedAt = Surface.Selection
                    ' The tick stops only when listening does not need it for the meter.
                    If Listener Is Nothing Then Tick.Stop()
                    Meter.Clear()
                ElseIf MarkedWhilePaused() Then
                    ' Play what was marked since
                    MarkAgain = True
                Else
                    Output.Play()
                    Tick.Start()
                End If
            Catch ex As Exception
                StopPlaying()
            End Try
            ' A mark made while paused starts a fresh play. The old output is stopped, and the
            ' code below reads the selection again.
            If MarkAgain Then
                Dim Mark = Surface.Selection
                StopPlaying()
                If Mark.End <= Mark.Start Then Surface.Select_(Mark.Start, Mark.Start)
            Else
                Shown()
                Return
            End If
        End If
        Dim Project = Session_.Project
        If Project.Length = 0 Then Return
        Dim Chosen = Surface.Selection
        ' From the cursor to the end, or the selection
        PlayFrom = Math.Min(Chosen.Start, Project.Length)
        PlayTo = If(Chosen.End > Chosen.Start, Chosen.End, Project.Length)
        If PlayFrom >= PlayTo Then PlayFrom = 0 ' from the end: play all again
        Try
            Dim Mine = Session_
            ' Mine keeps the session this play was made for, even if another session is
            ' attached while it plays.
            Reader = New LayerReader(Project, Function(One) Mine.PathOf(One), PlayFrom)
            PlayChannels = Project.Channels
            ' TakeSamples counts samples, which are frames times channels: 10 seconds of
            ' stereo at 44100 is 882000. The cap at Integer.MaxValue is about 6.7 hours of
            ' that.
            Dim Part As New OffsetSampleProvider(Reader) With {.TakeSamples = CInt(Math.Min(Integer.MaxValue, (PlayTo - PlayFrom) * Project.Channels))}
            ' Away from Windows (as under Mono) there is no waveOut: the stand-in plays at the pace of sound.
            Output = If(Environment.OSVersion.Platform = PlatformID.Win32NT, New WaveOutEvent With {.DesiredLatency = 120}, CType(New SoundOutputStandIn(), IWavePlayer))
            AddHandler Output.PlaybackStopped, AddressOf PlaybackStopped_
            ' The play level turns down only what is heard here; the peak
            ' tap sees what is actually heard
            Playing_Loudness = New VolumeSampleProvider(Part) With {.Volume = PlayGain()}
            Playing_Peaks = New PeakTap(Playing_Loudness)
            ' SampleToWaveProvider turns the samples into 32-bit float, which is what the
            ' tick's four bytes a sample count on. OffsetSampleProvider sets the length, the
            ' volume sets the play level, and the tap reads the peaks after that level.
            Output.Init(SoundPriority.Ahead(New SampleToWaveProvider(Playing_Peaks)))
            ' Sounding is raised before the sound starts.
            RaiseEvent Sounding()
            Output.Play()
            ' The editor's priority is raised once while it plays
            If Not PlayRaised Then
                PlayRaised = True
                SoundPriority.Raise()
            End If
            Tick.Start()
            Shown()
        Catch ex As Exception
            Note = "The layer could not be played: " & ex.Message
            StopPlaying()
        End Try
    End Sub

    ' Whether the selection changed since the play was paused
    Private Function MarkedWhilePaused() As Boolean
        Dim Mark = Surface.Selection
        Return Mark.Start <> PausedAt.Start OrElse Mark.End <> PausedAt.End
    End Function

    ''' <summary>Stops the play and lowers the editor's priority once; safe
    ''' to call when the play has already stopped on its own.</summary>
    Friend Sub StopPlaying()
        ' While listening, the tick keeps running because the meter still needs it.
        If Listener Is Nothing Then Tick.Stop()
        Try
            If Output IsNot Nothing Then
                ' The handler comes off before Stop, so the PlaybackStopped this raises does
                ' not queue another StopPlaying.
                RemoveHandler Output.PlaybackStopped, AddressOf PlaybackStopped_
                Output.Stop()
                Output.Dispose()
            End If
        Catch ex As Exception
        End Try
        Output = Nothing
        Playing_Loudness = Nothing
        Playing_Peaks = Nothing
        ' The meter is emptied only when no input is feeding it.
        If Listener Is Nothing AndAlso Recorder Is Nothing Then Meter.Clear()
        ' PlayRaised pairs every Raise with exactly one Lower, however often StopPlaying is
        ' called.
        If PlayRaised Then
            PlayRaised = False
            SoundPriority.Lower()
        End If
        Try
            Reader?.Dispose()
        Catch ex As Exception
        End Try
        Reader = Nothing
        ' -1 takes the play head off the sound.
        Surface.MovePlayhead(-1)
        Shown()
    End Sub

    ' Playback that stops on its own is stopped on the UI thread
    Private Sub PlaybackStopped_(sender As Object, e As StoppedEventArgs)
        If IsDisposed Then Return
        Try
            ' BeginInvoke runs StopPlaying later, on the UI thread. It throws once the window
            ' handle is gone, and that throw is dropped.
            BeginInvoke(New Action(AddressOf StopPlaying))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Tick_Ticked(sender As Object, e As EventArgs) Handles Tick.Tick
        If Output IsNot Nothing Then
            Try
                ' The play head follows what has been heard: four bytes
                ' per sample
                Dim Heard As Long = CType(Output, IWavePosition).GetPosition \ (4L * Math.Max(1, PlayChannels))
                Dim Now As Long = PlayFrom + Heard
                Surface.MovePlayhead(Now)
                Surface.EnsureVisible(Now)
            Catch ex As Exception
            End Try
        End If
        If Recorder IsNot Nothing Then
            Dim Left As Single, Right As Single
            Recorder.Level(Left, Right)
            Meter.Push(Left, Right, True)
        ElseIf Listener IsNot Nothing Then
            Dim Left As Single, Right As Single
            Listener.Level(Left, Right)
            Meter.Push(Left, Right, True)
        ElseIf Playing_Peaks IsNot Nothing Then
            ' What was heard, after the play level (PeakTap)
            Dim Left As Single, Right As Single
            Playing_Peaks.Take(Left, Right)
            Meter.Push(Left, Right, False)
        End If

        If Recorder Is Nothing Then Return
        ' While recording, the take is drawn as it grows and kept in view
        Surface.Repaint()
        Surface.EnsureVisible(TakeAt + Recorder.Frames)
        Readout.Text = Reading()
        RaiseEvent Reshaped()
    End Sub

    ' Monitor listens to the input without recording, to watch its level
    Private Sub Monitor_()
        If Session_ Is Nothing OrElse Recorder IsNot Nothing Then Return
        If Listener IsNot Nothing Then
            StopListening()
            Note = ""
            Return
        End If
        StopPlaying()
        Dim Input = AudioInput.Current()
        If Input Is Nothing Then Note = "There is nothing to listen to: no microphone, and no playback device." : Return
        ' A recorder with no file only listens
        Dim Made As New AudioRecorder(Input, "")
        ' A listener that fails to start is disposed and never set.
        Dim Why As String = Made.Start()
        If Why <> "" Then Made.Dispose() : Note = Why : Return
        Listener = Made
        Tick.Start()
        Note = "Listening to " & Input.Spoken & ". The meter shows how loud it is; press Record when it looks right."
        Shown()
    End Sub

    Friend Sub StopListening()
        If Listener Is Nothing Then Return
        Dim Made = Listener
        ' Listener is cleared before it is finished, so a call made during Finish returns at
        ' the top.
        Listener = Nothing
        ' The tick keeps going while a take or a play still needs it.
        If Recorder Is Nothing AndAlso Output Is Nothing Then Tick.Stop()
        Try
            Made.Finish()
            Made.Dispose()
        Catch ex As Exception
        End Try
        Meter.Clear()
        Shown()
    End Sub

    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        MyBase.OnVisibleChanged(e)
        If Recorder IsNot Nothing Then
            TookDown("the editor became " & If(Visible, "visible", "hidden") & " while a take was going")
        End If
        ' Hiding the editor ends listening; a take goes on and is only logged.
        If Not Visible Then StopListening()
        ' Shown again while playing or recording: the tick goes on and
        ' the surface is drawn at once
        If Visible AndAlso (Recorder IsNot Nothing OrElse Output IsNot Nothing) Then
            Try
                Tick.Start()
                Shown()
                Invalidate(True)
                Update()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ' ===== The editor's levels =====
    Private Shared ReadOnly PlayFace As Bitmap = Picture(AddressOf Draw_Play)
    Private Shared ReadOnly PauseFace As Bitmap = Picture(AddressOf Draw_Pause)

    Private Shared Function LevelWord(Text As String) As Label
        Return New Label With {
            .Text = Text, .AutoSize = True, .Padding = New Padding(8, 6, 0, 0),
            .ForeColor = SystemColors.GrayText}
    End Function

    ' The play level as a gain: squared, so the slider moves more evenly
    ' in loudness
    Private Function PlayGain() As Single
        ' PlayLevel runs from 0 to 100. At 50 the gain is 0.5 squared, 0.25, about 12 dB down;
        ' at 100 the sound plays as it is.
        Dim Level As Single = PlayLevel.Value / 100.0F
        Return Level * Level
    End Function

    ' The play level as it was kept
    Private Shared Function KeptPlayLevel() As Integer
        Try
            Using Keys As New FenreVel.SystemRegistry
                Dim Stored As Integer
                If Integer.TryParse(Keys.Value(KeyPlayLevel), Stored) Then
                    ' A kept value outside 0 to 100 is pulled back into it. A missing or
                    ' unreadable one leaves the full 100.
                    Return Math.Max(0, Math.Min(100, Stored))
                End If
            End Using
        Catch ex As Exception
        End Try
        Return 100
    End Function

    ' The play level moved: it changes what is playing now, and is kept
    Private Sub PlayLevelMoved(sender As Object, e As EventArgs)
        ' LevelsQuiet is set while the sliders are moved from code, so those moves are not
        ' written back.
        If LevelsQuiet Then Return
        If Playing_Loudness IsNot Nothing Then Playing_Loudness.Volume = PlayGain()
        Try
            Using Keys As New FenreVel.SystemRegistry
                ' The level is written with invariant digits, so KeptPlayLevel reads it back
                ' whatever the user's settings.
                Keys.Value(KeyPlayLevel) = PlayLevel.Value.ToString(Globalization.CultureInfo.InvariantCulture)
            End Using
        Catch ex As Exception
        End Try
        SayLevels()
    End Sub

    ' The recording level slider shows the input's level; it is disabled
    ' where the input has no level of its own (-1)
    Private Sub ShowRecordLevel(Level As Single)
        LevelsQuiet = True
        Try
            RecordLevel.Enabled = Level >= 0
            ' The device's level runs from 0 to 1 and the slider from 0 to 100, so 0.37 shows
            ' as 37. A level of -1 leaves the slider disabled at its old value.
            If Level >= 0 Then RecordLevel.Value = CInt(Math.Max(0, Math.Min(1, Level)) * 100)
        Finally
            LevelsQuiet = False
        End Try
        SayLevels()
    End Sub

    Private Sub RecordLevelMoved(sender As Object, e As EventArgs)
        If LevelsQuiet Then Return
        Dim Setting As Single = RecordLevel.Value / 100.0F
        Try
            Dim Device = AudioInput.Find(AudioInput.Chosen)
            ' Only a device with a level of its own takes the setting; for any other, the move
            ' shows only in the tips.
            If Device IsNot Nothing AndAlso Device.HasLevel Then Device.RecordingLevel = Setting
        Catch ex As Exception
        End Try
        SayLevels()
    End Sub

    ' The tips of both sliders and their words
    Private Sub SayLevels()
        Dim PlayTip As String = "Play Level: Sets how loud the editor plays, now " & PlayLevel.Value &
                                "%. Only what you hear here; the recording and what Accept Changes makes are not changed."
        Dim RecordTip As String = If(RecordLevel.Enabled,
            "Recording Level: Sets how loud " & InputKnown & " records, now " & RecordLevel.Value & "%, as Windows' Sound settings has it. Watch the meter with Monitor (" & Bar.KeyOf(KeyVerb.Monitor) & ") while you set it.",
            "Recording Level: None to set, because what a device or a program plays is recorded as loud as it is played. Choose a microphone or line-in to set one.")
        Bar.SetTip(PlayLevel, PlayTip)
        Hints.SetToolTip(PlayWord, PlayTip)
        Bar.SetTip(RecordLevel, If(RecordLevel.Enabled, RecordTip, "Recording Level: Sets how loud a microphone or line-in records, as Windows' Sound settings has it"))
        Bar.SetReason(RecordLevel, If(RecordLevel.Enabled, "", "What is chosen to record from has no level of its own: a device or a program is recorded as loud as it plays."))
        Hints.SetToolTip(RecordWord, RecordLevel.ToolTipText)
    End Sub

    ' ===== Recording =====

    ' Record starts a take at the cursor, on the first chosen layer
    Private Sub Record_()
        If Session_ Is Nothing OrElse Recorder IsNot Nothing Then Return
        ' Listening and playing end before the take begins, so the tick and the meter serve
        ' the take alone.
        StopListening()
        StopPlaying()
        Dim Input = AudioInput.Current()
        If Input Is Nothing Then
            Note = "There is nothing to record from: no microphone, and no playback device to listen to."
            Return
        End If
        ' The session's folder must exist before a file can be named in it.
        Dim Why As String = Session_.EnsureFolder()
        If Why <> "" Then
            Note = Why
            Return
        End If
        Try
            TakePath = AudioFolder.NextTake(Session_.Where)
        Catch ex As Exception
            Note = "A place for the recording could not be made: " & ex.Message
            Return
        End Try
        RaiseEvent Sounding()
        ' System sounds are turned down before the recorder starts, and they are restored if
        ' it fails to start.
        Dim Hush = QuietSounds.Begin(Input)
        Dim Made As New AudioRecorder(Input, TakePath)
        Why = Made.Start()
        If Why <> "" Then
            Hush?.Restore()
            Made.Dispose()
            Note = Why
            Return
        End If
        ' Recorder is set only after a good start, so IsRecording never reports a take that
        ' did not begin.
        Recorder = Made
        Hushed = Hush
        AddHandler Recorder.Failed, AddressOf RecorderFailed
        ' The take goes on the first chosen layer, at the cursor or at the start of a
        ' selection.
        TakeLayer = Targets()(0)
        TakeAt = Surface.Selection.Start
        Surface.ShowLive(Recorder.Peaks, Function() Recorder.Frames, TakeLayer, TakeAt)
        Surface.EnsureLayerVisible(TakeLayer)
        Surface.EnsureVisible(TakeAt)
        Dim Rate = CDbl(Math.Max(1, Session_.Project.Rate))
        ' Over tells whether the take starts before the end of what the layer already holds.
        Dim Over As Boolean = TakeAt < Session_.Project.LayerLength(TakeLayer)
        Note = "Recording from " & Input.Spoken & " at " & WaveformView.Stamp(TakeAt / Rate, 0.01) & " on " & Session_.Project.Layers(TakeLayer).Name &
               If(Over, ", over what is there", "") & "." & If(Hush IsNot Nothing, " System sounds are off until you stop.", "") &
               " Click Stop Recording, or press Space, to finish."
        Tick.Start()
        Shown()
        RaiseEvent Reshaped()
    End Sub

    ' Writes a line to the recording log beside the program's log; the
    ' log starts over past 200000 bytes
    Private Shared Sub TookDown(Words As String)
        Try
            Dim Log As String = IO.Path.Combine(IO.Path.GetDirectoryName(Busy.Log), "Recording.log")
            ' Past 200000 bytes, the log is deleted and starts over with this line.
            If IO.File.Exists(Log) AndAlso New IO.FileInfo(Log).Length > 200000L Then IO.File.Delete(Log)
            IO.File.AppendAllText(Log, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & "  " & Words & Environment.NewLine)
        Catch ex As Exception
        End Try
    End Sub

    ' The recorder failed: the take is finished on the UI thread
    Private Sub RecorderFailed(Why As String)
        TookDown("the recorder failed: " & Why)
        Try
            ' The failure may come off the UI thread, so the take is finished there instead.
            BeginInvoke(New Action(Sub()
                                       Note = "The recording stopped: " & Why
                                       FinishRecording()
                                   End Sub))
        Catch ex As Exception
        End Try
    End Sub

    ' Stop finishes a take, or else goes to the start
    Private Sub Stop_()
        If Recorder IsNot Nothing Then
            FinishRecording()
        Else
            ToStart_()
        End If
    End Sub

    ' Go to the start: stops the play and puts the cursor at the start
    Private Sub ToStart_()
        If Recorder IsNot Nothing Then Return
        StopPlaying()
        If Session_ Is Nothing Then Return
        Surface.Select_(0, 0)
        Surface.ScrollTo(0)
        Shown()
    End Sub

    Friend Sub FinishRecording()
        If Recorder Is Nothing Then Return
        ' Every end of a take is logged, with who asked for it
        TookDown("a take ended; asked by" & Environment.NewLine & _
                 Environment.StackTrace)
        Tick.Stop()
        Dim Finished = Recorder
        ' Recorder is cleared before the take is finished. IsRecording is then false at once,
        ' and a second call returns at the top.
        Recorder = Nothing
        ' The handler comes off first, so a failure during Finish does not queue a second
        ' finish.
        RemoveHandler Finished.Failed, AddressOf RecorderFailed
        Dim Took = Finished.Finish()
        Dim File As String = TakePath
        Dim Heard = Finished.Peaks
        Finished.Dispose()
        ' System sounds come back even when nothing was recorded.
        Hushed?.Restore()
        Hushed = Nothing
        ' The live take goes away from the surface
        Surface.ShowLive(Nothing, Nothing, 0, -1)
        Meter.Clear()

        ' A take of no frames leaves no file and no step.
        If Took.Frames <= 0 Then
            ' Nothing was heard: the file goes
            Try
                If IO.File.Exists(File) Then IO.File.Delete(File)
            Catch ex As Exception
            End Try
            Note = "Nothing was recorded."
            Shown()
            Return
        End If

        ' The waveform read while recording is kept for the file
        AudioPeaks.Keep(File, Heard)
        Dim Asset As String = Session_.Project.NextSourceId()
        Dim Source As New AudioSource(Asset, "Recordings/" & IO.Path.GetFileName(File),
                                      Took.Frames, Took.Rate, Took.Channels)
        ' The take becomes one undo step, with its layer held to the last one there is.
        Dim Why As String = Session_.Take(AudioStep.Recording(Source, TakeAt,
                Math.Min(TakeLayer, Session_.Project.Layers.Count - 1), True))
        Note = If(Why = "", "", Why)
        ' The take's length is counted at the project's rate, since its own rate can differ,
        ' and the cursor is put after it.
        Dim [End] As Long = TakeAt + AudioStep.FramesAt(Source, Session_.Project.Rate)
        Surface.Select_([End], [End])
        Surface.ZoomFit()
        Shown()
    End Sub

    ' The menu of inputs to record from: what the devices play, the
    ' microphones, and the programs playing now
    Private Sub ChooseInput(sender As Object, e As EventArgs)
        If Recorder IsNot Nothing Then Return
        Dim Menu = ToolTips.Serve(New ContextMenuStrip)
        Dim All As List(Of AudioInput) = AudioInput.All(True)
        Dim Current As AudioInput = AudioInput.Current()
        Dim Add = Sub(Input As AudioInput)
                      Dim M As New ToolStripMenuItem(Input.Name) With {.Checked = (Current IsNot Nothing AndAlso Current.Id = Input.Id)}
                      M.ToolTipText = If(Input.IsLoopback, "Record everything this device plays, as you hear it",
                          If(Input.IsProgram, "Record " & Input.Spoken & ", and nothing else",
                             "Record from " & Input.Name))
                      AddHandler M.Click, Sub()
                                              AudioInput.Chosen = Input.Id
                                              ' A chosen input is known at once, so its name is
                                              ' not asked for again for 30 seconds.
                                              InputKnown = Input.Name : InputAskedAt = FenreVel.Net48.TickCount64
                                              ShowRecordLevel(Input.RecordingLevel)
                                              Shown()
                                              RaiseEvent Reshaped()
                                          End Sub
                      Menu.Items.Add(M)
                  End Sub
        For Each Input As AudioInput In All.Where(Function(I) I.IsLoopback) : Add(Input) : Next
        Dim Microphones As List(Of AudioInput) = All.Where(Function(I) Not I.IsLoopback AndAlso Not I.IsProgram).ToList()
        If Microphones.Count > 0 Then
            ' A separator goes in only when items come before it.
            If Menu.Items.Count > 0 Then Menu.Items.Add(New ToolStripSeparator)
            For Each Input As AudioInput In Microphones : Add(Input) : Next
        End If
        Dim Programs As List(Of AudioInput) = All.Where(Function(I) I.IsProgram).ToList()
        If Menu.Items.Count > 0 Then Menu.Items.Add(New ToolStripSeparator)
        If Programs.Count > 0 Then
            For Each Input As AudioInput In Programs : Add(Input) : Next
        Else
            Menu.Items.Add(New ToolStripMenuItem("To record one program's sound alone, start it playing first") With {.Enabled = False})
        End If
        If All.Count = 0 Then Menu.Items.Add(New ToolStripMenuItem("Nothing to record from") With {.Enabled = False})
        Menu.Show(InputName, New Point(0, InputName.Height))
    End Sub

    ''' <summary>Does what the key verb says; tells whether it was one
    ''' of the editor's.</summary>
    Friend Function Keyed(Verb As KeyVerb) As Boolean
        Select Case Verb
            ' While a take is going, Play/Pause finishes it.
            Case KeyVerb.Play : If Recorder IsNot Nothing Then FinishRecording() Else Play_()
            Case KeyVerb.Record : If WhyNot("Record") = "" Then Record_()
            Case KeyVerb.Monitor : Monitor_()
            ' Record above and the changing verbs below ask WhyNot, as their buttons are
            ' enabled; a chosen clip's deletion asks it in Delete_.
            Case KeyVerb.Delete : If Surface.Selection.End > Surface.Selection.Start Then Perform("Delete") Else Delete_()
            Case KeyVerb.Cut : Perform("Cut")
            Case KeyVerb.Copy : Copy_()
            Case KeyVerb.Paste : Perform("Paste")
            Case KeyVerb.Silence : Perform("Silence")
            Case KeyVerb.Undo : Undo_()
            Case KeyVerb.Redo : Redo_()
            Case KeyVerb.SelectAll : Surface.SelectAll()
            Case KeyVerb.Deselect : Return Surface.LetGo()
            Case KeyVerb.ZoomOut : ZoomBy(1.25)
            Case KeyVerb.ZoomIn : ZoomBy(0.8)
            Case KeyVerb.ZoomFit : Surface.ZoomFit()
            Case KeyVerb.StepBack, KeyVerb.StepForward, KeyVerb.SecondBack, KeyVerb.SecondForward,
                 KeyVerb.Home, KeyVerb.[End], KeyVerb.ExtendBack, KeyVerb.ExtendForward,
                 KeyVerb.ExtendHome, KeyVerb.ExtendEnd : Return Walked(Verb)
            Case KeyVerb.LayerUp, KeyVerb.LayerDown : Return LayerWalked(Verb = KeyVerb.LayerUp)
            Case Else : Return False
        End Select
        ' True tells the caller the key was used. The walking verbs, Deselect and unknown verbs
        ' give their own answer.
        Return True
    End Function

    ' ===== Moving the cursor =====
    ' The end of a selection that stays put while the other end moves
    Private Anchor_ As Long

    ' Moves the cursor, or the moving end of the selection, by four
    ' pixels or by a second, or to the start or the end
    Private Function Walked(Verb As KeyVerb) As Boolean
        If Session_ Is Nothing OrElse Recorder IsNot Nothing Then Return False
        Dim One As Long = Math.Max(1, CLng(Session_.Project.Rate)) ' a second at a time
        Dim Length As Long = Session_.Project.Length
        ' At 50 frames per pixel, four pixels are 200 frames.
        Dim Step_ As Long = Math.Max(1, CLng(Surface.FramesPerPixel * 4)) ' four pixels at a time
        Dim Chosen = Surface.Selection
        Dim Marked As Boolean = Chosen.End > Chosen.Start
        ' The anchored end of the selection, and the end that moves
        Dim From As Long = Chosen.Start
        If Marked Then
            ' Anchor_ counts only while it is still one end of the selection. Otherwise the
            ' start is the anchor.
            If Anchor_ = Chosen.Start OrElse Anchor_ = Chosen.End Then From = Anchor_
        End If
        ' Old is the end that moves. With 1000 to 5000 selected and the anchor at 5000, Old is
        ' 1000, and ExtendBack by 200 selects from 5000 to 800.
        Dim Old As Long = If(Marked, If(From = Chosen.Start, Chosen.End, Chosen.Start), Chosen.Start)
        Dim Next_ As Long
        Dim Expand As Boolean = False
        Select Case Verb
            Case KeyVerb.StepBack : Next_ = Chosen.Start - Step_
            Case KeyVerb.StepForward : Next_ = Chosen.Start + Step_
            Case KeyVerb.SecondBack : Next_ = Chosen.Start - One
            Case KeyVerb.SecondForward : Next_ = Chosen.Start + One
            Case KeyVerb.Home : Next_ = 0
            Case KeyVerb.[End] : Next_ = Length
            ' The selecting verbs move the free end of the selection
            Case KeyVerb.ExtendBack : Next_ = Old - Step_ : Expand = True
            Case KeyVerb.ExtendForward : Next_ = Old + Step_ : Expand = True
            Case KeyVerb.ExtendHome : Next_ = 0 : Expand = True
            Case Else : Next_ = Length : Expand = True ' ExtendEnd
        End Select
        ' Every move is held inside 0 to Length.
        Next_ = Math.Max(0, Math.Min(Next_, Length))
        If Expand Then
            Anchor_ = From
            Surface.Select_(From, Next_)
        Else
            ' The cursor is the anchor of the next selection
            Anchor_ = Next_
            Surface.Select_(Next_, Next_)
        End If
        Surface.EnsureVisible(Next_)
        Return True
    End Function

    ''' <summary>Chooses the layer above the chosen ones, or the one
    ''' below them.</summary>
    Private Function LayerWalked(Up As Boolean) As Boolean
        If Session_ Is Nothing OrElse Recorder IsNot Nothing Then Return False
        Dim Count As Integer = Session_.Project.Layers.Count
        Dim Chosen = Surface.SelectedLayers
        If Count = 0 OrElse Chosen.Count = 0 Then Return False
        ' At the top or the bottom, the same layer is chosen again.
        Dim Index As Integer = Math.Max(0, Math.Min(If(Up, Chosen.Min() - 1, Chosen.Max() + 1),
                                                    Count - 1))
        Surface.SelectLayers(New Integer() {Index})
        Surface.EnsureLayerVisible(Index)
        Return True
    End Function

    Private Sub Undo_()
        If Session_ Is Nothing Then Return
        ' No undo while recording, accepting or measuring
        If Recorder IsNot Nothing OrElse Publishing_ OrElse Measuring_ Then
            Note = WhyNot("Undo")
        ElseIf Not Session_.Undo() Then
            Note = "There is nothing to undo."
        End If
    End Sub

    Private Sub Redo_()
        If Session_ Is Nothing Then Return
        If Recorder IsNot Nothing OrElse Publishing_ OrElse Measuring_ Then
            Note = WhyNot("Redo")
        ElseIf Not Session_.Redo() Then
            Note = "There is nothing to redo."
        End If
    End Sub

    ' ===== Stretching, shifting, dropping and joining =====

    Private Async Sub Surface_StretchAsked(MomentId As String, Start As Long, Length As Long) Handles Surface.StretchAsked
        Try
            Await StretchAsync(MomentId, Start, Length)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Stretches a clip to Length, its pitch kept, into a new
    ''' file; tells why not, or nothing.</summary>
    Friend Async Function StretchAsync(MomentId As String, Start As Long, Length As Long) As Task(Of String)
        If Session_ Is Nothing Then Return "Nothing is open."
        Dim Mine = Session_
        Dim Why As String = WhyNot("Step")
        ' A stretch waits for any join or shift, because Joining_ and Pitching_ are set while
        ' one is being made.
        If Why = "" Then
            If Joining_ OrElse Pitching_ Then Why = ClipBeingMade
        End If
        If Why = "" AndAlso Length <= 0 Then Why = "A clip cannot be stretched to nothing."
        If Why = "" AndAlso Mine.Project.Script.MomentById(MomentId) Is Nothing Then Why = "That clip is no longer there."
        If Why <> "" Then
            Note = Why
            Redrawn()
            Return Why
        End If
        ' A length that is already equal needs no file, so the surface is just drawn again
        ' from the project.
        If Length = SoundOps.LengthOf(Mine.Project.Script, Mine.Project.Script.MomentById(MomentId)) Then
            Redrawn()
            Return ""
        End If
        Why = Mine.EnsureFolder()
        If Why <> "" Then
            Note = Why
            Redrawn()
            Return Why
        End If
        Dim Project = Mine.Project
        Dim Moment = Project.Script.MomentById(MomentId)
        If Moment Is Nothing Then
            Why = "That clip is no longer there."
            Note = Why
            Redrawn()
            Return Why
        End If
        Dim Called As String = MomentVerbs.Called(Project.Script, Moment)
        Dim Target = SoundOps.Time(Project.Script, Length)
        Dim Folder As String = IO.Path.Combine(Mine.Where, "Stretched")
        ' Pitching_ also marks a stretch, so another stretch or a shift is refused until this
        ' one ends.
        Pitching_ = True
        Dim Made As JoinRender.Outcome = Nothing
        Using New Busy(True)
            Shown()
            Note = "Stretching " & Called & " to " & LayerBasic.TimeText(Target.Seconds, 0.01) & ", its pitch kept..."
            Try
                Try
                    Dim FromPath As String = Await Task.Run(Function() PathOfAsset(Mine, Project, Moment.Asset))
                    Made = Await Task.Run(Function() PitchRender.StretchedAsync(FromPath, Moment.In, Moment.Out - Moment.In, Target, Project.Rate,
                                                                                ChannelsOfAsset(Project, Moment.Asset), Folder, Threading.CancellationToken.None))
                Catch ex As Exception
                    Made = New JoinRender.Outcome With {.Why = "The stretched file could not be made: " & ex.Message}
                End Try
            Finally
                Pitching_ = False
                ' The view may already be disposed by the time the work ends.
                If Not IsDisposed Then Shown()
            End Try
        End Using
        If Made.Why <> "" Then
            Note = Made.Why
            Redrawn()
            Return Made.Why
        End If
        ' If another session was attached during the work, it gets nothing, and the new file
        ' is let go.
        If Session_ IsNot Mine Then
            JoinRender.Forget(Made.FullPath)
            Return "The recording was put down while the clip was being stretched."
        End If
        Dim Stretched As AudioSource
        Try
            Using Opened As WaveStream = AudioReaders.Open(Made.FullPath)
                ' The frames are the stream's bytes divided by BlockAlign. 1,764,000 bytes of
                ' 16-bit stereo, with a BlockAlign of 4, are 441000 frames.
                Stretched = New AudioSource(Mine.Project.NextSourceId(), "Stretched/" & IO.Path.GetFileName(Made.FullPath),
                                            Opened.Length \ Math.Max(1, Opened.WaveFormat.BlockAlign), Opened.WaveFormat.SampleRate, Opened.WaveFormat.Channels)
            End Using
        Catch ex As Exception
            JoinRender.Forget(Made.FullPath)
            Why = "The stretched file could not be read: " & ex.Message
            Note = Why
            Redrawn()
            Return Why
        End Try
        ' A refused step lets the file go, so it is not kept for a clip that does not use it.
        Why = Mine.Take(AudioStep.Restretched(MomentId, Stretched, Start, Length, Moment))
        If Why <> "" Then
            JoinRender.Forget(Made.FullPath)
            Note = Why
            Redrawn()
            Return Why
        End If
        Note = Called & " now lasts " & LayerBasic.TimeText(Target.Seconds, 0.01) & ", its pitch kept."
        Return ""
    End Function

    ' Files dropped on the surface are copied into the project and laid
    ' one after another from the place they were dropped; a file that
    ' would lie over a clip gets a layer of its own
    Private Async Sub Surface_FilesDropped(Paths As String(), Layer As Integer, At As Long) Handles Surface.FilesDropped
        ' Dropping refuses a second drop while this one is still copying.
        If Session_ Is Nothing OrElse Dropping Then Return
        Dim Why As String = WhyNot("Drop")
        If Why = "" Then Why = Session_.EnsureFolder()
        If Why <> "" Then
            Note = Why
            Return
        End If
        Dim Folder As String = IO.Path.Combine(Session_.Where, DroppedName)
        Dim Place As Long = At
        ' A layer index past the last one means a new layer.
        Dim NewLayer As Boolean = Layer >= Session_.Project.Layers.Count
        Dropping = True
        Using New Busy(True)
            Try
                For I As Integer = 0 To Paths.Length - 1
                    Dim Name As String = IO.Path.GetFileName(Paths(I))
                    Note = "Copying " & Name & " into the project (" & (I + 1).ToString() & " of " & Paths.Length.ToString() & ")..."
                    Dim Copied As String
                    Try
                        Copied = Await ProjectAssets.BringAsync(Paths(I), Folder)
                    Catch ex As Exception
                        ' A file that fails to copy is skipped, and the rest go on.
                        Note = "Could not copy " & Name & ": " & ex.Message
                        Continue For
                    End Try
                    ' The session may have been put down while the file was being copied.
                    If Session_ Is Nothing Then Exit For
                    Dim Dropped As AudioSource
                    Try
                        Using Opened As WaveStream = AudioReaders.Open(Copied)
                            Dropped = New AudioSource(Session_.Project.NextSourceId(), "Sounds/" & IO.Path.GetFileName(Copied),
                                                      Opened.Length \ Math.Max(1, Opened.WaveFormat.BlockAlign), Opened.WaveFormat.SampleRate, Opened.WaveFormat.Channels)
                        End Using
                    Catch ex As Exception
                        Note = "Could not read " & Name & ": " & ex.Message
                        Continue For
                    End Try
                    Dim Count As Integer = Session_.Project.Layers.Count
                    ' The drop is first tried on the project without being taken. Only when it
                    ' does not fit does the file get a layer of its own, at index Count.
                    Dim OwnLayer As Boolean = Layer < Count AndAlso Not AudioStep.Dropping(Dropped, Layer, Place).Apply(Session_.Project).Succeeded
                    If OwnLayer Then
                        Layer = Count
                        NewLayer = True
                    End If
                    Why = Session_.Take(AudioStep.Dropping(Dropped, Layer, Place))
                    If Why <> "" Then
                        Note = "Could not put " & Name & " there: " & Why
                    Else
                        ' The next file starts where this one ends, counted at the project's
                        ' rate.
                        Place += AudioStep.FramesAt(Dropped, Session_.Project.Rate)
                        Note = Name & " is on " & Session_.Project.Layers(Math.Min(Layer, Session_.Project.Layers.Count - 1)).Name &
                               If(OwnLayer, ", a layer of its own, since it would have lain over a clip.", ".")
                    End If
                Next
                ' A layer made by the drop is chosen and shown.
                If NewLayer AndAlso Session_ IsNot Nothing AndAlso Session_.Project.Layers.Count > Layer Then
                    Surface.SelectLayers(New Integer() {Layer})
                    Surface.EnsureLayerVisible(Layer)
                End If
            Finally
                Dropping = False
            End Try
        End Using
    End Sub

    ' Asks how far to shift the chosen clip, and shifts it
    Private Async Sub PitchAsked()
        Dim Chosen As String = Surface.SelectedClip
        If Session_ Is Nothing OrElse Chosen = "" Then Return
        Dim Script As VideoProject = Session_.Project.Script
        Dim Moment As VideoMoment = Script.MomentById(Chosen)
        If Moment Is Nothing Then Return
        Dim Choice As PitchChoice = PitchDialog.Asker.Invoke(FindForm(), MomentVerbs.Called(Script, Moment))
        If Choice Is Nothing Then Return
        Try
            Await PitchAsync(Chosen, Choice)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Shifts the pitch of a clip into a new file; tells why
    ''' not, or nothing.</summary>
    Friend Async Function PitchAsync(MomentId As String, Choice As PitchChoice) As Task(Of String)
        If Session_ Is Nothing Then Return "Nothing is open."
        ' A shift of 0 changes nothing and is not an error.
        If Choice Is Nothing OrElse Choice.Amount = 0 Then Return ""
        Dim Mine = Session_
        Dim Why As String = WhyNot("Step")
        If Why = "" Then
            If Joining_ OrElse Pitching_ Then Why = ClipBeingMade
        End If
        If Why = "" Then Why = Mine.EnsureFolder()
        If Why <> "" Then
            Note = Why
            Return Why
        End If
        Dim Project = Mine.Project
        Dim Moment = Project.Script.MomentById(MomentId)
        If Moment Is Nothing Then
            Why = "That clip is no longer there."
            Note = Why
            Return Why
        End If
        Dim Called As String = MomentVerbs.Called(Project.Script, Moment)
        Dim Folder As String = IO.Path.Combine(Mine.Where, "Pitched")
        Pitching_ = True
        Dim Made As JoinRender.Outcome = Nothing
        Using New Busy(True)
            Shown()
            Note = "Shifting " & Called & " " & Choice.Said() & "..."
            Try
                Try
                    Dim FromPath As String = Await Task.Run(Function() PathOfAsset(Mine, Project, Moment.Asset))
                    Made = Await Task.Run(Function() PitchRender.ShiftedAsync(FromPath, Moment.In, Moment.Out - Moment.In, Choice.Amount, Choice.KeepVoice, Project.Rate,
                                                                              ChannelsOfAsset(Project, Moment.Asset), Folder, Threading.CancellationToken.None))
                Catch ex As Exception
                    Made = New JoinRender.Outcome With {.Why = "The shifted file could not be made: " & ex.Message}
                End Try
            Finally
                Pitching_ = False
                If Not IsDisposed Then Shown()
            End Try
        End Using
        If Made.Why <> "" Then
            Note = Made.Why
            Return Made.Why
        End If
        If Session_ IsNot Mine Then
            JoinRender.Forget(Made.FullPath)
            Return "The recording was put down while the clip was being shifted."
        End If
        Dim Shifted As AudioSource
        Try
            Using Opened As WaveStream = AudioReaders.Open(Made.FullPath)
                Shifted = New AudioSource(Mine.Project.NextSourceId(), "Pitched/" & IO.Path.GetFileName(Made.FullPath),
                                          Opened.Length \ Math.Max(1, Opened.WaveFormat.BlockAlign), Opened.WaveFormat.SampleRate, Opened.WaveFormat.Channels)
            End Using
        Catch ex As Exception
            JoinRender.Forget(Made.FullPath)
            Why = "The shifted file could not be read: " & ex.Message
            Note = Why
            Return Why
        End Try
        Why = Mine.Take(AudioStep.Rerendered(MomentId, Shifted, "Pitch Shift " & Choice.Said()))
        If Why <> "" Then
            JoinRender.Forget(Made.FullPath)
            Note = Why
            Return Why
        End If
        Note = Called & " now sounds " & Choice.Said() & "."
        Return ""
    End Function

    ''' <summary>Joins a clip with the one before or after it: at once
    ''' where they run on in one file, else into a new file; tells why
    ''' not, or nothing.</summary>
    Friend Async Function JoinAsync(MomentId As String, Previous As Boolean) As Task(Of String)
        If Session_ Is Nothing Then Return "Nothing is open."
        If Joining_ Then Return "A join is being made."
        Dim Mine = Session_
        Dim Why As String = WhyNot("Step")
        Dim Plan As JoinPlan = MomentVerbs.Joining(Mine.Project.Script, MomentId, Previous)
        If Why = "" Then Why = Plan.Why
        ' Clips that run on in one file are joined at once, with no new file.
        If Why = "" AndAlso Plan.Continuous Then Why = Mine.Take(AudioStep.Joining(Plan.Left.Id, Plan.Right.Id, Nothing))
        If Why <> "" OrElse Plan.Continuous Then
            If Why <> "" Then Note = Why
            Return Why
        End If
        If Not VideoConvert.Ready Then Why = "Joining them needs " & VideoConvert.Missing
        If Why = "" Then Why = Mine.EnsureFolder()
        If Why <> "" Then
            Note = Why
            Return Why
        End If
        Dim Project = Mine.Project
        Dim Script = Project.Script
        ' The plan is made again from the same script the render will use.
        Plan = MomentVerbs.Joining(Script, MomentId, Previous)
        If Not Plan.Ok Then
            Note = Plan.Why
            Return Plan.Why
        End If
        Dim Folder As String = IO.Path.Combine(Mine.Where, "Joined")
        ' Joining_ refuses another join, a stretch or a shift until this one ends.
        Joining_ = True
        Dim Made As JoinRender.Outcome = Nothing
        Using New Busy(True)
            Note = "Joining the two clips into one file..."
            Try
                Try
                    ' The joined file takes the larger channel count, so mono joined with
                    ' stereo gives 2.
                    Made = Await Task.Run(Function() JoinRender.JoinedAsync(Script, Plan, Function(One) PathOfAsset(Mine, Project, One.Asset), Folder, Project.Rate,
                                                                            Math.Max(ChannelsOfAsset(Project, Plan.Left.Asset), ChannelsOfAsset(Project, Plan.Right.Asset)),
                                                                            Threading.CancellationToken.None))
                Catch ex As Exception
                    Made = New JoinRender.Outcome With {.Why = "The joined file could not be made: " & ex.Message}
                End Try
            Finally
                Joining_ = False
            End Try
        End Using
        If Made.Why <> "" Then
            Note = Made.Why
            Return Made.Why
        End If
        If Session_ IsNot Mine Then
            JoinRender.Forget(Made.FullPath)
            Return "The recording was put down while the join was being made."
        End If
        Dim Joined As AudioSource
        Try
            Using Opened As WaveStream = AudioReaders.Open(Made.FullPath)
                Joined = New AudioSource(Mine.Project.NextSourceId(), "Joined/" & IO.Path.GetFileName(Made.FullPath),
                                         Opened.Length \ Math.Max(1, Opened.WaveFormat.BlockAlign), Opened.WaveFormat.SampleRate, Opened.WaveFormat.Channels)
            End Using
        Catch ex As Exception
            JoinRender.Forget(Made.FullPath)
            Why = "The joined file could not be read: " & ex.Message
            Note = Why
            Return Why
        End Try
        Why = Mine.Take(AudioStep.Joining(Plan.Left.Id, Plan.Right.Id, Joined))
        If Why <> "" Then
            JoinRender.Forget(Made.FullPath)
            Note = Why
            Redrawn()
            Return Why
        End If
        Note = "Joined into " & IO.Path.GetFileName(Made.FullPath) & "."
        Return ""
    End Function

End Class
