''' <summary>
''' One style the editor can offer: its caption, the tag and class it
''' stands for, its group, its kind and its tip.
''' </summary>
Friend NotInheritable Class StyleChoice

    Public ReadOnly Caption As String
    Public ReadOnly Tag As String
    Public ReadOnly ClassName As String
    Public ReadOnly Group As String
    Public ReadOnly Kind As StyleKind
    Public ReadOnly Starter As Boolean
    Public ReadOnly Tip As String

    Public Sub New(ByVal NewCaption As String, ByVal NewTag As String,
                   ByVal NewClassName As String, ByVal NewGroup As String,
                   ByVal NewKind As StyleKind, ByVal NewStarter As Boolean,
                   ByVal NewTip As String)
        Caption = NewCaption
        ' NewTag must not be Nothing; it is lowered so Selector and the searches of StyleSet see
        ' one spelling.
        Tag = NewTag.ToLowerInvariant
        ' Nothing becomes "", which reads as no class.
        ClassName = If(NewClassName, "")
        Group = NewGroup
        Kind = NewKind
        Starter = NewStarter
        Tip = NewTip
    End Sub

    '''<summary>
    '''The tag followed by the classes, each after a period.
    '''</summary>
    Public ReadOnly Property Selector As String
        Get
            If ClassName = "" Then Return Tag
            ' Tag "p" with classes "note big" gives "p.note.big".
            Return Tag & "." & ClassName.Replace(" ", ".")
        End Get
    End Property

    '''<summary>
    '''Whether this choice stands for the given tag and class. A choice
    '''without a tag matches any tag with its class.
    '''</summary>
    Public Function Matches(ByVal OtherTag As String,
                            ByVal OtherClass As String) As Boolean

        ' Classes compare by case and by order: "note big" matches neither "big note" nor "Note
        ' big".
        If Not String.Equals(ClassName, (If(OtherClass, "")).Trim,
                             StringComparison.Ordinal) Then Return False
        Return Tag = "" OrElse
            String.Equals(Tag, OtherTag, StringComparison.OrdinalIgnoreCase)

    End Function

    ''' <summary>
    ''' A list that shows the choice shows its Caption.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Caption
    End Function

End Class
