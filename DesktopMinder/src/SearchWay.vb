''' <summary>
''' Where the search drawer sends a page it is asked to go to
''' (<see cref="SearchRules.Decide"/>).
''' </summary>
Public Enum SearchWay
    ''' <summary>The page stays in the drawer.</summary>
    Stay
    ''' <summary>The page is opened in the View instead.</summary>
    ToView
    ''' <summary>The page is not gone to at all.</summary>
    Drop
End Enum
