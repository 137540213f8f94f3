Option Strict On
Option Explicit On

Public NotInheritable Class FilmMakers
    Private Const Most As Integer = 2000
    Private Shared ReadOnly Gate As New Object
    Private Shared Known As Dictionary(Of String, String) = Nothing
    Private Shared Order As New List(Of String)
    Private Shared Unread As Boolean = False
    ''' <summary>
    ''' The file where the record is kept, one line a folder and its name each, or 
    ''' empty for the ordinary place.
    ''' </summary>
    Public Shared Property RecordFile As String = ""

    Private Sub New()
    End Sub

    Private Shared Function KeyOf(ByVal Folder As String) As String
        Try
            ' Full path with trailing separators trimmed and lowercased, so "C:\Films\" and
            ' "c:\films" share one entry.
            Return IO.Path.GetFullPath(Folder).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar).ToLowerInvariant
        Catch Ex As Exception
            ' A path GetFullPath refuses is still keyed, just lowercased as given.
            Return (If(Folder, "")).ToLowerInvariant
        End Try
    End Function

    Private Shared Function PathOfRecord() As String
        If RecordFile <> "" Then
            Return RecordFile
        End If
        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "Desktop Minder", "FilmMakers.txt")
    End Function

    ''' Call only with the gate held.
    Private Shared Sub Loaded()
        ' The file is read once only, until Reload.
        If Known IsNot Nothing Then
            Return
        End If
        Known = New Dictionary(Of String, String)
        Order = New List(Of String)
        Unread = False
        Try
            If IO.File.Exists(PathOfRecord) Then
                For Each SingleLine In IO.File.ReadAllLines(PathOfRecord, System.Text.Encoding.UTF8)
                    Dim SingleParts = SingleLine.Split(ControlChars.Tab)
                    ' Lines without a tab, or with an empty side, are skipped. A folder listed
                    ' twice keeps its first place and its last name.
                    If SingleParts.Length < 2 OrElse SingleParts(0) = "" OrElse SingleParts(1) = "" Then
                        Continue For
                    End If
                    If Not Known.ContainsKey(SingleParts(0)) Then
                        Order.Add(SingleParts(0))
                    End If
                    Known(SingleParts(0)) = SingleParts(1)
                Next
            End If
        Catch Ex As Exception
            ' A record that could not be read is left as it is on disk until Reload.
            Unread = True
        End Try
    End Sub

    ''' Call only with the gate held, after the change is in Known and the order updated.
    Private Shared Sub Written()
        If Unread Then
            Return
        End If
        Try
            Dim SinglePath = PathOfRecord()
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(SinglePath))
            ' Write errors are swallowed, so the file can lag what is held in memory until the
            ' next successful write.
            IO.File.WriteAllLines(SinglePath, Order.Where(Function(One) Known.ContainsKey(One)).Select(Function(One) One & ControlChars.Tab & Known(One)),
                New System.Text.UTF8Encoding(False))
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The name saved for a folder, or an empty string if none was.
    ''' </summary>
    Public Shared Function SavedHere(ByVal Folder As String) As String
        ' A blank folder answers "" without reading the file.
        If String.IsNullOrWhiteSpace(Folder) Then
            Return ""
        End If
        SyncLock Gate
            Loaded()
            Dim SingleHash As String = Nothing
            Return If(Known.TryGetValue(KeyOf(Folder), SingleHash), SingleHash, "")
        End SyncLock
    End Function

    ''' <summary>
    ''' Save a name due to a folder, the latest of either one kept.
    ''' </summary>
    Public Shared Sub Saved(ByVal Folder As String, ByVal Hash As String)
        If String.IsNullOrWhiteSpace(Folder) OrElse String.IsNullOrEmpty(Hash) Then
            Return
        End If
        SyncLock Gate
            Loaded()
            Dim SingleKey = KeyOf(Folder)
            Dim SingleNow As String = Nothing
            ' An unchanged name returns early and leaves the file untouched.
            If Known.TryGetValue(SingleKey, SingleNow) AndAlso SingleNow = Hash Then
                Return
            End If
            If Not Known.ContainsKey(SingleKey) Then
                Order.Add(SingleKey)
            End If
            Known(SingleKey) = Hash
            ' Only a new key grows Order; a changed name for a known folder keeps its place. So
            ' the folders saved first are dropped first once there are more than Most.
            While Order.Count > Most
                Known.Remove(Order(0))
                Order.RemoveAt(0)
            End While
            Written()
        End SyncLock
    End Sub

    ''' <summary>
    ''' True when the folder has no name saved yet, or the one saved is this Hash.
    ''' </summary>
    Public Shared Function IsMaker(ByVal Folder As String, ByVal Hash As String) As Boolean
        Dim SingleMaker = SavedHere(Folder)
        ' A folder with nothing saved accepts any Hash.
        Return SingleMaker = "" OrElse SingleMaker = Hash
    End Function

    ''' <summary>
    ''' A folder has moved from Was to Now_; the names saved within it move along.
    ''' </summary>
    Public Shared Sub Moved(ByVal Was As String, ByVal Now_ As String)
        If String.IsNullOrWhiteSpace(Was) OrElse String.IsNullOrWhiteSpace(Now_) Then
            Return
        End If
        SyncLock Gate
            Loaded()
            Dim Any = False
            ' Keys are copied first because the loop removes and adds entries.
            For Each SingleLocation In Known.Keys.ToList
                If FenreVel.FileChanges.Within(SingleLocation, KeyOf(Was)) Then
                    Dim SingleFingerprint = Known(SingleLocation)
                    Known.Remove(SingleLocation)
                    Order.Remove(SingleLocation)
                    Dim SingleNewPlace = KeyOf(FenreVel.FileChanges.Rebased(SingleLocation, KeyOf(Was), KeyOf(Now_)))
                    ' A moved entry replaces whatever was already saved at its new place, and that
                    ' entry keeps its old place in Order.
                    If Not Known.ContainsKey(SingleNewPlace) Then
                        Order.Add(SingleNewPlace)
                    End If
                    Known(SingleNewPlace) = SingleFingerprint
                    Any = True
                End If
            Next
            If Any Then
                Written()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Forget the folder had a name.
    ''' </summary>
    Public Shared Sub Forget(ByVal Folder As String)
        If String.IsNullOrWhiteSpace(Folder) Then
            Return
        End If
        SyncLock Gate
            Loaded()
            ' Remove gives False for an unknown folder, so nothing is written then.
            If Known.Remove(KeyOf(Folder)) Then
                Order.Remove(KeyOf(Folder))
                Written()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Forget everything, so the record is read anew.
    ''' </summary>
    Public Shared Sub Reload()
        SyncLock Gate
            ' Nothing makes the next call read the file again. Order is cleared with it so Loaded
            ' starts from one state.
            Known = Nothing
            Order = New List(Of String)
        End SyncLock
    End Sub
End Class

''' <summary>
''' What Minder knows of a film that can be watched: whether or not, and where Minder
''' stopped watching it.
''' </summary>
Public NotInheritable Class FilmState
    Public Shared ReadOnly Never As New FilmState(Nothing, Nothing)
    ''' <summary>
    ''' When this was last watched; if it never was, then Nothing.
    ''' </summary>
    Public ReadOnly LastWatchedUtc As Date?
    ''' <summary>
    ''' Where watching last stopped; Nothing if the film was watched to its end.
    ''' </summary>
    Public ReadOnly ResumeSeconds As Long?

    Public Sub New(ByVal NewLastWatchedUtc As Date?, ByVal NewResumeSeconds As Long?)
        LastWatchedUtc = NewLastWatchedUtc
        ResumeSeconds = NewResumeSeconds
    End Sub

    Public ReadOnly Property Seen As Boolean
        Get
            Return LastWatchedUtc.HasValue
        End Get
    End Property

    Public ReadOnly Property Finished As Boolean
        Get
            ' A film with a resume point counts as seen but not finished. Never is neither.
            Return Seen AndAlso Not ResumeSeconds.HasValue
        End Get
    End Property
End Class
