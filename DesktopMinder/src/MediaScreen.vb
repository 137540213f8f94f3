Imports FenreVel
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Public Class MediaScreen
    Inherits UserControl

    Private ReadOnly Queue As New PlaylistBox With {.Dock = DockStyle.Fill, .Solo = True}
    Private Film_ As MediaBox = Nothing
    Private _Cover As Image = Nothing
    Private StartAt_ As Long = -1
    Private Begin As Action = Nothing

    Public Event Sounding()
    Public Event Stilled()

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property AutoPlay As Boolean = False

    Public Sub New()
        BackColor = Color.Black
        Controls.Add(Queue)
        Queue.Words = AddressOf TrackLyrics.For_
        Queue.Sleeves = Function(Track As String) _Cover
        ' Hands the pending start time to the next film once, then forgets it. Values of -1 or 0
        ' start from the beginning.
        Queue.FilmResume = Function(Track As String) As Task(Of Long)
                               Dim Value As Long = StartAt_
                               StartAt_ = -1
                               Return Task.FromResult(If(Value > 0, Value, CType(0, Long)))
                           End Function

        AddHandler Queue.Woke, Sub() RaiseEvent Sounding()
        AddHandler Queue.FilmMade, Sub(Player As MediaBox)
                                       Film_ = Player
                                       AddHandler Player.Stilled, Sub() RaiseEvent Stilled()
                                       FilmStepper.Attach(Player, Nothing)
                                   End Sub
        Keys_.Start()
    End Sub

    ''' <summary>
    ''' The image shown for tracks that carry no picture of their own.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property NoCover As Image
        Get
            Return _Cover
        End Get
        Set(Value As Image)
            _Cover = Value
            Queue.NoCover = Value
        End Set
    End Property

    Public ReadOnly Property Source As String
        Get
            If Queue.Tracks.Count > 0 Then Return Queue.Tracks(0)
            Return ""
        End Get
    End Property

    Public ReadOnly Property Player As PlaylistBox
        Get
            Return Queue
        End Get
    End Property

    ''' <summary>
    ''' The player of the current film. Nothing until the playlist has made one.
    ''' </summary>
    Public ReadOnly Property Film As MediaBox
        Get
            Return Film_
        End Get
    End Property

    ''' <summary>
    ''' Loads the file as the only track and, shortly after, plays it or cues it depending on AutoPlay. Returns False when the file does not exist.
    ''' </summary>
    Public Function Present(FullPath As String) As Boolean
        ' This stops the current track and drops any pending start, even when the path then proves
        ' invalid. It also resets StartAt_, so StartAt must be called after Present, not before.
        Quiet()
        If String.IsNullOrEmpty(FullPath) OrElse Not IO.File.Exists(FullPath) Then Return False
        StartAt_ = -1
        Queue.Clear()
        Queue.Insert({FullPath}, 0)
        ' Playing is deferred to the Beginning timer so it runs after the caller returns. A later
        ' Present replaces Begin and restarts the timer, so only the newest request runs.
        Begin = Sub()
                    If AutoPlay Then Queue.PlayAt(0) Else Queue.CueAt(0, 0)
                End Sub
        Beginning.Stop()
        Beginning.Start()
        Return True
    End Function

    Private Sub Beginning_Tick(sender As Object, e As EventArgs) Handles Beginning.Tick
        Beginning.Stop()
        Try
            ' Taken and cleared first, so each request runs at most once.
            Dim Go As Action = Begin
            Begin = Nothing
            If Go IsNot Nothing AndAlso Not IsDisposed Then Go()
        Catch Except As Exception
            RaiseEvent Stilled()
        End Try
    End Sub

    ''' <summary>
    ''' Sets the time to start the film at; when it is already playing, it seeks there.
    ''' </summary>
    Public Sub StartAt(Milliseconds As Long)
        ' Negative times become 0. When nothing plays yet, the value waits for the next film made.
        StartAt_ = Math.Max(0, Milliseconds)
        Try
            If Film_ IsNot Nothing AndAlso Queue.IsPlaying Then Film_.StartAt(StartAt_)
        Catch Except As Exception

        End Try
    End Sub

    Public Sub Quiet()
        Try
            Begin = Nothing
            Beginning.Stop()
            StartAt_ = -1
            Queue.Quiet()
            Queue.Clear()
        Catch Except As Exception

        End Try
    End Sub

    Public ReadOnly Property Position As Long
        Get
            Return Queue.Elapsed
        End Get
    End Property

    Public ReadOnly Property Length As Long
        Get
            Return Queue.Duration
        End Get
    End Property

    Public ReadOnly Property HasEnded As Boolean
        Get
            Return Film_ IsNot Nothing AndAlso Film_.HasEnded
        End Get
    End Property

    Public ReadOnly Property IsPlaying As Boolean
        Get
            Return Queue.IsPlaying
        End Get
    End Property

    ''' <summary>
    ''' Skips forward or backwards the given number of milliseconds. A negative value skips backwards.
    ''' </summary>
    Public Sub Nudge(Milliseconds As Long)
        Queue.Nudge(Milliseconds)
    End Sub

    Public Sub Toggle()
        Queue.Toggle()
    End Sub

    Const VK_LEFT As Integer = &H25
    Const VK_RIGHT As Integer = &H27
    Const VK_SPACE As Integer = &H20
    Const VK_COMMA As Integer = &HBC
    Const VK_PERIOD As Integer = &HBE

    <DllImport("user32.dll")> Private Shared Function GetAsyncKeyState(Key As Integer) As Short : End Function
    <DllImport("user32.dll")> Private Shared Function GetForegroundWindow() As IntPtr : End Function

    ' Whether the keys can be polled at all; where user32 is not there (Mono), ProcessCmdKey acts on
    ' them itself.
    Private Shared ReadOnly Polled As Boolean = FenreVel.Tried(Function() GetAsyncKeyState(VK_SPACE) >= Short.MinValue, False)

    Private ReadOnly KeysDown As New HashSet(Of Integer)

    ''' <summary>
    ''' Whether the keys are heard now: the screen shows, a track is on, and the window in front is
    ''' the one holding the screen, or the player's own full screen.
    ''' </summary>
    Private Function Listening() As Boolean
        If IsDisposed OrElse Not Visible OrElse Queue.Playing < 0 Then Return False
        If Queue.IsFullScreen Then Return True
        Dim Holder As Form = FindForm()
        Return Holder IsNot Nothing AndAlso GetForegroundWindow() = Holder.Handle
    End Function

    Private Sub Keys_Tick(sender As Object, e As EventArgs) Handles Keys_.Tick
        Try
            If Not Listening() Then
                ' Held keys are forgotten, so a key still down when listening resumes counts as a
                ' fresh press.
                KeysDown.Clear()
                Exit Sub
            End If
            For Each Key As Integer In {VK_LEFT, VK_RIGHT, VK_SPACE, VK_COMMA, VK_PERIOD}
                Dim State As Integer = GetAsyncKeyState(Key)
                Dim Down As Boolean = (State And &H8000) <> 0
                ' Bit 0x8000 means the key is down now, and bit 0x1 means it was pressed since the
                ' last poll. A held key fires once, and a tap shorter than the 100 ms poll still
                ' counts.
                Dim Hit As Boolean = (Down AndAlso Not KeysDown.Contains(Key)) OrElse (State And &H1) <> 0
                If Down Then KeysDown.Add(Key) Else KeysDown.Remove(Key)
                If Hit Then Press(Key)
            Next
        Catch Except As Exception

        End Try
    End Sub

    Public Sub Press(Key As Integer)
        Select Case Key
            Case VK_LEFT
                Queue.Nudge(-5000)
            Case VK_RIGHT
                Queue.Nudge(5000)
            Case VK_SPACE
                ' Only Space checks focus here; the other keys act whenever Listening allows.
                If ContainsFocus Then Queue.Toggle()
            Case VK_COMMA
                If Film_ IsNot Nothing Then Film_.StepBack()
            Case VK_PERIOD
                If Film_ IsNot Nothing Then Film_.StepForward()
        End Select
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case keyData
            Case VK_SPACE, VK_LEFT, VK_RIGHT, VK_COMMA, VK_PERIOD
                ' Keys values equal these virtual-key codes, and keyData carries modifier bits, so
                ' only the bare keys are swallowed here. Keys_Tick does the acting where it can poll them.
                If ContainsFocus AndAlso Not Queue.IsFullScreen AndAlso Queue.Playing >= 0 Then
                    If Not Polled Then Press(CInt(keyData))
                    Return True
                End If
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
End Class
