' Two formats: Doc97 is zero and Docx is explicitly sixteen.
Option Strict On

Namespace WordHtml
Public Enum WordFormat
    Doc97
    Docx = 16
End Enum
End Namespace
