''' <summary>
''' The rules by which watching a video is recorded and judged.
''' </summary>
Public NotInheritable Class WatchRules

  ''' <summary>
  ''' How many seconds in a video counts as having watched it.
  ''' </summary>
  Public Shared LookSeconds As Int32 = 60

  ''' <summary>
  ''' How often, in seconds, the position of what is playing is recorded.
  ''' </summary>
  Public Shared CheckpointSeconds As Int32 = 10

  ''' <summary>
  ''' How close to the end counts as finished — a few minutes, scaled
  ''' down for a short video.  With no known length nothing counts.
  ''' </summary>
  Public Const FinishSeconds As Int32 = 300

  ''' <summary>
  ''' How many seconds before the recorded position a resumed video starts.
  ''' </summary>
  Public Const BackSeconds As Int32 = 5

  ''' <summary>
  ''' The exact format, in UTC, a stamp is written in.
  ''' </summary>
  Private Const StampFormat As String = "yyyy-MM-dd'T'HH:mm:ss'Z'"

  Private Sub New()
  End Sub

  ''' <summary>
  ''' Whether enough has been seen to count the video watched.
  ''' </summary>
  Public Shared Function Counts(PositionSeconds As Int64) As Boolean
    ' With the default of 60, position 59 does not count and 60 does. LookSeconds is a shared
    ' field and may be changed at run time.
    Return PositionSeconds >= LookSeconds
  End Function

  ''' <summary>
  ''' Whether the video is finished: within FinishSeconds of its end,
  ''' or a tenth of its length for a short one.  Without a known
  ''' length, nothing is finished.
  ''' </summary>
  Public Shared Function IsFinished(PositionSeconds As Int64,
                                    LengthSeconds As Int64) As Boolean

    If LengthSeconds <= 0 Then Return False

    ' A 7200 s video allows min(300, 720) = 300 s, so it is finished from position 6900. A 600 s
    ' video allows 60 s, finished from 540. A position past the end always counts.
    Return (LengthSeconds - PositionSeconds) <=
      Math.Min(FinishSeconds, LengthSeconds / 10.0)

  End Function

  ''' <summary>
  ''' The second a resumed video starts at — a little before where it
  ''' stopped, never below 0 nor past its length.
  ''' </summary>
  Public Shared Function StartFor(ResumeSeconds As Int64, LengthSeconds As Int64) As Int64

    ' Resuming at 3 starts at 0, and at 125 starts at 120. With length 100, a resume at 200 starts
    ' at 100. A length of 0 or less sets no cap.
    Dim start As Int64 = Math.Max(0, ResumeSeconds - BackSeconds)

    If LengthSeconds > 0 Then start = Math.Min(start, LengthSeconds)

    Return start

  End Function

  ''' <summary>
  ''' A moment as written in the journal (always in UTC).
  ''' </summary>
  Public Shared Function StampText(Utc As DateTime) As String
    ' A value whose Kind is Unspecified is taken as local and shifted. The invariant culture keeps
    ' the text the same on every machine.
    Return Utc.ToUniversalTime().ToString(StampFormat, System.Globalization.CultureInfo.InvariantCulture)
  End Function

  ''' <summary>
  ''' The moment a journal stamp stands for, or Nothing if the text is
  ''' not such a stamp.
  ''' </summary>
  Public Shared Function ParseStamp(Text As String) As DateTime?

    Dim At As DateTime
    ' Appending "" turns Nothing into "". The result has Kind Utc.
    If DateTime.TryParseExact((Text & "").Trim(), StampFormat,
                              System.Globalization.CultureInfo.InvariantCulture,
                              System.Globalization.DateTimeStyles.AssumeUniversal Or
                                System.Globalization.DateTimeStyles.AdjustToUniversal, At) Then
      Return At
    End If

    Return Nothing

  End Function

  ''' <summary>
  ''' A UTC moment shown in local time, for a list.
  ''' </summary>
  Public Shared Function LocalText(Utc As DateTime) As String
    Return LocalDates.ForList(Utc.ToUniversalTime().ToLocalTime())
  End Function

  ''' <summary>
  ''' Resume seconds shown as a clock, e.g. "00:24:07".
  ''' </summary>
  Public Shared Function ResumeText(Seconds As Int64) As String

    ' Negative seconds show as zero. Hours do not wrap: 1447 gives "00:24:07" and 90000 gives
    ' "25:00:00".
    Dim Second As Int64 = Math.Max(0, Seconds)
    Return String.Format(System.Globalization.CultureInfo.InvariantCulture,
      "{0:00}:{1:00}:{2:00}",
      Second \ 3600,
      (Second \ 60) Mod 60,
      Second Mod 60)

  End Function

  ''' <summary>
  ''' The opposite of ResumeText: the seconds an "00:24:07" stands for,
  ''' or Nothing when the text is not such a clock.
  ''' </summary>
  Public Shared Function ParseClock(Text As String) As Int64?

    ' Exactly three parts are needed. Minutes and seconds are not range-checked, so "00:75:00"
    ' gives 4500.
    Dim parts As String() = (Text & "").Trim().Split(":"c)
    If parts.Length <> 3 Then Return Nothing

    Dim hours As Int64? = ParseSeconds(parts(0))
    Dim minutes As Int64? = ParseSeconds(parts(1))
    Dim seconds As Int64? = ParseSeconds(parts(2))
    If Not (hours.HasValue AndAlso minutes.HasValue AndAlso seconds.HasValue) Then Return Nothing

    Return hours.Value * 3600 + minutes.Value * 60 + seconds.Value

  End Function

  ''' <summary>
  ''' A moment written in local time, returned in UTC — or Nothing.
  ''' </summary>
  Public Shared Function ParseLocal(Text As String) As DateTime?

    Dim At As DateTime
    Dim flags As System.Globalization.DateTimeStyles =
      System.Globalization.DateTimeStyles.AssumeLocal Or
      System.Globalization.DateTimeStyles.AdjustToUniversal

    ' The current culture's short date and time are tried first, then the fixed form. Neither
    ' accepts seconds.
    If DateTime.TryParseExact((Text & "").Trim(), "g",
                              System.Globalization.CultureInfo.CurrentCulture, flags, At) Then
      Return At
    End If

    If DateTime.TryParseExact((Text & "").Trim(), "yyyy-MM-dd HH:mm",
                              System.Globalization.CultureInfo.InvariantCulture, flags, At) Then
      Return At
    End If

    Return Nothing

  End Function

  ''' <summary>
  ''' A count of seconds as written: whole, no sign, no dots — or Nothing.
  ''' </summary>
  Public Shared Function ParseSeconds(Text As String) As Int64?
    Dim Out As Int64
    ' NumberStyles.None refuses signs, inner spaces, group separators and decimal points, so "-5"
    ' and "1,000" give Nothing. A value too big for an Int64 also gives Nothing.
    If Int64.TryParse((Text & "").Trim(), System.Globalization.NumberStyles.None,
                      System.Globalization.CultureInfo.InvariantCulture, Out) Then Return Out
    Return Nothing
  End Function

  ''' <summary>
  ''' A journal line marking a video as done, or as never to be watched.
  ''' </summary>
  Public Shared Function DoneText(Utc As DateTime) As String
    Return "done@" & StampText(Utc)
  End Function

  Public Shared Function NeverText(Utc As DateTime) As String
    Return "never@" & StampText(Utc)
  End Function

  ''' <summary>
  ''' One journal line — position, length and the moment it was taken.
  ''' </summary>
  Public Shared Function JournalText(PositionSeconds As Int64,
                                  LengthSeconds As Int64,
                                  Utc As DateTime) As String
    ' For example, 125 s into a 3600 s video gives "125/3600@" followed by the stamp.
    Return PositionSeconds.ToString(System.Globalization.CultureInfo.InvariantCulture) & "/" &
      LengthSeconds.ToString(System.Globalization.CultureInfo.InvariantCulture) & "@" &
      StampText(Utc)
  End Function

  ''' <summary>
  ''' The reverse of JournalText, or Nothing if the line is not one,
  ''' or has no length.
  ''' </summary>
  Public Shared Function ParseJournal(Text As String) As JournalEntry

    ' A line needs exactly one "@" and exactly one "/"; the stamp itself contains neither.
    Dim halves As String() = (Text & "").Split("@"c)
    If halves.Length <> 2 Then Return Nothing

    Dim two As String() = halves(0).Split("/"c)
    If two.Length <> 2 Then Return Nothing

    Dim position As Int64? = ParseSeconds(two(0))
    Dim length As Int64? = ParseSeconds(two(1))
    Dim when_ As DateTime? = ParseStamp(halves(1))
    If Not (position.HasValue AndAlso length.HasValue AndAlso when_.HasValue) Then Return Nothing
    ' A length of 0 is refused, but the position is not checked against the length.
    If length.Value <= 0 Then Return Nothing

    Return New JournalEntry(position.Value, length.Value, when_.Value, WatchKind.Place)

  End Function

  ''' <summary>
  ''' The reverse of DoneText and NeverText, and otherwise of JournalText.
  ''' </summary>
  Public Shared Function ParseKept(Text As String) As JournalEntry

    Dim halves As String() = (Text & "").Split("@"c)
    If halves.Length = 2 Then
      ' The mark is trimmed but compared case-sensitively, so "Done@..." is not a mark.
      Dim sort As String = halves(0).Trim()
      If sort = "done" OrElse sort = "never" Then
        Dim when_ As DateTime? = ParseStamp(halves(1))
        If Not when_.HasValue Then Return Nothing
        ' Marks carry position and length 0, so IsFinished always answers False for them.
        Return New JournalEntry(0, 0, when_.Value, If(sort = "done", WatchKind.Done, WatchKind.Never))
      End If
    End If

    ' A "done" or "never" line with a bad stamp returns Nothing above, before reaching this.
    Return ParseJournal(Text)

  End Function

  ''' <summary>
  ''' Whether a file name can serve as a key in the journal.
  ''' </summary>
  Public Shared Function Keyable(FileName As String) As Boolean

    If String.IsNullOrWhiteSpace(FileName) Then Return False
    ' A name with "=" anywhere, or starting with "[", ";" or "'", is refused. The same marks later
    ' in the name are allowed.
    If FileName.Contains("="c) Then Return False

    For Each mark As String In {"[", ";", "'"}
      If FileName.StartsWith(mark, StringComparison.Ordinal) Then Return False
    Next

    Return True

  End Function

  ''' <summary>
  ''' What sort of journal line an entry is: a position, or a video
  ''' marked done or never to be watched.
  ''' </summary>
  Public Enum WatchKind
    Place
    Done
    Never
  End Enum

  ''' <summary>
  ''' One line of the journal — a position and length and when they
  ''' were taken, or a mark and when it was made.
  ''' </summary>
  Public NotInheritable Class JournalEntry

    Public ReadOnly Position As Int64
    Public ReadOnly Length As Int64
    Public ReadOnly WhenUtc As DateTime
    Public ReadOnly Kind As WatchKind

    ''' <summary>
    ''' Every field is read-only, so an entry never changes after it is made. The kind defaults to a
    ''' position.
    ''' </summary>
    Public Sub New(NewPosition As Int64, NewLength As Int64, NewWhenUtc As DateTime,
                   Optional NewKind As WatchKind = WatchKind.Place)
      Position = NewPosition
      Length = NewLength
      WhenUtc = NewWhenUtc
      Kind = NewKind
    End Sub

  End Class

End Class
