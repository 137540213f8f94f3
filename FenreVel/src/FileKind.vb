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
    Web
    Script
    ' The names the program's documents claim these kinds by.
    Text = PlainText
    Picture = Pictures
    Audio = Music
    Film = Videos
    Aspx = ServerPage
    Download = Torrent
    Eml = Mail
    ' A folder is no kind of file: the registry asks the folder judges first for it.
    None = Folder
End Enum
