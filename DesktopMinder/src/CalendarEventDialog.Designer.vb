Partial Public Class CalendarEventDialog
    Inherits Form

    Private ReadOnly txt_Title As New TextBox With {.Name = "txt_Title"}
    Private ReadOnly cmb_Calendar As New ComboBox With {
        .Name = "cmb_Calendar", .DropDownStyle = ComboBoxStyle.DropDownList, .DisplayMember = "Name"}
    Private ReadOnly chk_AllDay As New CheckBox With {
        .Name = "chk_AllDay", .Text = "All day", .AutoSize = True}
    Private ReadOnly dtp_StartDate As New DateTimePicker With {
        .Name = "dtp_StartDate", .Format = DateTimePickerFormat.[Short]}
    Private ReadOnly dtp_StartTime As New DateTimePicker With {
        .Name = "dtp_StartTime", .Format = DateTimePickerFormat.Time, .ShowUpDown = True}
    Private ReadOnly dtp_EndDate As New DateTimePicker With {
        .Name = "dtp_EndDate", .Format = DateTimePickerFormat.[Short]}
    Private ReadOnly dtp_EndTime As New DateTimePicker With {
        .Name = "dtp_EndTime", .Format = DateTimePickerFormat.Time, .ShowUpDown = True}
    Private ReadOnly txt_Place As New TextBox With {.Name = "txt_Place"}
    Private ReadOnly txt_Notes As New TextBox With {
        .Name = "txt_Notes", .Multiline = True, .AcceptsReturn = True, .ScrollBars = ScrollBars.Vertical}
    Private ReadOnly lbl_Problem As New Label With {
        .Name = "lbl_Problem", .ForeColor = Color.Firebrick, .AutoSize = False}
    Private ReadOnly cmd_OK As New Button With {.Name = "cmd_OK", .Text = "OK"}
    Private ReadOnly cmd_Cancel As New Button With {
        .Name = "cmd_Cancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel}

End Class
