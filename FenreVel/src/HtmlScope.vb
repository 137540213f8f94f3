' Three scope choices: Paragraph, Style or Ask; Paragraph is the zero default.
Option Strict On

Public Enum HtmlScope
    Paragraph
    Style
    Ask
End Enum
