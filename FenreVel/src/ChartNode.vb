' Holds the data for one node in a tree: caption, tip text, image, an arbitrary tag, two flags,
' and links to its parent and its children. Callers outside the assembly can set the content and
' flags, but can only read Parent, IsOpen and IsSelected, whose setters are Friend.
Option Explicit On
Option Strict On
Imports System
Imports System.Drawing
Imports System.Windows.Forms

Public Class ChartNode

    Private _Caption As String = ""
    Private _Tip As String = ""
    Private _Picture As Image
    Private _Tag As Object
    Private _Dim As Boolean
    Private _Muted As Boolean
    Private _HasChildren As Boolean
    Private _Children As List(Of ChartNode)

    Public Property Caption As String
        Get
            Return _Caption
        End Get
        Set(value As String)
            ' Nothing is stored as "", so Caption never returns Nothing and ToString always yields
            ' a string.
            _Caption = If(value, "")
        End Set
    End Property

    Public Property Tip As String
        Get
            Return _Tip
        End Get
        Set(value As String)
            ' Same rule as Caption: Nothing becomes "".
            _Tip = If(value, "")
        End Set
    End Property

    Public Property Picture As Image
        Get
            Return _Picture
        End Get
        Set(value As Image)
            _Picture = value
        End Set
    End Property

    Public Property Tag As Object
        Get
            Return _Tag
        End Get
        Set(value As Object)
            _Tag = value
        End Set
    End Property

    ''' <summary>
    ''' The brackets are needed because Dim is a Visual Basic keyword.
    ''' </summary>
    Public Property [Dim] As Boolean
        Get
            Return _Dim
        End Get
        Set(value As Boolean)
            _Dim = value
        End Set
    End Property

    Public Property Muted As Boolean
        Get
            Return _Muted
        End Get
        Set(value As Boolean)
            _Muted = value
        End Set
    End Property

    Public Property HasChildren As Boolean
        Get
            Return _HasChildren
        End Get
        Set(value As Boolean)
            ' Stored apart from Children and never derived from it, so setting one does not update
            ' the other.
            _HasChildren = value
        End Set
    End Property

    Public Property Children As List(Of ChartNode)
        Get
            Return _Children
        End Get
        Set(value As List(Of ChartNode))
            ' This is Nothing until it is assigned, since no constructor creates a list. Assigning
            ' a list does not set Parent on the nodes in it.
            _Children = value
        End Set
    End Property
    Private _Parent As ChartNode
    Public Property Parent As ChartNode
        Get
            Return _Parent
        End Get
        Friend Set(value As ChartNode)
            _Parent = value
        End Set
    End Property
    Private _IsOpen As Boolean
    Public Property IsOpen As Boolean
        Get
            Return _IsOpen
        End Get
        Friend Set(value As Boolean)
            _IsOpen = value
        End Set
    End Property
    Private _IsSelected As Boolean
    Public Property IsSelected As Boolean
        Get
            Return _IsSelected
        End Get
        Friend Set(value As Boolean)
            _IsSelected = value
        End Set
    End Property
    Public Sub New()
    End Sub

    Public Sub New(Caption As String)
        Me.Caption = Caption
    End Sub

    Public Sub New(Caption As String, Picture As Image)
        Me.Caption = Caption
        Me.Picture = Picture
    End Sub


    ''' <summary>
    ''' Controls that show items through ToString will display the caption, which is "" rather than
    ''' Nothing when unset.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return _Caption
    End Function

End Class
