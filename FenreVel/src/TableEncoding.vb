' Five text encodings for tables: UTF-8 with or without a BOM, UTF-16 in either byte order, and
' Windows-1252.
Option Strict On

Public Enum TableEncoding
    Utf8
    Utf8Bom
    Utf16Le
    Utf16Be
    Windows1252
End Enum
