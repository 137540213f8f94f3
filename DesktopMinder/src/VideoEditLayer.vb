' A timeline lane that lets clips stretch but never scale, takes no dropped files, previews
' placements as translucent ghost bands and marks clips whose asset is missing or changed.
' ShowGhosts stores the bands and a refused flag, and OnPaint draws each band through GhostRect,
' clipped to the lane. DrawItem asks the owner-supplied BeginOf and MarkOf delegates about each
' clip's AssetId and swallows their exceptions, so the clip is still drawn with default values.
Imports System.Drawing.Drawing2D
Imports FenreVel

'## types - the veneer's LayerVideo; items stretch but never scale, ghost bands
'## preview a placement, missing or changed assets are marked on their clips
Public NotInheritable Class VideoEditLayer
    Inherits LayerVideo

    Public Index As Integer

    Public LayerId As String = ""

    ''' <summary>
    ''' Maps an AssetId to its mark; when Nothing, clips get no mark.
    ''' </summary>
    Friend MarkOf As Func(Of String, AssetMark)

    Private Ghosts_ As IReadOnlyList(Of GhostBand) = Array.Empty(Of GhostBand)()

    Private GhostRefused As Boolean = False

    ''' <summary>
    ''' Maps an AssetId to the waveform start handed to the clip before drawing; when Nothing, the
    ''' clip keeps its own value.
    ''' </summary>
    Friend BeginOf As Func(Of String, Double)

    Protected Overrides Function CanStretch(Item As StretchItem) As Boolean
        Return True
    End Function

    Protected Overrides Function CanScale(Item As StretchItem) As Boolean
        Return False
    End Function

    Public Sub New()
        TakesFiles = False
        AllowDrop = False
    End Sub

    Public Sub ShowGhosts(Ghosts As IReadOnlyList(Of GhostBand), Refused As Boolean)
        Dim HadGhosts As Boolean = Ghosts_.Count > 0
        Ghosts_ = If(Ghosts, Array.Empty(Of GhostBand)())
        GhostRefused = Refused
        ' Repaints only when bands were or are shown, so clearing an already empty preview costs
        ' nothing.
        If HadGhosts OrElse Ghosts_.Count > 0 Then
            Invalidate()
        End If
    End Sub

    Public ReadOnly Property Ghosted As IReadOnlyList(Of GhostBand)
        Get
            Return Ghosts_
        End Get
    End Property

    Public Function GhostRect(Ghost As GhostBand) As Rectangle
        Dim Lane As Rectangle = LaneBounds
        ' With a picture band the lane splits at BandSplit: a picture-only ghost spans Top to the
        ' split, a sound-only ghost spans the split to Bottom. For example, Top 0, split 20 and
        ' Bottom 40 give a picture-only band at Y 1 with height 18.
        Dim Divide As Integer = If(Picture, BandSplit(Lane), Lane.Top)
        Dim TopY As Integer = If(Ghost.Picture OrElse Not Picture, Lane.Top, Divide)
        Dim BottomY As Integer = If(Ghost.Sound OrElse Not Picture, Lane.Bottom, Divide)
        Dim LeftX As Integer = CInt(ToPixel(Ghost.From))
        Dim RightX As Integer = CInt(ToPixel(Ghost.Till))
        ' The minimums keep a zero-length or thin band visible; the one-pixel inset keeps it off
        ' the lane edges.
        Return New Rectangle(LeftX, TopY + 1, Math.Max(3, RightX - LeftX), Math.Max(2, BottomY - TopY - 2))
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        If Ghosts_.Count <> 0 Then
            Dim G As Graphics = e.Graphics
            Dim OldClip As Region = G.Clip
            G.SetClip(LaneBounds)
            Try
                ' A refused placement is drawn red, an accepted one blue.
                Using Fill As New SolidBrush(If(GhostRefused, Color.FromArgb(120, 214, 48, 48), Color.FromArgb(110, 40, 110, 210)))
                    Using Edge As New Pen(If(GhostRefused, Color.DarkRed, Color.RoyalBlue), 1.5F)
                        For Each Ghost As GhostBand In Ghosts_
                            Dim Band As Rectangle = GhostRect(Ghost)
                            G.FillRectangle(Fill, Band)
                            G.DrawRectangle(Edge, Band.X, Band.Y, Band.Width - 1, Band.Height - 1)
                        Next
                    End Using
                End Using
            Finally
                ' Restores the caller's clip even if drawing throws.
                G.Clip = OldClip
                OldClip.Dispose()
            End Try
        End If
    End Sub

    Public Function InPictureBand(Y As Integer) As Boolean
        Return Y < BandSplit(LaneBounds)
    End Function

    Protected Overrides Sub DrawItem(G As Graphics, Item As StretchItem, Rect As Rectangle, IsSelected As Boolean)
        Dim Clip As VideoEditClip = TryCast(Item, VideoEditClip)
        Dim Mark As AssetMark
        If Clip IsNot Nothing AndAlso BeginOf IsNot Nothing Then
            Try
                CType(Clip, ClipAudio).PeaksBegin = BeginOf(Clip.AssetId)
            Catch ex As Exception
            End Try
        End If
        MyBase.DrawItem(G, Item, Rect, IsSelected)
        If Clip IsNot Nothing AndAlso MarkOf IsNot Nothing Then
            ' Starting at Fine means a throwing MarkOf leaves the clip unmarked.
            Mark = AssetMark.Fine
            Try
                Mark = MarkOf(Clip.AssetId)
            Catch ex As Exception
            End Try
            ' Missing gets a red hatch and a solid border; Changed gets only a dashed orange
            ' border.
            If Mark = AssetMark.Missing Then
                Using Hatch As New HatchBrush(HatchStyle.WideUpwardDiagonal, Color.FromArgb(200, 214, 60, 60), Color.FromArgb(0, 0, 0, 0))
                    G.FillRectangle(Hatch, Rect)
                End Using
                Using Border As New Pen(Color.FromArgb(190, 40, 40), 2.0F)
                    G.DrawRectangle(Border, Rect.X, Rect.Y, Rect.Width - 1, Rect.Height - 1)
                End Using
            ElseIf Mark = AssetMark.Changed Then
                Using Border As New Pen(Color.FromArgb(214, 130, 20), 2.0F) With {.DashStyle = DashStyle.Dash}
                    G.DrawRectangle(Border, Rect.X, Rect.Y, Rect.Width - 1, Rect.Height - 1)
                End Using
            End If
        End If
    End Sub

End Class
