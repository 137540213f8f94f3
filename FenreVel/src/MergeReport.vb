' The account of a bring-in from another Norbenia file — what one merge actually did,
' counted, so the caller can say it plainly instead of bringing people back to check.
' The library makes no sound and opens no dialog; the caller decides how to speak it.
Public Class MergeReport
    ' Whole people brought in that the library did not have.
    Public Property Added As Integer

    ' People already here whose record was renewed from the other file.
    Public Property Updated As Integer

    ' People already here as they stand — nothing to do.
    Public Property Unchanged As Integer

    ' People spoken of but unreadable — set aside, not brought in.
    Public Property Skipped As Integer

    ' Everyone the other file spoke of.
    Public ReadOnly Property Total As Integer
        Get
            ' Total is only the sum of the four counts, so each person should be counted in
            ' exactly one of them. For example, 3 added, 1 updated and 2 unreadable give 6.
            Return Added + Updated + Unchanged + Skipped
        End Get
    End Property

    ' The result in words.
    Public ReadOnly Property Summary As String
        Get
            Dim Parts As New List(Of String)
            If Added > 0 Then Parts.Add($"{Added} added")
            If Updated > 0 Then Parts.Add($"{Updated} updated")
            If Unchanged > 0 Then Parts.Add($"{Unchanged} already here")
            If Skipped > 0 Then Parts.Add($"{Skipped} unreadable")
            ' Zero counts are left out. Added 2 and Skipped 1 reads "2 added, 1 unreadable", and
            ' all zeros read "nothing to bring in".
            Return If(Parts.Count = 0, "nothing to bring in", String.Join(", ", Parts))
        End Get
    End Property
End Class
