Imports System.IO

''' <summary>
''' Rules for flattening folders. Pure logic. Only here we decide whether a
''' folder is flattened, whether a change happened within it, and
''' when a folder is to stay intact (not flattened).
''' </summary>
Public NotInheritable Class FlatTree

    ''' Entry count of a flattened tree. Limit as safety frame.
    Public Const MostRows As Integer = 20000

    ''' Folder that digs deeper than this is kept whole on its own.
    Public Const MostDepth As Integer = 64

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The role a folder plays: a plain folder that is flattened, an item that
    ''' stays in the tree, or a fixed folder with a function of its own.
    ''' </summary>
    Public Enum FolderRole
        Plain
        Item
        [Fixed]
    End Enum

    Private Shared ReadOnly KnownGate As New Object
    Private Shared KnownFolders As List(Of String)
    Private Shared KnownAt As Date = Date.MinValue

    ''' <summary>
    ''' Whether <paramref name="Where"/> is a known desktop folder. The list of
    ''' known desktop folders is cached for a minute.
    ''' </summary>
    Private Shared Function IsKnownDesktopFolder(ByVal Where As String) As Boolean
        Dim Known As List(Of String)
        SyncLock KnownGate
            ' A failure in DesktopsKnown.All is swallowed, and whatever was gathered before it is
            ' still cached for a full minute, so the failure is not retried sooner.
            If KnownFolders Is Nothing OrElse Date.UtcNow - KnownAt > TimeSpan.FromMinutes(1) Then
                Dim Gathered As New List(Of String)
                Try
                    For Each N As DesktopsKnown.Entry In DesktopsKnown.All
                        If Not String.IsNullOrWhiteSpace(N.Folder) Then
                            Gathered.Add(N.Folder)
                        End If
                    Next
                Catch ex As Exception
                End Try
                KnownFolders = Gathered
                KnownAt = Date.UtcNow
            End If
            ' The cached list is replaced on each refresh and never changed in place, so the
            ' reference taken under the lock can be walked after the lock is released.
            Known = KnownFolders
        End SyncLock
        For Each Folder As String In Known
            If DesktopDefinition.SameFolder(Where, Folder) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns the role the <paramref name="Folder"/> plays in the tree.
    ''' </summary>
    Public Shared Function RoleOf(ByVal Folder As IO.DirectoryInfo) As FolderRole
        Try
            If Folder Is Nothing Then Return FolderRole.Item

            ''Links always are Items and never Fixed.
            If Folder.Attributes.HasFlag(IO.FileAttributes.ReparsePoint) Then Return FolderRole.Item

            If (Folder.Attributes And (IO.FileAttributes.Hidden Or IO.FileAttributes.System)) <> 0 Then
                ''Hidden and system folders are not flattened.
                Return FolderRole.Item
            End If

            Dim Where As String
            Where = Folder.FullName

            ''Some Folders and Subfolders hold the mailboxes' function and
            ''must not be touched.
            If Mailboxes.IsMailbox(Where) OrElse
               Mailboxes.IsPimFolder(Where) OrElse
               Mailboxes.IsMailFolder(Where) OrElse
               Mailboxes.IsContactsFolder(Where) OrElse
               Mailboxes.IsCalendarsFolder(Where) Then
                Return FolderRole.Fixed
            End If

            ''Desktop folders stay fixed.
            If Desktop_General.IsDesktopFolder(Where) OrElse IsKnownDesktopFolder(Where) Then
                Return FolderRole.Fixed
            End If

            ''A git repository is a fixed item.
            If IO.Directory.Exists(Path.Combine(Where, ".git")) OrElse IO.File.Exists(Path.Combine(Where, ".git")) Then
                Return FolderRole.Fixed
            End If

            ''A claimed folder stays an untouched item, while libraries, websites
            ''and page folders are fixed.
            Dim Claimant As Type
            Claimant = Document_Type_Registry.ClaimedBy(Where)

            ' This is the only way a folder becomes Plain. Any earlier match or failure keeps the
            ' folder out of flattening.
            If Claimant Is Nothing Then Return FolderRole.Plain
            If Claimant Is GetType(Document_Library) OrElse
               Claimant Is GetType(Document_Website) OrElse
               Claimant Is GetType(Document_PageFolder) Then Return FolderRole.Fixed
            Return FolderRole.Item

        Catch ex As Exception
            ' Any failure while asking yields Item, so a folder that cannot be checked is never
            ' flattened.
            Return FolderRole.Item ''Unable to ask, means: handle like an item.
        End Try
    End Function

    ''' <summary>
    ''' The Folder without its trailing separator, a string to compare by.
    ''' </summary>
    Private Shared Function Whole(ByVal Folder As String) As String
        Return FenreVel.Net48.TrimEndingDirectorySeparator(System.IO.Path.GetFullPath(Folder))
    End Function

    ''' <summary>
    ''' Whether <paramref name="Place"/> is the <paramref name="Parent"/> or beneath it,
    ''' compared without regard to case.
    ''' </summary>
    Private Shared Function IsInside(ByVal Place As String, ByVal Parent As String) As Boolean
        If String.IsNullOrWhiteSpace(Place) OrElse String.IsNullOrWhiteSpace(Parent) Then Return False
        Dim SubFolder As String
        Dim SuperFolder As String
        SubFolder = Whole(Place)
        SuperFolder = Whole(Parent)

        If SubFolder.Equals(SuperFolder, StringComparison.OrdinalIgnoreCase) Then
            Return True
        Else
            ' The separator is appended so that "C:\Data2" is not taken as inside "C:\Data".
            Return SubFolder.StartsWith(SuperFolder & IO.Path.DirectorySeparatorChar,
                                        StringComparison.OrdinalIgnoreCase)
        End If
    End Function

    ''' <summary>
    ''' The reason why <paramref name="Folder"/> is not flattened, or an empty
    ''' string if there is none.
    ''' </summary>
    Public Shared Function WhyNotFlattened(ByVal Folder As String) As String
        Try
            If String.IsNullOrWhiteSpace(Folder) Then Return ""

            If Mailboxes.RootOf(Folder) <> "" Then
                Return "a mailbox's baskets are kept apart"
            End If

            Dim PimRoot As String
            PimRoot = Mailboxes.PimPath

            If PimRoot <> "" AndAlso IsInside(Folder, PimRoot) Then
                Return "the mail, contacts and calendars are kept as they are"
            End If

        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Describes the nearest claimed folder (other than a library) at or above
    ''' <paramref name="Folder"/> as its name and kind, or an empty string.
    ''' </summary>
    Public Shared Function Enclosing(ByVal Folder As String) As String
        Try
            If String.IsNullOrWhiteSpace(Folder) Then Return ""

            Dim Place As String
            Place = Whole(Folder)

            While Not String.IsNullOrEmpty(Place)
                Dim Claimant As Type
                Claimant = Document_Type_Registry.ClaimedBy(Place)
                ' A library does not end the walk, so a claimed folder above a library is still
                ' found.
                If Claimant IsNot Nothing AndAlso Claimant IsNot GetType(Document_Library) Then ''Collection it is not.
                    Dim KindText As String
                    KindText = Document_Type_Registry.KindTextOf(Place)
                    If String.IsNullOrWhiteSpace(KindText) Then
                        KindText = "document"
                    End If
                    Dim ItsName As String
                    ItsName = System.IO.Path.GetFileName(Place)
                    ' A drive root has no file name, so the full path stands in as its name, for
                    ' example "C:\".
                    If ItsName = "" Then ItsName = Place
                    Return ItsName & ", a " & KindText
                End If
                ' GetDirectoryName returns Nothing above the root, which ends the walk.
                Place = System.IO.Path.GetDirectoryName(Place)
            End While

        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Returns the nearest folder at or above <paramref name="Folder"/> for which
    ''' <see cref="Libraries.IsRoot(String)"/> is true, or an empty string.
    ''' </summary>
    Public Shared Function UnderLibrary(ByVal Folder As String) As String
        Try
            If String.IsNullOrWhiteSpace(Folder) Then Return ""

            Dim Place As String
            Place = Whole(Folder)

            While Not String.IsNullOrEmpty(Place)
                If Libraries.IsRoot(Place) Then Return Place
                Place = System.IO.Path.GetDirectoryName(Place)
            End While

        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' The folder of <paramref name="FullPath"/> relative to the
    ''' <paramref name="Root"/>, without a filename.
    ''' </summary>
    Public Shared Function Within(ByVal Root As String, ByVal FullPath As String) As String
        Try
            Dim Folder As String
            Folder = IO.Path.GetDirectoryName(FullPath)
            If String.IsNullOrEmpty(Folder) Then Return ""
            Dim Place As String
            Place = FenreVel.Net48.GetRelativePath(Root, Folder)
            ' GetRelativePath gives "." when the file lies directly in Root. For example, Root
            ' "C:\A" and "C:\A\B\f.txt" give "B", while "C:\A\f.txt" gives "".
            Return If(Place = ".", "", Place)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Whether a folder above the <paramref name="ChangedPath"/> up to
    ''' <paramref name="Root"/> is not a plain folder.
    ''' </summary>
    Public Shared Function Ignorable(ByVal Root As String, ByVal ChangedPath As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(Root) OrElse String.IsNullOrWhiteSpace(ChangedPath) Then
                Return False
            End If

            ''Start at the folder of the changed path and go up to the root.
            Dim At As String
            Dim Top As String
            Top = Whole(Root)
            ' The walk starts at the parent of the changed path, so the changed entry itself is
            ' never judged. It stops before Top, so the root's own role never counts.
            At = System.IO.Path.GetDirectoryName(Whole(ChangedPath))

            While Not String.IsNullOrEmpty(At) AndAlso Not At.Equals(Top, StringComparison.OrdinalIgnoreCase)

                ''Need to be Inside.
                If Not IsInside(At, Top) Then Return False

                ''A folder that is not plain keeps the change to itself.
                If System.IO.Directory.Exists(At) AndAlso RoleOf(New System.IO.DirectoryInfo(At)) <> FolderRole.Plain Then Return True

                At = System.IO.Path.GetDirectoryName(At)
            End While

        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The entries gathered from a root folder, the folders that were opened,
    ''' and whether the gathering was cut short or abandoned.
    ''' </summary>
    Public NotInheritable Class Gathering
        Public ReadOnly Entries As New List(Of FileSystemInfo)
        Public ReadOnly Opened As New List(Of String)
        Public Truncated As Boolean
        Public Abandoned As Boolean
    End Class

    ''' <summary>
    ''' Gathers the contents of <paramref name="Root"/>, recursively, while
    ''' reading folders whose <see cref="RoleOf"/> is <see cref="FolderRole.Plain"/>
    ''' and keeping the rest as entries.
    ''' The gathering stops when <paramref name="Abandoned"/> returns true and
    ''' holds no more than <paramref name="Cap"/> entries.
    ''' </summary>
    Public Shared Function Gather(ByVal Root As IO.DirectoryInfo, ByVal ShowHidden As Boolean,
                                  Optional ByVal Cap As Integer = MostRows,
                                  Optional ByVal Abandoned As Func(Of Boolean) = Nothing,
                                  Optional ByVal Progress As Action(Of Integer, String) = Nothing) As Gathering

        Dim Got As New Gathering
        If Root Is Nothing Then Return Got

        Dim Traversed As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' The stack makes the walk depth-first. Each folder carries its depth, and the root is
        ' depth 0.
        Dim Waiting As New Stack(Of KeyValuePair(Of IO.DirectoryInfo, Integer))
        Dim Clock As Stopwatch = Stopwatch.StartNew
        ' Starting at -1000 makes the first progress report fire at once, because the elapsed time
        ' minus -1000 is already over 250.
        Dim LastReport As Long = -1000

        ''The root counts as traversed.
        Try
            ' Whole can throw on a malformed path. In that case an empty Gathering is returned.
            Traversed.Add(Whole(Root.FullName))
        Catch ex As Exception
            Return Got
        End Try
        Waiting.Push(New KeyValuePair(Of IO.DirectoryInfo, Integer)(Root, 0))

        ''Work through the stack of folders.
        While Waiting.Count > 0

            ''Stop if Abandoned.
            If Not Abandoned Is Nothing AndAlso Abandoned() Then
                Got.Abandoned = True
                Exit While
            End If

            Dim Working As KeyValuePair(Of IO.DirectoryInfo, Integer) = Waiting.Pop
            Dim Now As IO.DirectoryInfo = Working.Key
            Dim Down As Integer = Working.Value

            ''Every folder but the root is an opened one.
            If Not Now Is Root Then
                Got.Opened.Add(Now.FullName)
            End If

            ' An unreadable folder keeps the entries read from it so far. The gathering then goes
            ' on with the other waiting folders.
            Try
                For Each Entry As FileSystemInfo In Now.EnumerateFileSystemInfos()
                    ' The cap is checked before each add, so Entries never holds more than Cap. A
                    ' Cap of zero or less stops at the first entry of the root.
                    If Got.Entries.Count >= Cap Then
                        Got.Truncated = True
                        Exit For
                    End If

                    Dim Directory As IO.DirectoryInfo
                    Directory = TryCast(Entry, IO.DirectoryInfo)
                    ''Files are entries.
                    If Directory Is Nothing Then
                        Got.Entries.Add(Entry)

                    ElseIf RoleOf(Directory) <> FolderRole.Plain Then
                        ''A Claimed one or a repo stays in tree.
                        Got.Entries.Add(CType(Directory, FileSystemInfo))

                    ElseIf Down >= MostDepth Then
                        Got.Entries.Add(CType(Directory, FileSystemInfo))
                        Got.Truncated = True
                        ''Collect only unique Folders.
                    ElseIf Traversed.Add(Whole(Directory.FullName)) Then
                        Waiting.Push(New KeyValuePair(Of IO.DirectoryInfo, Integer)(Directory, Down + 1))
                    End If
                Next

            Catch ex As Exception
            End Try

            ' Only reaching the cap ends the whole gathering. Truncation at the depth limit lets
            ' the other waiting folders still be read.
            If Got.Truncated AndAlso Got.Entries.Count >= Cap Then Exit While

            ' Reports are limited to one every 250 ms. Exceptions thrown by the callback are
            ' swallowed.
            If Not Progress Is Nothing AndAlso Clock.ElapsedMilliseconds - LastReport >= 250 Then
                LastReport = Clock.ElapsedMilliseconds
                Try
                    Progress(Got.Entries.Count, Now.Name)
                Catch ex As Exception
                End Try
            End If

        End While

        ''Sort the opened folders so that the deepest come first.
        Got.Opened.Sort(Function(A As String, B As String) As Integer
                            ' Comparing B with A sorts by more separators first, so "C:\A\B" comes
                            ' before "C:\A". Ties are ordered by ordinal name so the order is
                            ' fixed.
                            Dim Sorting As Integer = Separators(B).CompareTo(Separators(A))
                            ''Same depth: sort by name.
                            If Sorting = 0 Then Return String.Compare(A, B, StringComparison.Ordinal)
                            Return Sorting
                        End Function)

        Return Got
    End Function

    ''' <summary>
    ''' The number of directory separators in <paramref name="Place"/>, its depth.
    ''' </summary>
    Private Shared Function Separators(ByVal Place As String) As Integer
        Dim Count As Integer
        Count = 0
        For Each Ch As Char In Place
            ' Only DirectorySeparatorChar is counted. Opened holds FullName values.
            If Ch = System.IO.Path.DirectorySeparatorChar Then
                Count += 1
            End If
        Next
        Return Count
    End Function

End Class
