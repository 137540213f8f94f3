' Five sources a thing can be known from; Yours is the zero default.
Option Strict On

Public Enum KnownFrom
    Yours
    Book
    Allowed
    Written
    Brand
End Enum
