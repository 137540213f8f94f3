''' <summary>
''' What a target adds to say why the <see cref="FindDialog"/> is limited on it, and
''' whether a search may start from the clipboard. A target without it limits nothing.
''' </summary>
Public Interface IFindTargetNotes

    ''' <summary>Why nothing can be replaced while the target is locked, "" for no reason given.</summary>
    ReadOnly Property LockWhy As String

    ''' <summary>Why the matches cannot be painted, "" when they can.</summary>
    ReadOnly Property MarkWhy As String

    ''' <summary>A new search may take its words from the clipboard.</summary>
    Property SeedsFromClipboard As Boolean

    ''' <summary>The search is over: the target puts back what it changed to show matches.</summary>
    Sub Settle()

End Interface
