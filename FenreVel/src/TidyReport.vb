''' <summary>
''' Counts from a tidy pass, plus a summary with one sentence for each non-zero count.
''' </summary>
Public Class TidyReport
    Public Property Replaced As Integer = 0
    Public Property Purged As Integer = 0


    Public ReadOnly Property Summary As String
        Get
            Dim Parts As New List(Of String)()
            ' Singular or plural wording follows the count, so 1 gives "1 old newsletter replaced
            ' by newer ones."
            If Replaced > 0 Then Parts.Add(Replaced.ToString() & If(Replaced = 1, " old newsletter", " old newsletters") & " replaced by newer ones.")
            If Purged > 0 Then Parts.Add(Purged.ToString() & " old spam " & If(Purged = 1, "message", "messages") & " deleted.")
            ' Zero counts add nothing, so when both are zero the summary has no text.
            Return String.Join(" ", Parts)
        End Get
    End Property
End Class
