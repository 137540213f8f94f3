' Four property value kinds: text, time, number and yes/no.
Option Strict On

Public Enum PropertyKind
    Text
    Time
    Number
    YesNo
End Enum
