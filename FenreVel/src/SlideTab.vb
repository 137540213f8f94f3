''' <summary>
''' A tab that represents a panel stored in a slide strip.
''' </summary>
<ComponentModel.DesignerCategory("Code")> _
Friend Class SlideTab
  Inherits Control

  ''' <summary>
  ''' The owner is stored before anything else, and the font is fixed at 7.5 point so tab
  ''' measurements do not follow the strip's font.
  ''' </summary>
  Public Sub New(ByVal NewText As String, ByVal NewOwner As SlideBox)
    MyBase.New() : Me.Owner = NewOwner : Me.Text = NewText
    Me.Font = New Font("Segoe UI", 7.5!)
    Me.SetStyle(ControlStyles.OptimizedDoubleBuffer _
                Or ControlStyles.AllPaintingInWmPaint _
                Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
    Me.Cursor = Cursors.Hand
  End Sub

  Private ReadOnly Owner As SlideBox
  ' Target active?
  Private _Selected As Boolean = False
  ''' <summary>
  ''' Setting this only repaints. Keeping a single tab selected per strip is up to the caller.
  ''' </summary>
  <ComponentModel.Browsable(False)> _
  <ComponentModel.DesignerSerializationVisibility( _
    ComponentModel.DesignerSerializationVisibility.Hidden)> _
  Public Property Selected As Boolean
    Get
      Return _Selected
    End Get
    Set(ByVal NewSel As Boolean)
      _Selected = NewSel : Me.Invalidate()
    End Set
  End Property
  Public ReadOnly Property PreferredExtent As Integer
    Get
      ' Measured on the screen while the tab has no window yet, so none is made for it here.
      Using G As Graphics = MeasuredOn(Me), _
            F As New Font(Me.Font, FontStyle.Bold)
        ' The width is measured in bold because a selected tab draws its label in bold. The 14
        ' leaves 7 pixels on each side, matching the label's 7-pixel start in OnPaint.
        Return CInt(G.MeasureString(Me.Text, F).Width) + 14
      End Using
    End Get
  End Property
  Private Hot As Boolean = False
  Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
    MyBase.OnMouseEnter(e) : Me.Hot = True : Me.Invalidate()
    ' The tip text is fetched again on every entry, so the panel's callback can return current
    ' text each time.
    Me.Tip.SetToolTip(Me, Me.TipNow())
  End Sub
  Private Function TipNow() As String
    Try
      ' Any exception from the callback becomes an empty tip, so a failing callback cannot throw
      ' out of mouse handling.
      Return If(Me.Panel?.TabTipWanted?.Invoke(), "")
    Catch ex As Exception : Return ""
    End Try
  End Function

  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      ' The tooltip belongs to this tab alone, so it is released with it.
      Me.Tip.Dispose()
    End If
    MyBase.Dispose(disposing)
  End Sub
  Private ReadOnly Tip As New ToolTip()

  Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
    MyBase.OnMouseLeave(e) : Me.Hot = False : Me.Invalidate()
  End Sub

  '
  ' A one-to-one link ties the slide tab to the slide
  ' panel it stands for
  '

  <ComponentModel.Browsable(False)> _
  <ComponentModel.DesignerSerializationVisibility( _
    ComponentModel.DesignerSerializationVisibility.Hidden)> _
  Friend Property Panel As SlidePanel = Nothing
  Private Function Faces() As Color
    ' When tabs match the strip, the panel's colors are ignored. Only hovering lightens an
    ' unselected tab.
    If Me.Owner IsNot Nothing AndAlso Me.Owner.TabsMatchStrip Then
      Dim S As Color = Me.Owner.StripColor
      Return If(Me.Hot AndAlso Not Me._Selected, _
                Mixed(S, Color.White, 0.3), S)
    End If
    Dim Face As Color = If(Me.Owner IsNot Nothing, _
        Me.Owner.TabFace, SystemColors.Menu)
    Dim Tint As Color = If(Me.Panel Is Nothing, _
        SystemColors.Control, _
        If(Me.Panel.TabColor.IsEmpty, _
           Me.Panel.BackColor, Me.Panel.TabColor))
    ' A panel left at the system control color, or a fully transparent one, gets plain system tab
    ' colors instead of a tint.
    If Tint.ToArgb = SystemColors.Control.ToArgb OrElse Tint.A = 0 Then
      Return If(Me._Selected, SystemColors.Window, _
                If(Me.Hot, SystemColors.ControlLight, Face))
    End If
    If Me._Selected Then
      Return Tint
    ElseIf Me.Hot Then
      Return Mixed(Tint, Color.White, 0.3)
    Else
      ' For example, a tint of (200,100,0) over a face of (240,240,240) gives (218,163,108).
      Return Mixed(Tint, Face, 0.45)
    End If
  End Function
  ''' <summary>
  ''' The result is a linear blend. A part of 0 keeps From_ and 1 gives Towards. Alpha is always
  ''' forced to 255, so a translucent input comes out opaque.
  ''' </summary>
  Private Shared Function Mixed(ByVal From_ As Color, _
                                ByVal Towards As Color, _
                                ByVal Part As Double) As Color
    Dim Old = 1.0 - Part
    Return Color.FromArgb(255, CInt(From_.R * Old + Towards.R * Part), _
                               CInt(From_.G * Old + Towards.G * Part), _
                               CInt(From_.B * Old + Towards.B * Part))
  End Function

  ''' <summary>
  ''' Paint a tab that looks like its slide panel and any possible highlights.
  ''' </summary>
  Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
    ' Fill whole face color
    Dim LookLikePanel As Color = Me.Faces()
    Using Fill As New SolidBrush(LookLikePanel)
      e.Graphics.FillRectangle(Fill, Me.ClientRectangle)
    End Using
    Dim OnRight As Boolean = _
        Me.Owner IsNot Nothing AndAlso Me.Owner.Edge = SlideBox.Edges.Right
    Dim WasSmoothing = e.Graphics.SmoothingMode
    e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
    ' The rotation makes the label run along the tab's height, which is why PreferredExtent
    ' measures text width as tab length.
    If OnRight Then
      ' Text runs vertically based at the top
      e.Graphics.TranslateTransform(Me.Width, 0)
      e.Graphics.RotateTransform(90)
    Else
      ' Text runs vertically at the bottom
      e.Graphics.TranslateTransform(0, Me.Height)
      e.Graphics.RotateTransform(-90)
    End If
    ' Write label
    Using TextFont As New Font(Me.Font, If(Me._Selected, _
                                           FontStyle.Bold, _
                                           FontStyle.Regular)), _
          Brush As New SolidBrush( _
            If(Me._Selected, SystemColors.WindowText, _
               SystemColors.MenuText))
      e.Graphics.DrawString(Me.Text, TextFont, Brush, _
                            New PointF(7.0!, 1.0!))
    End Using
    ' The rotation and smoothing are undone so later drawing on this Graphics is not turned or
    ' antialiased.
    e.Graphics.ResetTransform()
    e.Graphics.SmoothingMode = WasSmoothing
  End Sub

End Class
