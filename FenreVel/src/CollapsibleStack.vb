Option Explicit On
Option Strict On
Option Infer Off

Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

<DesignerCategory("Code")>
<DefaultEvent(NameOf(CollapsibleStack.SectionOpenChanged))>
Public Class CollapsibleStack
    Inherits FlowLayoutPanel

    Public Event SectionOpenChanged(sender As Object, e As SectionEventArgs)

    Private ReadOnly MySections As New List(Of FoldSection)
    Private _SectionWidth As Integer = 560
    Private _ContentInset As Padding = New Padding(10, 8, 10, 10)

    Public Sub New()
        FlowDirection = FlowDirection.TopDown
        ' Without wrapping, sections stay in one column however tall the stack grows.
        WrapContents = False
        AutoSize = True
        ' GrowAndShrink lets the stack shrink again when sections close.
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        Margin = New Padding(0)
        Padding = Padding.Empty
    End Sub

    ''' <summary>Width stamped onto every section</summary>
    <DefaultValue(560)>
    Public Property SectionWidth As Integer
        Get
            Return _SectionWidth
        End Get
        Set(Value As Integer)
            ' Widths under 40 are raised to 40, and existing sections are restamped so all
            ' stay in step.
            _SectionWidth = Math.Max(40, Value)
            For Each S As FoldSection In MySections
                S.Width = _SectionWidth
            Next
        End Set
    End Property

    ''' <summary>Per-section content padding used by <see cref = "Seat" ></see></summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ContentInset As Padding
        Get
            Return _ContentInset
        End Get
        Set(Value As Padding)
            ' Existing bodies are not reseated; the new inset applies on the next Seat call.
            _ContentInset = Value
        End Set
    End Property

    ''' <summary>Live view over the sections</summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Sections As IReadOnlyList(Of FoldSection)
        Get
            Return MySections
        End Get
    End Property

    ' Lookup by Key, Nothing if missing
    Public Function SectionKeyed(Key As String) As FoldSection
        ' Keys compare case-insensitively on the Tag text. AddSection does not reject
        ' duplicates, so the first added wins.
        Return MySections.FirstOrDefault(Function(S) String.Equals(CStr(S.Tag), Key, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Builds, sizes and parents a new section - the one-call way to add part of the stacking
    ''' UI surface, so the build step reads as content instead of plumbing
    ''' </summary>
    Public Function AddSection(Key As String, Caption As String, Optional Open As Boolean = False) As FoldSection
        Dim Fld As New FoldSection(Caption) With {.Name = "sec_" & Key, .Tag = Key, .Margin = Padding.Empty, .Width = _SectionWidth, .AutoHeight = False, .BackColor = BackColor}
        With CType(Fld.Body, Control)
            .Padding = Padding.Empty
            .AccessibleName = Caption
            .AccessibleRole = AccessibleRole.Grouping
            .TabIndex = 2
        End With

        AddHandler Fld.OpenChanged, AddressOf Section_OpenChanged
        MySections.Add(Fld)
        Controls.Add(Fld)
        Fld.SetOpenQuietly(Open)
        Return Fld
    End Function

    ''' <summary>Shifts the controls in the section's body by the content inset
    ''' and fits the body height to them</summary>
    Public Sub Seat(One As FoldSection)
        Dim MinT As Integer
        Dim MaxB As Integer
        Dim Shift As Integer
        If One Is Nothing Then Return

        MinT = Integer.MaxValue
        MaxB = 0
        For Each C As Control In CType(One.Body, Control).Controls
            MinT = Math.Min(MinT, C.Top)
            MaxB = Math.Max(MaxB, C.Bottom)
        Next

        ' An empty body collapses to height zero rather than keeping the insets.
        If MinT = Integer.MaxValue Then
            One.BodyHeight = 0
            Return
        End If

        ' Shift moves the topmost child to the top inset; left gets the inset added. Example:
        ' with inset (10,8,10,10) and children at top 20 and 50, bottom 40 and 70, Shift is
        ' -12 and BodyHeight is 70 - 12 + 10 = 68.
        Shift = _ContentInset.Top - MinT
        For Each C As Control In CType(One.Body, Control).Controls
            C.Location = New Point(C.Left + _ContentInset.Left, C.Top + Shift)
        Next

        One.BodyHeight = MaxB + Shift + _ContentInset.Bottom
    End Sub

    ''' <summary>Open / close every section at once</summary>
    Public Sub SetAllOpenQuietly(Open As Boolean)
        ' Layout is held until every section has changed, then performed once.
        SuspendLayout()
        For Each Fld As FoldSection In MySections
            Fld.SetOpenQuietly(Open)
        Next

        ResumeLayout(True)
    End Sub

    Private Sub Section_OpenChanged(sender As Object, e As EventArgs)
        ' Listeners get the stack as sender; the section travels in the event args.
        RaiseEvent SectionOpenChanged(Me, New SectionEventArgs(DirectCast(sender, FoldSection)))
    End Sub

End Class
