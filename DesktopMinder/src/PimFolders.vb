Imports System.IO

''' <summary>
''' The PIM folder beside the desktop folders, where mail, contacts and calendars are kept
''' together: mail's house (see <see cref="Mailboxes"/>), the book of contacts, and the
''' calendars. Each path is "" when there is no place for it.
''' </summary>
Public NotInheritable Class PimFolders

    Private Sub New()
    End Sub

    ''' <summary>The PIM folder itself.</summary>
    Public Shared Function PimPath() As String
        Return Mailboxes.PimPath()
    End Function

    ''' <summary>Mail's house in the PIM folder.</summary>
    Public Shared Function MailPath() As String
        Return Mailboxes.HousePath()
    End Function

    ''' <summary>The book of contacts in the PIM folder.</summary>
    Public Shared Function ContactsPath() As String
        Dim Pim As String = PimPath()
        Return If(Pim = "", "", Path.Combine(Pim, FenreVel.ContactList.HouseName))
    End Function

    ''' <summary>The folder of calendars in the PIM folder.</summary>
    Public Shared Function CalendarsPath() As String
        Dim Pim As String = PimPath()
        Return If(Pim = "", "", Path.Combine(Pim, Mailboxes.CalendarsName))
    End Function

    ''' <summary>Makes the PIM folder and its three parts where they are missing; the book of
    ''' contacts gets its marker.</summary>
    Public Shared Sub Ready()
        Try
            If PimPath() = "" Then Exit Sub
            Directory.CreateDirectory(MailPath())
            Directory.CreateDirectory(CalendarsPath())
            FenreVel.ContactList.ReadyBook(ContactsPath())
        Catch ex As Exception
            ' A PIM folder that cannot be made leaves each part to make its own when used.
        End Try
    End Sub

    ''' <summary>Fills an empty book of contacts from the card file left on a desktop, the
    ''' user's own Desktop when none is named.</summary>
    Public Shared Sub TakeInContacts(DesktopFolder As String)
        Try
            If String.IsNullOrWhiteSpace(DesktopFolder) Then DesktopFolder = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
            ContactBooks.Ready(DesktopFolder)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Links a desktop's folder to the PIM's mail, contacts and calendars, as the Social
    ''' desktop shows them; in the PIM folder itself the parts are simply made ready.</summary>
    Public Shared Sub WebLinks(FolderPath As String)
        Try
            If String.IsNullOrWhiteSpace(FolderPath) OrElse PimPath() = "" Then Exit Sub
            Ready()
            If DesktopDefinition.SameFolder(FolderPath, PimPath()) Then Exit Sub
            Directory.CreateDirectory(FolderPath)
            Dim Links As New List(Of KeyValuePair(Of String, String))
            For Each Part As String In {MailPath(), ContactsPath(), CalendarsPath()}
                Dim Shortcut As String = Path.Combine(FolderPath, Path.GetFileName(Part) & ".lnk")
                If Directory.Exists(Part) AndAlso Not File.Exists(Shortcut) Then Links.Add(New KeyValuePair(Of String, String)(Shortcut, Part))
            Next
            Shortcuts.Create(Links)
        Catch ex As Exception
        End Try
    End Sub

End Class
