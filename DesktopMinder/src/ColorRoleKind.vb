''' <summary>
''' How a colour of Colors.css (<see cref="ColorRole"/>) is held, found from its value by
''' SiteColors.KindOf.
''' </summary>
Public Enum ColorRoleKind
    ''' <summary>A colour of the scheme: a slot and a shade, which follows the scheme.</summary>
    Managed
    ''' <summary>A colour kept as it is, whatever the scheme.</summary>
    Pinned
    ''' <summary>A gray, near enough to no colour at all; kept as it is too.</summary>
    Neutral
    ''' <summary>A colour written out.</summary>
    Solid
    ''' <summary>A value that is not read as a colour.</summary>
    Other
End Enum
