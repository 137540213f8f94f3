''' <summary>
''' Decides when a torrent with peers waiting should be nudged for fresh
''' peers, waiting longer after each nudge.
''' </summary>
Public NotInheritable Class PeerNudging
    ''' <summary>
    ''' Ceiling for any pause between nudges; it also caps the tracker's own minimum gap.
    ''' </summary>
    Public Const LongSeconds As Double = 1800

    ''' <summary>How long to wait after the Nth nudge before the (N+1)th -
    ''' unless the tracker's own minimum gap is already longer.</summary>
    Public Shared ReadOnly BackoffSeconds() As Double = {60, 120, 300, 600}

    ''' <summary>How long to wait, at least, before nudge number N+1, once N
    ''' nudges have already happened. Grows toward the LongSeconds ceiling.</summary>
    ''' <param name="Nudges">How many nudges have already happened.</param>
    Public Shared Function GapAfter(ByVal Nudges As Integer) As Double
        ' No nudge yet means no pause. After 2 nudges the pause is 120 s; after 5 or more it is
        ' 1800 s.
        If Nudges <= 0 Then
            Return 0
        ElseIf Nudges <= BackoffSeconds.Length Then
            Return BackoffSeconds(Nudges - 1)
        Else
            Return LongSeconds
        End If
    End Function

    ''' <summary>Returns True when a nudge is due now, and records it.</summary>
    Public Shared Function Plan(ByVal Seen As Fact, ByVal Mind As Memory, ByVal Now_ As Date) As Boolean
        If Not Seen.Running OrElse Seen.Blocked Then
            Mind.Forget()
            Return False
        End If
        ' Arriving is kept so that, once peers wait again, a rise is measured from the current
        ' count rather than from zero.
        If Seen.Waiting <= 0 Then
            Mind.Forget()
            Mind.Arriving = Seen.Arriving
            Return False
        End If
        ' A rise in Arriving restarts the backoff and the quiet clock.
        If Seen.Arriving > Mind.Arriving Then
            Mind.Nudges = 0
            Mind.QuietSince = Now_
        End If
        Mind.Arriving = Seen.Arriving
        ' Arriving is recorded before this return so an attempt in flight cannot hide a later
        ' rise.
        If Seen.InFlight Then Return False

        ' The wait counts only from the last rise in Arriving, and must reach 20 s.
        Dim WaitedFor As Double = Seen.LongestWaitSeconds
        If Mind.QuietSince <> Nothing Then
            WaitedFor = Math.Min(WaitedFor, (Now_ - Mind.QuietSince).TotalSeconds)
        End If
        If WaitedFor < 20 Then Return False

        If Mind.LastNudge <> Nothing Then
            ' Example: after 1 nudge with a tracker minimum of 90 s, wait 90 s; a tracker minimum
            ' of 3600 s is capped to 1800 s.
            If (Now_ - Mind.LastNudge).TotalSeconds < Math.Max(GapAfter(Mind.Nudges), Math.Min(Seen.TrackerMinSeconds, LongSeconds)) Then Return False
        End If
        Mind.Nudges += 1
        Mind.LastNudge = Now_
        Return True
    End Function

    ''' <summary>One torrent's memory across calls to <see cref="Plan"/>.</summary>
    Public NotInheritable Class Memory
        Public Nudges As Integer = 0
        Public LastNudge As Date = Nothing
        Public QuietSince As Date = Nothing
        Public Arriving As Integer = 0
        Public Sub Forget()
            Nudges = 0
            LastNudge = Nothing
            QuietSince = Nothing
            Arriving = 0
        End Sub
    End Class

    Public Structure Fact
        Public Running As Boolean
        Public Blocked As Boolean
        Public InFlight As Boolean
        Public Waiting As Integer
        ''' <summary>How long the longest wait has lasted, in seconds.</summary>
        Public LongestWaitSeconds As Double
        ''' <summary>A count that, whenever it rises, starts the pauses
        ''' between nudges over.</summary>
        Public Arriving As Integer
        ''' <summary>The minimum gap between tracker attempts for this
        ''' torrent, in seconds. The larger of this and the next pause is
        ''' how long to wait before nudging again.</summary>
        Public TrackerMinSeconds As Double
    End Structure
End Class
