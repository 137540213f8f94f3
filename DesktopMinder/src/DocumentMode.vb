''' <summary>
''' The ways a document can be shown, one tab each on its view's strip. View is 0, so an unset
''' mode (and the one-element array Document_Base.SupportedModes gives) reads as View. A tab
''' shows the mode's name unless the document words it otherwise (VerbCaption).
''' </summary>
Public Enum DocumentMode
    View
    Edit
    Source
    Play
    Read
    Build
    Notes
    Roll
End Enum
