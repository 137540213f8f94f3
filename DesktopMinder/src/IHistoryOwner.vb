''' <summary>
''' A document whose changes are kept as a history, for the Undo, Redo and What Has Been
''' Done commands (<see cref="HistoryMenu"/>) and for each step listed (<see cref="Thing_Step"/>).
''' </summary>
Public Interface IHistoryOwner

    ''' <summary>The history, Nothing while there is none.</summary>
    ReadOnly Property History As IHistory

    ''' <summary>The thing the steps are listed under.</summary>
    ReadOnly Property Holder As Thing_Base

    ''' <summary>What the document is called in the commands, such as "Picture".</summary>
    ReadOnly Property Subject As String

    ''' <summary>The changes can be written now (there is a file to write them to).</summary>
    ReadOnly Property OffersWrite As Boolean

    ''' <summary>Writes the changes to the file.</summary>
    Sub WriteNow()

    ''' <summary>Takes back the last step in force; False when nothing was taken back.</summary>
    Function Undo() As Boolean

    ''' <summary>Puts the next undone step in force again; False when nothing was redone.</summary>
    Function Redo() As Boolean

    ''' <summary>Goes to the state with ToCount steps in force; 0 is as it was opened.</summary>
    Sub Rewind(ToCount As Integer)

    ''' <summary>Takes the step at Index out of the history.</summary>
    Sub TakeOut(Index As Integer)

End Interface
