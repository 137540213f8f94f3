Imports FenreVel

Partial NotInheritable Class AudioEditView

    ' The toolbar of actions
    Private ReadOnly Bar As SuperToolStrip
    Private WithEvents Surface As ILayerSurface

    Private WithEvents Scroll As HScrollBar
    Private WithEvents Down As VScrollBar
    Private ReadOnly Said As Label
    Private ReadOnly Readout As Label

    ' The level meter, the input's name, and the play and recording levels
    Private ReadOnly Meter As LevelMeter
    Private ReadOnly InputName As Label
    Private ReadOnly PlayLevel As VolLevel
    Private ReadOnly RecordLevel As VolLevel

    Private ReadOnly Hints As ToolTip

    Private WithEvents Tick As Timer

    ' The words beside the two level sliders
    Private ReadOnly PlayWord As Label
    Private ReadOnly RecordWord As Label

    ''' <summary>The toolbar of actions over the layers, the readout and the note line under
    ''' them, and the host's scroll bars where the surface has none of its own.</summary>
    Public Sub New()
        Buttons = New Dictionary(Of String, ToolStripButton)
        Tips = New Dictionary(Of String, String)
        Hints = New ToolTip With {.ShowAlways = True}
        ' The tick moves the play head and feeds the meter, 25 times a second
        Tick = New Timer With {.Interval = 40}
        BackColor = Color.White
        Bar = New SuperToolStrip With {.Dock = DockStyle.Top, .AutoSize = False, .Height = 36,
                                       .BackColor = Color.White, .GripStyle = ToolStripGripStyle.Hidden,
                                       .Padding = New Padding(2, 0, 0, 0),
                                       .Renderer = New ToolBarRenderer() With {.Corner = 0},
                                       .KeyText = KeyMap.TextFor(EditorKind.Audio)}

        ' Going through the sound, and taking it in
        Add("To Start", "Stop, and go back to the start", AddressOf Draw_ToStart, AddressOf ToStart_, , KeyVerb.Home)
        Add("Play", "Play the selection, or from the cursor; press again to pause", AddressOf Draw_Play, AddressOf Play_, , KeyVerb.Play)
        Add("Stop", "Stop, and go back to the start", AddressOf Draw_Stop, AddressOf Stop_)
        Add("Record", "Record a take at the cursor, on the chosen layer", AddressOf Draw_Record, AddressOf Record_, , KeyVerb.Record)
        Add("Monitor", "Listen to the input and watch its level, without recording", AddressOf Draw_Monitor, AddressOf Monitor_, , KeyVerb.Monitor)
        Meter = New LevelMeter With {.Size = New Size(104, 28), .Margin = New Padding(4, 2, 4, 2)}
        Hosted(Meter)
        ' The input's name opens the menu of what to record from
        InputName = New Label With {.AutoSize = True, .Padding = New Padding(4, 8, 4, 0), .Cursor = Cursors.Hand, .Text = "Input: ...  ▾"}
        AddHandler InputName.Click, AddressOf ChooseInput
        Hosted(InputName)
        Hints.SetToolTip(InputName, "Input: Choose what to record from: a microphone, what a device plays, or one program")
        PlayWord = LevelWord("Play")
        Hosted(PlayWord)
        PlayLevel = New VolLevel With {.Minimum = 0, .Maximum = 100}
        PlayLevel.Value = KeptPlayLevel()
        AddHandler PlayLevel.ValueChanged, AddressOf PlayLevelMoved
        Bar.Items.Add(PlayLevel)
        RecordWord = LevelWord("Record")
        Hosted(RecordWord)
        RecordLevel = New VolLevel With {.Minimum = 0, .Maximum = 100, .Enabled = False}
        AddHandler RecordLevel.ValueChanged, AddressOf RecordLevelMoved
        Bar.Items.Add(RecordLevel)
        Spacer()

        ' Changing the sound
        Add("Split", "Cut the clips at the cursor, or at both ends of the selection", Nothing, AddressOf Split_, "Split")
        Add("Cut", "Copy the selection, then take it out", AddressOf Draw_Cut, Sub() Perform("Cut"), , KeyVerb.Cut)
        Add("Copy", "Copy the selection of the chosen layers", AddressOf Draw_Copy, AddressOf Copy_, , KeyVerb.Copy)
        Add("Paste", "Put what was copied in place of the selection, or at the cursor", AddressOf Draw_Paste, AddressOf Paste_, , KeyVerb.Paste)
        Add("Delete", "Take out the selection, or the chosen clip", AddressOf Draw_Delete, AddressOf Delete_, , KeyVerb.Delete)
        Add("Silence", "Make the selection silent", AddressOf Draw_Silence, AddressOf Silence_, , KeyVerb.Silence)
        Add("Fade In", "Bring the selection up from nothing", AddressOf Draw_FadeIn, AddressOf FadeIn_)
        Add("Fade Out", "Take the selection down to nothing", AddressOf Draw_FadeOut, AddressOf FadeOut_)
        Add("Volume", "Make it louder or quieter, bring it up to full, or measure its loudness", AddressOf Draw_Volume, AddressOf Volume_)
        Add("New Layer", "Add a layer below the others", AddressOf Draw_NewLayer, AddressOf NewLayer_)
        Spacer()

        ' Seeing the sound
        Add("Zoom In", "Show less of the sound, larger", AddressOf Draw_ZoomIn, Sub() ZoomBy(0.8), , KeyVerb.ZoomIn)
        Add("Zoom Out", "Show more of the sound, smaller", AddressOf Draw_ZoomOut, Sub() ZoomBy(1.25), , KeyVerb.ZoomOut)
        Add("Fit", "Show the whole sound", AddressOf Draw_Fit, Sub() Surface.ZoomFit(), , KeyVerb.ZoomFit)
        Add("Selection", "Show the selection, or the chosen clip", AddressOf Draw_Selection, Sub() Surface.ZoomSelection())

        ' The recording's own, at the right
        Add("Accept Changes?", "Make the recording from the layers and put it where it is, or forget the changes. It asks first.", Nothing, Sub() RaiseEvent PublishAsked(), "Accept Changes?")
        Add("Tags...", "The recording's labels: its title, artist, album and the rest", Nothing, Sub() RaiseEvent TagsAsked(), "Tags...")
        Buttons("Accept Changes?").Alignment = ToolStripItemAlignment.Right
        Buttons("Tags...").Alignment = ToolStripItemAlignment.Right

        Surface = New AudioLayersView With {.Dock = DockStyle.Fill}
        Scroll = New HScrollBar With {.Dock = DockStyle.Bottom, .Visible = Surface.UsesScrollBars}
        Down = New VScrollBar With {.Dock = DockStyle.Right, .Visible = False}
        Readout = New Label With {.Dock = DockStyle.Bottom, .Height = 20, .Font = New Font("Consolas", 9.5!),
                                  .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(8, 0, 0, 0)}
        Said = New Label With {.Dock = DockStyle.Bottom, .Height = 20, .ForeColor = Color.DimGray,
                               .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(8, 0, 0, 0),
                               .Font = New Font("Segoe UI", 8.5!)}
        Hints.SetToolTip(Readout, "Readout: The cursor, the selection, or the take being recorded")
        Hints.SetToolTip(Said, "Note line: What the last change did, or why it could not be made")
        ' Docking lays out the last added first: the bar at the top, the note line at the bottom,
        ' the readout and the scroll bars inside them, and the layers fill the rest.
        Controls.Add(DirectCast(Surface, Control))
        Controls.Add(Down)
        Controls.Add(Scroll)
        Controls.Add(Readout)
        Controls.Add(Said)
        Controls.Add(Bar)
        ' The buttons are set by Shown once a sound is attached
        ShowRecordLevel(-1)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            Try
                If Recorder IsNot Nothing Then FinishRecording()
                StopListening()
                Hushed?.Restore()
                StopPlaying()
            Catch ex As Exception
                ' A failure while closing is written to the recording log, not lost.
                TookDown("closing failed: " & ex.ToString())
            Finally
                Tick.Dispose()
                Hints.Dispose()
            End Try
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
