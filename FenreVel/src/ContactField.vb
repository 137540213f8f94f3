''' <summary>One phone, e-mail or web address of a contact, with the kinds the card gives it (home, work, cell...).</summary>
Public Class ContactField
    ''' <summary>The vCard TYPE words, lower case, without "pref".</summary>
    Public Property Kinds As List(Of String) = New List(Of String)
    Public Property Value As String = ""
    ''' <summary>The card marks this one as the one to use first.</summary>
    Public Property Preferred As Boolean = False

    Public Sub New()
    End Sub

    Public Sub New(NewValue As String, Optional NewKinds As IEnumerable(Of String) = Nothing)
        Value = If(NewValue, "")
        For Each Named In If(NewKinds, Array.Empty(Of String)())
            AddKind(Named)
        Next
    End Sub

    ''' <summary>Adds a kind once, in lower case; "pref" marks the field preferred instead.</summary>
    Public Sub AddKind(Named As String)
        Dim Word As String = If(Named, "").Trim().ToLowerInvariant()
        If Word = "" Then Return
        If Word = "pref" Then
            Preferred = True
        ElseIf Not Kinds.Contains(Word) Then
            Kinds.Add(Word)
        End If
    End Sub

    ''' <summary>The kinds as they are shown beside the value: "home, cell".</summary>
    Public ReadOnly Property Label As String
        Get
            Return String.Join(", ", Kinds)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Value
    End Function
End Class
