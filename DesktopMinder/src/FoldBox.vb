Imports System.ComponentModel
Imports FenreVel

''' <summary>
''' A column of fold-away sections, one under another as wide as the box, scrolling when they are
''' taller than it. Every section takes the box's header height and colour, and a section opened or
''' closed (by the user or by code) raises SectionToggled.
''' </summary>
<DesignerCategory("Code")>
Public Class FoldBox
    Inherits FlowLayoutPanel

    Private ReadOnly Kept As New List(Of FoldSection)
    Private _HeaderHeight As Integer = 24
    Private _HeaderColor As Color = SystemColors.ControlLight

    ''' <summary>A section was opened or closed; the sender is the section.</summary>
    Public Event SectionToggled(sender As Object, e As EventArgs)

    Public Sub New()
        FlowDirection = FlowDirection.TopDown
        WrapContents = False
        AutoScroll = True
        Padding = Padding.Empty
    End Sub

    <DefaultValue(24)>
    Public Property HeaderHeight As Integer
        Get
            Return _HeaderHeight
        End Get
        Set(value As Integer)
            _HeaderHeight = value
            For Each Section As FoldSection In Kept
                Section.HeaderHeight = value
            Next
        End Set
    End Property

    Public Property HeaderColor As Color
        Get
            Return _HeaderColor
        End Get
        Set(value As Color)
            _HeaderColor = value
            For Each Section As FoldSection In Kept
                Section.HeaderColor = value
            Next
        End Set
    End Property

    ''' <summary>The sections, top to bottom.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Sections As IReadOnlyList(Of FoldSection)
        Get
            Return Kept
        End Get
    End Property

    ''' <summary>Adds a section at the bottom, open or closed as asked; its content goes in its Body.</summary>
    Public Function AddSection(Caption As String, Optional Open As Boolean = True) As FoldSection
        Dim Made As New FoldSection(Caption) With {.Name = Caption, .HeaderHeight = _HeaderHeight, .HeaderColor = _HeaderColor,
                                                   .Margin = Padding.Empty, .Width = Wide()}
        Made.Open = Open
        AddHandler Made.OpenChanged, AddressOf Section_OpenChanged
        Kept.Add(Made)
        Controls.Add(Made)
        Return Made
    End Function

    ''' <summary>The first section of this caption, case ignored, or Nothing.</summary>
    Public Function SectionNamed(Caption As String) As FoldSection
        Return Kept.FirstOrDefault(Function(S) String.Equals(S.Caption, Caption, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>Takes every section away.</summary>
    Public Sub ClearSections()
        SuspendLayout()
        For Each Section As FoldSection In Kept
            RemoveHandler Section.OpenChanged, AddressOf Section_OpenChanged
            Controls.Remove(Section)
            Section.Dispose()
        Next
        Kept.Clear()
        ResumeLayout()
    End Sub

    Private Sub Section_OpenChanged(sender As Object, e As EventArgs)
        RaiseEvent SectionToggled(sender, e)
    End Sub

    ' As wide as the room inside the box.
    Private Function Wide() As Integer
        Return Math.Max(40, ClientSize.Width - Padding.Horizontal)
    End Function

    Protected Overrides Sub OnClientSizeChanged(e As EventArgs)
        MyBase.OnClientSizeChanged(e)
        For Each Section As FoldSection In Kept
            Section.Width = Wide()
        Next
    End Sub

End Class
