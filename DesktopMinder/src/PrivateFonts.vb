Imports System.Drawing.Text

''' <summary>
''' Fonts loaded from their files rather than installed. Each file is added once to a private
''' collection kept for the life of the program, for a font made from it must not outlive it.
''' </summary>
Public NotInheritable Class PrivateFonts

    Private Sub New()
    End Sub

    Private Shared ReadOnly Loaded As New Dictionary(Of String, FontFamily)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly Kept As New List(Of PrivateFontCollection)

    ''' <summary>
    ''' The font in the file at that size and style; the fallback family's when the file is
    ''' missing, unreadable or lacks the style.
    ''' </summary>
    Public Shared Function From(FullPath As String, Size As Single, Style As FontStyle, Fallback As String) As Font
        Try
            Dim Family As FontFamily = Nothing
            SyncLock Loaded
                If Not Loaded.TryGetValue(FullPath, Family) Then
                    If IO.File.Exists(FullPath) Then
                        Dim Fonts As New PrivateFontCollection
                        Fonts.AddFontFile(FullPath)
                        Kept.Add(Fonts)
                        Family = Fonts.Families.FirstOrDefault
                    End If
                    ' A missing file is remembered too, so it is looked for once.
                    Loaded(FullPath) = Family
                End If
            End SyncLock
            If Family IsNot Nothing AndAlso Family.IsStyleAvailable(Style) Then Return New Font(Family, Size, Style)
        Catch Ex As Exception
        End Try
        Return New Font(Fallback, Size, Style)
    End Function

End Class
