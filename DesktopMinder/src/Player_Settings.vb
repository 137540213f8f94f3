Imports System.IO
Imports FenreVel

''' <summary>
''' Keeps the settings of the player and the queue between restarts.
''' The settings may be wanted without a queue, to read or write where the queue is not.
''' </summary>
Public NotInheritable Class Player_Settings

    Private Const KeyFades As String = "Crossfade"
    Private Const KeyJoin As String = "CrossfadeJoin"
    Private Const KeyRepeat As String = "Repeat"
    Private Const KeyLeveling As String = "VolumeLeveling"
    Private Const KeyVolume As String = "Volume"
    Private Const KeyMuted As String = "Muted"

    Private Sub New()
    End Sub

    ''' <summary>False when there is no storage to touch.</summary>
    Public Shared Property Persisting As Boolean = True

    ''' <summary>The level of the player, clamped to 0..100.</summary>
    ''' <remarks>Parses a level from storage; a bad value keeps the given fallback.</remarks>
    Public Shared Function ParseLevel(Text As String, Fallback As Integer) As Integer
        Dim Value As Integer
        ' A value that does not parse in the invariant culture gives back the fallback untouched,
        ' so an empty or garbled entry costs nothing.
        If Not Integer.TryParse(Text, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, Value) Then Return Fallback
        ' Out of range values are pulled in rather than refused: 150 becomes 100, and -5 becomes
        ' 0.
        Return Math.Max(0, Math.Min(100, Value))
    End Function

    ''' <summary>Saves the level of the player across the restart.</summary>
    Public Shared Sub SaveLevel()
        ' Nothing is written when Persisting is False, and a failure of the storage never reaches
        ' the caller.
        If Not Persisting Then Return
        Try
            Using Key As New SystemRegistry("", Nothing)
                ' Written in the invariant culture so that ParseLevel reads it back the same on
                ' any machine.
                Key.Value(KeyVolume) = PlayerLevel.Volume.ToString(Globalization.CultureInfo.InvariantCulture)
                Key.Value(KeyMuted) = PlayerLevel.Muted.ToString
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Brings the saved level back over the fresh defaults, a bad value being left alone.</summary>
    Public Shared Sub LoadLevel()
        If Not Persisting Then Return
        Try
            Using Key As New SystemRegistry("", Nothing)
                ' The current volume is the fallback, so a missing or bad entry leaves the default
                ' as it was.
                PlayerLevel.Volume = ParseLevel(Key.Value(KeyVolume), PlayerLevel.Volume)
                Dim Muted As Boolean
                If Boolean.TryParse(Key.Value(KeyMuted), Muted) Then PlayerLevel.Muted = Muted
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Saves the settings of the playing queue, such as a crossfade, at an exit.</summary>
    Public Shared Sub Save(Queue As PlaylistBox)
        If Not Persisting Then Return
        If Queue Is Nothing Then Return
        Try
            Using Key As New SystemRegistry("", Nothing)
                Key.Value(KeyFades) = Queue.Fades.ToString
                Key.Value(KeyJoin) = Queue.Join.ToString("0.##", Globalization.CultureInfo.InvariantCulture)
                Key.Value(KeyRepeat) = Queue.Repeat.ToString
                Key.Value(KeyLeveling) = ReplayGain.Mode.ToString
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Brings back the settings of the playing queue, from an earlier exit.</summary>
    Public Shared Sub Load(Queue As PlaylistBox)
        If Queue Is Nothing Then Return
        Try
            Using Key As New SystemRegistry("", Nothing)
                Dim Fade As PlaylistBox.Crossings
                ' Each setting is read alone, so one bad entry does not stop the rest; the names
                ' are matched without regard to case.
                If [Enum].TryParse(Key.Value(KeyFades), True, Fade) Then Queue.Fades = Fade
                Dim Crossing As Double
                If Double.TryParse(Key.Value(KeyJoin), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Crossing) Then Queue.Join = Crossing
                Dim Repeats As PlaylistBox.Repeats
                If [Enum].TryParse(Key.Value(KeyRepeat), True, Repeats) Then Queue.Repeat = Repeats
                Dim Leveling As ReplayGain.Modes
                ' The levelling mode is shared by the whole player, not kept on the queue.
                If [Enum].TryParse(Key.Value(KeyLeveling), True, Leveling) Then ReplayGain.Mode = Leveling
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Where the playing queue is saved between restarts.</summary>
    Public Shared Property QueueFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Norbenia", "Player Queue.txt")

    ''' <summary>
    ''' Where a film starts again, when it is brought back.
    ''' A film shorter than this many minutes starts again from its start; a longer one keeps its place.
    ''' </summary>
    Public Shared ReadOnly RestartInsideMinutes As Integer = 10

    ''' <summary>The place to start the playing track at again.</summary>
    Private Shared Function Place(Queue As PlaylistBox) As Long
        Try
            Dim [On] As Integer = Queue.Playing
            ' Nothing playing, an index past the end, or a track that is not a film all start
            ' again from 0.
            If [On] < 0 OrElse [On] >= Queue.Tracks.Count OrElse Not Playback.IsFilm(Queue.Tracks([On])) Then Return 0

            Dim Total As Long = Queue.Duration
            ' When the length is not known and nothing plays, the elapsed place is kept as it
            ' stands.
            If Total = 0 AndAlso Not Queue.IsPlaying Then Return Queue.Elapsed
            ' The minutes are turned to milliseconds in a Long: 10 × 60000 = 600000, so a
            ' nine-minute film starts over while a two-hour one keeps its place.
            Return If(Total >= RestartInsideMinutes * 60000L, Queue.Elapsed, 0)
        Catch ex As Exception
            ' Any failure falls back to the start of the track.
            Return 0
        End Try
    End Function

    ''' <summary>Saves the tracks to play next and where to resume, at an exit.</summary>
    Public Shared Sub SaveQueue(Queue As PlaylistBox, Optional Where As String = Nothing)
        If Queue Is Nothing Then Return
        If Not Persisting AndAlso String.IsNullOrEmpty(Where) Then Return
        If String.IsNullOrEmpty(Where) Then Where = QueueFile
        Try
            ' The file is the At line, then the Elapsed line, then one track to a line; LoadQueue
            ' reads any line starting with At= or Elapsed= as a setting and drops blank ones.
            Dim Lines As New List(Of String) From {
                "At=" & Queue.Playing.ToString(Globalization.CultureInfo.InvariantCulture),
                "Elapsed=" & Place(Queue).ToString(Globalization.CultureInfo.InvariantCulture)}
            Lines.AddRange(Queue.Tracks)
            Directory.CreateDirectory(Path.GetDirectoryName(Where))
            ' Written beside the file first and moved over it, so a stop partway through leaves
            ' the old queue whole.
            Dim Part As String = Where & ".part"
            File.WriteAllLines(Part, Lines)
            FenreVel.Net48.MoveFile(Part, Where, True)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Brings the playing queue back from the file at an exit, or from the file named.
    ''' </summary>
    Public Shared Sub LoadQueue(Queue As PlaylistBox, Optional Where As String = Nothing)
        If Queue Is Nothing Then Return
        If String.IsNullOrEmpty(Where) Then Where = QueueFile
        ' With no file the queue is left as it is.
        If Not File.Exists(Where) Then Return
        Try
            Dim Was As Integer = -1
            Dim At As Long = 0
            Dim Tracks As New List(Of String)

            For Each Line In File.ReadAllLines(Where)
                If Line.StartsWith("At=", StringComparison.Ordinal) Then
                    ' A failed parse sets Was to 0, not back to -1, so a garbled At line cues the
                    ' first track; a later At line wins over an earlier one.
                    Integer.TryParse(Line.Substring(3), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, Was)
                ElseIf Line.StartsWith("Elapsed=", StringComparison.Ordinal) Then
                    Long.TryParse(Line.Substring(8), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, At)
                ElseIf Line.Trim <> "" Then
                    Tracks.Add(Line)
                End If
            Next

            ' A file with no tracks leaves the present queue alone rather than emptying it.
            If Tracks.Count = 0 Then Return
            Queue.Clear()
            Queue.Insert(Tracks, 0)
            ' The index is checked against the queue as rebuilt; one out of range cues nothing.
            If Was >= 0 AndAlso Was < Queue.Tracks.Count Then
                ' Only a film resumes partway; any other track is cued at its start.
                If Not Playback.IsFilm(Queue.Tracks(Was)) Then At = 0
                Queue.CueAt(Was, At)
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
