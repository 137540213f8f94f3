''' <summary>
''' A panel that sits on a slide strip and is shown there through its
''' <see cref="SlideTab"/>. It can be drawn as a translucent tint over
''' the wallpaper.
''' </summary>
<ComponentModel.DesignerCategory("Code")> _
Public Class SlidePanel
  Inherits Panel

  Private _Translucent As Boolean = False, _Opacity As Integer = 30
  ' The tab that shows this panel in its strip
  Friend Tab As SlideTab

  ' Modes and measurements
  ''''''''''''''''''''''''

  Private _OnStrip As Boolean = True
  ' The strip this panel belongs to
  Friend Home As SlideBox
  <ComponentModel.DefaultValue(True)> _
  Public Property OnStrip As Boolean
    Get
      Return _OnStrip
    End Get
    Set(ByVal NewState As Boolean)
      ' Only a real change reaches the strip. Home is Nothing until the panel joins a strip, so
      ' the new value is just stored.
      If _OnStrip <> NewState Then
        _OnStrip = NewState
        If Home IsNot Nothing Then Home.Rearrange(Me)
      End If
    End Set
  End Property
  ' relayout happens outside, as needed
  <ComponentModel.DefaultValue(False)> _
  Public Property AtEnd As Boolean = False
  ' The least width the panel may be shown at
  ' The strip is made as wide as an open panel needs
  Private _MinWidth As Integer = 0
  <ComponentModel.DefaultValue(0)> _
  <ComponentModel.Description( _
     "The least width the panel may be shown at. " & _
     "The strip is made as wide as an open panel needs.")> _
  Public Property MinWidth As Integer
    Get
      Return _MinWidth
    End Get
    Set(ByVal NewWidth As Integer)
      ' Negative widths are stored as 0, e.g. -20 becomes 0. Reflow runs only when the stored
      ' value changes.
      NewWidth = Math.Max(0, NewWidth)
      If _MinWidth <> NewWidth Then
        _MinWidth = NewWidth
        If Home IsNot Nothing Then Home.Reflow(Me)
      End If
    End Set
  End Property
  <ComponentModel.Browsable(False)> _
  <ComponentModel.DesignerSerializationVisibility( _
    ComponentModel.DesignerSerializationVisibility.Hidden)> _
  Public Property Snap As PanelSnapper

  Friend Settled As Boolean
  ' Mark as not yet placed and ask the strip to fit it again
  Public Sub Resnap()
    ' Settled is cleared even when Home is Nothing.
    Me.Settled = False
    If Home IsNot Nothing Then Home.Refit(Me)
  End Sub
  <ComponentModel.Category("Appearance")> _
  <ComponentModel.Description( _
     "Fill color, or the tint over the wallpaper " & _
     "when Translucent is on.")> _
  Public Overrides Property BackColor As Color
    Get
      Return MyBase.BackColor
    End Get
    Set(ByVal Colour As Color)
      MyBase.BackColor = Colour
      ' The tab is repainted too, because its face falls back to this colour when TabColor is
      ' empty.
      Me.Invalidate() : If Tab IsNot Nothing Then Tab.Invalidate()
    End Set
  End Property
  ' Make a new slide panel
  Public Sub New(ByVal NewCaption As String)
    MyBase.New() ' Go initialise
    ' Tab is still Nothing here, so setting BackColor repaints only the panel.
    Me.Caption = NewCaption : Me.BackColor = SystemColors.Control
    Me.SetStyle(ControlStyles.OptimizedDoubleBuffer Or _
                ControlStyles.AllPaintingInWmPaint, True)
    Me.SetStyle(ControlStyles.ResizeRedraw, True)
  End Sub

  <ComponentModel.DefaultValue("")> _
  <ComponentModel.Description( _
      "The tab label for this panel.")> _
  Public Property Caption As String = ""
  Private _TabLabel As String = ""
  <ComponentModel.Browsable(False)> _
  <ComponentModel.DesignerSerializationVisibility( _
    ComponentModel.DesignerSerializationVisibility.Hidden)> _
  Public Property TabLabel As String
    Get
      ' An empty label falls back to Caption. For example, Caption "Notes" with TabLabel "" shows
      ' "Notes" on the tab.
      Return If(_TabLabel = "", Me.Caption, _TabLabel)
    End Get
    Set(ByVal NewText As String)
      ' Nothing is stored as "", so it also restores the Caption fallback and compares equal to
      ' "".
      NewText = If(NewText, "")
      If _TabLabel <> NewText Then
        _TabLabel = NewText
        If Me.Tab IsNot Nothing Then
          ' The getter is used so the Caption fallback reaches the tab. The strip relays its tabs
          ' because a new label changes the tab's measured length.
          Me.Tab.Text = Me.TabLabel : Me.Tab.Invalidate()
          If Home IsNot Nothing Then Home.RelayTabs()
        End If
      End If
    End Set
  End Property
  <ComponentModel.Browsable(False)> _
  <ComponentModel.DesignerSerializationVisibility( _
    ComponentModel.DesignerSerializationVisibility.Hidden)> _
  Public Property TabColor As Color = Color.Empty
  <ComponentModel.Browsable(False)> _
  <ComponentModel.DesignerSerializationVisibility( _
    ComponentModel.DesignerSerializationVisibility.Hidden)> _
  Public Property TabMenu As ContextMenuStrip = Nothing
  <ComponentModel.Browsable(False)> _
  <ComponentModel.DesignerSerializationVisibility( _
    ComponentModel.DesignerSerializationVisibility.Hidden)> _
  Public Property TabMenuWanted As Action(Of ContextMenuStrip) = Nothing
  <ComponentModel.Browsable(False)> _
  <ComponentModel.DesignerSerializationVisibility( _
    ComponentModel.DesignerSerializationVisibility.Hidden)> _
  Public Property TabTipWanted As Func(Of String) = Nothing

  ' Draw to the background; draw to contained items with the container
  <ComponentModel.DefaultValue(False)> _
  Public Property Translucent As Boolean
    Get
      Return _Translucent
    End Get
    Set(ByVal NewState As Boolean)
      Me._Translucent = NewState : Me.Invalidate()
    End Set
  End Property
  ' Tint strength, 0 to 100
  <ComponentModel.DefaultValue(30)> _
  Public Property Opacity As Integer
    Get
      Return _Opacity
    End Get
    Set(ByVal NewOpacity As Integer)
      ' The value is clamped to 0..100, e.g. 150 is stored as 100 and -5 as 0.
      Me._Opacity = Math.Max(0, Math.Min(100, NewOpacity))
      Me.Invalidate()
    End Set
  End Property

  Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
    If Me._Translucent Then
      ' The wallpaper tint replaces the normal background fill entirely.
      WallpaperBackground.Paint(Me, e, Me._Opacity)
    Else : MyBase.OnPaintBackground(e)
    End If
  End Sub
End Class
