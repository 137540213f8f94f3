' Two levels of text support: Plain, the zero default, or Formatted.
Option Strict On

Public Enum TextSupport
    Plain
    Formatted
End Enum
