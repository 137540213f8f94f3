Imports System.ComponentModel

''' <summary>
''' A panel that can carry an ancestor's wallpaper tinted by a strength of transparency.
''' </summary>
<DesignerCategory("Code")>
Public Class WallpaperPanel : Inherits Panel

    ''' <summary>
    ''' True when the panel shows the nearest ancestor's wallpaper instead of
    ''' a solid fill.
    ''' </summary>
    <DefaultValue(False)>
    <Description(
        "Show the wallpaper of the nearest ancestor that has one, instead of a solid fill.")>
    Public Property Translucent As Boolean
        Set(ByVal value As Boolean)
            '' When off, the panel paints a solid fill as any Panel would.
            _Translucent = value
            ' The panel repaints even when the value is unchanged.
            Invalidate()
        End Set
        Get
            Return _Translucent
        End Get
    End Property
    Private _Translucent As Boolean = False

    ''' <summary>
    ''' How strong the wallpaper is tinted, 0 leaves it untouched, 100 hides it.
    ''' </summary>
    ''' <remarks>
    ''' Has no effect when Translucent is false.
    ''' </remarks>
    <DefaultValue(30)>
    <Description("Tint strength over the wallpaper, 0-100. 0 is untouched, 100 hides it.")>
    Public Property Opacity As Integer
        Set(ByVal value As Integer)
            _Opacity = Math.Max(0, Math.Min(100, value))
            ' A repaint is requested even while Translucent is off, though it changes nothing
            ' then.
            Invalidate()
        End Set
        Get
            Return _Opacity
        End Get
    End Property
    Private _Opacity As Integer = 30

    ''' <summary>
    ''' Initializes a transparent Panel.
    ''' </summary>
    Public Sub New()

        '' Painted double-buffered in one pass, and redrawn whole on resize so
        '' the wallpaper slice stays aligned.
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.AllPaintingInWmPaint, True)
        ' A resize shifts the whole client against the wallpaper, so all of it is repainted,
        ' not just the newly exposed strip.
        SetStyle(ControlStyles.ResizeRedraw, True)
    End Sub


    ''' <summary>
    ''' Paints the tinted wallpaper when Translucent, otherwise the plain background.
    ''' </summary>
    ''' <param name="e">The paint event.</param>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)

        ' Only the background goes through the shared painter; children and content paint as
        ' usual.
        If _Translucent Then
            WallpaperBackground.Paint(Me, e, _Opacity)
        Else
            MyBase.OnPaintBackground(e)
        End If
    End Sub

    ''' <summary>
    ''' Redraws a translucent panel so the wallpaper keeps its fixed alignment
    ''' against the client as content scrolls.
    ''' </summary>
    ''' <param name="se">The scroll event.</param>
    Protected Overrides Sub OnScroll(ByVal se As ScrollEventArgs)

        MyBase.OnScroll(se)
        ' Passing True repaints the children as well, since their positions move with the
        ' scroll.
        If _Translucent Then Invalidate(True)
    End Sub

    ''' <summary>
    ''' Redraws a translucent panel when the wheel moves its scroll bar.
    ''' </summary>
    ''' <param name="e">The mouse event.</param>
    Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)

        MyBase.OnMouseWheel(e)
        ' Wheel scrolling gets the same full repaint, children included.
        If _Translucent Then Invalidate(True)
    End Sub
End Class
