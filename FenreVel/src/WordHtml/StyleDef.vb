' Carries one style's id, name, kind (defaulting to "paragraph"), base style, two flags, XML
' element and level.
Imports System.Xml.Linq

Namespace WordHtml
Friend NotInheritable Class StyleDef
    Public Id As String = ""
    Public Name As String = ""
    Public Kind As String = "paragraph"
    Public BasedOn As String = ""
    Public IsDefault As Boolean
    Public QuickFormat As Boolean
    Public Element As XElement
    Public Level As Integer
End Class
End Namespace
