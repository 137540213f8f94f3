' Holds the data for one unit: its key, kind, XML element and node list, plus text, class,
' numbering fields, pixel width and height, table row and cell indexes, and node lists gathered
' around it. The Lead, Tail, Before, Strays and Covered lists start empty, while Nodes and Xml
' start as Nothing.
Imports System.Xml.Linq

Namespace WordHtml
Friend NotInheritable Class Unit
    Public Key As String = ""
    Public Kind As UnitKind
    Public Xml As XElement
    Public Nodes As List(Of XNode)
    Public Sig As String = ""
    Public OrigTag As String = ""
    Public Text As String = ""
    Public OrigClass As String = ""
    Public NumId As Integer
    Public Ilvl As Integer
    Public Depth As Integer
    Public ListTag As String = ""
    Public Lead As New List(Of XNode)
    Public Tail As New List(Of XNode)
    Public Before As New List(Of XNode)
    Public Strays As New List(Of XNode)
    Public Src As String = ""
    Public PxW As Integer
    Public PxH As Integer
    Public Skeleton As String = ""
    Public RowIndex As Integer
    Public CellIndex As Integer
    Public Covered As New List(Of XElement)
    Public Id As String = ""
End Class
End Namespace
