Imports FenreVel

''' <summary>
''' The part of the audio editor that draws the layers of an <see cref="AudioProject"/> and lets
''' you choose on them: the view that scrolls and zooms, the selection, the playhead and the
''' live take. It never changes the project; mix changes, trims, drops, stretches and other
''' steps are asked for through its events, and its host applies them.
''' </summary>
Friend Interface ILayerSurface

    ''' <summary>The selection, the chosen layers or the playhead changed.</summary>
    Event SelectionChanged()
    ''' <summary>The view scrolled, zoomed or changed its height.</summary>
    Event ViewChanged()
    ''' <summary>A layer's mix is to change: What is "volume", "pan", "exclude" or "include".</summary>
    Event MixAsked(Layer As Integer, What As String, Value As Double)
    ''' <summary>A layer's menu is asked for at this client point; InSelection says whether the selection covers it.</summary>
    Event LayerMenuAsked(Layer As Integer, At As Point, InSelection As Boolean)
    ''' <summary>A layer's start or end is to be trimmed from one frame to another.</summary>
    Event TrimAsked(Layer As Integer, AtEnd As Boolean, From As Long, [To] As Long)
    ''' <summary>A step is asked for.</summary>
    Event StepAsked(Step_ As AudioStep)
    ''' <summary>Files were dropped on a layer at a frame.</summary>
    Event FilesDropped(Paths As String(), Layer As Integer, At As Long)
    ''' <summary>A clip's stretch settled: the clip, its start frame and its new length in frames.</summary>
    Event StretchAsked(MomentId As String, Start As Long, Length As Long)
    ''' <summary>Something worth a line in the messages bar.</summary>
    Event Said(Text As String)

    Sub Show_(Project As AudioProject, Peaks As Func(Of AudioSource, PeakSet))
    Sub Locate(PathOf As Func(Of AudioSource, String))
    Sub ShowLive(Take As PeakSet, Frames As Func(Of Long), Optional Layer As Integer = 0, Optional At As Long = -1)
    Sub MovePlayhead(Frame As Long)
    Sub Repaint()

    Function TotalFrames() As Long
    Function FirstFrame() As Long
    Function FramesPerPixel() As Double
    Function VisibleFrames() As Long
    Sub ScrollTo(Frame As Long)
    Sub ZoomTo(NewPerPixel As Double, Anchor_ As Long)
    Sub ZoomFit()
    Sub ZoomSelection()
    Sub EnsureVisible(Frame As Long)
    Function ContentHeight() As Integer
    Function ViewHeight() As Integer
    Function Scrolled() As Integer
    Sub ScrollDown(Pixels As Integer)
    ''' <summary>True when the host's scroll bars move the view; False when the surface has its own.</summary>
    ReadOnly Property UsesScrollBars As Boolean
    Sub EnsureLayerVisible(Layer As Integer)

    ''' <summary>The selected frames; with no range both ends sit at the caret.</summary>
    Function Selection() As (Start As Long, [End] As Long)
    Sub Select_(From_ As Long, To_ As Long)
    Sub SelectAll()
    ''' <summary>The focus leaves the layers: True when there was something to put down.</summary>
    Function LetGo() As Boolean
    Function SelectedLayers() As List(Of Integer)
    Sub SelectLayers(Layers As IEnumerable(Of Integer))
    ''' <summary>The step that takes out the selected clip, or Nothing.</summary>
    Function SelectedClipDeletion() As AudioStep
    ''' <summary>The MomentId of the selected clip, or "".</summary>
    Function SelectedClip() As String

End Interface
