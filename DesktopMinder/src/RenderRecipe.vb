' Three plain holders describe a render. A RenderRecipe carries the output size, rate, background,
' frame count, every piece and the spans the frames are split into; each RenderSpan carries its
' own frame run and the pieces that reach into it. A RenderPiece maps its stretch of asset onto
' the timeline, and its frame methods let a caller decide, through Reaches, which spans it belongs
' to. Said turns a piece into one text line bounded by From and Till.
Imports System.Text

''' <summary>Everything needed to render a timeline: its size, rate, pieces and spans.</summary>
Public NotInheritable Class RenderRecipe
    Public Property Width As Integer
    Public Property Height As Integer
    Public Property Rate As Instant
    Public Property Background As Color
    Public Property FrameCount As Long
    Public ReadOnly Property Pieces As New List(Of RenderPiece)
    Public ReadOnly Property Spans As New List(Of RenderSpan)
    Public ReadOnly Property Missing As New List(Of String)
    Public Property Text As String = ""
    Public Property Hash As String = ""
End Class

''' <summary>A run of frames rendered together, with the pieces that reach into it.</summary>
Public NotInheritable Class RenderSpan
    Public Property First As Long
    Public Property Count As Long
    Public ReadOnly Property Pieces As New List(Of RenderPiece)
    Public Property Text As String = ""
    Public Property Hash As String = ""
End Class

''' <summary>One picture or sound taken from an asset and placed on the timeline.</summary>
Public NotInheritable Class RenderPiece
    Public Property Picture As Boolean
    Public Property Depth As Integer
    Public Property Asset As VideoAsset
    Public Property [In] As Instant
    Public Property Out As Instant
    Public Property Start As Instant
    Public Property Stretch As Instant
    Public Property Area As Rectangle
    Public Property Volume As VolumeCurve = VolumeCurve.Flat
    Public Property LayerGain As Double = 1
    Public Property Pan As Double = 0

    ''' <summary>Where the piece ends on the timeline.</summary>
    Public ReadOnly Property Ends As Instant
        Get
            ' The source length used, Out minus In, is scaled by Stretch: with Start 2, In 1, Out
            ' 4 and Stretch 2, the piece ends at 2 + 3 × 2 = 8.
            Return Start + (Out - [In]) * Stretch
        End Get
    End Property

    ''' <summary>The place in the asset shown at a moment of the timeline.</summary>
    Public Function SourceAt(Timeline As Instant) As Instant
        ' This is the inverse of Ends: with the numbers above, timeline 5 gives 1 + 3 / 2 = 2.5,
        ' and timeline 8 gives Out.
        Return [In] + (Timeline - Start) / Stretch
    End Function

    ''' <summary>
    ''' Start times Rate, taken through Ceiling, so a Start of 2.5 at rate 24 gives frame 60.
    ''' </summary>
    Public Function FirstFrame(Rate As Instant) As Long
        Return (Start * Rate).Ceiling()
    End Function

    Public Function EndFrame(Rate As Instant) As Long
        ' The frame index is computed from Ends the same way as FirstFrame, and Reaches treats it
        ' as the end of the piece's frames, itself excluded.
        Return (Ends * Rate).Ceiling()
    End Function

    ''' <summary>Whether the piece reaches into the frames from First up to Till.</summary>
    Friend Function Reaches(Rate As Instant, First As Long, Till As Long) As Boolean
        ' Both ranges are half-open, so a piece on frames 60 to 120 reaches a span 100 to 150 but
        ' not one 120 to 150, since 120 > 120 is false.
        Return FirstFrame(Rate) < Till AndAlso EndFrame(Rate) > First
    End Function

    ''' <summary>The piece written as one line for the renderer.</summary>
    Friend Function Said(From As Instant, Till As Instant) As String
        Dim Builder As New StringBuilder
        Builder.Append(If(Picture, "Picture", "Sound"))
        Builder.Append(" depth=").Append(Depth.ToString(Globalization.CultureInfo.InvariantCulture))
        Builder.Append(" asset=").Append(Planner.Quoted(Asset.Name))
        Builder.Append(" size=").Append(Asset.Size.ToString(Globalization.CultureInfo.InvariantCulture))
        Builder.Append(" length=").Append(Asset.Length.ToString())
        Builder.Append(" timebase=").Append(Asset.TimeBase.ToString())
        Builder.Append(" rate=").Append(Asset.Rate.ToString())
        Builder.Append(" shown=").Append(Asset.Width.ToString(Globalization.CultureInfo.InvariantCulture)).Append("x").Append(Asset.Height.ToString(Globalization.CultureInfo.InvariantCulture))
        ' This is the source place at timeline zero, In minus Start / Stretch. It may come out
        ' negative.
        Builder.Append(" zero=").Append(SourceAt(Instant.Zero).ToString())
        Builder.Append(" stretch=").Append(Stretch.ToString())
        Builder.Append(" from=").Append(From.ToString())
        Builder.Append(" till=").Append(Till.ToString())
        If Picture Then
            Builder.Append(" area=").Append(Area.X).Append(",").Append(Area.Y).Append(",").Append(Area.Width).Append(",").Append(Area.Height)
        End If
        ' Sound fields are written only when they differ from their defaults: a flat volume, level
        ' 1 and pan 0 are left out.
        If Not Picture Then
            If Not Volume.IsFlat Then
                Builder.Append(" volume=").Append(Planner.Quoted(Volume.Shifted(Start).ToString()))
            End If
            If LayerGain <> 1 Then
                ' The "R" format writes the Double so that it reads back to the same value.
                Builder.Append(" level=").Append(LayerGain.ToString("R", Globalization.CultureInfo.InvariantCulture))
            End If
            If Pan <> 0 Then
                Builder.Append(" pan=").Append(Pan.ToString("R", Globalization.CultureInfo.InvariantCulture))
            End If
        End If
        Return Builder.ToString()
    End Function
End Class
