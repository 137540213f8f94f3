Imports FenreVel

''' <summary>
''' The timeline of the video editor: the layers of a <see cref="VideoProject"/> drawn with
''' their moments, one playhead in frames, the chosen moments and layers, and the ghosts of a
''' drag from outside. It never changes the project; every edit is handed to its host as a
''' <see cref="VerbPlan"/> through <see cref="Wanted"/>. The layers view and the older rows
''' are both one.
''' </summary>
Public Interface IVideoSurface

    ''' <summary>The playhead moved to a frame.</summary>
    Event PlayheadMoved(Frame As Long)
    ''' <summary>Play or pause, undo or redo is asked for from a key.</summary>
    Event Asked(Request As VideoSurfaceAsk)
    ''' <summary>The chosen moments or layers changed.</summary>
    Event SelectionChanged()
    ''' <summary>A plan you want carried out; a refused one carries only the reason.</summary>
    Event Wanted(Plan As VerbPlan)
    ''' <summary>The right mouse button was pressed at this spot of the surface.</summary>
    Event MenuAsked(At As Point)
    ''' <summary>A moment's transition edges were dragged from one frame to another; its host
    ''' stretches the moment.</summary>
    Event StretchAsked(MomentId As String, FromFrame As Long, ToFrame As Long)

    ''' <summary>The footage an asset holds, for trims.</summary>
    Property Footage As Func(Of VideoAsset, SourceSpan)
    ''' <summary>The thumbnail of a moment.</summary>
    Property Thumbnails As Func(Of VideoMoment, Image)
    ''' <summary>How an asset stands on disk, by its id.</summary>
    Property Marks As Func(Of String, AssetMark)
    ''' <summary>The shared decoder reading frames.</summary>
    Property Frames As IFrameSource
    ''' <summary>The file of an asset.</summary>
    Property Finder As Func(Of VideoAsset, String)

    ''' <summary>The control that is the surface.</summary>
    ReadOnly Property Area As Control
    ''' <summary>Shows a project; Fit lays the whole of it in view.</summary>
    Sub Show(Video As VideoProject, Optional Fit As Boolean = False)
    ''' <summary>The height that shows this many layers.</summary>
    Function HeightFor(Layers As Integer) As Integer

    ''' <summary>The playhead, in frames; setting it tells nobody.</summary>
    Property Playhead As Long
    ''' <summary>Moves the playhead, within the film, and tells the host.</summary>
    Sub MoveTo(Frame As Long)
    Function Keyed(Key As Keys) As Boolean
    Function Keyed(Verb As KeyVerb) As Boolean

    ''' <summary>The ids of the chosen moments.</summary>
    ReadOnly Property Selected As IReadOnlyList(Of String)
    ''' <summary>The ids of the chosen layers.</summary>
    ReadOnly Property SelectedLayers As IReadOnlyList(Of String)
    Sub Choose(Ids As IEnumerable(Of String))

    ''' <summary>The layer a point falls on, or -1.</summary>
    Function LayerAt(At As Point) As Integer
    ''' <summary>The frame at an x of the surface.</summary>
    Function FrameAtX(X As Integer) As Long
    ''' <summary>What a point touches: a layer, a moment, a seam or a gap.</summary>
    Function PointedAt(At As Point) As VideoSurfaceHit
    ''' <summary>The snap reach at this zoom, in frames, at least one.</summary>
    Function SnapFramesWide() As Long

    ''' <summary>Shows where what is dragged over would fall, and whether it is refused.</summary>
    Sub ShowDrop(Ghosts As IReadOnlyList(Of GhostBlock), Refused As Boolean)
    Sub ClearDrop()
    ReadOnly Property DropShown As IReadOnlyList(Of GhostBlock)
    ReadOnly Property DropIsRefused As Boolean

End Interface
