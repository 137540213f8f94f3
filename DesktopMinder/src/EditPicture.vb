Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' A plain surface that shows one frame of the film being edited,
''' centred and scaled to fit, exactly as a viewer would have framed
''' it. It is here to have that picture and nothing else: no painting
''' of its own, no toolstrip, no mode. Whatever the edit is doing sits
''' over it.
''' </summary>
Public Class EditPicture
    Inherits Control

    ''' <summary>
    ''' The frame being shown.
    ''' </summary>
    Private Shown As Bitmap = Nothing

    ''' <summary>
    ''' A surface with a picture to view it by.
    ''' </summary>
    Public Sub New()
        ' ResizeRedraw repaints on every resize, so the frame is fitted and centred again.
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or
         ControlStyles.AllPaintingInWmPaint Or
         ControlStyles.UserPaint Or
         ControlStyles.ResizeRedraw, True)
        BackColor = Color.Black
    End Sub

    ''' <summary>
    ''' The frame being shown.
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Picture As Bitmap
        Get
            ' This is the bitmap the surface owns and disposes, so callers must not dispose it.
            Return Shown
        End Get
    End Property

    ''' <summary>
    ''' Gives the surface a frame to view. The old frame, when it is
    ''' another one, is disposed.
    ''' </summary>
    ''' <param name="Made">the frame to show, which this surface takes on</param>
    Public Sub Show(Made As Bitmap)
        Dim Old = Shown
        Shown = Made
        Invalidate()
        ' The old frame is disposed only after the swap, and only when it is another object, so
        ' showing the same bitmap again keeps it alive.
        If Old IsNot Nothing AndAlso Not ReferenceEquals(Old, Made) Then Old.Dispose()
    End Sub

    ''' <summary>Draws the frame, centred and fitted to the space.</summary>
    ''' <param name="e">The paint event.</param>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        e.Graphics.Clear(Color.Black)
        If Shown Is Nothing Then Return
        Try
            ' For example, an 800 by 600 surface and a 400 by 400 frame give 2 and 1.5. The
            ' smaller, 1.5, makes the frame 600 by 600, placed 100 from the left and 0 from the
            ' top.
            Dim ByWidth = ClientSize.Width / Shown.Width
            Dim ByHeight = ClientSize.Height / Shown.Height
            Dim Factor = Math.Min(ByWidth, ByHeight)
            ' At least one pixel each way, even when the surface has no size.
            Dim W = Math.Max(1, CInt(Math.Floor(Shown.Width * Factor)))
            Dim H = Math.Max(1, CInt(Math.Floor(Shown.Height * Factor)))
            ' At exactly one to one the pixels are copied as they are, and any other scale is
            ' smoothed.
            e.Graphics.InterpolationMode = If(Factor = 1,
                Drawing2D.InterpolationMode.NearestNeighbor,
                Drawing2D.InterpolationMode.HighQualityBicubic)
            e.Graphics.DrawImage(Shown,
                New Rectangle((ClientSize.Width - W) \ 2,
                              (ClientSize.Height - H) \ 2,
                              W, H))
        Catch Caught As Exception
        End Try
    End Sub

    ''' <summary>Frees the frame.</summary>
    ''' <param name="disposing">whether resources should be disposed</param>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            Shown?.Dispose()
            Shown = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
