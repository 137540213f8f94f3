Imports FenreVel

''' <summary>
''' Names of tabs and panes, old and new, and the choice of the tab a desktop opens on.
''' </summary>
Public NotInheritable Class PaneNames
    ''' <summary>The tab that holds all items.</summary>
    Public Const ItemsName As String = "Items"
    ''' <summary>The pane that holds all items.</summary>
    Public Const ItemsPane As String = "DesktopItems"
    ''' <summary>How many folders are looked into for the guess.</summary>
    Public Const FoldersLooked As Integer = 40

    ''' <summary>The tab names that are gone for good: Documents, Folders, and Apps settled into the Items that holds all of them.</summary>
    Public Shared ReadOnly RetiredTabs As String() = {"Documents", "Folders", "Apps"}

    ''' <summary>The pane names that went with those tabs.</summary>
    Public Shared ReadOnly RetiredPanes As String() = {"PrivateFiles", "PrivateFolders", "PrivateApps"}

    ''' <summary>
    ''' Holds only shared members, so it is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>The name a tab is known by now, whatever it was called once.</summary>
    Public Shared Function Current(Caption As String) As String
        ' A Nothing caption comes back as "" rather than Nothing. The match against retired names
        ' ignores case, so "apps" also becomes Items.
        Dim Name As String = If(Caption, "")
        If Not RetiredTabs.Contains(Name, StringComparer.OrdinalIgnoreCase) Then Return Name
        Return ItemsName
    End Function

    ''' <summary>The pane name it is known by now, whatever it was called once.</summary>
    Public Shared Function CurrentPane(Name As String) As String
        Dim Pane As String = If(Name, "")
        If Not RetiredPanes.Contains(Pane, StringComparer.OrdinalIgnoreCase) Then Return Pane
        Return ItemsPane
    End Function

    ''' <summary>True when a plain majority says so.</summary>
    Public Shared Function Mostly(Count As Integer, Total As Integer) As Boolean
        ' A strict majority: 4 of 7 passes, but 3 of 6 does not. A Total of zero or less always
        ' gives False.
        Return Total > 0 AndAlso Count * 2 > Total
    End Function

    ''' <summary>The tab a fresh desktop should show, given the items on it: Tracks if most are recordings, Albums if most are folders that hold recordings, otherwise Items.</summary>
    Public Shared Function ForItems(Paths As IEnumerable(Of String)) As String
        ' A Nothing list counts as empty. Null or empty paths are dropped before anything is
        ' counted.
        Dim All As List(Of String) = If(Paths, Array.Empty(Of String)()).Where(Function(P) Not String.IsNullOrEmpty(P)).ToList()
        If All.Count = 0 Then Return ItemsName
        Dim Folders As List(Of String) = All.Where(Function(P) IO.Directory.Exists(P)).ToList()
        ' Anything that is not an existing folder counts as a file, including paths that do not
        ' exist.
        Dim Files As List(Of String) = All.Where(Function(P) Not Folders.Contains(P)).ToList()
        ' Recordings are weighed against every item, folders included.
        If Mostly(Files.Where(Function(P) FileKinds.IsRecording(P)).Count(), All.Count) Then Return "Tracks"
        If Folders.Count = 0 Then Return ItemsName
        ' A folder on a remote volume is not looked into here.
        Dim Looked As List(Of String) = Folders.Take(FoldersLooked).ToList()
        If Looked.Any(Function(F) Volumes.IsRemote(F)) Then Return ItemsName
        ' The album count from the looked-at folders is scaled up to all folders. For example, 30
        ' albums among 40 looked at, with 100 folders, gives 75; against 120 items that is a
        ' majority.
        Return If(Mostly(CInt(Looked.Where(Function(F) IsAlbum(F)).Count() * Folders.Count / Looked.Count), All.Count), "Albums", ItemsName)
    End Function

    ''' <summary>True for a folder that holds recordings together.</summary>
    Public Shared Function IsAlbum(Folder As String) As Boolean
        ' Only files directly inside the folder are counted. The search stops at the second
        ' recording.
        Try
            Dim Recordings As Integer = 0
            For Each File As String In IO.Directory.EnumerateFiles(Folder)
                If FileKinds.IsRecording(File) Then
                    Recordings += 1
                    If Recordings >= 2 Then Return True
                End If
            Next
        Catch Ex As Exception
            ' A folder that cannot be read is not an album.
        End Try
        Return False
    End Function

End Class
