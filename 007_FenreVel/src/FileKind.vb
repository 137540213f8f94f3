Option Strict On

''' <summary>
''' Unknown is 0, so an unset FileKind reads as Unknown.
''' </summary>
Public Enum FileKind
    Unknown
    Folder
    Application
    PlainText
    RichText
    Markup
    Pictures
    Music
    Videos
    Table
    Mail
    Word
    Contact
    ServerPage
    Torrent
    Spreadsheet
    TablePage
End Enum
