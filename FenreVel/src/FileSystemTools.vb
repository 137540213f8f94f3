''' <summary>Folders the library keeps its own files in.</summary>
Public NotInheritable Class FileSystemTools
    Private Sub New()
    End Sub

    ''' <summary>
    ''' A folder of that name in the user's Documents, made when it is not there yet. When it cannot
    ''' be made, the reason is told to Trouble (or shown over Owner when no Trouble is given) and the
    ''' same name under the local application data is used instead.
    ''' </summary>
    Public Shared Function EnsurePersonalFolder(Name As String, Optional Owner As IWin32Window = Nothing, Optional Trouble As Action(Of String) = Nothing) As IO.DirectoryInfo
        Try
            Return IO.Directory.CreateDirectory(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), Name))
        Catch Ex As Exception
            Dim Why As String = "The folder " & Name & " could not be made in Documents: " & Ex.Message
            If Trouble IsNot Nothing Then Trouble(Why) Else If Owner IsNot Nothing Then MessageBox.Show(Owner, Why, Name)
            Return IO.Directory.CreateDirectory(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), Name))
        End Try
    End Function
End Class
