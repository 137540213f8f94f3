''' <summary>The small note shown after a screenshot is kept. It says where the screenshot was saved and then closes by itself. It never takes the focus, and the mouse passes through it.</summary>
Public NotInheritable Class ShotToast
    Inherits Form

    ''' <summary>How long a screenshot note stays, in milliseconds, before it closes by itself.</summary>
    Public Const Stays As Integer = 3500

    ''' <summary>The note now shown. Only the latest one counts, so notes do not pile up.</summary>
    Private Shared Current As ShotToast = Nothing

    ''' <summary>Shows a note for a while, closing any note shown before.</summary>
    ''' <param name="Words">The text of the note.</param>
    ''' <param name="Milliseconds">How long the note stays.</param>
    ''' <param name="Where">Where the note is placed; if not given, it sits at the lower right of the primary screen.</param>
    ''' <returns>The note shown, or Nothing if it could not be shown.</returns>
    Public Shared Function Say(ByVal Words As String, Optional ByVal Milliseconds As Integer = Stays, Optional ByVal Where As Point? = Nothing) As ShotToast
        Try
            ' The disposed test avoids calling Close on a note that has already gone. Closing the
            ' old note runs OnFormClosed, which clears Current before the new note is assigned.
            If Current IsNot Nothing AndAlso Not Current.IsDisposed Then Current.Close()
            Current = New ShotToast(Words, Milliseconds, Where)
            Current.Show()
            Return Current
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>The words the note shows.</summary>
    Public ReadOnly Property Words() As String
        Get
            Return Said
        End Get
    End Property

    ''' <summary>What the note says of a screenshot: the folder and name it was saved under, or that it could not be kept.</summary>
    ''' <param name="Kept">The path where the screenshot was kept, or "" if it was not.</param>
    ''' <returns>The text of the note.</returns>
    Public Shared Function Describe(ByVal Kept As String) As String
        If Kept = "" Then Return "The screenshot could not be taken or kept."
        Return "Screenshot saved, and copied" & vbCrLf & "Pictures\Screenshots\" & IO.Path.GetFileName(Kept)
    End Function

    Private ReadOnly Said As String

    Private Sub New(ByVal Words As String, ByVal Milliseconds As Integer, ByVal Where As Point?)
        Said = Words
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        TopMost = True
        BackColor = Color.FromArgb(34, 34, 34)
        ForeColor = Color.White
        Font = New Font("Segoe UI", 10.0F)
        DoubleBuffered = True
        Dim TheSize As Size = TextRenderer.MeasureText(Words, Font)
        ' The padding is 18 on each side and 14 above and below, matching the rectangle the text
        ' is drawn in. For example, text measuring 200 by 20 makes a note of 236 by 48.
        Size = New Size(TheSize.Width + 36, TheSize.Height + 28)
        If Where.HasValue Then
            Location = Where.Value
        Else
            Dim Work = Screen.PrimaryScreen.WorkingArea
            ' The working area leaves out the taskbar, so the note sits 24 pixels clear of it and
            ' of the screen edge.
            Location = New Point(Work.Right - Width - 24, Work.Bottom - Height - 24)
        End If
        ' The interval never drops below half a second, so a zero or negative duration still gives
        ' a valid interval and a note that can be seen.
        Going.Interval = Math.Max(500, Milliseconds)
        Going.Start()
    End Sub

    Protected Overrides ReadOnly Property ShowWithoutActivation() As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim Params = MyBase.CreateParams
            'NB WS_EX_NOACTIVATE, so the note takes no focus; WS_EX_TOOLWINDOW, so it has no taskbar button; WS_EX_TRANSPARENT, so the mouse passes through to the window below.
            Params.ExStyle = Params.ExStyle Or &H8000000 Or &H80 Or &H20
            Return Params
        End Get
    End Property

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Using Grain As New Pen(Color.FromArgb(110, 110, 110))
            ' The outline is drawn one pixel in from the right and bottom edges so that it lies
            ' wholly inside the form.
            e.Graphics.DrawRectangle(Grain, 0, 0, Width - 1, Height - 1)
        End Using
        TextRenderer.DrawText(e.Graphics, Said, Font, New Rectangle(18, 14, Width - 36, Height - 28), ForeColor, TextFormatFlags.NoPadding)
    End Sub

    ''' <summary>The time a note is kept for, after which it closes by itself.</summary>
    Private WithEvents Going As New Timer

    Private Sub Going_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Going.Tick
        ' The timer is stopped first so that it cannot tick again while the note closes.
        Going.Stop()
        Close()
    End Sub

    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        Going.Stop()
        ' The timer is not added to the form's components, so it is released here rather than with
        ' the form.
        Going.Dispose()
        ' A note that closes after a newer one has taken its place must not clear the newer one.
        If ReferenceEquals(Current, Me) Then Current = Nothing
        MyBase.OnFormClosed(e)
    End Sub
End Class
