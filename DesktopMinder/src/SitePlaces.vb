''' <summary>
''' The places of a page that a site search looks in (<see cref='SiteQuestion.Places'/>);
''' several can be asked for at once.
''' </summary>
<Flags>
Public Enum SitePlaces
    ''' <summary>Nowhere.</summary>
    None = 0
    ''' <summary>The text a reader sees, with the page's title.</summary>
    Text = 1
    ''' <summary>The comments of the page and its code.</summary>
    Comments = 2
    ''' <summary>The tags and code of the page.</summary>
    Code = 4
End Enum
