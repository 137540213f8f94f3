''' <summary>
''' Ways a file can become a file of another kind. Each document type declares its own
''' through a shared ConvertsFile (found by Document_Type_Registry), and the Convert to
''' menu offers every entry that fits the file. Every entry has the same shape, a label,
''' a test of the file and a function that writes the new file, so a new kind is a new
''' entry.
''' </summary>
Public NotInheritable Class FileConversions

    ''' <summary>
    ''' One way of converting: what it is called, whether it fits a file, and the function
    ''' that does it. Make takes the file's path and returns the path of the file it wrote,
    ''' or Nothing when the conversion did not apply.
    ''' </summary>
    Public NotInheritable Class Entry
        Public ReadOnly Property Caption As String
        Public ReadOnly Property Can As Func(Of String, Boolean)
        Public ReadOnly Property Make As Func(Of String, String)

        Public Sub New(NewCaption As String, NewCan As Func(Of String, Boolean), NewMake As Func(Of String, String))
            Caption = NewCaption
            Can = NewCan
            Make = NewMake
        End Sub
    End Class

    ' The registered conversions, in the order they were added.
    Private Shared ReadOnly Known As New List(Of Entry)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Adds one conversion. A duplicate caption replaces the one before it.
    ''' </summary>
    Public Shared Sub Register(One As Entry)
        If One Is Nothing OrElse String.IsNullOrWhiteSpace(One.Caption) OrElse One.Can Is Nothing OrElse One.Make Is Nothing Then
            Return
        End If
        SyncLock Known
            Known.RemoveAll(Function(E As Entry) String.Equals(E.Caption, One.Caption, StringComparison.OrdinalIgnoreCase))
            Known.Add(One)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The conversions that can be made of this file, in the order they were registered.
    ''' </summary>
    Public Shared Function For_(FullPath As String) As List(Of Entry)
        Dim Fits As New List(Of Entry)
        If String.IsNullOrEmpty(FullPath) Then Return Fits
        SyncLock Known
            For Each One As Entry In Known
                Try
                    ' A test that throws counts as not fitting, so the menu still builds.
                    If One.Can(FullPath) Then Fits.Add(One)
                Catch ex As Exception
                End Try
            Next
        End SyncLock
        Return Fits
    End Function

    ''' <summary>
    ''' Makes the new file from the file at FullPath and opens it on the desktop around
    ''' Owner; a failure is told in a message.
    ''' </summary>
    Public Shared Async Sub Convert(One As Entry, FullPath As String, Owner As Control)
        ' Async Sub returns nothing the caller can wait on or catch from, so every failure
        ' after this point has to be handled inside this method.
        If One Is Nothing OrElse String.IsNullOrEmpty(FullPath) Then Return

        Try
            Dim Made As String = One.Make(FullPath)
            ' Nothing or "" means the conversion did not apply, which is not an error.
            If String.IsNullOrEmpty(Made) Then Return

            ' Without a desktop around Owner the file is still written but is not opened.
            Dim Desktop As Desktop_General = Desktop_General.Around(Owner)
            If Desktop IsNot Nothing Then Await Desktop.OpenFresh(New FileItem(Made))
        Catch ex As Exception
            MessageBox.Show(Owner?.FindForm(), IO.Path.GetFileName(FullPath) & " could not be made into a " & One.Caption & ": " & ex.Message, "Convert to " & One.Caption, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
