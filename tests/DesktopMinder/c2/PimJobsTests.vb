Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports DesktopMinder
Imports FenreVel
Imports Xunit

''' <summary>
''' Contacts, the calendar and the password book, opened in a view as the program opens
''' them. The PIM folder is in a temporary folder: the Desktop folder the program sees is one there.
''' </summary>
Public Class PimJobsTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder under the temporary path. The GUID in "N" form keeps
    ''' parallel or repeated runs apart, and Dispose deletes the folder recursively.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "PimJobsTests-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The 900 by 600 client area is filled by Host. ShowInTaskbar False keeps the test window off
    ''' the taskbar while it is shown.
    ''' </summary>
    Private ReadOnly Owner As New Form With {.ShowInTaskbar = False, .ClientSize = New Drawing.Size(900, 600)}
    Private ReadOnly Host As New Document_Host With {.Dock = DockStyle.Fill}
    ''' <summary>
    ''' This is read in a field initializer, before the constructor overwrites the variable, so
    ''' Dispose can put the old value back. If the variable was unset, the value is Nothing, and
    ''' restoring it clears the variable again.
    ''' </summary>
    Private ReadOnly WasDesktop As String = Environment.GetEnvironmentVariable("XDG_DESKTOP_DIR")
    ''' <summary>
    ''' This is captured before the constructor body installs a WindowsFormsSynchronizationContext,
    ''' so Dispose can restore whatever context the test runner had.
    ''' </summary>
    Private ReadOnly WasContext As SynchronizationContext = SynchronizationContext.Current

    Public Sub New()
        ' The Desktop folder is created before XDG_DESKTOP_DIR is pointed at it, so the variable
        ' never names a missing folder.
        Directory.CreateDirectory(Path.Combine(Folder, "Desktop"))
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", Path.Combine(Folder, "Desktop"))
        ' With this context installed, awaited work in the documents resumes on this thread, which
        ' owns the form and its controls.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        ' PimFolders.Ready and CalendarSink.Rescan run only after the environment variable and the
        ' context are in place.
        PimFolders.Ready()
        CalendarSink.Rescan()
        Owner.Controls.Add(Host)
        ' What a document asks to open, the desktop opens in the same view.
        AddHandler Host.ItemActivated, Sub(Item) Host.OpenDocument(Item)
        ' The form is shown before any test opens a document in Host.
        Owner.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Disposing the form also disposes Host and the documents in it before the folder beneath
        ' them is deleted.
        Owner.Dispose()
        CalendarSink.Rescan()
        ' Any failure to delete is swallowed, so a file still held open does not fail the test
        ' during teardown.
        Try : Directory.Delete(Folder, True) : Catch : End Try
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", WasDesktop)
        SynchronizationContext.SetSynchronizationContext(WasContext)
    End Sub

    ''' <summary>
    ''' Opens Item through Host, as the document type [As] when one is given. It asserts that the
    ''' returned task finished with True, then hands back whatever Host now shows as current.
    ''' Callers cast the result, so a document of another type fails with InvalidCastException.
    ''' </summary>
    Private Function Opened(Item As FileItem, Optional [As] As Type = Nothing) As Document_Base
        Dim Opening = Host.OpenDocument(Item, [As])
        ' AndAlso reads Opening.Result only after Pumped reports the task complete, so the read
        ' never blocks on an unfinished task.
        Assert.True(Minder.Pumped(Function() Opening.IsCompleted) AndAlso Opening.Result, Item.FullName & " did not open.")
        Return Host.CurrentDocument
    End Function

    <Fact>
    Public Sub ABookOfCardsOpensAndACardIsEditedAndSaved()
        Dim Vcf As String = Path.Combine(Folder, "Friends.vcf")
        ' There are two cards, and only the first has an N line. Each has its own EMAIL, which is
        ' how the first card is found again later.
        File.WriteAllText(Vcf, "BEGIN:VCARD" & vbCrLf & "VERSION:3.0" & vbCrLf & "FN:Ada Lovelace" & vbCrLf & "N:Lovelace;Ada;;;" & vbCrLf &
                               "EMAIL:ada@example.com" & vbCrLf & "END:VCARD" & vbCrLf & "BEGIN:VCARD" & vbCrLf & "VERSION:3.0" & vbCrLf &
                               "FN:Charles Babbage" & vbCrLf & "EMAIL:charles@example.com" & vbCrLf & "END:VCARD" & vbCrLf)
        Dim Book = DirectCast(Opened(New FileItem(Vcf)), Document_Contacts)
        ' Two rows show that each BEGIN:VCARD to END:VCARD block became one row.
        Assert.Equal(2, Book.RowCount)
        ' A card chosen in the book opens on its own page.
        Book.SelectRows({Book.Contacts.WithEmail("ada@example.com").Uid})
        Assert.True(Book.EditChosen())
        Dim Card = DirectCast(Host.CurrentDocument, Document_Contact)
        ' The search for the field starts only once the card is still current and its Contents
        ' control exists.
        Assert.True(Minder.Pumped(Function() Host.CurrentDocument Is Card AndAlso Card.Contents IsNot Nothing))
        ' With searchAllChildren True, Find looks through nested containers. Single fails if no
        ' control, or more than one, has that name.
        Card.Contents.Controls.Find("txt_Nickname", True).Single().Text = "Enchantress"
        ' Typing into the field alone is expected to mark the card dirty.
        Assert.True(Card.IsDirty)
        Assert.True(Card.SaveDocument())
        ' After Forget(Vcf), For(Vcf) is expected to give the book as saved on disk, so the
        ' nickname check covers the write and not only the open card.
        ContactBooks.Forget(Vcf)
        Assert.Equal("Enchantress", ContactBooks.For(Vcf).WithEmail("ada@example.com").Nickname)
        ' The file itself must also hold the vCard NICKNAME property line.
        Assert.Contains("NICKNAME:Enchantress", File.ReadAllText(Vcf))
    End Sub

    <Fact>
    Public Sub TheCalendarShowsTheMonthAndKeepsAnEventInItsIcs()
        ' As the clock opens it.
        Dim Calendar = DirectCast(Opened(New FileItem("Calendar", "", Nothing, "Calendar", Nothing), GetType(Document_Calendar)), Document_Calendar)
        ' Month holds the first day of the current month, e.g. 1 March for any day in March.
        Assert.Equal(New Date(Date.Today.Year, Date.Today.Month, 1), Calendar.Month)
        ' New Event asks in its dialog; the title typed and OK pressed.
        Dim Ticks As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler Ticks.Tick,
            Sub()
                Dim Asked = Application.OpenForms.OfType(Of CalendarEventDialog)().FirstOrDefault(Function(F) F.Visible)
                If Asked Is Nothing Then Return
                ' The timer is stopped before the click, so a later tick cannot act on the same
                ' dialog a second time.
                Ticks.Stop()
                Asked.Controls.Find("txt_Title", True).Single().Text = "Dentist"
                Asked.AcceptButton.PerformClick()
            End Sub
        Ticks.Start()
        Calendar.NewEvent()
        ' The timer is disposed only after NewEvent returns, since the tick is what answers the
        ' dialog.
        Ticks.Dispose()
        ' Single requires exactly one .ics file anywhere under the sink's folder, searched
        ' recursively.
        Dim Written As String = Directory.GetFiles(CalendarSink.Folder(), "*.ics", SearchOption.AllDirectories).Single()
        Assert.Contains("SUMMARY:Dentist", File.ReadAllText(Written))
        ' Read back from the file by a calendar opened afresh.
        CalendarSink.Rescan()
        Dim Again = DirectCast(Opened(New FileItem("Calendar", "", Nothing, "Calendar", Nothing), GetType(Document_Calendar)), Document_Calendar)
        Dim Kept As CalendarEvent = Again.EntriesOn(Date.Today).Single()
        Assert.Equal("Dentist", Kept.Title)
        ' The event typed with only a title is expected to start at 9:00 today.
        Assert.Equal(Date.Today.AddHours(9), Kept.Start)
        ' The day, then the event, chosen in the grid: the detail pane gives its start and finish times.
        Dim Flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        ' The day is chosen before the event in that day, in the order a user clicks them in the
        ' grid.
        GetType(Document_Calendar).GetMethod("Grid_DayChosen", Flags).Invoke(Again, {Date.Today})
        GetType(Document_Calendar).GetMethod("Grid_EntryChosen", Flags).Invoke(Again, {Kept})
        Dim Details = DirectCast(GetType(Document_Calendar).GetField("Details", Flags).GetValue(Again), TextBox)
        ' "t" is the current culture's short time pattern, so the expected text follows the
        ' machine's culture rather than a fixed format.
        Assert.Contains(", " & Kept.Start.ToString("t") & " - " & Kept.Finish.ToString("t"), Details.Text)
    End Sub

    <Fact>
    Public Sub AnEventWithAnAlarmKeepsItsOwnTitleAndNotes()
        ' The VALARM carries its own SUMMARY and DESCRIPTION. The asserts check that the event's
        ' title and notes come from the VEVENT lines and are not overwritten by the alarm's.
        Dim Text As String = String.Join(vbCrLf, "BEGIN:VCALENDAR", "BEGIN:VEVENT", "UID:dentist-1", "DTSTART:20250310T090000Z",
                                         "SUMMARY:Dentist", "DESCRIPTION:Bring the card", "BEGIN:VALARM", "ACTION:DISPLAY",
                                         "SUMMARY:Soon", "DESCRIPTION:Reminder", "TRIGGER:-PT15M", "END:VALARM", "END:VEVENT", "END:VCALENDAR")
        ' DTSTART ends in Z, and the zone given is UTC.
        Dim Kept As CalendarEvent = CalendarIcs.Read(Text, "local", TimeZoneInfo.Utc)
        Assert.Equal("Dentist", Kept.Title)
        Assert.Equal("Bring the card", Kept.Notes)
    End Sub

    <Fact>
    Public Sub APasswordBookIsMadeLockedAndOpenedOnlyByItsPassphrase()
        ' The queue feeds Phraser one passphrase per prompt. An empty queue answers Nothing, which
        ' stands for a prompt that was given up.
        Dim Phrases As New Queue(Of String)
        ' The five Shared hooks are saved in a tuple and restored in Finally, so the replacements
        ' set here do not reach other tests.
        Dim Was = (Document_Passwords.NewPhraser, Document_Passwords.Phraser, Document_Passwords.Editor, Document_Passwords.HelloKey, Document_Passwords.WindowsKey)
        Document_Passwords.NewPhraser = Function(Where, Why) "correct horse battery staple"
        Document_Passwords.Phraser = Function(Where, Why) If(Phrases.Count = 0, Nothing, Phrases.Dequeue())
        ' Editor fills in the entry and returns True, as if the dialog was accepted.
        Document_Passwords.Editor = Function(Where, Entry, IsNew)
                                        Entry.Site = "Example"
                                        Entry.UserName = "ada"
                                        Entry.Password = "s3cret-pass"
                                        Return True
                                    End Function
        ' A PC of its own: the book is opened by its passphrase alone.
        Document_Passwords.HelloKey = Function(Giving) Task.FromResult(Of Byte())(Nothing)
        Document_Passwords.WindowsKey = Function(Giving) Nothing
        Try
            Dim Kept As String = Path.Combine(Folder, "Passwords.dmpass")
            ' The file is empty, and opening it is expected to make a new book protected by
            ' NewPhraser's passphrase.
            File.WriteAllBytes(Kept, Array.Empty(Of Byte))
            Dim Book = DirectCast(Opened(New FileItem(Kept)), Document_Passwords)
            Assert.True(Minder.Pumped(Function() Not Book.IsLocked), "The new book did not open.")
            Assert.True(Book.NewLogin())
            Assert.Equal({"Example"}, Book.Listed)
            Book.Lock()
            Assert.True(Book.IsLocked)
            Assert.Empty(Book.Listed)
            ' Once locked, the password text is not found in the file read as text.
            Assert.DoesNotContain("s3cret-pass", File.ReadAllText(Kept))
            ' A wrong passphrase is refused, and the asking given up leaves it locked.
            Phrases.Enqueue("wrong horse")
            ' The first prompt takes "wrong horse". If it prompts again, the queue is empty and
            ' Nothing comes back, so the unlock ends False and the book stays locked.
            Assert.False(Book.UnlockAsync().Result)
            Assert.True(Book.IsLocked)
            Phrases.Enqueue("correct horse battery staple")
            ' Result blocks until the unlock finishes. The queue now holds only the right phrase.
            Assert.True(Book.UnlockAsync().Result)
            Assert.Equal({"Example"}, Book.Listed)
        Finally
            Document_Passwords.NewPhraser = Was.Item1
            Document_Passwords.Phraser = Was.Item2
            Document_Passwords.Editor = Was.Item3
            Document_Passwords.HelloKey = Was.Item4
            Document_Passwords.WindowsKey = Was.Item5
        End Try
    End Sub

End Class
