''' <summary>
''' One step of an editor's history (<see cref="Edits(Of T)"/>): it makes a new value
''' from the value before it, or says why it cannot. A step never changes the value it
''' is given, so the history can replay it, undo it and take it out.
''' </summary>
Public Interface IEditStep(Of T)

    ''' <summary>The words the step is named by in the menus, such as "Undo: cropped".</summary>
    ReadOnly Property Summary As String

    ''' <summary>The value after the step, or why the step cannot be applied to Before.</summary>
    Function Apply(Before As T) As EditResult(Of T)

End Interface
