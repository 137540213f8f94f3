Option Strict On


Namespace WordHtml
End Namespace
