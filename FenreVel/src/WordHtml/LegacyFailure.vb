' Four failure kinds: None, WordMissing, HasMacros and Other; None is zero.
Option Strict On

Namespace WordHtml
Public Enum LegacyFailure
    None
    WordMissing
    HasMacros
    Other
End Enum
End Namespace
