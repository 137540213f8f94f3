''' <summary>Marks an <see cref="Operation"/> as worth offering for a kind
''' of thing, and where among the others it should appear.</summary>
<AttributeUsage(AttributeTargets.Class, AllowMultiple:=True, Inherited:=False)>
Public NotInheritable Class AppliesAttribute : Inherits Attribute

  ''' <summary>The kind of thing the operation applies to.</summary>
  Public ReadOnly Property Subject As Type
  ''' <summary>Where the operation appears; lower comes first.</summary>
  Public Property Order As Integer = 100

  ''' <summary>
  ''' Subject may be Nothing here, and Operations.Learn skips such a mark. AllowMultiple lets one
  ''' operation claim several kinds.
  ''' </summary>
  Public Sub New(Subject As Type)
    Me.Subject = Subject
  End Sub

End Class
