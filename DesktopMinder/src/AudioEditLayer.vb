Imports FenreVel

''' <summary>The editing surface's own layer: the base rig underneath, with what the
''' editor adds laid over it. Recordings dropped on it are handed on as paths with the
''' time they were let go at; turning them into audio is the workspace's work.</summary>
Friend NotInheritable Class AudioEditLayer
    Inherits LayerAudio

    ''' <summary>
    ''' Raised only with a non-empty list of existing recordings, and At is never below zero.
    ''' </summary>
    Friend Event FilesLetGo(Paths As String(), At As Double)

    Friend Layer As Integer

    Private Shared ReadOnly CurveColor As Color = Color.FromArgb(240, 200, 60)

    Protected Overrides Function CanStretch(Item As StretchItem) As Boolean

        Dim OfClip As AudioEditClip = TryCast(Item, AudioEditClip)

        ' Items that are not AudioEditClip stretch freely. A clip stretches only while its curve
        ' starts at its first frame.
        Return OfClip Is Nothing OrElse OfClip.CurveShift = 0
    End Function

    Protected Overrides Function CanScale(Item As StretchItem) As Boolean

        ' Scaling is refused for every item.
        Return False
    End Function

    Friend Shared Function RecordingsIn(Data As IDataObject) As String()

        Return Recordings(Data)
    End Function

    Private Shared Function Recordings(Data As IDataObject) As String()

        ' No data or no file drop gives an empty array, never Nothing, so callers only check
        ' Length.
        If Data Is Nothing OrElse Not Data.GetDataPresent(DataFormats.FileDrop) Then

            Return Array.Empty(Of String)()
        End If

        Dim Files As String() = TryCast(Data.GetData(DataFormats.FileDrop), String())

        ' A payload that is not a string array counts as empty. Paths are kept only if the file
        ' exists and FileKinds takes it as a recording.
        Return If(Files, Array.Empty(Of String)()).
                Where(Function(One) IO.File.Exists(One) AndAlso FileKinds.IsRecording(One)).ToArray
    End Function

    Protected Overrides Sub OnDragEnter(drgevent As DragEventArgs)

        ' The effect is recomputed from the payload on enter and on every move.
        drgevent.Effect = If(Recordings(drgevent.Data).Length > 0, DragDropEffects.Copy, DragDropEffects.None)
    End Sub

    Protected Overrides Sub OnDragOver(drgevent As DragEventArgs)

        drgevent.Effect = If(Recordings(drgevent.Data).Length > 0, DragDropEffects.Copy, DragDropEffects.None)
    End Sub

    Protected Overrides Sub OnDragDrop(drgevent As DragEventArgs)

        Dim Files As String() = Recordings(drgevent.Data)

        If Files.Length = 0 Then

            Exit Sub
        End If

        ' Screen coordinates go to client coordinates before the pixel becomes time. A drop left
        ' of time zero lands at zero.
        Dim At As Double = Math.Max(0, FromPixel(PointToClient(New Point(drgevent.X, drgevent.Y)).X))

        RaiseEvent FilesLetGo(Files, At)
    End Sub

    ''' <summary>The base rig's clip, and over it a thin line where its curve is not
    ''' flat.</summary>
    Protected Overrides Sub DrawItem(G As Graphics, Item As StretchItem, Rect As Rectangle, IsSelected As Boolean)

        MyBase.DrawItem(G, Item, Rect, IsSelected)

        Dim OfClip As AudioEditClip = TryCast(Item, AudioEditClip)

        If OfClip Is Nothing OrElse OfClip.Curve Is Nothing OrElse OfClip.Curve.IsFlat Then

            Exit Sub
        End If

        Dim Lane As Rectangle = LaneBounds
        ' The curve stays inside both the clip's border and the visible lane. Spans under two
        ' pixels draw nothing.
        Dim Left As Integer = Math.Max(Rect.Left + 1, Lane.Left)
        Dim Right As Integer = Math.Min(Rect.Right - 1, Lane.Right)

        If Right - Left < 2 Then

            Exit Sub
        End If

        Dim Top As Integer = Rect.Top + BorderOver(Item, Rect)
        ' Clips at least 48 pixels tall start the curve 17 below the border, shorter ones 2 below.
        Dim Middle As Integer = Top + If(Rect.Bottom - Top >= 48, 17, 2)
        Dim Bottom As Integer = Rect.Bottom - 3

        ' Under six pixels of height the curve is skipped.
        If Bottom - Middle < 6 Then

            Exit Sub
        End If

        Dim Line As New List(Of PointF)

        ' One point every second pixel.
        For X As Integer = Left To Right Step 2

            ' Pixel time minus the clip's start is seconds into the clip, as GainAt takes it.
            Dim Gain As Double = OfClip.GainAt(FromPixel(X) - Item.Start)

            ' Gain is clamped to 0..2, with 0 at Bottom and 2 at Middle. For Middle 20 and Bottom
            ' 80, gain 1 sits at 80 - 0.5 × 60 = 50.
            Line.Add(New PointF(X, CSng(Bottom - Math.Max(0, Math.Min(2, Gain)) / 2 * (Bottom - Middle))))
        Next
        ' DrawLines needs at least two points.
        If Line.Count < 2 Then

            Exit Sub
        End If
        ' The caller's smoothing mode is restored after the line.
        Dim Smooth As Drawing2D.SmoothingMode = G.SmoothingMode

        G.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Using Pen As New Pen(CurveColor, 1.5F)

            G.DrawLines(Pen, Line.ToArray)
        End Using
        G.SmoothingMode = Smooth
    End Sub

    ''' <summary>What the workspace is laying down over the rig — one take, captured
    ''' while it lists before the track is written and played.</summary>
    Friend LiveTake As PeakSet

    Friend LiveFrames As Func(Of Long)
    Friend LiveAt As Double

    Protected Overrides Sub DrawOverlay(G As Graphics)

        ' The take goes under the base overlay, which is drawn after it.
        If LiveTake IsNot Nothing AndAlso LiveFrames IsNot Nothing Then Me.DrawTake(G)

        MyBase.DrawOverlay(G)
    End Sub

    ''' <summary>One take, laid down while it listens — the base rig draws the clips
    ''' that already are, the editor the take that is about to be. Read from the very
    ''' take that will make the track, so what is being drawn and what is captured
    ''' cannot differ.</summary>
    Private Sub DrawTake(G As Graphics)

        Dim Lane As Rectangle = LaneBounds
        ' Rate at least 1, so the division below cannot be by zero.
        Dim Per As Double = Math.Max(1, LiveTake.Rate)
        ' LiveFrames is read on every paint, e.g. 96000 frames at 48000 gives a 2-second span.
        Dim Span As Double = LiveFrames() / Per
        Dim Left As Integer = CInt(Math.Max(Lane.Left, ToPixel(LiveAt)))
        Dim Right As Integer = CInt(Math.Min(Lane.Right, ToPixel(LiveAt + Span)))

        If Right - Left < 1 Then

            Exit Sub
        End If
        Dim Rect As Rectangle = Rectangle.FromLTRB(Left, Lane.Top + 2, Right, Lane.Bottom - 2)

        Using Fill As New SolidBrush(Color.FromArgb(110, 40, 40))

            G.FillRectangle(Fill, Rect)
        End Using
        Dim Channels As Integer = Math.Max(1, LiveTake.Channels)
        Dim Lane_ As Double = Rect.Height / Channels
        ' Take frames per screen pixel, e.g. a 10 s view over 500 px at 48000 gives 960.
        Dim PerPixel As Double = View.Span / Math.Max(1, Lane.Width) * Per
        ' Take frame under the left edge, above zero when the take began off-screen.
        Dim At As Double = (FromPixel(Left) - LiveAt) * Per

        Using Pen As New Pen(Color.FromArgb(255, 150, 150))

            For Channel As Integer = 0 To Channels - 1

                Dim Cols As PeakSet.Column() = LiveTake.Columns(Channel, At, PerPixel, Rect.Width)
                Dim Lane_Top As Double = Rect.Top + Lane_ * (Channel + 0.5)
                ' Each channel gets an equal band. Half stays at least 1 so thin bands still show.
                Dim Half As Double = Math.Max(1, Lane_ / 2 - 1)

                For X As Integer = 0 To Rect.Width - 1

                    If Cols(X).Known Then

                        ' Peaks are clamped to −1..1 so they stay inside the band.
                        Dim Hi As Integer = CInt(Lane_Top - Math.Min(1, Cols(X).High) * Half)
                        Dim Lo As Integer = CInt(Lane_Top - Math.Max(-1, Cols(X).Low) * Half)

                        ' Silent columns still draw one pixel.
                        If Lo <= Hi Then

                            Lo = Hi + 1
                        End If
                        G.DrawLine(Pen, Left + X, Hi, Left + X, Lo)
                    End If
                Next
            Next
        End Using
    End Sub
End Class
