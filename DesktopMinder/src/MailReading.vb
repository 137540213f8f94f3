Imports System.IO
Imports FenreVel

''' <summary>
''' Whether the messages of a mailbox have been read. The mark is kept in the mailbox's
''' own index (<see cref="MailMark.Read"/>), so it follows the message from basket to
''' basket; a folder showing a basket shows its unread messages in bold.
''' </summary>
Public NotInheritable Class MailReading

    ''' <summary>Raised after messages were marked read (Read True) or unread.</summary>
    Public Shared Event Marked(Paths As IList(Of String), Read As Boolean)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' True for a message file in a basket of a mailbox, which can be marked read or unread.
    ''' </summary>
    Public Shared Function CanBeRead(File_ As String) As Boolean
        Try
            If String.IsNullOrEmpty(File_) OrElse Not File.Exists(File_) Then Return False
            Return Mailboxes.BasketOf(Path.GetDirectoryName(File_)).HasValue
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks the message files read or unread in their mailboxes' indexes. Files that are not
    ''' messages of a mailbox are passed over.
    ''' </summary>
    Public Shared Sub Mark(Paths As IEnumerable(Of String), Read As Boolean)
        If Paths Is Nothing Then Return
        Dim Done As New List(Of String)
        ' One mailbox is opened once for all its files.
        For Each Box_ As IGrouping(Of String, String) In Paths.Where(AddressOf CanBeRead).
                GroupBy(Function(F) Mailboxes.RootOf(Path.GetDirectoryName(F)), StringComparer.OrdinalIgnoreCase)
            If Box_.Key = "" Then Continue For
            Try
                Using Box As Mailbox = Mailbox.Open(Box_.Key)
                    If Box Is Nothing Then Continue For
                    For Each File_ As String In Box_
                        Dim Print As String = MailVerbs.PrintOf(Box, File_)
                        If Print = "" Then Continue For
                        Box.Mark(Print, MailMark.Read, Read)
                        Done.Add(File_)
                    Next
                End Using
            Catch ex As Exception
                ' A mailbox that cannot be opened now keeps its marks as they were.
            End Try
        Next
        If Done.Count > 0 Then RaiseEvent Marked(Done, Read)
    End Sub

    ''' <summary>
    ''' The full paths of the unread messages in a basket's folder, Nothing when the folder is
    ''' not a basket or its mailbox cannot be opened.
    ''' </summary>
    Public Shared Function Unread(Folder As String) As HashSet(Of String)
        Try
            If Not Mailboxes.BasketOf(Folder).HasValue Then Return Nothing
            Dim Here As String = Folder.TrimEnd(Path.DirectorySeparatorChar)
            Using Box As Mailbox = Mailbox.Open(Mailboxes.RootOf(Here))
                If Box Is Nothing Then Return Nothing
                Dim Found As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each Row As MailRow In Box.Index.Everything()
                    If Not Row.Present OrElse Row.Read OrElse Row.Path = "" Then Continue For
                    Dim Full As String = Path.Combine(Box.Root, Row.Path)
                    If String.Equals(Path.GetDirectoryName(Full), Here, StringComparison.OrdinalIgnoreCase) Then Found.Add(Full)
                Next
                Return Found
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
