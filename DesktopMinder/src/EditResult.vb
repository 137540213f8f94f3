''' <summary>
'''   The outcome of applying an edit step: the new value when it succeeded, or the reason it failed.
''' </summary>
Public Structure EditResult(Of T)
   ''' <summary>
   '''   Whether the step succeeded.
   ''' </summary>
   Public ReadOnly Property Succeeded As Boolean
   ''' <summary>
   '''   The new value, only when Succeeded.
   ''' </summary>
   Public ReadOnly Property Value As T
   ''' <summary>
   '''   The reason the step failed, "" when it succeeded.
   ''' </summary>
   Public ReadOnly Property Why As String

   ''' <summary>
   ''' Private, so results come only from Made or Lost. A default EditResult still has Succeeded
   ''' False and Why Nothing.
   ''' </summary>
   Private Sub New(Succeeded As Boolean, Value As T, Why As String)
      _Succeeded = Succeeded
      _Value = Value
      _Why = Why
   End Sub
   Public Shared Function Made(Value As T) As EditResult(Of T)
      Return New EditResult(Of T)(True, Value, "")
   End Function
   Public Shared Function Lost(Why As String) As EditResult(Of T)
      ' Value is T's default, and a Nothing reason becomes "".
      Return New EditResult(Of T)(False, Nothing, If(Why, ""))
   End Function
End Structure
''' <summary>
'''   An edit step whose result was decided in advance.
''' </summary>
Friend NotInheritable Class AgreedStep(Of T) : Implements IEditStep(Of T)
   ''' <summary>
   '''   The value the step results in.
   ''' </summary>
   Private ReadOnly Target As T
   ''' <summary>
   '''   Makes a step that results in the given value.
   ''' </summary>
   Public Sub New(Target As T)
      Me.Target = Target
   End Sub
   ''' <summary>
   '''   Describes the step.
   ''' </summary>
   Public ReadOnly Property Summary As String Implements IEditStep(Of T).Summary
      Get
         Return "Went back to how it was"
      End Get
   End Property
   ''' <summary>
   '''   Always succeeds with the value given when the step was made.
   ''' </summary>
   Public Function Apply(Before As T) As EditResult(Of T) Implements IEditStep(Of T).Apply
      ' Before is ignored: the result is always Target.
      Return EditResult(Of T).Made(Target)
   End Function

End Class
