' Three horizontal alignments; Left is the zero default.
Option Strict On
Public Enum SheetAlignment
    Left
    Right
    Center
End Enum
