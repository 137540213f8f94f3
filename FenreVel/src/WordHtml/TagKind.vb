' Four tag value kinds: text, number, date and yes/no.
Option Strict On

Namespace WordHtml
Public Enum TagKind
    Text
    Number
    [Date]
    YesNo
End Enum
End Namespace
