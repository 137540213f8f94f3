Imports System.IO
Imports System.Text.Json

''' <summary>One remembered page: what it's called, where it is, and when we last
''' looked at it.</summary>
Public NotInheritable Class WikiTopic
    Public Property Title As String = ""
    Public Property Address As String = ""
    Public Property Visited As DateTime = DateTime.MinValue
End Class

''' <summary>
''' The places visited in Wikipedia: a list of past pages (newest first, most recent
''' visit kept once per page), saved to a small json file so it survives restarts.
''' <para>
''' Nothing here touches the screen; the browser sets it up, records each page, and
''' saves it.
''' </para></summary>
Public NotInheritable Class WikiHistory

    ''' <summary>Most pages kept; older ones fall off the end when it's full.</summary>
    Public Const Cap As Integer = 500

    ''' <summary>What's written to the file.</summary>
    Public Class Stored
        Public Property Last As String = ""
        Public Property Topics As New List(Of WikiTopic)
    End Class

    ''' <summary>The json, laid out the way a person would keep it in a file.</summary>
    Private Shared ReadOnly Options As New JsonSerializerOptions With {
        .WriteIndented = True, .PropertyNameCaseInsensitive = True}

    Private ReadOnly FilePath As String
    Private ReadOnly Held As New List(Of WikiTopic)
    Private _Last As String = ""
    Private _Dirty As Boolean

    ''' <summary>Set up the history over its json file, bringing back whatever was
    ''' saved last time; a missing or unreadable file just means starting fresh.</summary>
    ''' <param name="NewFilePath">Where the pages are stored.</param>
    Public Sub New(NewFilePath As String)
        FilePath = NewFilePath
        Load()
    End Sub

    Public ReadOnly Property Last As String
        Get
            Return _Last
        End Get
    End Property

    Public ReadOnly Property Topics As IReadOnlyList(Of WikiTopic)
        Get
            Return Held
        End Get
    End Property

    Public ReadOnly Property IsDirty As Boolean
        Get
            Return _Dirty
        End Get
    End Property

    ''' <summary>Remember that this article was just looked at: most recent first,
    ''' one entry per page, capped length. Pages are matched by their plain address,
    ''' so looking at the same page again brings it back to the top instead of adding
    ''' a second copy.</summary>
    ''' <param name="Address">The article's address.</param>
    ''' <param name="Title">Its title as the page gave it.</param>
    Public Sub Visit(Address As String, Title As String)
        If Not WikiRules.IsWikipedia(Address) Then Return
        Dim Page = WikiRules.Plain(Address)
        ' The last place is recorded before the article test, so a main page or a search still
        ' counts as where the reader was, even though it never enters the list.
        _Last = Page
        _Dirty = True
        If Not WikiRules.IsArticle(Page) Then Return
        Dim Key = WikiRules.Key(Page)
        ' Matching by Key also catches entries loaded from the file, so a page reached through
        ' a host written in capitals collapses into the same single line.
        Held.RemoveAll(Function(T) WikiRules.Key(T.Address) = Key)
        Held.Insert(0, New WikiTopic With {
            .Title = WikiRules.TitleOf(Page, Title), .Address = Page, .Visited = DateTime.Now})
        ' This only runs after an insert, so at most one entry is over the limit: with Cap
        ' 500, 501 entries drop the oldest one at index 500.
        If Held.Count > Cap Then Held.RemoveRange(Cap, Held.Count - Cap)
    End Sub

    ''' <summary>Write the pages down where the next run can pick them up; the save is
    ''' quick (a file, not a machine) so waiting on it here is fine.</summary>
    ''' <returns>True unless the save failed.</returns>
    Public Function Save() As Boolean
        ' With nothing changed since the last save, the disk is left alone and the call still
        ' reports success.
        If Not _Dirty Then Return True
        Try
            Dim Folder = Path.GetDirectoryName(FilePath)
            ' A bare file name has no folder part, so there is nothing to create.
            If Folder <> "" Then Directory.CreateDirectory(Folder)
            Dim Text = JsonSerializer.Serialize(
                New Stored With {.Last = _Last, .Topics = Held.ToList}, Options)
            ' Writing to a side file and then moving it over the old one means a failed write
            ' leaves the previous file whole.
            Dim NewPath = FilePath & ".tmp"
            File.WriteAllText(NewPath, Text)
            FenreVel.Net48.MoveFile(NewPath, FilePath, True)
            ' This is cleared only after the move succeeds, so a failed save leaves the list
            ' marked as changed and a later Save writes it again.
            _Dirty = False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Bring the saved pages back, or none at all; keeps at most Cap, and
    ''' quietly drops any entry that has no address.</summary>
    Private Sub Load()
        Try
            If Not File.Exists(FilePath) Then Return
            Dim Saved = JsonSerializer.Deserialize(Of Stored)(File.ReadAllText(FilePath), Options)
            If Saved Is Nothing Then Return
            ' Missing fields in the json come back as Nothing, so they are replaced with empty
            ' values here.
            _Last = If(Saved.Last, "")
            For Each T In If(Saved.Topics, New List(Of WikiTopic))
                If T Is Nothing OrElse String.IsNullOrWhiteSpace(T.Address) Then Continue For
                ' The limit is checked after blank entries are skipped, so only kept entries
                ' count toward it; file order is kept as newest first.
                If Held.Count >= Cap Then Exit For
                Held.Add(T)
            Next
        Catch ex As Exception
            ' Any failure drops whatever was half read, so the history starts empty rather
            ' than partly loaded.
            Held.Clear()
            _Last = ""
        End Try
    End Sub
End Class
