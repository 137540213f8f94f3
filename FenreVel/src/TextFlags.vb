' Declares the HTML editor's command verbs, the answer to a scope question, and a value structure
' describing the formatting at the caret: style flags, list flags, block, class, cell, inline,
' alignment, font, size, colour, link and flow, plus whether undo and redo are available.
Option Strict On


Public Enum HtmlVerb
    Bold
    Italic
    Emphasis
    Underline
    Strike
    Subscript
    Superscript
    BulletList
    NumberList

    AlignLeft
    AlignCenter
    AlignRight
    Justify
    Indent
    Outdent

    FlowLeft
    FlowRight

    ClearFormatting

    Link
    RemoveLink

    HorizontalRule

    Undo
    Redo

    Cut
    Copy
    SelectAll

    InsertRowAbove
    InsertRowBelow
    InsertColumnLeft
    InsertColumnRight
    DeleteRow
    DeleteColumn
    HeadingRow
    HeadingColumn
    DeleteTable
End Enum

''' <summary>
''' Cancelled is zero, so a default-valued choice reads as cancelled.
''' </summary>
Public Enum HtmlScopeChoice
    Cancelled
    Paragraph
    Style
End Enum

''' <summary>
''' Being a structure, assignment copies every field; in a default value the strings are Nothing,
''' Size is 0 and every flag is False.
''' </summary>
Public Structure HtmlFormat
    Public IsPlain As Boolean
    Public Bold As Boolean
    Public Italic As Boolean
    Public Emphasis As Boolean
    Public Underline As Boolean
    Public Strike As Boolean
    Public Subscript As Boolean
    Public Superscript As Boolean
    Public BulletList As Boolean
    Public NumberList As Boolean
    Public Block As String
    Public ClassName As String
    Public Cell As String
    Public Inline As String
    Public Align As String
    Public Font As String
    Public Size As Single
    Public Color As String
    Public Link As String
    Public Flow As String
    Public Collapsed As Boolean
    Public CanUndo As Boolean
    Public CanRedo As Boolean
End Structure
