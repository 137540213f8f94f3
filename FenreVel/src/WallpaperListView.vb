Imports System.ComponentModel

''' <summary>
''' A ListView drawn with the tinted wallpaper.
''' </summary>
<DesignerCategory("Code")>
Public Class WallpaperListView

    ''' <summary>
    ''' True when the tinted wallpaper is drawn.
    ''' </summary>
    <DefaultValue(False)>
    <Description("Show an ancestor's wallpaper through the list instead of a solid fill.")>
    Public Property Translucent As Boolean
        Set(ByVal value As Boolean)
            ' An unchanged setting skips the bitmap rebuild.
            If _Translucent = value Then Exit Property
            _Translucent = value
            Redraw()
        End Set
        Get
            Return _Translucent
        End Get
    End Property
    Private _Translucent As Boolean = False

    ''' <summary>
    ''' Tint strength over the wallpaper, 0 leaves it untouched, 100 hides it.
    ''' </summary>
    <DefaultValue(30)>
    <Description("Tint strength over the wallpaper, 0-100. 100 hides it behind BackColor.")>
    Public Property Opacity As Integer
        Set(ByVal value As Integer)
            ' The value is clamped before comparing, so setting 150 when 100 is stored does
            ' nothing.
            Dim Strength As Integer = Math.Max(0, Math.Min(100, value))
            If _Opacity = Strength Then Exit Property
            _Opacity = Strength
            Redraw()
        End Set
        Get
            Return _Opacity
        End Get
    End Property
    Private _Opacity As Integer = 30

    ''' <summary>
    ''' The wallpaper slice given as the background.
    ''' </summary>
    Private Slice As Bitmap = Nothing

    ''' <summary>
    ''' Sets up a double-buffered list whose backing is drawn as one whole slice.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        '' Double buffering
        DoubleBuffered = True

        '' The backing is one slice the size of the client, so it is not tiled.
        BackgroundImageTiled = False
    End Sub

    ''' <summary>
    ''' Brings the tinted wallpaper into force or clears it.
    ''' </summary>
    Public Sub Redraw()

        '' A ListView paints its own background, so the tinted wallpaper is
        '' drawn into a bitmap here and handed over as the background image.
        If Not _Translucent Then Hand(Nothing) : Exit Sub
        ' Before the handle exists there is nothing to paint; OnHandleCreated calls back here.
        If Not IsHandleCreated Then Exit Sub
        ' A client under 2 pixels either way keeps the current slice.
        If ClientSize.Width < 2 OrElse ClientSize.Height < 2 Then Exit Sub

        Dim Fresh As Bitmap = Nothing
        Try
            ' The slice matches the client exactly, which is why resize and move both rebuild
            ' it.
            Fresh = New Bitmap(ClientSize.Width, ClientSize.Height)
            Using Drawing As Graphics = Graphics.FromImage(Fresh)
                ' Wrapping the bitmap's Graphics lets the shared painter draw into the slice
                ' as if it were the list's own paint.
                Using Wrote As New PaintEventArgs(Drawing, New Rectangle(Point.Empty, ClientSize))
                    WallpaperBackground.Paint(Me, Wrote, _Opacity)
                End Using
            End Using
        Catch Ex As Exception
            '' A slice that fails to draw is dropped; the list keeps its
            '' current backing.
            If Fresh IsNot Nothing Then Fresh.Dispose()
            Exit Sub
        End Try
        ' The slice is handed over only after drawing completes, so a failed draw never
        ' replaces a good slice.
        Hand(Fresh)
    End Sub

    ''' <summary>
    ''' Gives the freshly drawn slice as the background and disposes the
    ''' one it replaces.
    ''' </summary>
    ''' <param name="Fresh">The new backing, nothing to clear.</param>
    Private Sub Hand(ByVal Fresh As Bitmap)
        ' The new slice is installed before the old one is disposed, so the list never holds a
        ' disposed image.
        Dim Replaced As Bitmap = Slice
        Slice = Fresh
        BackgroundImage = Fresh
        If Replaced IsNot Nothing Then Replaced.Dispose()
    End Sub

    '' Once the window handle exists, the current wallpaper is picked up.
    Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
        MyBase.OnHandleCreated(e)
        Redraw()
    End Sub

    ''' <summary>
    ''' Picks up the current wallpaper.
    ''' </summary>
    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        Redraw()
    End Sub

    ''' <summary>
    ''' Picks up the current wallpaper.
    ''' </summary>
    Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)
        MyBase.OnLocationChanged(e)
        ' Moving the list changes which part of the wallpaper lies behind it.
        Redraw()
    End Sub
End Class
