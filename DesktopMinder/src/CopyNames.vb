''' <summary>"(copy N)" names for duplicates: a name that is neither
''' taken in the target folder nor already handed out in the same
''' batch.</summary>
Public NotInheritable Class CopyNames

    ''' <summary>A "(copy)" or "(copy N)" ending on the bare name, so a
    ''' copy of a copy does not pile up endings.</summary>
    Private Shared ReadOnly Ending As New System.Text.RegularExpressions.Regex(
        "\s*\(copy(?:\s+\d+)?\)$",
        System.Text.RegularExpressions.RegexOptions.IgnoreCase Or
            System.Text.RegularExpressions.RegexOptions.Compiled)

    ''' <summary>
    ''' Only shared members; no instances.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>The first name "name (copy N).ext" that exists neither
    ''' as a file nor as a folder in Folder and is not in Taken; the
    ''' name found is added to Taken, so one batch never hands out the
    ''' same name twice. A folder keeps its whole name. Returns "" when
    ''' the original has no name or no free name is found.</summary>
    Public Shared Function For_(ByVal Folder As String, ByVal Original As String,
                               Optional Taken As ISet(Of String) = Nothing) As String
        ' Trailing separators are trimmed so "…\Photos\" still yields "Photos".
        Dim Base As String = System.IO.Path.GetFileName((If(Original, "")).TrimEnd(
            System.IO.Path.DirectorySeparatorChar,
            System.IO.Path.AltDirectorySeparatorChar))
        If Base = "" Then Return ""

        ' A folder has no extension to keep apart.
        Dim IsFolder As Boolean = False
        Try
            IsFolder = System.IO.Directory.Exists(Original)
        Catch ex As Exception
        End Try
        Dim Stem As String = If(IsFolder, Base,
            System.IO.Path.GetFileNameWithoutExtension(Base)),
            Kind As String = If(IsFolder, "",
            System.IO.Path.GetExtension(Base))

        ' Example: "report (copy 3).pdf" gives Core "report", so the next name is "report (copy
        ' 1).pdf" when free. A stem that is nothing but the ending is kept whole.
        Dim Core As String = Ending.Replace(Stem, "")
        If Core = "" Then Core = Stem

        For No As Integer = 1 To 9999
            Dim CopyName As String = Core & " (copy " & No & ")" & Kind

            ' Names already handed out in this batch are skipped before touching the disk;
            ' matching follows the comparer of the caller's set.
            If Taken IsNot Nothing AndAlso Taken.Contains(CopyName) Then Continue For

            Dim Name As String = System.IO.Path.Combine(Folder, CopyName)
            Dim Exists As Boolean = False
            ' A failed lookup counts as free.
            Try
                Exists = System.IO.File.Exists(Name) OrElse System.IO.Directory.Exists(Name)
            Catch ex As Exception
            End Try

            If Not Exists Then
                If Taken IsNot Nothing Then Taken.Add(CopyName)
                Return CopyName
            End If
        Next

        ' All 9999 numbers were taken.
        Return ""
    End Function

End Class
