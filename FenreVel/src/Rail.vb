''' <summary>
''' A thin bar filled from the left as far as its fraction: the transport bar's seek and volume
''' rails. A press or a drag on it tells where, as a fraction of its width.
''' </summary>
<System.ComponentModel.DesignerCategory("Code")>
Friend Class Rail
    Inherits Control

    ''' <summary>
    ''' Raised while the rail is pressed or dragged, with the fraction under the mouse.
    ''' </summary>
    Public Event Moved(Fraction As Single)

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or ControlStyles.SupportsTransparentBackColor, True)
        BackColor = Color.Transparent
    End Sub

    ''' <summary>
    ''' How far the bar is filled, from 0 to 1.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Fraction As Single
        Get
            Return _Fraction
        End Get
        Set(value As Single)
            Dim Kept As Single = Math.Max(0, Math.Min(1, value))
            If Kept = _Fraction Then Return
            _Fraction = Kept
            Invalidate()
        End Set
    End Property
    Private _Fraction As Single = 0

    ''' <summary>
    ''' Drawn dim, as the volume is while muted.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Faded As Boolean
        Get
            Return _Faded
        End Get
        Set(value As Boolean)
            If value = _Faded Then Return
            _Faded = value
            Invalidate()
        End Set
    End Property
    Private _Faded As Boolean = False

    ''' <summary>
    ''' The colour of the filled part.
    ''' </summary>
    Public Property Filled As Color = Color.Gainsboro

    ''' <summary>
    ''' Whether a knob is drawn where the fill ends.
    ''' </summary>
    Public Property Grip As Boolean = False

    ''' <summary>
    ''' Whether the rail follows the mouse itself, as a volume does. Otherwise it only tells where
    ''' it was pressed, and shows what it is told, as a seek rail waits on the player.
    ''' </summary>
    Public Property Slides As Boolean = False

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' A 4 px groove across the middle, filled as far as the fraction.
        Dim Groove As New Rectangle(0, (Height - 4) \ 2, Math.Max(1, Width - 1), 4)
        Using Back As New SolidBrush(Color.FromArgb(70, 70, 70))
            e.Graphics.FillRectangle(Back, Groove)
        End Using
        Dim Done As New Rectangle(Groove.X, Groove.Y, CInt(Groove.Width * _Fraction), Groove.Height)
        Using Ink As New SolidBrush(If(_Faded, Color.Gray, Filled))
            e.Graphics.FillRectangle(Ink, Done)
            ' The knob, 10 across, centred on the end of the fill.
            If Grip Then
                e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                e.Graphics.FillEllipse(Ink, Done.Right - 5, (Height - 10) \ 2, 10, 10)
            End If
        End Using
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button = MouseButtons.Left Then Told(e.X)
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If e.Button = MouseButtons.Left Then Told(e.X)
    End Sub

    Private Sub Told(X As Integer)
        Dim Wanted = CSng(Math.Max(0, Math.Min(1, X / Math.Max(1, Width - 1))))
        If Slides Then Fraction = Wanted
        RaiseEvent Moved(Wanted)
    End Sub

End Class
