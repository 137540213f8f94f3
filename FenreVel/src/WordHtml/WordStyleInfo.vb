' Exposes a style's name, tag and class name as read-only properties, which only this assembly can
' set through the constructor.
Namespace WordHtml
Public NotInheritable Class WordStyleInfo
    Public ReadOnly Property Name As String
    Public ReadOnly Property Tag As String
    Public ReadOnly Property ClassName As String
    Friend Sub New(styleName As String, tagName As String, cls As String)
        Me.Name = styleName
        Me.Tag = tagName
        Me.ClassName = cls
    End Sub
End Class
End Namespace
