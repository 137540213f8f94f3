Imports System.Threading.Tasks

''' <summary>
''' What Find reads from a document: its text, the selection, the words to start a
''' search with, and a way to show and to mark what was found. Places are counted in
''' the text that <see cref="TextAsync"/> hands back.
''' </summary>
Public Interface IReadTarget

    ''' <summary>The text that is searched.</summary>
    Function TextAsync() As Task(Of String)

    ''' <summary>Where the selection is in that text.</summary>
    Function SelectionAsync() As Task(Of TextSpan)

    ''' <summary>The words a new search starts with, "" when there are none to offer.</summary>
    Function SeedAsync() As Task(Of String)

    ''' <summary>Brings a match into view and selects it.</summary>
    Function ShowAsync(Span As TextSpan) As Task

    ''' <summary>Paints every match (Highlight All).</summary>
    Function MarkAsync(Spans As IList(Of TextSpan)) As Task

    ''' <summary>Takes the paint of <see cref="MarkAsync"/> off again.</summary>
    Function UnmarkAsync() As Task

End Interface
