' Asks the user which of two pictures of a contact to keep: the one they chose, or the changed one
' on the web. The constructor writes the question and a tooltip, then turns each byte array into
' its own bitmap with its size shown beneath it. Closing the form disposes both bitmaps.
Imports System.IO

Partial Public Class PictureChoiceDialog

    Public Sub New(Name As String, Mine As Byte(), Theirs As Byte(), Since As Date, Address As String)

        '  Both pictures are drawn here, once, into their own image
        '  objects.  The window only shows those, so it never has to read the
        '  bytes again.

        InitializeComponent()

        Dim Sender_ As String = If(String.IsNullOrWhiteSpace(Name), "This contact", Name.Trim)
        ' Date.MinValue stands for no known date, and then the since phrase is left out.
        Dim Since_ As String = If(Since > Date.MinValue, " since " & Since.ToLocalTime.ToString("MMMM d, yyyy"), "")

        lbl_Question.Text = Sender_ & "'s picture on the web has changed" & Since_ & ", and you had chosen a different one. Which do you want to keep?"

        Dim Tips As New ToolTip
        Tips.SetToolTip(lbl_Theirs, Address)

        Drawn(pic_Mine, lbl_MineSize, Mine)
        Drawn(pic_Theirs, lbl_TheirsSize, Theirs)

    End Sub

    Private Shared Sub Drawn(Box As PictureBox, Size As Label, Bytes As Byte())

        '  Reading the picture once here lets this window outlive its source.

        Try
            ' Missing or empty bytes leave the box blank and the size label untouched.
            If Bytes Is Nothing OrElse Bytes.Length = 0 Then Exit Sub

            Using Stream As New MemoryStream(Bytes)
                Using FromStream As Image = Image.FromStream(Stream)
                    ' The copy is made because an image read from a stream depends on that stream,
                    ' which is closed here.
                    Box.Image = New Bitmap(FromStream)
                End Using
            End Using

            Size.Text = CStr(Box.Image.Width) & " x " & CStr(Box.Image.Height)

        Catch Ex As Exception
            ' Bytes that cannot be decoded are reported in the label, not thrown.
            Size.Text = "Not a picture that can be shown."
        End Try

    End Sub

    Private Sub PictureChoiceDialog_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

        For Each Box In {pic_Mine, pic_Theirs}
            Dim Drawn_ = Box.Image
            ' The box is cleared before disposal so it never paints a disposed image.
            Box.Image = Nothing
            Drawn_?.Dispose()
        Next

    End Sub

    ''' <summary>
    ''' Hidden from the designer so the computed text is never serialized.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Question As String
        Get
            Return lbl_Question.Text
        End Get
    End Property

End Class
