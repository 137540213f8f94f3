Imports System.Windows.Forms.Layout

''' <summary>The one menu item. It knows what it is called, whether it is ticked, its tip text, its shortcut text, and — for an item that opens a menu — the items under it. It does not know how it is shown; that is the renderers'.</summary>
Public Class Menu_Item
  ' A heading, a rule and a note are Items too, so that a menu can be held, built and run as one thing — they are not windows Controls.
  Private Enum Kinds
    Entry
    Rule
    Heading
    Note
  End Enum

  Private ReadOnly _Kind As Kinds

  ''' <summary>What the item is called.</summary>
  Public Property Caption As String
    Get
      Return _Caption
    End Get
    Set(Value As String)
      ' Changed is raised only on a real change. Setting the same caption again is silent.
      If _Caption = Value Then Return
      _Caption = Value
      RaiseEvent Changed(Me, EventArgs.Empty)
    End Set
  End Property
  Private _Caption As String

  ''' <summary>What choosing this entry does. A menu that knows each row's selection uses Does_With instead — see For_Selection.</summary>
  Public Property Action As Action
    Get
      Return _Action
    End Get
    Set(Value As Action)
      _Action = Value
    End Set
  End Property
  Private _Action As Action

  ''' <summary>The items under this one, if it opens a menu.</summary>
  Public ReadOnly Property Submenus As New Menu_List
  Public ReadOnly Property Has_Submenus As Boolean
    Get
      ' Nothing and bar lines do not count. A list of only bar lines gives False.
      Return Submenus.Any(Function(One) One IsNot Nothing AndAlso Not One.Is_Separator)
    End Get
  End Property

  ''' <summary>Whether it can be chosen. A note never can.</summary>
  Public Property Enabled As Boolean
    Get
      Return _Enabled
    End Get
    Set(Value As Boolean)
      If _Enabled = Value Then Return
      _Enabled = Value
      RaiseEvent Changed(Me, EventArgs.Empty)
    End Set
  End Property
  Private _Enabled As Boolean = True

  ''' <summary>Tick, partly ticked, or neither. Checked counts partly ticked as ticked.</summary>
  Public Property Check_State As CheckState
    Get
      Return _Check
    End Get
    Set(Value As CheckState)
      If _Check = Value Then Return
      _Check = Value
      RaiseEvent Changed(Me, EventArgs.Empty)
    End Set
  End Property
  Public Property Checked As Boolean
    Get
      Return _Check <> CheckState.Unchecked
    End Get
    Set(Value As Boolean)
      ' Setting True turns a partly ticked state into a full tick and raises Changed.
      Check_State = If(Value, CheckState.Checked, CheckState.Unchecked)
    End Set
  End Property
  Private _Check As CheckState = CheckState.Unchecked

  ''' <summary>Tip text. A note's is its why-not.</summary>
  Public Property Tip As String
    Get
      Return _Tip
    End Get
    Set(Value As String)
      ' Nothing is stored as "", so Tip never returns Nothing.
      Value = If(Value, "")
      If _Tip = Value Then Return
      _Tip = Value
      RaiseEvent Changed(Me, EventArgs.Empty)
    End Set
  End Property
  Private _Tip As String = ""

  ''' <summary>The shortcut, as text to show.</summary>
  Public Property Shortcut_Text As String
    Get
      Return _Shortcut
    End Get
    Set(Value As String)
      Value = If(Value, "")
      If _Shortcut = Value Then Return
      _Shortcut = Value
      RaiseEvent Changed(Me, EventArgs.Empty)
    End Set
  End Property
  Private _Shortcut As String = ""

  ''' <summary>The picture. A function, because a menu item often shows the state of something that changes; this one returns the current picture.</summary>
  Public Property Image As Func(Of Image)

  ''' <summary>Whether this is the default entry. An entry that opens a menu cannot be one.</summary>
  Public Property Is_Default As Boolean = False

  ''' <summary>What choosing this entry does with the selection. For_Selection turns it into the Action of the item it makes.</summary>
  Public Property Does_With As Action(Of Menu_Selection)

  ''' <summary>Whether this entry is offered for a given selection at all. Where it is not, For_Selection leaves it out.</summary>
  Public Property Offered As Func(Of Menu_Selection, Boolean)

  ''' <summary>Sharpens the item made for a selection — caption, tip, enabled, check state and the like.</summary>
  Public Property Refresh As Action(Of Menu_Selection, Menu_Item)

  ''' <summary>Works out, per selection, more items under this entry, after those made from Submenus.</summary>
  Public Property Make_Submenus As Func(Of Menu_Selection, IEnumerable(Of Menu_Item))

  ''' <summary>The item to show for a given selection, or Nothing where this entry is not offered or would open an empty menu.</summary>
  Public Function For_Selection(Selection As Menu_Selection) As Menu_Item
    ' Without Offered, the entry is offered for every selection.
    If Offered Is Nothing = False Then
      Dim Off = False
      Try : Off = Offered(Selection)
      Catch Ex As Exception : Menu_Basic.Say("Whether '" & Caption & "' is offered could not be worked out: " & Ex.Message) : End Try
      ' When Offered throws, Off stays False and the entry is left out.
      If Off = False Then Return Nothing
    End If
    ' A fresh bar line is returned, but only after its own Offered has been asked.
    If Is_Separator = True Then Return [Separator]()
    Dim One As Menu_Item
    If Is_Heading = True Then
      One = Heading(Caption)
    ElseIf Is_Note = True Then
      One = Note(Caption, Tip)
    Else
      ' Looking_Like also carries over the static Action. Where Does_With is set, it replaces that
      ' Action.
      One = Looking_Like(Caption)
      If Does_With Is Nothing = False Then
        ' Does_With is copied to a local so the made item keeps the delegate of this moment;
        ' setting Does_With on this entry later does not change items already made.
        Dim Does = Does_With
        One.Action = Sub() Does(Selection)
      End If
      ' Whether the entry was declared as a menu is taken before filtering. A menu whose contents
      ' all drop out is then left out below, while a plain command with no submenus is kept.
      Dim Once_Was = Make_Submenus IsNot Nothing OrElse Submenus.Count > 0
      For Each Under In Submenus
        If Under Is Nothing Then Continue For
        Dim N = Under.For_Selection(Selection)
        If N IsNot Nothing Then One.Submenus.Add(N)
      Next
      If Make_Submenus IsNot Nothing Then
        Try
          ' A Nothing result counts as no items. If the function throws partway, the items added
          ' before the throw stay in the menu.
          For Each Under In If(Make_Submenus(Selection), Enumerable.Empty(Of Menu_Item))
            If Under Is Nothing Then Continue For
            ' Made items are added as they come. They do not pass through For_Selection, so their
            ' own Offered and Refresh are not applied.
            One.Submenus.Add(Under)
          Next
        Catch Ex As Exception
          Menu_Basic.Say("What is under '" & Caption & "' could not be made: " & Ex.Message)
        End Try
      End If
      ' A menu being offered needs a command under it. If sharpening the contents has left it with no submenus, there is nothing to offer.
      If Once_Was = True AndAlso One.Has_Submenus = False Then Return Nothing
    End If
    ' Refresh runs after the empty-menu check, so it cannot bring back a menu that was dropped. It
    ' also runs for headings and notes.
    If Refresh Is Nothing = False Then
      Try : Refresh.Invoke(Selection, One)
      Catch Ex As Exception : Menu_Basic.Say("How '" & Caption & "' looks for this selection could not be worked out: " & Ex.Message) : End Try
    End If
    Return One
  End Function

  ''' <summary>The first thing wrong with this entry or those under it, counting Does_With and Make_Submenus, or "".</summary>
  Public Function Declared_Problem() As String
    Return Declared_Problem(0)
  End Function

  Friend Function Declared_Problem(Depth As Integer) As String
    ' The Submenus list may hold this item itself, so the depth limit also ends a menu that opens
    ' itself.
    If Depth > 12 Then Return "'" & Caption & "' is nested more than 12 levels deep, or opens itself."
    If Is_Separator = True Then Return ""
    If String.IsNullOrWhiteSpace(Caption) = True Then Return "An entry has no caption."
    If Is_Heading = True OrElse Is_Note = True Then Return ""
    ' Unlike Own_Problem, this counts Does_With and Make_Submenus. An entry from Add_With or
    ' Add_Made therefore passes here but fails Validate until For_Selection has turned it into a
    ' made item.
    Dim Its_Action = Action IsNot Nothing OrElse Does_With IsNot Nothing
    ' Has_Submenus ignores bar lines and Nothing, so a submenu holding only bar lines counts as no
    ' menu at all.
    Dim Is_A_Menu = Has_Submenus = True OrElse Make_Submenus IsNot Nothing
    If Its_Action = True AndAlso Is_A_Menu = True Then Return "'" & Caption & "' has both an action and submenus; it may have only one."
    If Its_Action = False AndAlso Is_A_Menu = False Then Return "'" & Caption & "' has neither an action nor submenus; it needs one."
    If Is_Default = True AndAlso Is_A_Menu = True Then Return "'" & Caption & "' opens a menu, so it cannot be the entry a double-click does."
    For Each Under In Submenus
      If Under Is Nothing Then Continue For
      Dim P = Under.Declared_Problem(Depth + 1)
      If P <> "" Then Return P
    Next
    Return ""
  End Function

  Public Sub New(Caption As String, Optional Does As Action = Nothing)
    _Caption = Caption
    Action = Does
  End Sub
  Public Sub New(Caption As String, Submenus As IEnumerable(Of Menu_Item))
    _Caption = Caption
    If Submenus Is Nothing = False Then Me.Submenus.AddRange(Submenus)
  End Sub

  Private Sub New(Kind As Kinds, Caption As String)
    _Kind = Kind : _Caption = Caption
    ' A note starts disabled.
    If Kind = Kinds.Note Then _Enabled = False
  End Sub

  ''' <summary>A bar line, captioned "-".</summary>
  Public Shared Function [Separator]() As Menu_Item
    Return New Menu_Item(Kinds.Rule, "-")
  End Function

  ''' <summary>A section heading.</summary>
  Public Shared Function Heading(Caption As String) As Menu_Item
    Return New Menu_Item(Kinds.Heading, Caption)
  End Function

  ''' <summary>A note: greyed, and never chosen, with a tip that says why.</summary>
  Public Shared Function Note(Caption As String, Optional Why As String = "") As Menu_Item
    ' The field is set directly because no one can be listening to Changed yet.
    Return New Menu_Item(Kinds.Note, Caption) With {._Tip = If(Why, "")}
  End Function

  Public ReadOnly Property Is_Separator As Boolean
    Get
      Return _Kind = Kinds.Rule
    End Get
  End Property
  Public ReadOnly Property Is_Heading As Boolean
    Get
      Return _Kind = Kinds.Heading
    End Get
  End Property
  Public ReadOnly Property Is_Note As Boolean
    Get
      Return _Kind = Kinds.Note
    End Get
  End Property

  Public Event Changed As EventHandler

  ''' <summary>The first thing wrong with this one or anything already built under it, or "".</summary>
  Public Function Problem() As String
    Return Problem(0)
  End Function

  Friend Function Problem(Depth As Integer) As String
    If Depth > 12 Then Return "'" & Caption & "' is nested more than 12 levels deep, or opens itself."
    Dim Own = Own_Problem()
    If Own <> "" Then Return Own
    For Each Under In Submenus
      If Under Is Nothing Then Continue For
      Dim P = Under.Problem(Depth + 1)
      If P <> "" Then Return P
    Next
    Return ""
  End Function

  ''' <summary>What is wrong with this one alone. "" when nothing is.</summary>
  Friend Function Own_Problem() As String
    If Is_Separator Then Return ""
    If String.IsNullOrWhiteSpace(Caption) Then Return "An entry has no caption."
    If Is_Heading OrElse Is_Note Then Return ""
    If Action IsNot Nothing AndAlso Has_Submenus Then Return "'" & Caption & "' has both an action and submenus; it may have only one."
    If Action Is Nothing AndAlso Has_Submenus = False Then Return "'" & Caption & "' has neither an action nor submenus; it needs one."
    If Is_Default AndAlso Has_Submenus Then Return "'" & Caption & "' opens a menu, so it cannot be the entry a double-click does."
    Return ""
  End Function

  ''' <summary>Throws when Problem finds something wrong.</summary>
  Public Sub Validate()
    Dim Why = Problem() : If Why <> "" Then Throw New InvalidOperationException(Why)
  End Sub

  ''' <summary>The ToolStripItem for this one, made anew each time.</summary>
  Public Function To_ToolStrip() As ToolStripItem
    ' The whole tree is checked first, so an invalid item is never rendered.
    Validate()
    Return Menu_Render.One(Me)
  End Function

  Friend Function Looking_Like(Caption As String) As Menu_Item
    ' The look is copied straight into the fields, so no Changed is raised. Submenus, Offered,
    ' Refresh, Does_With, Make_Submenus and the kind are not copied, so the result is always a
    ' plain entry with no submenus.
    Return New Menu_Item(Caption, Action) With {._Enabled = _Enabled, ._Check = _Check, ._Tip = _Tip, ._Shortcut = _Shortcut, .Image = Image, .Is_Default = Is_Default}
  End Function

  Public Overrides Function ToString() As String
    Return If(Is_Separator = False, Caption & If(Has_Submenus = True, " >", ""), "-")
  End Function

End Class

''' <summary>A list of Menu_Items, with helpers for adding to one.</summary>
Public Class Menu_List : Inherits List(Of Menu_Item)

  ''' <summary>Adds an entry that runs Does when chosen.</summary>
  Public Overloads Function Add(Caption As String, Does As Action, Optional Enabled As Boolean = True, Optional Tip As String = "") As Menu_Item
    Dim One As New Menu_Item(Caption, Does) With {.Enabled = Enabled, .Tip = Tip}
    Add(One)
    Return One
  End Function

  ''' <summary>Adds an entry that does its thing with the selection.</summary>
  Public Function Add_With(Caption As String, Does As Action(Of Menu_Selection), Optional Offered As Func(Of Menu_Selection, Boolean) = Nothing) As Menu_Item
    ' The cast picks the Action overload of New; a bare Nothing would fit the submenu overload
    ' just as well.
    Dim One As New Menu_Item(Caption, CType(Nothing, Action)) With {.Does_With = Does, .Offered = Offered}
    Add(One)
    Return One
  End Function

  ''' <summary>Adds an entry whose items under it are made from the selection.</summary>
  Public Function Add_Made(Caption As String, Make As Func(Of Menu_Selection, IEnumerable(Of Menu_Item)), Optional Offered As Func(Of Menu_Selection, Boolean) = Nothing) As Menu_Item
    Dim One As New Menu_Item(Caption, CType(Nothing, Action)) With {.Make_Submenus = Make, .Offered = Offered}
    Add(One)
    Return One
  End Function

  ''' <summary>Adds an entry, disabled with Why_Not as its tip when Why_Not is given.</summary>
  Public Function Add_Unless(Caption As String, Does As Action, Why_Not As String) As Menu_Item
    ' Only a Nothing or empty Why_Not leaves the entry enabled. Whitespace alone still disables
    ' it.
    Return Add(Caption, Does, String.IsNullOrEmpty(Why_Not), If(Why_Not, ""))
  End Function

  ''' <summary>Adds a submenu of the given items. When none of them is more than a bar line it adds nothing and returns Nothing.</summary>
  Public Overloads Function Add(Caption As String, Submenus As IEnumerable(Of Menu_Item), Optional Enabled As Boolean = True, Optional Tip As String = "") As Menu_Item
    Dim Items = If(Submenus, Enumerable.Empty(Of Menu_Item)).Where(Function(One) One IsNot Nothing).ToList
    ' Callers must allow for Nothing here. A list holding only bar lines, or nothing, adds no
    ' entry.
    If Items.Any(Function(One) One.Is_Separator = False) = False Then Return Nothing
    Dim Made As New Menu_Item(Caption, Items) With {.Enabled = Enabled, .Tip = Tip}
    Add(Made)
    Return Made
  End Function

  ''' <summary>Puts Entry before the entry with "Before" as its caption — or at the end, when there is no such entry.</summary>
  Public Function Insert_Before(Before As String, Entry As Menu_Item) As Menu_Item
    ' The match is ordinal and so case-sensitive. Bar lines are skipped, since every one is
    ' captioned "-".
    Dim Place = FindIndex(Function(One) One IsNot Nothing AndAlso One.Is_Separator = False AndAlso String.Equals(One.Caption, Before, StringComparison.Ordinal) = True)
    If Place < 0 Then
      Add(Entry)
    Else
      Insert(Place, Entry)
    End If
    Return Entry
  End Function

  ''' <summary>Adds a bar line.</summary>
  Public Sub Add_Separator(Optional Offered As Func(Of Menu_Selection, Boolean) = Nothing)
    Dim One = Menu_Item.Separator() : One.Offered = Offered
    Add(One)
  End Sub

  ''' <summary>Adds a greyed note whose tip says why.</summary>
  Public Function Add_Note(Caption As String, Optional Why As String = "") As Menu_Item
    Dim One = Menu_Item.Note(Caption, Why)
    Add(One)
    Return One
  End Function

  ''' <summary>The first entry with this caption — Nothing where there is none.</summary>
  Public Function Named(Caption As String) As Menu_Item
    Return FirstOrDefault(Function(One) One IsNot Nothing AndAlso One.Is_Separator = False AndAlso String.Equals(One.Caption, Caption, StringComparison.Ordinal) = True)
  End Function

  ''' <summary>The submenu named by Caption — made and added if there is none.</summary>
  Public Function Submenu(Caption As String) As Menu_Item
    Dim Existing = Named(Caption)
    If Existing Is Nothing = False Then
      ' An existing heading or note with this caption throws as well.
      If Existing.Action IsNot Nothing OrElse Existing.Is_Heading OrElse Existing.Is_Note Then Throw New InvalidOperationException("'" & Caption & "' is already a command, so it cannot also be a menu.")
      Return Existing
    End If
    ' This entry has neither an action nor submenus, so Validate rejects it until something is
    ' added under it.
    Dim Under As New Menu_Item(Caption) : Add(Under)
    Return Under
  End Function

  ''' <summary>The ToolStripItems for the entries, every item validated first.</summary>
  Public Function To_ToolStrip() As List(Of ToolStripItem)
    ' Every entry is checked before any is rendered, so one bad entry means no items are returned
    ' at all.
    For Each One In Me : If One Is Nothing = False Then One.Validate()
    Next
    Return Menu_Render.Items(Me)
  End Function

End Class

''' <summary>A context menu built from Menu_Items.</summary>
Public Class Menu_Context : Inherits Menu_Basic
  Public Sub New()
    MyBase.New
  End Sub

  ''' <summary>A new context menu, filled with its items.</summary>
  Public Function Build() As ContextMenuStrip
    Dim M As New ContextMenuStrip With {.ShowItemToolTips = True}
    Try
      Populate(M.Items)
      Return M
    Catch
      ' The strip is disposed when filling fails, so a half-built menu is not left behind.
      M.Dispose()
      Throw
    End Try
  End Function

  ''' <summary>Fills the given context menu anew. Returns whether it has items.</summary>
  Public Function Fill(Strip As ContextMenuStrip) As Boolean
    If Strip Is Nothing Then Return False
    ' The new items are made before the strip is touched. A failure while making them leaves the
    ' strip's current items in place.
    Dim Feed = Menu_Render.Items(As_Items(True))
    Menu_Render.Emptied(Strip.Items)
    Strip.ShowItemToolTips = True
    Strip.Items.AddRange(Feed.ToArray)
    Return Strip.Items.Count > 0
  End Function

  Public Overrides ReadOnly Property Is_Bar As Boolean
    Get
      Return False
    End Get
  End Property

End Class
