' Holds the shared parts of the Customize.css editor: the sheet's file name, the patterns that
' read url() values and address schemes, and the small classes that carry a loaded sheet, its
' rules, its declarations and pending edits.
Imports System.IO
Imports System.Text.RegularExpressions

Partial Public NotInheritable Class CustomizeCss

    Public Const SheetName As String = "Customize.css"

    ''' <summary>
    ''' Matches url(...) with double-quoted, single-quoted or bare contents; exactly one of d, s or
    ''' u captures.
    ''' </summary>
    Private Shared ReadOnly UrlToken As New Regex("url\(\s*(?:""(?<d>[^""]*)""|'(?<s>[^']*)'|(?<u>[^)\s'""]+))\s*\)",
                                                  RegexOptions.IgnoreCase)
    ''' <summary>
    ''' True for an address that opens with a scheme such as http: or data:.
    ''' </summary>
    Private Shared ReadOnly HasScheme As New Regex("^[A-Za-z][A-Za-z0-9+.\-]*:")

    Private Sub New()
    End Sub

    Public Enum Look As Integer
        Banner = 0
        Background = 1
    End Enum

    Private NotInheritable Class SheetText
        Public Path As String
        Public Exists As Boolean
        Public Mark() As Byte = Array.Empty(Of Byte)()
        Public NotUtf8 As Boolean = False
        Public Text As String = ""
        Public Newline As String = vbCrLf
        Public Unit As String = "    "
    End Class

    Private NotInheritable Class Rule
        Public Selector As String
        Public Start As Integer
        ''' <summary>
        ''' Start is the selector's first character; Open and Close are the indexes of the rule's
        ''' braces.
        ''' </summary>
        Public Open As Integer
        Public Close As Integer
        Public ReadOnly Declarations As New List(Of Declaration)
    End Class

    Private NotInheritable Class Declaration
        Public Name As String
        Public Start As Integer
        ''' <summary>
        ''' ValueStart and ValueEnd bound the trimmed value, end exclusive; Semicolon stays -1 when
        ''' the declaration has none.
        ''' </summary>
        Public ValueStart As Integer
        Public ValueEnd As Integer
        Public Semicolon As Integer = -1
        Public Important As Boolean
    End Class

    Private NotInheritable Class Change
        Public At As Integer
        Public Length As Integer
        Public Words As String = ""
    End Class

End Class
