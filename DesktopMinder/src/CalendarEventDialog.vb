' A modal editor for one CalendarEvent. The constructor lays out the controls in rows, fills them
' from the seed and keeps a copy of that seed. OK calls Problem and sets DialogResult to OK only
' when Problem returns an empty string. Show_ then calls Result, which writes the entered fields
' over a fresh copy of the kept seed. An all-day event hides both time pickers and is stored as
' midnight to the following midnight.
Imports System.ComponentModel

'''<summary>Modal editor for a single calendar event.</summary>
'''<remarks>
''' Built at run time as a view of the CalendarEvent it edits: Result copies
''' the seed and writes the fields back over it, so the stored event's other
''' fields are kept. Asking can be replaced to supply events without the dialog.
''' </remarks>
<DesignerCategory("Code")>
Partial Public Class CalendarEventDialog

    '''<summary>Shows the dialog and returns the entered event, or nothing if cancelled.</summary>
    Public Shared Asking As Func(Of IWin32Window, CalendarEvent, IList(Of CalendarInfo), CalendarEvent) =
        AddressOf Show_

    Private Shared Function Show_(Owner As IWin32Window, Seed As CalendarEvent,
                                  Calendars As IList(Of CalendarInfo)) As CalendarEvent
        Using Form As New CalendarEventDialog(Seed, Calendars)
            ' Result is read inside the Using block, before the form is disposed, so its controls
            ' can still be read. Any outcome other than OK returns Nothing.
            If Form.ShowDialog(Owner) = DialogResult.OK Then Return Form.Result()
        End Using
        Return Nothing
    End Function

    Private Const InputLeft As Integer = 84
    Private ReadOnly Original As CalendarEvent

    Public Sub New(Seed As CalendarEvent, Calendars As IList(Of CalendarInfo))
        Original = Seed.Copy()
        ' An empty Id on the seed is taken to mean a new event, which only changes the caption.
        Text = If(Seed.Id = "", "New Event", "Event")
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        Font = New Font("Segoe UI", 9)
        ClientSize = New Size(430, 400)

        ' Y moves down one row at a time. Row puts each caption at Y+4 so the label lines up with
        ' its 24-pixel input. Each time picker sits at 224, just right of its 130-wide date
        ' picker, which starts at 84.
        Dim Y As Integer = 14
        Row("Title", txt_Title, Y, 330)
        Y += 32
        Row("Calendar", cmb_Calendar, Y, 330)
        Y += 34 : chk_AllDay.Location = New Point(InputLeft, Y)
        Y += 28 : Row("Starts", dtp_StartDate, Y, 130)
        dtp_StartTime.SetBounds(224, Y, 110, 24)
        Y += 32 : Row("Ends", dtp_EndDate, Y, 130)
        dtp_EndTime.SetBounds(224, Y, 110, 24)
        Y += 32 : Row("Place", txt_Place, Y, 330)
        Y += 32 : Row("Notes", txt_Notes, Y, 330)
        txt_Notes.Height = 96 : Call FindKeys.Attach(txt_Notes, True)
        Y += 104
        lbl_Problem.SetBounds(InputLeft, Y, 330, 20)
        cmd_OK.SetBounds(254, ClientSize.Height - 40, 76, 28)
        cmd_Cancel.SetBounds(338, ClientSize.Height - 40, 76, 28)
        Controls.AddRange({chk_AllDay, dtp_StartTime, dtp_EndTime, lbl_Problem, cmd_OK, cmd_Cancel})
        AcceptButton = cmd_OK : CancelButton = cmd_Cancel

        ' Only local calendars are listed. The seed's calendar is selected if it is among them, or
        ' else the first one. If the list is empty, nothing is selected and Result keeps the
        ' seed's CalendarId.
        For Each C In Calendars.Where(Function(Info) Info.IsLocal)
            Call cmb_Calendar.Items.Add(C)
        Next
        For I = 0 To cmb_Calendar.Items.Count - 1
            If DirectCast(cmb_Calendar.Items(I), CalendarInfo).Id = Seed.CalendarId Then cmb_Calendar.SelectedIndex = I
        Next
        If cmb_Calendar.SelectedIndex < 0 AndAlso cmb_Calendar.Items.Count > 0 Then cmb_Calendar.SelectedIndex = 0

        txt_Title.Text = Seed.Title
        txt_Place.Text = Seed.Place
        ' Notes are kept with LF line breaks, but the TextBox needs CRLF to show them as separate
        ' lines; Result converts them back.
        txt_Notes.Text = Seed.Notes.Replace(vbLf, vbCrLf)
        chk_AllDay.Checked = Seed.AllDay
        dtp_StartDate.Value = Seed.Start.Date
        ' A time picker's date part is ignored, so the time is set on a fixed date and only its
        ' TimeOfDay is read back.
        dtp_StartTime.Value = New DateTime(2000, 1, 1).Add(Seed.Start.TimeOfDay)
        dtp_EndDate.Value = If(Seed.AllDay, Seed.LastDay, Seed.Finish).Date
        dtp_EndTime.Value = New DateTime(2000, 1, 1).Add(Seed.Finish.TimeOfDay)
        AddHandler chk_AllDay.CheckedChanged, Sub(sender, e) Call Tidy()
        AddHandler cmd_OK.Click, AddressOf cmd_OK_Click
        Call Tidy()
    End Sub

    Private Sub Row(Caption As String, Box As Control, Y As Integer, Width As Integer)
        Controls.Add(New Label With {.Text = Caption, .AutoSize = True, .Location = New Point(14, Y + 4)})
        Box.SetBounds(InputLeft, Y, Width, 24)
        Controls.Add(Box)
    End Sub

    Private Sub Tidy()
        dtp_StartTime.Visible = Not chk_AllDay.Checked
        dtp_EndTime.Visible = Not chk_AllDay.Checked
    End Sub

    '''<summary>Starts, returning midnight for an all day event.</summary>
    Private Function Begins() As DateTime
        Return dtp_StartDate.Value.Date.Add(If(chk_AllDay.Checked, TimeSpan.Zero, dtp_StartTime.Value.TimeOfDay))
    End Function

    '''<summary>Ends, being the next midnight for an all day event.</summary>
    Private Function Ends() As DateTime
        ' For example, an all-day event from 3 March to 3 March gives Begins 3 March 00:00 and
        ' Ends 4 March 00:00, which is one whole day.
        Return If(chk_AllDay.Checked, dtp_EndDate.Value.Date.AddDays(1), dtp_EndDate.Value.Date.Add(dtp_EndTime.Value.TimeOfDay))
    End Function

    '''<summary>The reason the event does not yet validate, else nothing.</summary>
    Public Function Problem() As String
        ' Because Ends adds a day for all-day events, the strict test passes whenever the end date
        ' is on or after the start date. Timed events may have equal start and end.
        If chk_AllDay.Checked Then
            Return If(Ends() > Begins(), "", "The event ends before it starts.")
        Else
            Return If(Ends() >= Begins(), "", "The event ends before it starts.")
        End If
    End Function

    '''<summary>Writes the entered fields over a copy of the seed.</summary>
    Public Function Result() As CalendarEvent
        Dim Made = Original.Copy()
        Dim Picked = TryCast(cmb_Calendar.SelectedItem, CalendarInfo)
        If Picked IsNot Nothing Then Made.CalendarId = Picked.Id
        Made.Title = txt_Title.Text.Trim()
        Made.Place = txt_Place.Text.Trim()
        ' CRLF is replaced first and then any lone CR, so each line break becomes exactly one LF.
        Made.Notes = txt_Notes.Text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        Made.AllDay = chk_AllDay.Checked
        Made.Start = Begins()
        Made.Finish = Ends()
        Return Made
    End Function

    Private Sub cmd_OK_Click(sender As Object, e As EventArgs)
        Dim Found As String = Problem()
        lbl_Problem.Text = Found
        ' When there is a problem, DialogResult stays unset, so the dialog stays open and shows
        ' the message.
        If Found = "" Then DialogResult = DialogResult.OK
    End Sub

End Class
