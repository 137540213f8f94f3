''' <summary>A piece of a movie, the Editor it belongs to.</summary>
Public MustInherit Class Thing_OfVideo
  Inherits Thing_Base

  ''' <summary>The editor the piece is in, where every command is asked of.</summary>
  Friend ReadOnly Editor As Document_Video

  Friend Sub New(Editor As Document_Video)
    Me.Editor = Editor
  End Sub

  ''' <summary>The project being edited.</summary>
  Protected ReadOnly Property Project As VideoProject
    Get
      Return Editor.Video
    End Get
  End Property

  ''' <summary>Adds an entry that performs the plan, clickable when the plan is ok,
  ''' else with the reason as the tip.</summary>
  Protected Sub Entry(Into As Menu_List, Caption As String, Plan As VerbPlan)
    ' The tip is shown only when the plan cannot be done.
    Into.Add(Caption, Sub() Editor.Perform(Plan), Plan.Ok, If(Plan.Ok, "", Plan.Why))
  End Sub

  ''' <summary>The layer at the depth.</summary>
  Protected Function LayerOf(Depth As Integer) As Thing_VideoLayer
    ' A new layer item each time, never kept.
    Return New Thing_VideoLayer(Editor, Depth)
  End Function
End Class

''' <summary>One moment of a movie, the picture and the sound set as one.</summary>
Public NotInheritable Class Thing_Moment
  Inherits Thing_OfVideo

  ''' <summary>The moment taken.</summary>
  Public ReadOnly Property MomentId As String

  Friend Sub New(Editor As Document_Video, MomentId As String)
    MyBase.New(Editor)
    Me.MomentId = MomentId
  End Sub

  ''' <summary>The moments a command acts on: all chosen ones when this one is among
  ''' them, else this one alone.</summary>
  Private Function Acts() As List(Of String)
    Dim What As IReadOnlyList(Of String) = Editor.Chosen
    ' With a, b and c chosen, b acts on all three; an unchosen d acts alone.
    Return If(What.Contains(MomentId), What.ToList, New List(Of String) From {MomentId})
  End Function

  ''' <summary>The count of moments when several, else the name of the moment.</summary>
  Public Overrides ReadOnly Property Caption As String
    Get
      Dim Acts = Me.Acts()
      ' Invariant culture, so the count reads the same in every locale.
      If Acts.Count > 1 Then Return Acts.Count.ToString(
        System.Globalization.CultureInfo.InvariantCulture) & " moments"
      Dim Depth As Integer
      Dim Moment As VideoMoment = MomentVerbs.Locate(Project, MomentId, Depth)
      Return If(Moment Is Nothing, "A moment", MomentVerbs.Called(Project, Moment))
    End Get
  End Property

  ''' <summary>The layer the moment is on.</summary>
  Public Overrides ReadOnly Property Within As Thing_Base
    Get
      Dim Depth As Integer
      ' A moment that cannot be found falls back to the editor.
      Return If(MomentVerbs.Locate(Project, MomentId, Depth) Is Nothing, CType(Editor, Thing_Base), LayerOf(Depth))
    End Get
  End Property

  Protected Overrides Sub Declare_Commands(Declared As Menu_Commands)
    MyBase.Declare_Commands(Declared)
    Dim Depth As Integer
    Dim Moment As VideoMoment = MomentVerbs.Locate(Project, MomentId, Depth)
    ' A moment no longer in the project gets no commands past the base ones.
    If Moment Is Nothing Then Return
    Dim Document As Menu_List = Declared.Document_Commands
    ' The split is at the playhead, not where the click was.
    Entry(Document, "Split Here", MomentVerbs.Split(Project, MomentId, Editor.Playhead))
    ' True for the previous moment, False for the next.
    For Each Before In {True, False}
      Document.Add_Unless(If(Before, "Join with Previous", "Join with Next"),
                        Sub() Editor.Join(MomentId, Before), Editor.WhyNotJoin(MomentId, Before))
    Next
    Document.Add_Unless("Pitch Shift...", Sub() Editor.PitchShift(MomentId),
                      Editor.WhyNotPitch(MomentId))
    ' Delete acts on the whole choice; split, join, pitch and linking act on this moment.
    Entry(Document, "Delete", MomentVerbs.Delete(Project, Acts()))
    ' Link and Unlink are offered only when the editor is not working on layers.
    If Not Editor.OnLayers Then
      ' A moment with both picture and sound can be unlinked; one with a single half looks among
      ' the chosen for its partner.
      If Moment.Picture AndAlso Moment.Sound Then
        Entry(Document, "Unlink", MomentVerbs.Unlink(Project, MomentId))
      Else
        Dim Pair As VideoMoment() = MomentVerbs.Pair(Project, Editor.Chosen)
        If Pair IsNot Nothing Then
          Entry(Document, "Link", MomentVerbs.Link(Project, Pair(0).Id, Pair(1).Id))
        Else
          ' The tip asks for the half that is missing: the sound for a picture, the picture for a
          ' sound.
          Entry(Document, "Link", VerbPlan.No("To link them, select this moment and the " &
                                  If(Moment.Picture, "sound", "picture") & " of the same file that goes with it (Ctrl+click)."))
        End If
      End If
    End If
    'When the footage has gone missing, finding it again.
    If Editor.WhyNotFind(MomentId) = "" Then
      ' Find is left out, not greyed, when there is a reason against it.
      Document.Add("Find...", Sub() Editor.FindFootage(MomentId), True, "")
    End If
    Document.Add_Unless("Open Source", Sub() Editor.OpenSource(MomentId),
                        Editor.WhyNotOpenSource(MomentId))
    Document.Add("Show Properties", Sub() Editor.ShowProperties(), True, "")
  End Sub
End Class

''' <summary>The blank space that is a gap, on the layer it lives on.</summary>
Public NotInheritable Class Thing_Gap
  Inherits Thing_OfVideo

  ''' <summary>The blank space taken.</summary>
  Public ReadOnly Property Gap As GapSpan

  Friend Sub New(Editor As Document_Video, Gap As GapSpan)
    MyBase.New(Editor)
    Me.Gap = Gap
  End Sub

  ''' <summary>The length of the blank space, in the time of the project's rate.</summary>
  Public Overrides ReadOnly Property Caption As String
    Get
      ' The length is counted in frames and shown at the project's rate.
      Return "Gap of " & VideoNouns.TimeText(Gap.Frames, Project.Rate)
    End Get
  End Property

  Public Overrides ReadOnly Property Within As Thing_Base
    Get
      Return LayerOf(Gap.Layer)
    End Get
  End Property

  Protected Overrides Sub Declare_Commands(Declared As Menu_Commands)
    MyBase.Declare_Commands(Declared)
    Entry(Declared.Document_Commands, "Close Up", MomentVerbs.CloseUp(Project, Gap))
  End Sub
End Class

''' <summary>The join between two moments on the same layer.</summary>
Public NotInheritable Class Thing_Seam
  Inherits Thing_OfVideo

  ''' <summary>The moment at the left, the earlier one, of the seam.</summary>
  Public ReadOnly Property LeftId As String
  ''' <summary>The moment at the right, the later one, of the seam.</summary>
  Public ReadOnly Property RightId As String
  ''' <summary>The moment the seam is within.</summary>
  Private ReadOnly Under As String

  Friend Sub New(Editor As Document_Video, LeftId As String, RightId As String,
                 Under As String)
    MyBase.New(Editor)
    Me.LeftId = LeftId
    Me.RightId = RightId
    Me.Under = Under
  End Sub

  Public Overrides ReadOnly Property Caption As String
    Get
      Return "Seam"
    End Get
  End Property

  Public Overrides ReadOnly Property Within As Thing_Base
    Get
      ' A seam sits within the moment named as Under, not within a layer.
      Return New Thing_Moment(Editor, Under)
    End Get
  End Property

  Protected Overrides Sub Declare_Commands(Declared As Menu_Commands)
    MyBase.Declare_Commands(Declared)
    Entry(Declared.Document_Commands, "Join", MomentVerbs.Join(Project, LeftId, RightId))
  End Sub
End Class

''' <summary>One layer of the layered show.</summary>
Public NotInheritable Class Thing_VideoLayer
  Inherits Thing_OfVideo

  ''' <summary>The layer taken, 0 the base of it.</summary>
  Public ReadOnly Property Depth As Integer

  Friend Sub New(Editor As Document_Video, Depth As Integer)
    MyBase.New(Editor)
    Me.Depth = Depth
  End Sub

  Public Overrides ReadOnly Property Caption As String
    Get
      Dim Name As String = VideoNouns.LayerName(Depth, Project.Layers.Count)
      ' "Top" becomes "Top layer"; any other name reads "Layer " and the name.
      Return If(Name = "Top" OrElse Name = "Bottom", Name & " layer", "Layer " & Name)
    End Get
  End Property

  Public Overrides ReadOnly Property Within As Thing_Base
    Get
      Return Editor
    End Get
  End Property

  ''' <summary>The layers a move acts on: all chosen ones when this one is among them,
  ''' else this one alone.</summary>
  Private Function Acts() As List(Of String)
    ' A depth outside the layers acts on nothing.
    If Depth < 0 OrElse Depth >= Project.Layers.Count Then Return New List(Of String)
    Dim Id As String = Project.Layers(Depth).Id
    Dim Chosen As IReadOnlyList(Of String) = Editor.ChosenLayers
    Return If(Chosen.Contains(Id), Chosen.ToList, New List(Of String) From {Id})
  End Function

  Protected Overrides Sub Declare_Commands(Declared As Menu_Commands)
    MyBase.Declare_Commands(Declared)
    ' A depth outside the layers gets no move entries.
    If Depth < 0 OrElse Depth >= Project.Layers.Count Then Return
    ' Up is True, Down is False.
    Entry(Declared.Document_Commands, "Move Up", MomentVerbs.LayersMoved(Project, Acts(), True))
    Entry(Declared.Document_Commands, "Move Down", MomentVerbs.LayersMoved(Project, Acts(), False))
  End Sub
End Class
