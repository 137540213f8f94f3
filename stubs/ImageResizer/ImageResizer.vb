' Stands in for PowerToys' Image Resizer (PowerToys.ImageResizer.exe), a Windows program that is not
' here. Desktop Minder's Resize starts it with the pictures' paths, each in quotes, and reads the
' folder again when it closes. Like the real one it asks for a size (its four standard ones) and
' writes each picture fitted within it, never enlarged, as a copy beside it named after the size:
' "photo (Small).jpg". Pictures it cannot read are passed over.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Module ImageResizer

    Private ReadOnly Sizes As (Name As String, Box As Size)() = {
        ("Small", New Size(854, 480)), ("Medium", New Size(1366, 768)),
        ("Large", New Size(1920, 1080)), ("Phone", New Size(320, 568))}

    Function Main(Args As String()) As Integer
        Dim Pictures As String() = Args.Where(AddressOf IO.File.Exists).ToArray()
        If Pictures.Length = 0 Then Return 1
        Dim Chosen As Integer = Asked(Pictures.Length)
        If Chosen < 0 Then Return 0
        For Each Picture As String In Pictures
            Try
                Resized(Picture, Sizes(Chosen))
            Catch ex As Exception
            End Try
        Next
        Return 0
    End Function

    ''' <summary>The size chosen, or -1 when the window is closed without resizing.</summary>
    Private Function Asked(Count As Integer) As Integer
        Using Window As New Form With {.Text = "Image Resizer", .FormBorderStyle = FormBorderStyle.FixedDialog,
                                        .MaximizeBox = False, .MinimizeBox = False, .StartPosition = FormStartPosition.CenterScreen,
                                        .ClientSize = New Size(320, 60 + 26 * Sizes.Length)}
            Window.Controls.Add(New Label With {.Text = "Resize " & Count & If(Count = 1, " picture", " pictures") & " to:", .Location = New Point(12, 10), .AutoSize = True})
            Dim Choices As New List(Of RadioButton)
            For Index As Integer = 0 To Sizes.Length - 1
                Dim One As New RadioButton With {.Text = Sizes(Index).Name & "   " & Sizes(Index).Box.Width & " x " & Sizes(Index).Box.Height,
                                                 .Location = New Point(20, 32 + 26 * Index), .AutoSize = True, .Checked = Index = 0}
                Choices.Add(One) : Window.Controls.Add(One)
            Next
            Dim Go As New Button With {.Text = "Resize", .DialogResult = DialogResult.OK, .Location = New Point(150, Window.ClientSize.Height - 32)}
            Dim Leave As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(235, Window.ClientSize.Height - 32)}
            Window.Controls.Add(Go) : Window.Controls.Add(Leave)
            Window.AcceptButton = Go : Window.CancelButton = Leave
            If Window.ShowDialog() <> DialogResult.OK Then Return -1
            Return Choices.FindIndex(Function(One) One.Checked)
        End Using
    End Function

    ''' <summary>Writes the picture fitted within the size's box beside it, in its own kind.</summary>
    Private Sub Resized(Picture As String, Size_ As (Name As String, Box As Size))
        Using Read As Image = Image.FromStream(New IO.MemoryStream(IO.File.ReadAllBytes(Picture)))
            Dim Scale As Double = Math.Min(1.0, Math.Min(Size_.Box.Width / Read.Width, Size_.Box.Height / Read.Height))
            Using Made As New Bitmap(Math.Max(1, CInt(Read.Width * Scale)), Math.Max(1, CInt(Read.Height * Scale)))
                Using Ink As Graphics = Graphics.FromImage(Made)
                    Ink.InterpolationMode = InterpolationMode.HighQualityBicubic
                    Ink.DrawImage(Read, New Rectangle(0, 0, Made.Width, Made.Height))
                End Using
                Dim Named As String = IO.Path.Combine(IO.Path.GetDirectoryName(Picture),
                    IO.Path.GetFileNameWithoutExtension(Picture) & " (" & Size_.Name & ")" & IO.Path.GetExtension(Picture))
                Made.Save(Named, Read.RawFormat)
            End Using
        End Using
    End Sub

End Module
