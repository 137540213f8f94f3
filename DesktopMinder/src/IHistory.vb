''' <summary>
''' An editor's history as the menus see it, whatever the steps work on: how many steps
''' there are, how many are in force, and what each is called.
''' </summary>
Public Interface IHistory

    ''' <summary>The number of steps, done and undone alike.</summary>
    ReadOnly Property Length As Integer

    ''' <summary>The number of steps in force; the rest are undone.</summary>
    ReadOnly Property Count As Integer

    ''' <summary>A step is in force and can be undone.</summary>
    ReadOnly Property CanUndo As Boolean

    ''' <summary>A step is undone and can be redone.</summary>
    ReadOnly Property CanRedo As Boolean

    ''' <summary>There are changes not yet written.</summary>
    ReadOnly Property IsDirty As Boolean

    ''' <summary>The words the step at Index is named by, "" when there is none.</summary>
    Function SummaryOf(Index As Integer) As String

    ''' <summary>Why the step at Index cannot be taken out, "" when it can.</summary>
    Function WhyNotRemove(Index As Integer) As String

End Interface
