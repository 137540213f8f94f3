Imports System.IO
Imports FenreVel

''' <summary>
''' Where the calendars and their events are kept: the Calendars folder of the PIM folder,
''' so they travel with it to the user's other PCs. Each calendar is an ini file there,
''' <c>Id.dmini</c>, holding its name, colours and source, with a folder of the same name
''' holding one iCalendar file (<see cref="CalendarIcs"/>) per event. A calendar that a
''' source (an <see cref="Engine_Calendar"/>) mirrors names the engine and its own id
''' there, and the days its copy covers.
''' </summary>
Public NotInheritable Class CalendarSink

    Private Const Section As String = "Calendar"
    Private Const Extension As String = ".dmini"

    ' The colours new calendars are given in turn.
    Private Shared ReadOnly Palette As Color() = {Color.SteelBlue, Color.SeaGreen, Color.Chocolate, Color.MediumPurple, Color.IndianRed, Color.Teal}

    Private Shared ReadOnly Gate As New Object
    ''' <summary>The calendars as last read, with the stem of each one's file; Nothing until read.</summary>
    Private Shared Held As List(Of KeyValuePair(Of String, CalendarInfo)) = Nothing

    Private Sub New()
    End Sub

    ''' <summary>The folder the calendars are kept in; made when it is not there yet.</summary>
    Public Shared Function Folder() As String
        Dim Pim As String = Mailboxes.PimPath()
        ' Without a PIM folder the calendars stay on this computer.
        Dim Where As String = If(Pim = "", Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Norbenia", "Desktop Minder", Mailboxes.CalendarsName),
                                 Path.Combine(Pim, Mailboxes.CalendarsName))
        Directory.CreateDirectory(Where)
        Return Where
    End Function

    ''' <summary>Forgets what was read, so the next call reads the folder again.</summary>
    Public Shared Sub Rescan()
        SyncLock Gate
            Held = Nothing
        End SyncLock
    End Sub

    ' The calendars with the stems of their files, read once until Rescan.
    Private Shared Function Read() As List(Of KeyValuePair(Of String, CalendarInfo))
        SyncLock Gate
            If Held IsNot Nothing Then Return Held
            Dim Found As New List(Of KeyValuePair(Of String, CalendarInfo))
            Try
                For Each One As String In Directory.GetFiles(Folder(), "*" & Extension).OrderBy(Function(F) F, StringComparer.OrdinalIgnoreCase)
                    Dim Stem As String = Path.GetFileNameWithoutExtension(One)
                    Dim Book As New IniFile(One)
                    If Book.ReadFailed Then Continue For
                    Dim Info As New CalendarInfo With {
                        .Name = Book.ValueOr(Section, "Name", Stem),
                        .Background = Colored(Book.ValueOr(Section, "Background", ""), Color.SteelBlue),
                        .Foreground = Colored(Book.ValueOr(Section, "Foreground", ""), Color.White),
                        .Shown = Book.BoolValue(Section, "Shown", True),
                        .Engine = Book.ValueOr(Section, "Engine", ""),
                        .ExternalId = Book.ValueOr(Section, "ExternalId", ""),
                        .IsPrimary = Book.BoolValue(Section, "Primary", False),
                        .ZoneName = Book.ValueOr(Section, "Zone", "")}
                    ' A local calendar goes by its file's name, a mirrored one by its source's.
                    Info.Id = If(Info.IsLocal, Stem, Info.Engine & ":" & Info.ExternalId)
                    Found.Add(New KeyValuePair(Of String, CalendarInfo)(Stem, Info))
                Next
            Catch ex As Exception
            End Try
            Held = Found
            Return Held
        End SyncLock
    End Function

    ' The stem of the calendar's file, "" when there is no such calendar.
    Private Shared Function StemOf(Id As String) As String
        For Each One In Read()
            If One.Value.Id = Id Then Return One.Key
        Next
        Return ""
    End Function

    ''' <summary>Every calendar, shown or hidden, each as a copy.</summary>
    Public Shared Function Calendars() As List(Of CalendarInfo)
        Return Read().Select(Function(One) One.Value.Copy()).ToList()
    End Function

    ''' <summary>The calendar with this Id, as a copy; Nothing when there is none.</summary>
    Public Shared Function CalendarOf(Id As String) As CalendarInfo
        Dim Found = Read().FirstOrDefault(Function(One) One.Value.Id = Id)
        Return Found.Value?.Copy()
    End Function

    ''' <summary>Makes a local calendar called Name (numbered when that is taken).</summary>
    Public Shared Function NewCalendar(Name As String) As CalendarInfo
        Dim Where As String = Folder()
        Dim Stem As String = Cleaned(Name)
        If Stem = "" Then Stem = "Calendar"
        Dim Count As Integer = Read().Count
        Dim Number As Integer = 1
        Dim Free As String = Stem
        While File.Exists(Path.Combine(Where, Free & Extension)) OrElse Directory.Exists(Path.Combine(Where, Free))
            Number += 1
            Free = Stem & " " & Number
        End While
        Dim Book As New IniFile(Path.Combine(Where, Free & Extension))
        Book.Value(Section, "Name") = Free
        Book.Value(Section, "Background") = ColorTranslator.ToHtml(Palette(Count Mod Palette.Length))
        Book.Save(True)
        Directory.CreateDirectory(Path.Combine(Where, Free))
        Rescan()
        Return CalendarOf(Free)
    End Function

    ''' <summary>Gives a local calendar a new name; its Id stays.</summary>
    Public Shared Function Rename(Id As String, NewName As String) As Boolean
        Return Written(Id, "Name", NewName, True)
    End Function

    ''' <summary>Shows or hides a calendar's events.</summary>
    Public Shared Sub SetShown(Id As String, Shown As Boolean)
        Written(Id, "Shown", If(Shown, Nothing, "False"), False)
    End Sub

    ' Writes one fact of a calendar; Nothing takes it out. Only local calendars when OnlyLocal.
    Private Shared Function Written(Id As String, Key As String, Value As String, OnlyLocal As Boolean) As Boolean
        Try
            Dim Info As CalendarInfo = CalendarOf(Id)
            If Info Is Nothing OrElse (OnlyLocal AndAlso Not Info.IsLocal) Then Return False
            Dim Book As New IniFile(Path.Combine(Folder(), StemOf(Id) & Extension))
            If Value Is Nothing Then Book.Remove(Section, Key) Else Book.Value(Section, Key) = Value
            Dim Saved As Boolean = Book.Save(True)
            Rescan()
            Return Saved
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes a calendar and its events. A mirrored calendar is deleted only as an Orphan,
    ''' whose source is not installed.
    ''' </summary>
    Public Shared Sub DeleteCalendar(Id As String, Orphan As Boolean)
        Dim Info As CalendarInfo = CalendarOf(Id)
        If Info Is Nothing OrElse (Not Info.IsLocal AndAlso Not Orphan) Then Return
        Dim Stem As String = StemOf(Id)
        Try
            Dim Events As String = Path.Combine(Folder(), Stem)
            If Directory.Exists(Events) Then Directory.Delete(Events, True)
            File.Delete(Path.Combine(Folder(), Stem & Extension))
        Catch ex As Exception
        End Try
        Rescan()
    End Sub

    ''' <summary>
    ''' The events of the shown calendars that take place between FromTime and ToTime (ToTime
    ''' not included), in the zone given.
    ''' </summary>
    Public Shared Function Events(FromTime As Date, ToTime As Date, Zone As TimeZoneInfo) As List(Of CalendarEvent)
        Dim Found As New List(Of CalendarEvent)
        For Each One In Read()
            If Not One.Value.Shown Then Continue For
            Dim Where As String = Path.Combine(Folder(), One.Key)
            If Not Directory.Exists(Where) Then Continue For
            For Each Item As String In Directory.GetFiles(Where, "*.ics")
                Try
                    Dim Entry As CalendarEvent = CalendarIcs.Read(File.ReadAllText(Item), One.Value.Id, Zone)
                    If Entry Is Nothing Then Continue For
                    ' An event that lasts no time still counts on the moment it starts.
                    Dim Ends As Date = If(Entry.Finish > Entry.Start, Entry.Finish, Entry.Start.AddTicks(1))
                    If Entry.Start < ToTime AndAlso Ends > FromTime Then Found.Add(Entry)
                Catch ex As Exception
                    ' A file that cannot be read is passed over.
                End Try
            Next
        Next
        Return Found
    End Function

    ''' <summary>
    ''' Writes an event into its calendar, a local one, as its own .ics file. An event without
    ''' an Id is given one. False when it could not be written.
    ''' </summary>
    Public Shared Function Save(Entry As CalendarEvent, Zone As TimeZoneInfo) As Boolean
        Try
            If Entry Is Nothing Then Return False
            Dim Info As CalendarInfo = CalendarOf(Entry.CalendarId)
            If Info Is Nothing OrElse Not Info.IsLocal Then Return False
            If Entry.Id = "" Then Entry.Id = Guid.NewGuid().ToString("N") & "@desktopminder"
            Dim Where As String = Path.Combine(Folder(), StemOf(Entry.CalendarId))
            Directory.CreateDirectory(Where)
            File.WriteAllText(Path.Combine(Where, Cleaned(Entry.Id) & ".ics"), CalendarIcs.Written(Entry, Zone, Date.UtcNow))
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Deletes one event of a calendar.</summary>
    Public Shared Sub Delete(CalendarId As String, EventId As String)
        Try
            Dim Stem As String = StemOf(CalendarId)
            If Stem = "" OrElse String.IsNullOrEmpty(EventId) Then Return
            Dim Item As String = Path.Combine(Folder(), Stem, Cleaned(EventId) & ".ics")
            If File.Exists(Item) Then File.Delete(Item)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' True when the calendars mirrored from the engine EngineKey hold the days from FromDay up
    ''' to ToDay: each names a copy covering them (From and To, yyyy-MM-dd).
    ''' </summary>
    Public Shared Function Covers(EngineKey As String, FromDay As Date, ToDay As Date) As Boolean
        Dim Mirrored = Read().Where(Function(One) String.Equals(One.Value.Engine, EngineKey, StringComparison.OrdinalIgnoreCase)).ToList()
        If Mirrored.Count = 0 Then Return False
        For Each One In Mirrored
            Dim Book As New IniFile(Path.Combine(Folder(), One.Key & Extension))
            Dim Opens As Date, Closes As Date
            If Not Date.TryParseExact(Book.ValueOr(Section, "From", ""), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, Opens) OrElse
               Not Date.TryParseExact(Book.ValueOr(Section, "To", ""), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, Closes) Then Return False
            If Opens > FromDay.Date OrElse Closes < ToDay.Date Then Return False
        Next
        Return True
    End Function

    ' A colour as written, #RRGGBB or a name; Otherwise when it cannot be read.
    Private Shared Function Colored(Text As String, Otherwise As Color) As Color
        Try
            If Text = "" Then Return Otherwise
            Return ColorTranslator.FromHtml(Text)
        Catch ex As Exception
            Return Otherwise
        End Try
    End Function

    ' The text with the characters a file name cannot hold made into "_".
    Private Shared Function Cleaned(Text As String) As String
        Dim Made As New Text.StringBuilder
        For Each Code As Char In If(Text, "").Trim
            Made.Append(If(Array.IndexOf(Path.GetInvalidFileNameChars, Code) >= 0, "_"c, Code))
        Next
        Return Made.ToString.TrimEnd("."c)
    End Function

End Class
