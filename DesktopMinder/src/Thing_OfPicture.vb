''' <summary>A piece of a picture, the Editor it belongs to, plus the chosen Region of
''' it when it has one.  Its commands come out of the Operations that work on it.</summary>
Public MustInherit Class Thing_OfPicture
  Inherits Thing_Base

  ''' <summary>The editor the piece is in.</summary>
  Friend ReadOnly Editor As Document_Image

  Friend Sub New(Editor As Document_Image)
    Me.Editor = Editor
  End Sub

  ''' <summary>The part of the picture chosen.  Only the selection has one.</summary>
  Public Overridable ReadOnly Property Region As Mask
    Get
      Return Nothing
    End Get
  End Property

  ''' <summary>The picture this one acts on, the editor's.</summary>
  Friend ReadOnly Property Picture As Drawing.Bitmap
    Get
      Return Editor.Working
    End Get
  End Property

  Protected Overrides Sub Declare_Commands(Declared As Menu_Commands)
    MyBase.Declare_Commands(Declared)
    ' Selecting operations come before changing ones, each block led by its own separator.
    Dim Candidates = Me.Candidates()
    Operations_Of(Declared.Document_Commands, Candidates.OfType(Of Operation_Select))
    Operations_Of(Declared.Document_Commands, Candidates.OfType(Of Operation_Change))
  End Sub

  ''' <summary>The operations that work on it.</summary>
  Protected Overridable Function Candidates() As List(Of Operation)
    Return Operations.For_(Me)
  End Function

  ''' <summary>Whether the operation changes the shape of the picture.</summary>
  Friend Shared Function ReshapesPicture(Op As Operation) As Boolean
    Dim Change As Operation_Change = TryCast(Op, Operation_Change)
    ' Anything that is not a change never reshapes.
    Return Change IsNot Nothing AndAlso Change.Reshapes
  End Function

  ''' <summary>Adds the operations to the block, those sharing a heading grouped under it.</summary>
  Private Sub Operations_Of(Block As Menu_List, Group As IEnumerable(Of Operation))
    ' The separator goes in even when the group is empty.
    Block.Add_Separator(Nothing)
    Dim Ordered As List(Of Operation) = Group.ToList
    ' Headings that differ only in case share one submenu.
    Dim Seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    For Each Op In Ordered
      If Op.Under = "" Then
        Block.Add(Entry(Op, Op.Caption))
      ElseIf Seen.Add(Op.Under) Then
        Dim Heading As String = Op.Under
        ' Inside a submenu the entry shows Choice, not Caption.
        Block.Add(Heading, Ordered.Where(Function(More) String.Equals(More.Under, Heading,
                                        StringComparison.OrdinalIgnoreCase)) _
                                 .Select(Function(More) Entry(More, More.Choice)) _
                                 .ToList, True, "")
      End If
    Next
  End Sub

  Private Function Entry(Op As Operation, Called As String) As Menu_Item
    ' Fitness is judged once, when the menu is built; the reason is asked only when it does not
    ' fit.
    Dim Fits As Boolean = Op.Fits(Me)
    ' An operation that asks first gets "...", so "Resize" reads "Resize...".
    Return New Menu_Item(Called & If(Op.AsksFirst, "...", ""),
                         Sub() Editor.Perform(Op, Me)) With {.Enabled = Fits, .Tip = If(Fits, "", Op.WhyNot(Me))}
  End Function
End Class

''' <summary>The layer being worked on, or the whole picture when it has no layers.</summary>
Public NotInheritable Class Thing_Layer
  Inherits Thing_OfPicture

  Friend Sub New(Editor As Document_Image)
    MyBase.New(Editor)
  End Sub

  Public Overrides ReadOnly Property Caption As String
    Get
      Return If(Not Editor.IsLayered, "The whole picture", Editor.ActiveLayerName)
    End Get
  End Property

  Public Overrides ReadOnly Property Within As Thing_Base
    Get
      ' A layered picture sits within its whole; an unlayered one within the editor.
      Return If(Editor.IsLayered, CType(Editor.Whole, Thing_Base), CType(Editor, Thing_Base))
    End Get
  End Property

  ''' <summary>The index of the active layer.</summary>
  Public ReadOnly Property Index As Integer
    Get
      Return Editor.ActiveIndex
    End Get
  End Property

  Protected Overrides Function Candidates() As List(Of Operation)
    Dim List = MyBase.Candidates()
    ' On a layered picture, the operations that reshape it are left to the whole picture, which
    ' keeps only those.
    If Editor.IsLayered Then List.RemoveAll(AddressOf ReshapesPicture)
    Return List
  End Function

  ''' <summary>The width, from the picture.</summary>
  Public ReadOnly Property Width As Integer
    Get
      ' With no picture, the size is 0 by 0, and Pointed gives back the layer.
      Return If(Picture Is Nothing, 0, Picture.Width)
    End Get
  End Property

  ''' <summary>The height, from the picture.</summary>
  Public ReadOnly Property Height As Integer
    Get
      Return If(Picture Is Nothing, 0, Picture.Height)
    End Get
  End Property

  ''' <summary>The pixels of the picture.</summary>
  Public Function Values() As Integer()
    Return Editor.Values()
  End Function

  ''' <summary>The part of the picture at the point: the selection when it covers the
  ''' point, else the pixel there.</summary>
  Public Function Pointed(At As Drawing.Point) As Thing_OfPicture
    If Picture Is Nothing Then Return Me
    Dim Chosen As Mask = Editor.Chosen
    ' The selection wins over the pixel, but only a mask that fits the picture counts.
    If Chosen IsNot Nothing AndAlso Chosen.Fits(Picture) AndAlso Chosen.Contains(At) _
       Then Return New Thing_Selection(Editor, Chosen)
    ' Points off the picture give back the layer.
    If At.X < 0 OrElse At.Y < 0 OrElse At.X >= Width OrElse At.Y >= Height _
       Then Return Me
    ' The pixels run row by row: (3, 2) in a picture 10 wide is 2 * 10 + 3 = 23.
    Return New Thing_Color(Editor, At, Values()(At.Y * Width + At.X))
  End Function
End Class

''' <summary>The whole of a layered picture, chosen entire.</summary>
Public NotInheritable Class Thing_Picture
  Inherits Thing_OfPicture

  Friend Sub New(Editor As Document_Image)
    MyBase.New(Editor)
  End Sub

  Public Overrides ReadOnly Property Caption As String
    Get
      Return "The whole picture"
    End Get
  End Property

  Public Overrides ReadOnly Property Within As Thing_Base
    Get
      Return Editor
    End Get
  End Property

  ''' <summary>The workings of the layer that change the shape of the picture.</summary>
  Protected Overrides Function Candidates() As List(Of Operation)
    ' Taken from the active layer's operations, keeping only those that reshape the picture.
    Dim List As List(Of Operation) = Operations.For_(Editor.Layer)
    List.RemoveAll(Function(Op) Not ReshapesPicture(Op))
    Return List
  End Function
End Class

''' <summary>A single pixel of the picture, its place and its color value.</summary>
Public NotInheritable Class Thing_Color
  Inherits Thing_OfPicture

  ''' <summary>The place where it is.</summary>
  Public ReadOnly Property At As Drawing.Point

  ''' <summary>The color value at the place.</summary>
  Public ReadOnly Property Value As Integer

  Friend Sub New(Editor As Document_Image, At As Drawing.Point, Value As Integer)
    MyBase.New(Editor)
    Me.At = At
    Me.Value = Value
  End Sub

  ''' <summary>The name of the color.</summary>
  Public Overrides ReadOnly Property Caption As String
    Get
      Return "This " & Pixels.Named(Value)
    End Get
  End Property

  Public Overrides ReadOnly Property Within As Thing_Base
    Get
      Return Editor.Layer
    End Get
  End Property

  ''' <summary>The color of the value.</summary>
  Public ReadOnly Property Color As Drawing.Color
    Get
      ' The value is read as ARGB, the alpha in the highest byte.
      Return Drawing.Color.FromArgb(Value)
    End Get
  End Property
End Class

''' <summary>The part of the picture that is chosen.</summary>
Public NotInheritable Class Thing_Selection
  Inherits Thing_OfPicture

  ''' <summary>The part chosen.</summary>
  Private ReadOnly Chosen As Mask

  Friend Sub New(Editor As Document_Image, Chosen As Mask)
    MyBase.New(Editor)
    Me.Chosen = Chosen
  End Sub

  Public Overrides ReadOnly Property Caption As String
    Get
      Return "The selection"
    End Get
  End Property

  Public Overrides ReadOnly Property Within As Thing_Base
    Get
      Return Editor.Layer
    End Get
  End Property

  Public Overrides ReadOnly Property Region As Mask
    Get
      Return Chosen
    End Get
  End Property

  Protected Overrides Sub Declare_Commands(Declared As Menu_Commands)
    MyBase.Declare_Commands(Declared)
    ' Copy is always clickable, since a selection always has its mask.
    Declared.Clipboard_Commands.Add("Copy", Sub() Editor.Copied(Chosen), True, "")
  End Sub
End Class
