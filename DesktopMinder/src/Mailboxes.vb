Imports System.IO

''' <summary>understands mailboxes: any folder can be one, known by what it holds rather than by its name,
''' and mail keeps its own house within the pim folder</summary>
Public NotInheritable Class Mailboxes
    Private Sub New()
    End Sub
    ''' <summary>the name of mail's house within the pim folder</summary>
    Public Const HouseName = "Mail"
    Public Const WarnBeforeMoving As Boolean = False
    ''' <summary>whether mailboxes may be swept</summary>
    Public Shared ReadOnly Property Sweeping As Boolean
        Get
            Return True
        End Get
    End Property
    'every folder's answer, with when it was given
    Private Shared ReadOnly Known As New Dictionary(Of String, KeyValuePair(Of String, Date))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>what kind of mailbox, if any, this folder is</summary>
    Public Shared Function KindOf_(ByVal Folder As String) As String
        If String.IsNullOrWhiteSpace(Folder) Then Return ""
        'looking can be slow, so an answer once given is remembered for a minute rather than looked for again
        Dim Key As String = Folder.TrimEnd(Path.DirectorySeparatorChar)
        Dim Found As String
        SyncLock Known
            Dim Remembered As KeyValuePair(Of String, Date) = Nothing
            ' UtcNow keeps a clock change from stretching or cutting the minute.
            If Known.TryGetValue(Key, Remembered) AndAlso Date.UtcNow - Remembered.Value < TimeSpan.FromMinutes(1) Then Return Remembered.Key
        End SyncLock
        ' This is looked up outside the lock so a slow check does not hold up other callers. Two
        ' callers may both look, and the later write wins.
        Found = FenreVel.MailAccount.TransportOf(Folder)
        SyncLock Known
            ' Past 4096 entries the whole cache is dropped, not just the oldest, and later calls
            ' look again.
            If Known.Count > 4096 Then Known.Clear()
            Known(Key) = New KeyValuePair(Of String, Date)(Found, Date.UtcNow)
        End SyncLock
        Return Found
    End Function
    ''' <summary>does a folder hold mail of any kind?</summary>
    Public Shared Function IsMailbox(ByVal Folder As String) As Boolean
        Return KindOf_(Folder) <> ""
    End Function
    ''' <summary>whether a folder belongs to mail: a remembered mailbox, one of the pim folders, or a basket
    ''' in a remembered mailbox. quick checks only</summary>
    Public Shared Function SeemsMine(ByVal Folder As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(Folder) Then Return False
            Dim Path As String = Folder.TrimEnd(System.IO.Path.DirectorySeparatorChar)
            'a remembered mailbox or one of the pim folders
            If Remembered(Path) OrElse IsPimFolder(Path) OrElse IsMailFolder(Path) OrElse IsContactsFolder(Path) OrElse IsCalendarsFolder(Path) Then Return True
            Dim ParentFolder = IO.Path.GetDirectoryName(Path)
            'otherwise only a basket in a remembered mailbox
            If String.IsNullOrEmpty(ParentFolder) OrElse Not Remembered(ParentFolder) Then Return False
            ' BasketOf asks IsMailbox again for the parent, and that looks anew when the
            ' remembered answer is over a minute old.
            Return BasketOf(Path).HasValue
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>whether this folder is remembered as a mailbox</summary>
    Private Shared Function Remembered(ByVal Key As String) As Boolean
        SyncLock Known
            Dim Entry As KeyValuePair(Of String, Date) = Nothing
            ' Age is not checked here, so an answer older than a minute still counts until it is
            ' replaced or forgotten.
            Return Known.TryGetValue(Key, Entry) AndAlso Entry.Key <> ""
        End SyncLock
    End Function
    ''' <summary>lets go of a folder's remembered answer</summary>
    Public Shared Sub Forget(ByVal Folder As String)
        If String.IsNullOrWhiteSpace(Folder) Then Return
        SyncLock Known
            Known.Remove(Folder.TrimEnd(System.IO.Path.DirectorySeparatorChar))
        End SyncLock
    End Sub
    ''' <summary>makes sure mail's house exists: returns the folder, making it if it is not there;
    ''' empty if there is none</summary>
    Public Shared Function Ready(ByVal DesktopFolder As String) As String
        Try
            ' DesktopFolder is only checked for existence; the house is placed from
            ' DesktopDefinition.Level.
            If String.IsNullOrWhiteSpace(DesktopFolder) OrElse Not Directory.Exists(DesktopFolder) Then Return ""
            Dim Folder As String = HousePath()
            If Folder = "" Then Return ""
            ' CreateDirectory also makes the PIM folder if that is missing.
            If Not Directory.Exists(Folder) Then Directory.CreateDirectory(Folder)
            Return Folder
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>the house mail keeps: pim/mail, or empty if there is none</summary>
    Public Shared Function HousePath() As String
        Dim PimFolder As String = PimPath()
        If PimFolder = "" Then Return ""
        Return Path.Combine(PimFolder, HouseName)
    End Function
    Public Shared Function PimPath() As String
        Dim LevelPath As String = DesktopDefinition.Level()
        If String.IsNullOrWhiteSpace(LevelPath) Then Return ""
        Return Path.Combine(LevelPath, "PIM")
    End Function
    ''' <summary>the simple judges: is this folder mail, as a place?</summary>
    Public Shared Function IsMailFolder(ByVal Folder As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(Folder) Then Return False
            Dim MailPath As String = HousePath()
            If MailPath = "" Then Return False
            Return DesktopDefinition.SameFolder(Folder, MailPath)
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Shared Function IsContactsFolder(ByVal Folder As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(Folder) Then Return False
            Dim CardsPath As String = PimPath()
            If CardsPath = "" Then Return False
            Return DesktopDefinition.SameFolder(Folder, Path.Combine(CardsPath, "Contacts"))
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Const CalendarsName = "Calendars"
    Public Shared Function IsCalendarsFolder(ByVal Folder As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(Folder) Then Return False
            Dim CloudPath As String = PimPath()
            If CloudPath = "" Then Return False
            Return DesktopDefinition.SameFolder(Folder, Path.Combine(CloudPath, CalendarsName))
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Shared Function IsPimFolder(ByVal Folder As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(Folder) Then Return False
            Dim PimFolder As String = PimPath()
            If PimFolder = "" Then Return False
            Return DesktopDefinition.SameFolder(Folder, PimFolder)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>the mailbox a folder belongs to: a mailbox is its own root, a basket's is just above it,
    ''' and empty for anything else</summary>
    Public Shared Function RootOf(ByVal Folder As String) As String
        Try
            If String.IsNullOrWhiteSpace(Folder) Then Return ""
            Dim Path As String = Folder.TrimEnd(System.IO.Path.DirectorySeparatorChar)
            If IsMailbox(Path) Then Return Path
            ' A basket's root is its parent, and BasketOf only answers when that parent is itself
            ' a mailbox.
            If BasketOf(Path).HasValue Then Return System.IO.Path.GetDirectoryName(Path)
        Catch ex As Exception
        End Try
        Return ""
    End Function
    ''' <summary>the basket a folder is within the mailbox just above it, nothing for anything else</summary>
    Public Shared Function BasketOf(ByVal Folder As String) As FenreVel.MailBasket?
        Try
            If String.IsNullOrWhiteSpace(Folder) Then Return Nothing
            Dim Path As String = Folder.TrimEnd(System.IO.Path.DirectorySeparatorChar)
            Dim ParentFolder = System.IO.Path.GetDirectoryName(Path)
            If String.IsNullOrEmpty(ParentFolder) OrElse Not IsMailbox(ParentFolder) Then Return Nothing
            Dim Name As String = System.IO.Path.GetFileName(Path)
            For Each Basket As FenreVel.MailBasket In FenreVel.MailStore.Baskets
                ' The first basket in MailStore.Baskets whose folder name matches, ignoring case,
                ' wins.
                If String.Equals(FenreVel.MailStore.Folder(Basket), Name, StringComparison.OrdinalIgnoreCase) Then Return Basket
            Next
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    ''' <summary>is this name something a mail program keeps, to be left to it: keeper files in the mailbox
    ''' itself, partial downloads anywhere else</summary>
    Public Shared Function Bookkeeping(ByVal Name As String, ByVal AtRoot As Boolean) As Boolean
        If String.IsNullOrEmpty(Name) Then Return False
        If AtRoot Then Return FenreVel.MailAccount.IsBookkeeping(Name)
        Return Name.EndsWith(".part", StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>how a folder prefers to look: large icons for a mailbox</summary>
    Public Shared Function LayoutFor(ByVal Folder As String) As String
        If Not IsMailbox(Folder) Then Return ""
        Return "Icons:128"
    End Function
    ''' <summary>the columns a folder prefers to show in list view, empty for no opinion: who, about what,
    ''' when it was received and how large it is, for a basket</summary>
    Public Shared Function ColumnsFor(ByVal Folder As String) As List(Of String)
        If BasketOf(Folder) Is Nothing Then Return New List(Of String)()
        Return New List(Of String) From {"MailFrom", "MailSubject", "MailReceived", "Size"}
    End Function
    ''' <summary>how a folder prefers to sort: the baskets by name, descending</summary>
    Public Shared Function SortFor(ByVal Folder As String, ByRef Key As String, ByRef Ascending As Boolean) As Boolean
        If BasketOf(Folder) Is Nothing Then Return False
        Key = "Name"
        Ascending = False
        Return True
    End Function
    ''' <summary>a folder's place among the baskets: their own order, anything else goes after</summary>
    Public Shared Function RankOf(ByVal Folder As String) As Integer
        Dim Basket As FenreVel.MailBasket? = BasketOf(Folder)
        ' MaxValue puts anything that is not a basket after every basket. Otherwise the rank is
        ' the basket's position in MailStore.Baskets, so the third basket gives 2.
        If Basket Is Nothing Then Return Integer.MaxValue
        Return Array.IndexOf(FenreVel.MailStore.Baskets, Basket.Value)
    End Function
    'every mailbox already prepared in this run, so none is gone through more than once
    Private Shared ReadOnly Tidied As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>when a mailbox turns up: its baskets are made sure of, and one that keeps a messages folder
    ''' is opened once; not while a mail check is running on it</summary>
    Public Shared Sub Prepare(ByVal Root As String)
        Try
            If String.IsNullOrWhiteSpace(Root) OrElse Not IsMailbox(Root) Then Return
            Dim Path As String = Root.TrimEnd(System.IO.Path.DirectorySeparatorChar)
            'not while a mail check is working on it
            If MailChecks.IsRunning(Path) Then Return
            SyncLock Tidied
                ' Add returns False for a path already there, so each mailbox is gone through once
                ' per run. Entries are never removed, so one that failed below is not tried again
                ' in this run.
                If Not Tidied.Add(Path) Then Return
            End SyncLock
            ' Dropping the remembered answer makes the next KindOf_ look at the folder afresh
            ' instead of using an answer from before it was prepared.
            Forget(Path)
            FenreVel.Mailbox.EnsureBaskets(Path)
            'only a mailbox with a messages folder is opened
            If IO.Directory.Exists(IO.Path.Combine(Path, "Messages")) Then
                ' The mailbox is opened and closed at once; only the opening is wanted.
                Using FenreVel.Mailbox.Open(Path)
                End Using
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
