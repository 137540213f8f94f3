' Holds the queue state of the PlaylistBox control and the ways paths get into the queue. Incoming
' paths go through Gather, which maps each one with Stood; if none is a folder they go straight to
' Landed, otherwise folders are expanded on a background task by Gathered and Under and the result
' is posted back with BeginInvoke. Landed clamps the insert position, hands the paths to Keep and
' can start playback with PlayAt. Under prefers music, then films in the folder itself, then
' searches sorted subfolders within a depth and count budget, and Chosen lets the optional
' Choosing callback reshape each batch. Of the host-set callbacks, Describing, Unfolds and
' Choosing each fall back to a plain value when they are unset, return nothing or throw.
Imports System.IO

Partial Public Class PlaylistBox
    Inherits UserControl


    'THE BUTTONS BAR DOWN BELOW AND THE TRACK/TIME INFO
    Friend WithEvents Never_ As RadioButton  'Beside the JOINS button

    'The music player to use
    Private WithEvents Engine As Decks


    'Tell everyone once when the playing index in the queue changes

#Region "Variables"

    'Upper side A or B
    Private Side As Integer = 0

    'The queue
    Private Started As Boolean = False         'Last thing Tick did was start a song
    ''' <summary>
    ''' Paths in play order; At indexes the playing entry and is -1 when nothing plays, which is
    ''' what Busy tests.
    ''' </summary>
    Private ReadOnly Queue As New List(Of String)
    Private At As Integer = -1

    Private LetGo As String = ""
    Private LetGoAt As Integer = -1
    Private LetGoMs As Long = 0
    Private LetGoPlaying As Boolean = False
    Private Passed As Integer = 0
    ''' <summary>
    ''' Both sets compare paths ignoring case, so the same file spelled in different case counts
    ''' once.
    ''' </summary>
    Private ReadOnly Unmakeable As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Foreseen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private Cued As Boolean = False
    Private Resume_ As Long = 0
    Private _Repeat As Repeats = Repeats.Off
    Private _Fades As Crossings = Crossings.Auto
    Private _Join As Double = 0
    Private Quiet_ As Boolean = False
    Private Crossing_ As Boolean = False
    Private Going As Integer = -1
    Private OnFilm As Boolean = False
    Private FilmTrack As String = ""
    Private FilmAsk As Integer = 0
    Private Ending As Boolean = False
    Private FilmPending As Boolean = False
    Private HoldFilm As Boolean = False
    Private FromTop As Boolean = False
    Private BeatAt As Long = 0
    Private FilmLength As Long = 0
    Private _Solo As Boolean = False
    Private ReadOnly HopTip As New ToolTip
    Private Lyric As TrackWords = TrackWords.None
    Private LyricsOn As Boolean = False
    Private LyricAsk As Integer = 0
    Private ScrolledFor As Integer = -1
    Private Aiming As Integer = -1
    Private Carrying As Integer = -1
    Private Pressed As Point = Point.Empty
    Private Creep As Integer = 0
    Private Glanced As String = ""
    Private GlancedWorth As Boolean = False

#End Region

    Private ReadOnly Named As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Every setting and handler comes after InitializeComponent, so the controls it builds are in
    ''' place when they are touched and wired.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Bar.Queue = True
        AddHandler PlayerLevel.Changed, AddressOf Leveled
        AddHandler ReplayGain.Changed, AddressOf Retrimmed
        Songs.StartsBand = AddressOf BlankAt
        Lasso = New RowLasso(New QueueRows(Songs))
        FileChanges.Listening()
        AddHandler FileChanges.Moved, AddressOf Track_Moved
        AddHandler FileChanges.Gone, AddressOf Track_Gone
        AddHandler FileChanges.Releasing, AddressOf Track_Releasing
        AddHandler FileChanges.Stayed, AddressOf Track_Stayed
        AddHandler Joins.Resize, AddressOf Spread_
        Told_()
        Spread_()
        AddHandler Sleeve.DoubleClick, AddressOf FullScreen
        AddHandler Bar.Pressed, AddressOf Toggle
        AddHandler Bar.Sought, AddressOf SeekTo
        AddHandler Bar.Turned, AddressOf SetLoudness
        AddHandler Bar.Hushed, AddressOf ToggleMute
        ' Rewind and forward move by 5000 in Nudge's units; restart moves back by
        ' TransportBar.RestartBy.
        AddHandler Bar.Rewound, Sub() Nudge(-5000)
        AddHandler Bar.Restarted, Sub() Nudge(-TransportBar.RestartBy)
        AddHandler Bar.Forwarded, Sub() Nudge(5000)
        AddHandler Bar.StepAsked,
            Sub(Forward As Boolean)
                ' Frame stepping only applies while a film is showing and Film is set; otherwise
                ' the request is ignored.
                If OnFilm AndAlso Film IsNot Nothing Then
                    If Forward Then
                        Film.StepForward()
                    Else
                        Film.StepBack()
                    End If
                End If
            End Sub
        AddHandler Bar.Widened, AddressOf FullScreen
        AddHandler Bar.Captioned, AddressOf Captioning
        Menu_()
    End Sub

    'Describes one selected file for the info box, and names a playlist name file
    'Set in Form1 as a method to return strings
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(
        System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Describing As Func(Of String, String) = Nothing
    ''' <summary>
    ''' Shows the title of the playing track, or of the first queued track when At is out of range,
    ''' plus an optional description line; an empty queue blanks the label.
    ''' </summary>
    Private Sub Said()
        Try
            ' For example At = -1 or At = 5 with three queued both fall back to Queue(0).
            Dim song$ = If(At >= 0 AndAlso At < Queue.Count, Queue(At),
                            If(Queue.Count > 0, Queue(0), ""))
            If song = "" Then
                Playing_.Text = ""
                Exit Sub
            End If

            Dim title$ = Calls(song)
            Dim description$ = ""
            If Describing IsNot Nothing Then
                ' A failing Describing only loses the description, and the title is still shown; a
                ' failure anywhere else leaves the label as it was.
                Try
                    description = If(Describing(song), "")
                Catch ex As Exception
                End Try
            End If
            Playing_.Text = If(description = "", title,
                               title & Environment.NewLine & description)
        Catch ex As Exception
        End Try
    End Sub

    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(
        System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Naming As Func(Of String, String) = Nothing

    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(
        System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Unfolds As Func(Of String, String) = Nothing

    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(
        System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Choosing As Func(Of List(Of String), List(Of String)) = Nothing

    ''' <summary>
    ''' Searches FolderPath in three stages and stops at the first that yields anything; Deep limits
    ''' how far down it goes and Most is the remaining count budget.
    ''' </summary>
    Private Function Under(FolderPath$, Optional Deep% = 2,
                           Optional Most% = 500) As List(Of String)

        'Use these at first if found
        Dim Found As List(Of String) = AlbumArt.MusicUnder(FolderPath, 0, 500)
        ' Music found here wins outright and nothing deeper is searched.
        If Found.Count > 0 Then
            Return Chosen(Found)
        End If

        'Find any films directly in this folder
        Dim Films As New List(Of String)
        Try
            ' An unreadable folder leaves Films empty and the search falls through to subfolders.
            Films.AddRange(Directory.EnumerateFiles(FolderPath) _
                           .Where(AddressOf Playback.IsFilm))
        Catch ex As Exception
        End Try
        If Films.Count > 0 Then
            ' Films are ordered by path under the current culture, ignoring case, so the queue
            ' order is repeatable.
            Films = Films.OrderBy(Function(P) P, StringComparer.CurrentCultureIgnoreCase) _
                         .ToList()
            Return Chosen(Films)
        End If

        'No tracks or films directly here. Go down ALMOST (n-1) more level and see.
        '(Deep = 2 for the first time only)
        If Deep <= 0 OrElse Most <= 0 Then _
              Return Found 'Out of depth. Just send what we found with no more searching.

        ' Reaching here means Found was empty, so the out-of-depth return above gives an empty
        ' list. From Gathered with Deep = 2, the folder, its subfolders (Deep 1) and their
        ' subfolders (Deep 0) are each checked, and Deep 0 folders do not recurse.
        Dim Here As New List(Of String)
        Try
            For Each Into As String In Directory.EnumerateDirectories(FolderPath) _
                                          .OrderBy(Function(P) P,
                                               StringComparer.CurrentCultureIgnoreCase)
                ' Each child gets what is left of the budget: with Most = 500, a first subfolder
                ' returning 320 leaves 180 for the next, and reaching 500 stops the loop.
                Here.AddRange(Under(Into, Deep - 1, Most - Here.Count))
                If Here.Count >= Most Then Exit For
            Next
        Catch ex As Exception
        End Try

        'Make sure still no more than Most
        If Here.Count > Most Then _
              Here.RemoveRange(Most, Here.Count - Most)
        ' Trimmed above because a child's result, after its own Chosen, can exceed the budget it
        ' was given.
        Return Here
    End Function

    ''' <summary>
    ''' Hands Choosing a copy so the callback cannot alter Gathered; a Nothing result or an
    ''' exception keeps the original list.
    ''' </summary>
    Private Function Chosen(Gathered As List(Of String)) As List(Of String)
        Dim Chooser = Choosing
        If Chooser Is Nothing Then Return Gathered
        Try
            Return If(Chooser(New List(Of String)(Gathered)), Gathered)
        Catch ex As Exception
            Return Gathered
        End Try
    End Function

    ''' <summary>
    ''' A missing folder gives an empty list. This runs on the background task from Gather, so
    ''' Choosing is called off the UI thread.
    ''' </summary>
    Public Function Gathered(FolderPath As String) As List(Of String)
        If Not Directory.Exists(FolderPath) Then _
             Return New List(Of String)
        '500 instead of a short number like 100.
        'For example in Roger Waters there is a lot of branching into different folder copies
        Return Under(FolderPath, , 500)  'don't let it have all 5000 tracks
    End Function

    ''' <summary>
    ''' Maps a path through Unfolds; no callback, an empty path, an empty result or an exception all
    ''' keep the path unchanged.
    ''' </summary>
    Private Function Stood(Path_ As String) As String
        Dim Unfold = Unfolds
        If Unfold Is Nothing OrElse String.IsNullOrEmpty(Path_) Then
            Return Path_
        Else
            Try
                Dim Unfolded = Unfold(Path_)
                Return If(String.IsNullOrEmpty(Unfolded), Path_, Unfolded)
            Catch ex As Exception
                Return Path_
            End Try
        End If
    End Function

    'NO COVER SLEEVE IMAGE
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(
        System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property NoCover As Image = Nothing
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(
        System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Sleeves As Func(Of String, Image) = Nothing

    Private AheadFor As String = ""

#Region "Playlist listbox"


    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(
        System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Tracks As IReadOnlyList(Of String)
        Get
            ' Returns the live list behind a read-only view, so callers see later queue changes.
            Return Queue
        End Get
    End Property

    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(
        System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Titles As IReadOnlyList(Of String)
        Get
            ' Builds a new list through Calls on every read.
            Return Queue.Select(AddressOf Calls).ToList
        End Get
    End Property

    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(
        System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Playing As Integer
        Get
            Return At
        End Get
    End Property

    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(
        System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Busy As Boolean
        Get
            Return At >= 0 AndAlso At < Queue.Count
        End Get
    End Property

#End Region

#Region "Open"

    Private WasAt As Integer = -1

    ' ONLY FOR FIRST OPEN FOLDER, TO SHOW ALL FILES
    Public Function ShowAlbum(Paths As IEnumerable(Of String)) As Boolean
        ' Refuses while a track is playing so the queue is not replaced under it; otherwise the
        ' queue is emptied, At reset and the paths appended before Cover runs.
        If Busy() Then Return False

        Queue.Clear()
        At = -1
        Keep(Paths, Queue.Count)
        Cover()

        Return True
    End Function

    ' INSERT HERE NO CLEAR
    Public Sub Insert(Paths As IEnumerable(Of String), Where As Integer)
        Keep(Paths, Where)
    End Sub

    Public Sub Gather(Paths As IEnumerable(Of String), Where As Integer)
        Gather(Paths, Where, False)
    End Sub

    Private Sub Gather(Paths As IEnumerable(Of String), Where As Integer, ThenPlay As Boolean)

        ' Stood runs here on the caller's thread; a Nothing Paths gives Nothing, and empty results
        ' are dropped.
        Dim All As List(Of String) =
            Paths?.Select(AddressOf Stood) _
                  .Where(Function(P) Not String.IsNullOrEmpty(P)) _
                  .ToList
        If All Is Nothing OrElse All.Count = 0 Then Exit Sub

        'If none of them is a folder, just add the ones that will play
        If Not All.Any(AddressOf Directory.Exists) Then
            ' With no folders there is nothing slow to do, so the paths land at once on this
            ' thread.
            Landed(All, Where, ThenPlay)
            Exit Sub
        End If

        'Gather folder expansions in the background but send their audible files
        'onto the screen for play on the thread that the user did it on
        Waiting(True)
        ' The folder scan runs off the UI thread, and BeginInvoke posts the result back to the
        ' control's thread; plain files stay in their place among the expanded folders.
        Task.Run(
            Sub()
                Dim Found = All.SelectMany(Function(P) If(Directory.Exists(P), Gathered(P),
                                                      New List(Of String) From {P})).ToList
                BeginInvoke(
                    Sub()
                        ' Waiting is switched off before Landed so the busy state ends even if
                        ' Landed fails.
                        Waiting(False)
                        Landed(Found, Where, ThenPlay)
                    End Sub)
            End Sub)
    End Sub

    Private Sub Landed(Found As List(Of String), Where As Integer, ThenPlay As Boolean)
        ' Place is the clamped insert position, not the playing index. PlayLast's
        ' Integer.MaxValue becomes Queue.Count (append), and a negative Where becomes 0.
        Dim Place = Math.Max(0, Math.Min(Queue.Count, Where))
        ' PlayAt only runs when the queue actually grew, so a batch that adds nothing does not
        ' start playback.
        Dim Before = Queue.Count
        Keep(Found, Place)
        ' Place is where the batch starts, so the first new track plays.
        If ThenPlay AndAlso Queue.Count > Before Then PlayAt(Place)
    End Sub

    Public Sub PlayNow(Paths As IEnumerable(Of String))
        ' Clearing first means the batch lands at index 0 and its first track plays.
        Clear()
        Gather(Paths, 0, True)
    End Sub

    Public Sub PlayNext(Paths As IEnumerable(Of String))
        ' Inserts right after the playing entry, for example at 4 when At = 3, or at the top when
        ' nothing plays.
        Gather(Paths, If(Busy, At + 1, 0), False)
    End Sub

    Public Sub PlayLast(Paths As IEnumerable(Of String))
        Gather(Paths, Integer.MaxValue, False)
    End Sub

    Public Function ShowFolder(FolderPath As String) As Boolean
        ' Wraps the single folder in an array for ShowFolders.
        Return ShowFolders({FolderPath})
    End Function

#End Region

End Class
