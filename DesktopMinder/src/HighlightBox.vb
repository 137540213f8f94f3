Imports System.ComponentModel
Imports System.Drawing.Text
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>A RichTextBox that can cover passages in its text with a highlight, drawn
''' over the live rendering so the characters stay visible.</summary>
''' <remarks>The tint is laid down as a semi-transparent wash over what the box has
''' rendered, leaving the text and the selection of the box unaltered. The marks are
''' purely visual.</remarks>
Public Class HighlightBox
    Inherits RichTextBox

    ''' <summary>
    ''' Sequential layout with four 32-bit fields in this order matches the Win32 RECT that
    ''' GetUpdateRect fills in.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure


    ''' <summary>The window message that asks a window to paint itself.</summary>
    Private Const WM_PAINT As Integer = &HF

    ''' <summary>Gets the rectangle of a window that waits to be painted.</summary>
    <DllImport("user32.dll", EntryPoint:="GetUpdateRect")>
    Private Shared Function GetUpdateRect(ByVal hWnd As IntPtr, ByRef lpRect As RECT, ByVal bErase As Boolean) As Boolean
    End Function


    ''' <summary>The passages to be covered, sorted by their start.</summary>
    Private ReadOnly Marks As New List(Of TextSpan)

    ''' <summary>The tint laid over the text of the marks, semi-transparent so the text
    ''' stays legible.</summary>
    Private _MarkColor As Color = Color.FromArgb(100, 255, 200, 0)

    ''' <summary>The tint laid over the text of the marks, semi-transparent so the text
    ''' stays legible.</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property MarkColor As Color
        Get
            ' The tint is applied with its alpha, so an alpha of 255 would hide the marked text.
            Return _MarkColor
        End Get
        Set(V As Color)
            ' Setting the colour does not repaint; the new tint shows from the next paint on.
            _MarkColor = V
        End Set
    End Property


    ''' <summary>Makes the box.</summary>
    Public Sub New()

        ' A RichTextBox hides its selection when it loses the focus; here it keeps
        ' showing it.
        MyBase.HideSelection = False

    End Sub


    ''' <summary>Covers the given passages, and no others.</summary>
    ''' <param name="Spans">The passages to be highlighted. Nothing relieves the box
    ''' of any mark at all.</param>
    ' ------------------------------------------------------------------------------------
    Public Sub Mark(ByVal Spans As IEnumerable(Of TextSpan))

        ' Each call replaces every earlier mark. Overlapping or repeated spans are all kept, and
        ' each is washed on its own, so overlaps come out darker.
        Marks.Clear()
        If Spans IsNot Nothing Then Marks.AddRange(Spans)
        ' The early exit in Wash relies on this order by start.
        Marks.Sort(Function(A, B) A.Start.CompareTo(B.Start))
        Invalidate()

    End Sub


    ''' <summary>Removes all marks.</summary>
    ' ------------------------------------------------------------------------------------
    Public Sub Unmark()
        ' With nothing to remove, the box is not made to repaint.
        If Marks.Count = 0 Then Exit Sub
        Marks.Clear()
        Invalidate()
    End Sub


    ''' <summary>The number of marks.</summary>
    ' ------------------------------------------------------------------------------------
    Public ReadOnly Property Marked() As Integer
        Get
            Return Marks.Count
        End Get
    End Property


    ''' <summary>Lets the box paint itself, then lays the tint over the marks within
    ''' the painted rectangle.</summary>
    ''' <param name="m">The window message.</param>
    ' ------------------------------------------------------------------------------------
    Protected Overrides Sub WndProc(ByRef m As Message)

        ' Other messages, and all painting while there are no marks, pass straight through at no
        ' extra cost.
        If m.Msg <> WM_PAINT OrElse Marks.Count = 0 Then MyBase.WndProc(m) : Exit Sub

        Dim Update As New RECT
        ' The update rectangle must be read before the base paints, because painting validates the
        ' window and empties it. Passing False sends no erase. The call returns False when nothing
        ' waits.
        Dim Waiting As Boolean = GetUpdateRect(MyBase.Handle, Update, False)

        MyBase.WndProc(m)
        ' The wash comes after the box has drawn its text; drawn first, it would be painted over.
        If Waiting Then Wash(Drawing.Rectangle.FromLTRB(Update.Left, Update.Top, Update.Right, Update.Bottom))

    End Sub


    ''' <summary>Lays the tint over whatever of the marks lies within the given rectangle
    ''' of the screen.</summary>
    ' ------------------------------------------------------------------------------------
    Private Sub Wash(ByVal Where As Drawing.Rectangle)

        ' With an empty rectangle or no text there is nothing to cover.
        If Where.Width < 1 OrElse Where.Height < 1 OrElse TextLength = 0 Then Exit Sub

        ' Any failure while measuring or drawing leaves this paint without a tint.
        Try
            ' The left edge at the top and the right edge at the bottom give the first and last
            ' characters shown in the repainted rows.
            Dim Start As Integer = GetCharIndexFromPosition(New Point(0, Where.Top))
            Dim Finish As Integer = GetCharIndexFromPosition(New Point(Math.Max(0, ClientSize.Width - 1), Where.Bottom))

            Using Board As Graphics = Graphics.FromHwnd(MyBase.Handle)
                ' The wash is semi-transparent, so covering pixels that were not repainted would
                ' darken them again on every paint.
                Board.SetClip(Where)
                Using Cover As New SolidBrush(MarkColor)

                    For S As Integer = 0 To Marks.Count - 1
                        Dim Passage As TextSpan = Marks(S)
                        ' Marks are sorted by start, so nothing after the first mark that starts
                        ' past the repainted text can be seen.
                        If Passage.Start > Finish Then Exit For

                        ' Marks that end before the visible text are skipped.

                        If Passage.Finish < Start Then Continue For
                        For Each Unit In Boxes(Passage, Board)
                            ' Only the parts of a box inside the repainted area are filled.
                            If Unit.IntersectsWith(Where) Then Board.FillRectangle(Cover, Unit)
                        Next

                    Next

                End Using
            End Using

        Catch
        End Try

    End Sub


    ''' <summary>The width of the character at the given index; a control character is
    ''' measured as a space.</summary>
    ' ------------------------------------------------------------------------------------
    Private Function WidthOf(ByVal Index As Integer, ByVal Canvas As Drawing.Graphics) As Integer
        ' Letter is the one character at Index, read from the Text property.
        Dim Letter As Char = Me.Text(Index)

        ' A line break counts as a space so a mark ending there still gets a visible width.
        ' NoPadding measures the glyph alone, without the padding TextRenderer adds.
        Return TextRenderer.MeasureText(Canvas, If(Char.IsControl(Letter), " ", Letter), Font, Drawing.Size.Empty, TextFormatFlags.NoPadding).Width

    End Function


    ''' <summary>The rectangles, one per line, that make up a mark, from the line the mark
    ''' begins on to the line it ends on.</summary>
    ' ------------------------------------------------------------------------------------
    Private Iterator Function Boxes(Span As TextSpan, Canvas As Drawing.Graphics) As IEnumerable(Of Drawing.Rectangle)

        ' The span is clamped to the text. A span that is empty, or lies beyond the text, yields
        ' no box.
        Dim Start As Integer = Math.Max(0, Span.Start)
        Dim Finish As Integer = Math.Min(Span.Finish, TextLength)

        Do While Start < Finish
            Dim Line As Integer = GetLineFromCharIndex(Start)
            ' This is -1 on the last line, where no next line exists.
            Dim Before As Integer = GetFirstCharIndexFromLine(Line + 1)
            ' Crook means the mark runs on past the end of this line. Last is then the first
            ' character of the next line.
            Dim Crook As Boolean = Before >= 0 AndAlso Before <= Finish
            Dim Last As Integer = If(Crook, Before, Finish)

            ' This stops the loop if it would not advance.
            If Last <= Start Then Exit Do

            ' The height of the line is taken from where the next line begins.

            Dim Where As Point = GetPositionFromCharIndex(Start)
            Dim Tall As Integer = 0
            If Before >= 0 Then Tall = GetPositionFromCharIndex(Before).Y - Where.Y
            ' The last line has no next line to measure against, so the font height is used.
            If Tall <= 0 Then Tall = Font.Height

            ' The right edge is where the mark ends, or else the end of the last
            ' character of the line.

            Dim [Stop] As Integer = If(Not Crook, GetPositionFromCharIndex(Last).X, -1)
            ' This covers a wrapped line, or an end position that is not to the right of the
            ' start. The edge becomes the last character's left plus its width: a character at X
            ' 120 that is 8 wide gives 128.
            If [Stop] <= Where.X Then [Stop] = GetPositionFromCharIndex(Last - 1).X + WidthOf(Last - 1, Canvas)

            ' Boxes with no width are not yielded.
            If [Stop] > Where.X Then
                Yield New Rectangle(Where.X, Where.Y, [Stop] - Where.X, Tall)
            End If

            ' The next line's box begins where this one ended.
            Start = Last
        Loop

    End Function

End Class
