''' <summary>A piece of recorded sound, the Recording it belongs to.</summary>
Public MustInherit Class Thing_OfAudio
  Inherits Thing_Base

  ''' <summary>The recording the sound belongs to.</summary>
  Friend ReadOnly Recording As Document_Audio_Recording

  ''' <summary>
  ''' The recording is held for the life of this item; every entry and caption asks it afresh when
  ''' the menu is built.
  ''' </summary>
  Friend Sub New(Recording As Document_Audio_Recording)
    Me.Recording = Recording
  End Sub

  ''' <summary>An audio command.  It stays unclickable while it has nothing to work
  ''' on, the reason carried as the tip.</summary>
  Protected Function Entry(Caption As String, Verb As String,
                           Optional Layer As Integer = -1,
                           Optional Amount As Double = 0) As Menu_Item
    ' The reason is taken once, when the menu is built, and an empty reason is what makes the
    ' entry clickable.
    Dim Why As String = Recording.WhyNotVerb(Verb, Layer)
    Return New Menu_Item(Caption,
                         Sub() Recording.PerformVerb(Verb, Layer, Amount)) With {
      .Enabled = ((Why = "")), .Tip = Why}
  End Function

  ''' <summary>Files related commands together as a group below them, in the main
  ''' and context menus alike.  It is clickable when one of them is, because that is
  ''' all it does; the tip speaks for one of them only, to say why the rest cannot.
  ''' </summary>
  Protected Shared Function Group(Caption As String, ParamArray Items As Menu_Item()) _
                                  As Menu_Item
    ' An empty group has no clickable item, so it is unclickable with an empty tip.
    Dim Any As Boolean = Items.Any(Function(One) One.Enabled)
    ' When none can be clicked, the first item's reason stands for all.
    Return New Menu_Item(Caption, Items) With {
      .Enabled = ((Any)), .Tip = If(Any OrElse Items.Length = 0, "", Items(0).Tip)}
  End Function
End Class

''' <summary>Sound chosen on a recording.</summary>
Public NotInheritable Class Thing_AudioSelection
  Inherits Thing_OfAudio

  Friend Sub New(Recording As Document_Audio_Recording)
    MyBase.New(Recording)
  End Sub

  Public Overrides ReadOnly Property Caption As String
    Get
      Dim Words As String = Recording.ChosenWords
      ' A selection with no words is captioned "Selection".
      Return If(Words <> "", Words, "Selection")
    End Get
  End Property

  Public Overrides ReadOnly Property Within As Thing_Base
    Get
      ' The layer of the first chosen sound, even when the choice spans several.
      Return New Thing_AudioLayer(Recording, Recording.FirstChosen)
    End Get
  End Property

  Protected Overrides Sub Declare_Commands(Declared As Menu_Commands)
    MyBase.Declare_Commands(Declared)
    'Loudness in whole decibels, louder and quieter paired.
    Dim Volume As Menu_Item = Group("Volume", {+12, +6, +3, -3, -6, -12}.Select(
                               Function(Decibels)
                                 ' Louder and quieter share the verb "Louder", the sign carried by
                                 ' Amount: +6 reads "Louder  +6 dB", -6 reads "Quieter  -6 dB".
                                 Return Entry(
                                 If(Decibels > 0, "Louder  +", "Quieter  ") &
                                 Decibels & " dB", "Louder", Amount:=Decibels)
                               End Function).ToArray)
    ' Volume's clickability and tip were settled from the six steps alone; Normalize, added after,
    ' does not change them.
    Volume.Submenus.Add_Separator(Nothing)
    Volume.Submenus.Add(Entry("Normalize  (loudest sound to full)",
                              "Normalize"))
    Declared.Document_Commands.AddRange({Entry("Cut", "Cut"), Entry("Copy", "Copy"), Entry("Paste", "Paste"), Entry("Delete", "Delete"), Entry("Silence", "Silence"), Group("Fade", Entry("In", "FadeIn"), Entry("Out", "FadeOut")), Volume})
  End Sub
End Class

''' <summary>One layer of a recording.</summary>
Public NotInheritable Class Thing_AudioLayer
  Inherits Thing_OfAudio

  ''' <summary>The number of the layer worn.</summary>
  Public ReadOnly Property Layer As Integer

  Friend Sub New(Recording As Document_Audio_Recording, Layer As Integer)
    MyBase.New(Recording)
    Me.Layer = Layer
  End Sub

  Public Overrides ReadOnly Property Caption As String
    Get
      Return Recording.LayerNamed(Layer)
    End Get
  End Property

  ''' <summary>The recording itself.</summary>
  Public Overrides ReadOnly Property Within As Thing_Base
    Get
      Return Recording
    End Get
  End Property

  Protected Overrides Sub Declare_Commands(Declared As Menu_Commands)
    MyBase.Declare_Commands(Declared)
    Declared.Document_Commands.AddRange(
    { Group("Layer",
            Entry("New", "NewLayer"),
            Entry("Rename...", "RenameLayer", Layer),
            Entry(If(Recording.LayerIs(Layer, "exclude"), "Do Not Exclude", "Exclude"),
                  "ExcludeLayer", Layer),
            Entry(If(Recording.LayerIs(Layer, "include"), "Do Not Include", "Include"),
                  "IncludeLayer", Layer),
            Entry("Delete", "DeleteLayer", Layer)),
      Group("Move",
            Entry("Top", "MoveLayerTop", Layer), Entry("Up", "MoveLayerUp", Layer),
            Entry("Down", "MoveLayerDown", Layer), Entry("Bottom", "MoveLayerBottom", Layer)),
      Group("Clip",
            Entry("Split Here", "Split", Layer), Entry("Join to Previous", "JoinPrevious", Layer),
            Entry("Join to Next", "JoinNext", Layer),
            Entry("Pitch Shift...", "PitchShift", Layer))})
  End Sub
End Class
