''' <summary>
''' A history that can show each of its steps as a small picture, beside the step in What
''' Has Been Done.
''' </summary>
Public Interface IHistoryThumbnails

    ''' <summary>A small picture of the value after the step at Index, Nothing when there is none. The caller disposes it.</summary>
    Function Thumbnail(Index As Integer) As Image

End Interface
