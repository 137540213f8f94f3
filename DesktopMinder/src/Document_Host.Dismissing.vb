Imports FenreVel

Partial Public Class Document_Host
    Inherits Panel
    Implements IHelpTopic

#Region "Moving"


    ''' <summary>
    ''' Grabs a document open in Other for this host. If Taken refuses it,
    ''' the document is handed back to Other. Returns whether a document
    ''' came across.
    ''' </summary>
    Public Async Function TakeFrom(ByVal Other As Document_Host,
                                   ByVal Item As FileItem) As Task(Of Boolean)
        If Other Is Nothing OrElse Other Is Me OrElse Item Is Nothing Then Return False
        Dim Doc = Other.Given(Item.FullName)
        If Doc Is Nothing Then Return False
        If Await Taken(Doc, Item) Then Return True
        ' The document is handed back only if it still exists and was parked here; any error is
        ' swallowed because False is returned either way.
        If Not Doc.IsDisposed AndAlso Parked.Remove(Doc) Then
            Try : Await Other.Taken(Doc, Item) : Catch : End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' Steps the displayed document back before the host goes away.
    ''' Returns whether that was dealt with; on a save cancel it returns
    ''' False.
    ''' </summary>
    Public Async Function Dismiss() As Task(Of Boolean)
        Try
            If Current Is Nothing OrElse Current.Item Is Nothing Then Return False
            If Current.Item.IsShellItem Then
                If Not SaveIfDirty() Then Return False
                Dim Going As Task(Of Boolean)
                ' The hold covers only retiring and starting Back; Back is awaited after the hold
                ' is released.
                Using Held = HoldingStill()
                    Retire(False)
                    Going = Back()
                End Using
                Await Going
                Return True
            End If
            ' A file's changes are written before it is put away, as a shell item's are.
            If Not SaveIfDirty() Then Return False
            LetGo(Current.Item.FullName)
            Await Back()
            Return True
        Catch
            Return False
        End Try
    End Function
#End Region

#Region "Trash"

    ''' <summary>Whether a file or a folder stands at the path.</summary>
    Private Shared Function FileExists(Where As String) As Boolean
        Return IO.File.Exists(Where) OrElse IO.Directory.Exists(Where)
    End Function

    Public Async Function Trash() As Task(Of Boolean)

        Try
            If Current Is Nothing OrElse Current.Item Is Nothing OrElse Current.Item.IsShellItem Then Return False
            Dim File = Current.Item.FullName
            Dim Actual = Current.Item.ItemPath
            ' ItemPath is preferred only when it exists on disk.
            If Not String.IsNullOrEmpty(Actual) AndAlso FileExists(Actual) Then File = Actual
            If Not FileExists(File) Then Return False
            Dim Folder = IO.Path.GetDirectoryName(File)
            ' A root path gives no folder, so the rights check is skipped.
            If Folder <> "" AndAlso Not ShellFiles.CanModify(Folder) Then
                SuperMessages.MsgBox(ShellFiles.WhyNot(Folder), "Delete", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If
            ' Only files that can't go to the bin need confirmation first.
            If Not ShellFiles.Recyclable(File) Then
                If Not DeleteAsks.Allowed(Me, {File},
                    "Delete """ & IO.Path.GetFileName(File) & """?" & vbCrLf & vbCrLf &
                    ShellFiles.DeleteNote({File}), False) Then Return False
            End If
            Trashing = True
            Try
                Desktop_General.Discarding({File})
                LetGo(File)
                ' Generation is captured before the await so later steps can tell whether another
                ' document was opened meanwhile.
                Dim Gen As Integer = Generation
                Dim Owner As IntPtr = IntPtr.Zero
                ' Without a form the owner handle stays zero.
                Try : Owner = FindForm.Handle : Catch : End Try
                Await ShellFiles.Perform(Owner, ShellFiles.Operations.DeleteItems, {File}, "", True, False, True, False, Nothing, False)
                Trashing = False
                ' The file is still there, so the delete was cancelled or failed; it is reopened
                ' because LetGo already released it.
                If FileExists(File) Then
                    ' Another document was opened during the delete, so the deleted file is not
                    ' reopened over it.
                    If Gen <> Generation Then Return False
                    Await OpenDocument(New FileItem(File), Nothing, Nothing)
                    Return False
                Else
                    If ShellFiles.Recyclable(File) Then ShellFiles.SentToBin({File})
                    If Gen <> Generation Then Return True
                    Await Back()
                End If
                Return True
            Finally
                ' The flag is cleared even when the delete throws; a host left empty is handed to
                ' Unstranding.
                Trashing = False
                If Current Is Nothing Then Unstranding()
            End Try
        Catch
            Return False
        End Try
    End Function

#End Region

#Region "File Navigation"

    Public Async Function Up() As Task(Of Boolean)
        If Current IsNot Nothing AndAlso Current.HasPages Then
            Return Await BackDocument()
        End If
        ' Guards against a second Up starting while one is still running.
        If Travelling Then Return False
        Travelling = True
        Try
            Return Await UpToFolder()
        Finally
            Travelling = False
        End Try
    End Function

    ''' <summary>
    ''' Opens the folder this file's listed in, or steps back to it when it
    ''' is the last one on the trail. Returns False when the folder is
    ''' unknown or unshowable.
    ''' </summary>
    Private Async Function UpToFolder() As Task(Of Boolean)
        Try
            If Not IsListed Then Return False
            Dim Folder As String = ListedIn
            If Not Showable(Folder) Then Return False
            ' The folder is already the last trail entry, so the host steps back to it instead of
            ' opening it again.
            If Trail.Count > 0 AndAlso
               String.Equals(Trail(Trail.Count - 1), Folder, StringComparison.OrdinalIgnoreCase) Then
                Return Await BackToPrevious()
            End If
            Dim Target = ItemFor(Folder)
            Dim Ok = Await (If(Opener IsNot Nothing, Opener(Target), OpenDocument(Target, Nothing, Nothing)))
            Refit()
            Return Ok
        Catch
        End Try
        Refit()
        Return False
    End Function

    ''' <summary>Back steps down the current document's pages first; only once
    ''' that runs out does it hand the step to its history.</summary>
    Public Async Function Back() As Task(Of Boolean)
        Try
            If Current IsNot Nothing AndAlso Current.CanGoBack AndAlso Current.GoBack() Then
                Refit()
                Return True
            End If
        Catch
        End Try
        Return Await BackDocument()
    End Function

#End Region

End Class
