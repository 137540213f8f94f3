Imports System.Globalization
Imports System.Linq
Imports System.Text

' The iCalendar reader and writer for a single event. Timed dates go to
' the file in UTC, so a mirrored file places its events right on every
' machine. Nothing here touches the disc: the caller reads the text and
' writes it back.
Public NotInheritable Class CalendarIcs

    Private Sub New()
    End Sub

    Private Const UtcFormat As String = "yyyyMMdd'T'HHmmss'Z'"
    Private Const DateFormat As String = "yyyyMMdd"

    Public Shared Function Written(Entry As CalendarEvent, Zone As TimeZoneInfo,
                                    Stamp As Date) As String
        ' The Stamp goes out as it stands under the literal Z, because the format does no
        ' conversion, so it must already be UTC.
        Dim Lines As New System.Collections.Generic.List(Of String) From {
            "BEGIN:VCALENDAR",
            "VERSION:2.0",
            "PRODID:-//Norbenia//Desktop Minder//EN",
            "BEGIN:VEVENT",
            "UID:" & Escaped(Entry.Id),
            "DTSTAMP:" & Stamp.ToString(UtcFormat, CultureInfo.InvariantCulture)}
        ' DTSTART;VALUE=DATE carries an all-day run; a timed event runs as
        ' UTC so any machine can place it.
        If Entry.AllDay Then
            Lines.Add("DTSTART;VALUE=DATE:" & Entry.Start.ToString(DateFormat, CultureInfo.InvariantCulture))
            Lines.Add("DTEND;VALUE=DATE:" & Entry.Finish.ToString(DateFormat, CultureInfo.InvariantCulture))
        Else
            Lines.Add("DTSTART:" & ToUtc(Entry.Start, Zone).ToString(UtcFormat, CultureInfo.InvariantCulture))
            Lines.Add("DTEND:" & ToUtc(Entry.Finish, Zone).ToString(UtcFormat, CultureInfo.InvariantCulture))
        End If
        ' An empty or missing value writes no line at all. An event with no title therefore
        ' reads back as "(No title)".
        AddText(Lines, "SUMMARY", Entry.Title)
        AddText(Lines, "LOCATION", Entry.Place)
        AddText(Lines, "DESCRIPTION", Entry.Notes)
        If Entry.IsTentative Then Lines.Add("STATUS:TENTATIVE")
        If Entry.IsFree Then Lines.Add("TRANSP:TRANSPARENT")
        ' URL and X-DM-JOIN are read back without unescaping, so escaping them here would not
        ' round-trip.
        AddRaw(Lines, "URL", Entry.Page)
        AddRaw(Lines, "X-DM-JOIN", Entry.JoinAddress)
        AddText(Lines, "X-DM-RESPONSE", Entry.Response)
        AddText(Lines, "X-DM-KIND", Entry.Kind)
        Lines.Add("END:VEVENT")
        Lines.Add("END:VCALENDAR")
        Dim Builder As New StringBuilder()
        For Each Line As String In Lines
            Builder.Append(Folded(Line)).Append(vbCrLf)
        Next
        Return Builder.ToString
    End Function

    Private Shared Sub AddText(Lines As System.Collections.Generic.List(Of String),
                                Name As String, Value As String)
        If Not String.IsNullOrEmpty(Value) Then
            Lines.Add(Name & ":" & Escaped(Value))
        End If
    End Sub

    ' A link goes out unescaped, only cleared of breaks.
    Private Shared Sub AddRaw(Lines As System.Collections.Generic.List(Of String),
                               Name As String, Value As String)
        If Not String.IsNullOrEmpty(Value) Then
            Lines.Add(Name & ":" & Value.Replace(vbCr, "").Replace(vbLf, ""))
        End If
    End Sub

    Private Shared Function Escaped(Value As String) As String
        ' Line breaks become LF first, then backslashes are doubled before the other escapes
        ' add theirs, and LF turns into \n last so its backslash is not doubled. For example,
        ' a;b\c becomes a\;b\\c.
        Return Value.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).
            Replace("\", "\\").Replace(";", "\;").Replace(",", "\,").Replace(vbLf, "\n")
    End Function

    ' A line is limited to 75 octets, continued with a leading space; the
    ' cut must fall between characters, never inside a multi-byte one.
    Private Shared Function Folded(Line As String) As String
        Dim Builder As New StringBuilder(), Octets As Integer = 0, Cut As Integer = 0
        While Cut < Line.Length
            ' A surrogate pair is measured and copied as one unit, so a fold never lands
            ' between its halves.
            Dim Units As Integer = If(Char.IsHighSurrogate(Line(Cut)) AndAlso Cut + 1 < Line.Length AndAlso Char.IsLowSurrogate(Line(Cut + 1)), 2, 1)
            Dim Piece As String = Line.Substring(Cut, Units), Size As Integer = Encoding.UTF8.GetByteCount(Piece)
            ' The first line holds 75; each continuation begins with the
            ' space that counts among its 75.
            If Octets + Size > 75 Then Builder.Append(vbCrLf).Append(" ") : Octets = 1
            Builder.Append(Piece)
            Octets += Size
            Cut += Units
        End While
        Return Builder.ToString
    End Function

    Private Shared Function ToUtc(Wall As Date, Zone As TimeZoneInfo) As Date
        ' ConvertTimeToUtc rejects a Local or Utc kind paired with some other zone, and
        ' Unspecified lets any zone apply.
        Dim Local As Date = Date.SpecifyKind(Wall, DateTimeKind.Unspecified)
        Try
            ' A wall time skipped by the clock springing forward does not
            ' exist; it is held at the hour it slips to rather than left to
            ' be somewhere other than where it was set. A time falling back
            ' twice is read as the first of the two.
            If Zone.IsInvalidTime(Local) Then Local = Local.AddHours(1)
            ' Subtracting the larger offset gives the earlier instant. For example, 01:30 with
            ' offsets -4h and -5h gives 01:30 + 4h = 05:30 UTC, the first pass.
            If Zone.IsAmbiguousTime(Local) Then Return Local - Zone.GetAmbiguousTimeOffsets(Local).Max()
            Return TimeZoneInfo.ConvertTimeToUtc(Local, Zone)
        Catch OutOfRange As Exception
            Return Local
        End Try
    End Function

    ' The first VEVENT of the text, or Nothing when it has no UID or no
    ' readable start. An event without an end lasts a day if it is
    ' all-day, else an instant.
    Public Shared Function Read(Text As String, CalendarId As String,
                                 Zone As TimeZoneInfo) As CalendarEvent
        Dim StartAt As Date, FinishAt As Date
        Dim EndAllDay As Boolean
        Try
            If String.IsNullOrEmpty(Text) Then Return Nothing
            Dim Id As String = "", Title As String = "", Place As String = "",
                 Notes As String = "", Page As String = "", JoinAddress As String = "",
                 Response As String = "", Kind As String = "", Status As String = "", Transp As String = ""
            Dim AllDay As Boolean = False, Dated As Boolean = False, Ended As Boolean = False,
                 InEvent As Boolean = False, Done As Boolean = False, Nested As Integer = 0
            For Each Line As String In Unfolded(Text)
                Dim Name As String = "", Params As String = "", Value As String = ""
                If Split(Line, Name, Params, Value) Then
                    If Name = "BEGIN" AndAlso Value.Equals("VEVENT", StringComparison.OrdinalIgnoreCase) Then
                        ' A second VEVENT after one has closed ends the scan, so only the
                        ' first event is read.
                        If Done Then Exit For
                        InEvent = True
                    ElseIf Name = "END" AndAlso Value.Equals("VEVENT", StringComparison.OrdinalIgnoreCase) Then
                        ' An END with no open event does not count as a finished one.
                        If InEvent Then Done = True
                        InEvent = False
                    ElseIf InEvent AndAlso Name = "BEGIN" Then
                        ' A component nested in the event, such as an alarm, keeps its own
                        ' properties, which are not the event's.
                        Nested += 1
                    ElseIf InEvent AndAlso Name = "END" Then
                        If Nested > 0 Then Nested -= 1
                    ElseIf InEvent AndAlso Nested = 0 Then
                        Select Case Name
                            Case "UID" : Id = Unescaped(Value)
                            Case "SUMMARY" : Title = Unescaped(Value)
                            Case "LOCATION" : Place = Unescaped(Value)
                            Case "DESCRIPTION" : Notes = Unescaped(Value)
                            Case "URL" : Page = Value
                            Case "X-DM-JOIN" : JoinAddress = Value
                            Case "X-DM-RESPONSE" : Response = Unescaped(Value)
                            Case "X-DM-KIND" : Kind = Unescaped(Value)
                            Case "STATUS" : Status = Value.ToUpperInvariant()
                            Case "TRANSP" : Transp = Value.ToUpperInvariant()
                            ' A repeated property overwrites the earlier one, so the last one
                            ' wins. Only DTSTART decides whether the event is all-day.
                            Case "DTSTART" : Dated = Moment(Params, Value, Zone, StartAt, AllDay)
                            Case "DTEND" : Ended = Moment(Params, Value, Zone, FinishAt, EndAllDay)
                        End Select
                    End If
                End If
            Next
            If Id = "" OrElse Not Dated Then Return Nothing
            ' For example, an all-day start on the 4th with no end finishes on the 5th, while
            ' a timed start with no end finishes at the start.
            If Not Ended Then FinishAt = If(AllDay, StartAt.AddDays(1), StartAt)
            Return New CalendarEvent() With {
                .Id = Id, .CalendarId = CalendarId,
                .Title = If(Title = "", "(No title)", Title), .Place = Place, .Notes = Notes,
                .Start = StartAt, .Finish = FinishAt, .AllDay = AllDay,
                .Response = Response, .IsFree = Transp = "TRANSPARENT", .IsTentative = Status = "TENTATIVE", .Page = Page,
                .JoinAddress = JoinAddress, .Kind = Kind}
        Catch Ignored As Exception
            ' Any failure while reading yields Nothing rather than a half-filled event.
            Return Nothing
        End Try
    End Function

    ' The text's lines, every continuation unfolded.
    Private Shared Function Unfolded(Text As String) As System.Collections.Generic.List(Of String)
        ' Breaks are made uniform before unfolding, so CR, LF or CRLF followed by a space or
        ' tab all join. For example, "SUMMARY:Lo" CRLF " ng" becomes "SUMMARY:Long".
        Return Text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf & " ", "").Replace(vbLf & vbTab, "").Split(CChar(vbLf)).ToList()
    End Function

    ' Cuts a content line into its upper-case name, its parameters and its
    ' value at the first colon outside quotes.
    Private Shared Function Split(Line As String, ByRef Name As String, ByRef Params As String,
                                  ByRef Value As String) As Boolean
        Dim Quoted As Boolean = False
        Dim Colon As Integer = -1
        For At As Integer = 0 To Line.Length - 1
            ' A colon inside a quoted parameter value does not end the name.
            If Line(At) = """"c Then Quoted = Not Quoted
            If Line(At) = ":"c AndAlso Not Quoted Then
                Colon = At
                Exit For
            End If
        Next
        ' A line with no colon, or with nothing before it, is not a property. This covers the
        ' blank lines left by the split.
        If Colon < 1 Then Return False
        Dim Head As String = Line.Substring(0, Colon)
        Value = Line.Substring(Colon + 1)
        Dim Semi As Integer = Head.IndexOf(";"c)
        If Semi < 0 Then
            ' Names are upper-cased so matching ignores case, while values keep their case.
            Name = Head.ToUpperInvariant()
            Params = ""
        Else
            Name = Head.Substring(0, Semi).ToUpperInvariant()
            Params = Head.Substring(Semi + 1)
        End If
        Return True
    End Function

    ' The point in time a line stands for: a value of the day kind is one
    ' whole day, read from its start; a value of the moment kind is a UTC
    ' reading, or a zone's reading, brought to the given zone.
    Private Shared Function Moment(Params As String, Value As String, Zone As TimeZoneInfo,
                                   ByRef Result As Date, ByRef AllDay As Boolean) As Boolean
        Dim Text As String = Value.Trim()
        Dim Whole As Date
        ' VALUE=DATE is also a substring of VALUE=DATE-TIME, so that case is excluded. A bare
        ' value of exactly 8 characters is a day as well.
        If (Params.IndexOf("VALUE=DATE", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
            Params.IndexOf("VALUE=DATE-TIME", StringComparison.OrdinalIgnoreCase) < 0) OrElse Text.Length = 8 Then
            ' Only the first 8 characters are read, so a time after a VALUE=DATE value is
            ' dropped.
            If Not Date.TryParseExact(Text.Substring(0, Math.Min(8, Text.Length)), DateFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, Whole) Then Return False
            ' A day carries no zone and is never shifted.
            Result = Date.SpecifyKind(Whole, DateTimeKind.Unspecified) : AllDay = True : Return True
        End If
        AllDay = False
        If Text.EndsWith("Z", StringComparison.OrdinalIgnoreCase) Then
            Dim Instant As Date
            ' Upper-casing lets a lower-case t or z match the literal letters of the format.
            If Not Date.TryParseExact(Text.ToUpperInvariant(), UtcFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, Instant) Then Return False
            ' ConvertTimeFromUtc takes an Unspecified kind as UTC.
            Result = TimeZoneInfo.ConvertTimeFromUtc(Date.SpecifyKind(Instant, DateTimeKind.Unspecified), Zone)
            Return True
        End If
        Dim WallClock As Date
        If Not Date.TryParseExact(Text, "yyyyMMdd'T'HHmmss", CultureInfo.InvariantCulture, DateTimeStyles.None, WallClock) Then Return False
        Dim At As Date = Date.SpecifyKind(WallClock, DateTimeKind.Unspecified)
        Dim Elsewhere As TimeZoneInfo = ZoneNamed(Params)
        ' Without a known TZID, the wall time is taken as already in Zone. With one, it passes
        ' through UTC using ToUtc's gap and overlap rules.
        If Elsewhere Is Nothing Then Result = At Else Result = TimeZoneInfo.ConvertTimeFromUtc(Date.SpecifyKind(ToUtc(At, Elsewhere), DateTimeKind.Unspecified), Zone)
        Return True
    End Function

    Private Shared Function ZoneNamed(Params As String) As TimeZoneInfo
        For Each Param As String In Params.Split(";"c)
            If Param.StartsWith("TZID=", StringComparison.OrdinalIgnoreCase) Then
                Try
                    ' Only the first TZID counts, with its quotes stripped. An id the system
                    ' does not know leaves the time floating.
                    Return TimeZoneInfo.FindSystemTimeZoneById(Param.Substring(5).Trim(""""c))
                Catch Ignored As Exception
                    Return Nothing
                End Try
            End If
        Next
        Return Nothing
    End Function

    Private Shared Function Unescaped(Value As String) As String
        Dim Builder As New StringBuilder()
        Dim Cut As Integer = 0
        While Cut < Value.Length
            ' \n or \N becomes LF, and any other escaped character stands for itself, so \\
            ' reads as \ and \; reads as ;. A lone trailing backslash is kept.
            If Value(Cut) = "\"c AndAlso Cut + 1 < Value.Length Then
                Dim After As Char = Value(Cut + 1)
                Builder.Append(If(After = "n"c OrElse After = "N"c, vbLf, After.ToString()))
                Cut += 2
            Else
                Builder.Append(Value(Cut))
                Cut += 1
            End If
        End While
        Return Builder.ToString
    End Function

End Class
