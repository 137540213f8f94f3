' Three stamp policies: None by default, then ModifiedOnly and WordLike.
Option Strict On

Namespace WordHtml
Public Enum StampPolicy
    None
    ModifiedOnly
    WordLike
End Enum
End Namespace
