Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Collections.Generic
Imports System.Windows.Forms

''' <summary> A layer that shows one MIDI channel's notes: one <see cref="ClipMIDI"/> in its Items.
''' Selecting it chooses it — <see cref="Chosen"/> makes the editor open its piano roll on that part. </summary>
<LayerFor(GetType(ClipMIDI))>
Public Class LayerMIDI : Inherits LayerBasic
    ' One channel of MIDI notes on a layer, owning a single ClipMIDI (one part per channel)
    ' whose Notes are the notes. Selecting it fires Chosen so the editor opens its
    ' piano roll on that part.
#Region "State"
    Public Sub New()
        AddHandler SelectionChanged, AddressOf Noticed
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' This undoes the handler added in the constructor, so both must stay paired.
        If disposing Then RemoveHandler SelectionChanged, AddressOf Noticed
        MyBase.Dispose(disposing)
    End Sub

    Private _Channel As Integer = 1
    <Category("Behavior"), DefaultValue(1), Description("The MIDI channel this layer shows.")>
    Public Property Channel As Integer
        Get
            Return _Channel
        End Get
        Set(Value As Integer)
            ' The channel is kept within 1 to 16: 0 becomes 1, and 20 becomes 16.
            _Channel = Math.Max(1, Math.Min(16, Value))
            Invalidate()
        End Set
    End Property

    Private _NoteColor As Color = Color.SteelBlue
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property NoteColor As Color
        Get
            Return _NoteColor
        End Get
        Set(Value As Color)
            _NoteColor = Value
            ' Parts already on the layer are recoloured so that they match the new colour.
            For Each LayerItem As StretchItem In Items
                LayerItem.Fill = Value
            Next
            Invalidate()
        End Set
    End Property

    Private _Current As Boolean = False
    ' The piano roll is open on this layer's MIDI part, so draw it highlighted to read as current.
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Current As Boolean
        Get
            Return _Current
        End Get
        Set(Value As Boolean)
            ' Setting the same value skips the redraw.
            If _Current = Value Then Return
            _Current = Value
            Invalidate()
        End Set
    End Property

    Public ReadOnly Property Clip As ClipMIDI
        Get
            Return Items.OfType(Of ClipMIDI).FirstOrDefault
        End Get
    End Property

    ' Represent these notes on the layer as one part, creating it if this layer has none.
    Public Sub Show(Notes As IEnumerable(Of MidiClipNote), Finish As Double, Optional Caption As String = "")
        Dim Part As ClipMIDI = Clip
        If Part Is Nothing Then
            ' A Finish of 0 or less still gives a part 0.05 long, so it never has zero length.
            Part = New ClipMIDI(0, Math.Max(0.05, Finish), Caption) With {.Channel = _Channel, .Fill = _NoteColor}
            ' The notes are copied into a new list, so later changes to the caller's sequence do
            ' not reach the part. Nothing gives a part with no notes.
            Part.Notes = New List(Of MidiClipNote)(If(Notes, Enumerable.Empty(Of MidiClipNote)))
            Add(Part)
        Else
            Part.Notes = New List(Of MidiClipNote)(If(Notes, Enumerable.Empty(Of MidiClipNote)))
            ' The part always starts at 0, whatever it spanned before.
            Part.Start = 0
            Part.Finish = Math.Max(0.05, Finish)
            Part.Text = Caption
            Part.Channel = _Channel
            Part.Fill = _NoteColor
        End If
        Invalidate()
    End Sub

    Protected Overrides Function CanStretch(Item As StretchItem) As Boolean
        Return False
    End Function

#End Region

#Region "Choosing"
    ' Selecting the layer or its part fires Chosen, so the editor opens its piano roll on that part.
    Public Event Chosen(Layer As LayerMIDI)

    Private Sub Noticed()
        ' This fires only while the layer or an item is selected; clearing the selection does not
        ' fire it.
        If LayerSelected OrElse Selected IsNot Nothing Then RaiseEvent Chosen(Me)
    End Sub

    Protected Overrides ReadOnly Property HeaderAction As String
        Get
            Return "Click to work on this part in the piano roll"
        End Get
    End Property

    Protected Overrides Function ItemTip(Item As StretchItem, Grip As StretchGrip, At As Point) As String
        Return If(Item IsNot Nothing, "Part: Click to work on this part in the piano roll; drag across it to select a stretch of time", MyBase.ItemTip(Item, Grip, At))
    End Function

    ' Asks the editor to open the piano roll on this layer's part.
    Public Sub Choose()
        RaiseEvent Chosen(Me)
    End Sub

#End Region

#Region "Drawing"
    Protected Overrides Sub DrawItem(G As Graphics, Item As StretchItem, Rect As Rectangle, IsSelected As Boolean)
        Dim Part As ClipMIDI = TryCast(Item, ClipMIDI)
        If Part Is Nothing Then
            MyBase.DrawItem(G, Item, Rect, IsSelected)
            Return
        End If
        Using Body As GraphicsPath = RoundedRectangle(Rect, 4)
            ' The fill is a dark tint of the part colour. For example, SteelBlue (70,130,180)
            ' gives (54,62,72).
            Using Fill As New SolidBrush(Color.FromArgb(46 + Part.Fill.R \ 8, 46 + Part.Fill.G \ 8, 50 + Part.Fill.B \ 8))
                G.FillPath(Fill, Body)
            End Using
            Using Edge As New Pen(If(IsSelected OrElse _Current, Shade(Part.Fill, 60), Shade(Part.Fill, -40)), If(IsSelected OrElse _Current, 2.0F, 1.0F))
                G.DrawPath(Edge, Body)
            End Using
        End Using
        If Part.Notes.Count = 0 Then Return  ' no notes to draw
        Dim LowPitch As Integer = Part.Notes.Min(Function(N) N.Pitch)
        Dim HighPitch As Integer = Part.Notes.Max(Function(N) N.Pitch)
        ' Ranges under an octave are widened to 12 around their middle. For example, pitches 60 to
        ' 64 give 56 to 68, which is 13 rows, so a few notes do not fill the whole height.
        If HighPitch - LowPitch < 12 Then
            Dim Mid As Integer = (LowPitch + HighPitch) \ 2
            LowPitch = Mid - 6 : HighPitch = Mid + 6  ' at least one octave
        End If
        Dim Top As Integer = Rect.Top + BorderOver(Item, Rect) + 3, Bottom As Integer = Rect.Bottom - 3, Rows As Integer = HighPitch - LowPitch + 1
        ' Rows are at least one pixel high, so with many pitches the notes can run past Top.
        Dim RowSize As Double = Math.Max(1.0, (Bottom - Top) / Rows)
        Dim Lane As Rectangle = LaneBounds
        ' The caller's smoothing mode is saved here and restored once the notes are drawn.
        Dim Smoothing As SmoothingMode = G.SmoothingMode
        G.SmoothingMode = SmoothingMode.None  ' hard-edged note rows
        Using NoteBrush As New SolidBrush(Shade(Part.Fill, 50))
            For Each Note As MidiClipNote In Part.Notes
                If Note.Finish < View.Start OrElse Note.Start > View.Finish Then Continue For
                ' NoteLeft is the start pixel and NoteRight the finish pixel, kept at least one
                ' pixel apart so very short notes still show.
                Dim NoteLeft As Integer = CInt(ToPixel(Note.Start)), NoteRight As Integer = Math.Max(NoteLeft + 1, CInt(ToPixel(Note.Finish)))
                ' Both edges are clipped to the lane, and a note left with no width is skipped.
                NoteLeft = Math.Max(NoteLeft, Lane.Left) : NoteRight = Math.Min(NoteRight, Lane.Right)
                If NoteRight <= NoteLeft Then Continue For
                ' Pitch counts up from Bottom, so LowPitch fills the row just above Bottom.
                Dim NoteTop As Integer = CInt(Bottom - (Note.Pitch - LowPitch + 1) * RowSize)
                G.FillRectangle(NoteBrush, NoteLeft, NoteTop, NoteRight - NoteLeft, Math.Max(1, CInt(Math.Floor(RowSize))))
            Next
        End Using
        G.SmoothingMode = Smoothing
    End Sub

    Protected Overrides Sub DrawOverlay(G As Graphics)
        MyBase.DrawOverlay(G)
        Dim Lane As Rectangle = LaneBounds
        Using Stripe As New SolidBrush(_NoteColor)
            ' The stripe is 5 pixels wide while current and 2 otherwise.
            G.FillRectangle(Stripe, 0, Lane.Top, If(_Current, 5, 2), Lane.Height)  ' a stripe at the lane's left edge
        End Using
        If _Current Then  ' the part the piano roll edits
            Using Frame As New Pen(_NoteColor, 2.0F)
                G.DrawRectangle(Frame, 1, Lane.Top, 101, Lane.Height - 1)
            End Using
        End If
    End Sub

#End Region

End Class
