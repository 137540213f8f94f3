' Paints a one-line status across a transparent control, reading shared state at each paint rather
' than keeping any of its own. A running transfer comes first: a percent bar, its headline from
' Saying and, when there is room, the queue length from Remaining centered across the strip.
' Without one, CloudFetch's activity text comes next, then the Loudness bar, then the mail or
' loudness activity text. Whatever is clipped or left out goes into the tooltip through Telling. A
' click either offers to halt Loudness or opens TransfersList.
Imports System.ComponentModel

''' <summary>A strip along a window's foot that tells what the app is doing — each transfer for itself — and what waits behind it.</summary>
<DesignerCategory("Code")>
Public Class TransfersStrip
    Inherits Control

    Private Const BarWidth As Integer = 76
    Private Const Gap As Integer = 8

    Private ReadOnly Tip As New ToolTip With {.AutoPopDelay = 30000, .InitialDelay = 300, .ReshowDelay = 100}
    Private _Tip As String = ""

    Public Sub New()
        ' SupportsTransparentBackColor is what lets the next line set a transparent BackColor; the
        ' other flags make the control paint itself, double-buffered, and repaint on resize.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.SupportsTransparentBackColor, True)
        BackColor = Color.Transparent
        Font = New Drawing.Font("Segoe UI", 9)
        Cursor = Cursors.Hand
        Name = "Transfers"
    End Sub

    ''' <summary>The headline: an order followed through, a share counted off, what is at the hammer, what it goes into, and whether a person's answer is needed before it can begin.</summary>
    Public Shared Function Saying(ByVal Verb As String, ByVal Done As Integer, ByVal Count As Integer, ByVal Into As String, ByVal Current As String, ByVal Waiting As Boolean) As String
        ' With Done 2, Count 5, Into "Photos" and Current "a.jpg" the result is "Copying 3 of 5 to
        ' Photos: a.jpg"; Done + 1 is capped at Count, a single item drops the share ("Copying to
        ' Photos: a.jpg"), and with no current item the total is told instead ("Copying 5 items to
        ' Photos").
        Dim Dest = If(Into = "", "", " to " & Into)
        If Current = "" Then Return Verb & " " & If(Count = 1, "1 item", Count.ToString & " items") & Dest
        Dim Share = If(Count = 1, "", " " & Math.Min(Done + 1, Count).ToString & " of " & Count.ToString)
        Return Verb & Share & Dest & If(Waiting, ", waiting for you", "") & ": " & Current
    End Function

    ''' <summary>What is kept tidy behind the headline's ear: the queue's length, once it has any length at all.</summary>
    Public Shared Function Remaining(ByVal Count As Integer) As String
        ' Zero or less gives "", which OnPaint reads as nothing to draw; 1 gives "1 operation
        ' left", 3 gives "3 operations left".
        If Count <= 0 Then Return ""
        Return Count.ToString & If(Count = 1, " operation left", " operations left")
    End Function

    Public ReadOnly Property Tooltip_ As String
        Get
            Return _Tip
        End Get
    End Property

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then Tip.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>Breaks a text at its spaces into lines no wider than the given number of characters.</summary>
    Public Shared Function Wrapped(ByVal Text As String, Optional ByVal Across As Integer = 80) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        Dim Lines As New List(Of String)
        Dim Line As String = ""
        For Each Word In Text.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            ' A word joins the line only if line, space and word together fit; with Across 10,
            ' "the quick brown fox" becomes "the quick" and "brown fox", and a word longer than
            ' Across is never split but sits on its own line.
            If Line <> "" AndAlso Line.Length + 1 + Word.Length > Across Then
                Lines.Add(Line) : Line = Word
            Else
                Line = If(Line = "", Word, Line & " " & Word)
            End If
        Next
        If Line <> "" Then Lines.Add(Line)
        Return String.Join(vbLf, Lines)
    End Function

    Private Sub Telling(ByVal Full As String)
        Dim Now As String = Wrapped(Full)
        ' OnPaint calls this on every paint, so the tooltip is reset only when the wrapped text
        ' really changes.
        If Now <> _Tip Then
            _Tip = Now
            Tip.SetToolTip(Me, _Tip)
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim Job = Transfers.Running
        If Job Is Nothing Then
            Dim Spell = CloudFetch.Activity
            If Spell <> "" Then
                Shadowed(e.Graphics, Spell, New Rectangle(0, 0, ClientSize.Width, ClientSize.Height), TextFormatFlags.VerticalCenter Or TextFormatFlags.Left Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
                ' The full text goes to the tooltip only when it is wider than the strip and so
                ' ends in an ellipsis.
                Telling(If(TextRenderer.MeasureText(e.Graphics, Spell, Font).Width > ClientSize.Width, Spell, ""))
                Return
            End If
            If Loudness.Running Then
                PaintLoudness(e.Graphics)
                Return
            End If
            Dim Mailing = MailChecks.Activity
            If Mailing = "" Then Mailing = Loudness.Activity
            If Mailing <> "" Then
                Shadowed(e.Graphics, Mailing, New Rectangle(0, 0, ClientSize.Width, ClientSize.Height), TextFormatFlags.VerticalCenter Or TextFormatFlags.Left Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
                Telling(If(TextRenderer.MeasureText(e.Graphics, Mailing, Font).Width > ClientSize.Width, Mailing, ""))
                Return
            End If
            Telling("")
            Return
        End If
        DrawBar(e.Graphics, Job.Percent)
        Dim Still = Remaining(Transfers.Queued.Count)
        Dim Tail = If(Still = "", 0, TextRenderer.MeasureText(e.Graphics, Still, Font).Width)
        Dim TailFrom = (ClientSize.Width - Tail) \ 2
        Dim Words As New Rectangle(BarWidth + Gap, 0, ClientSize.Width - BarWidth - Gap, ClientSize.Height)
        Dim Say = Saying(Job.Verb, Job.Done, Job.Count, Job.Into, Job.Current, Job.Waiting)
        Dim Wanted = TextRenderer.MeasureText(e.Graphics, Say, Font).Width
        ' The count is drawn only if the headline before it keeps its own width, capped at 160,
        ' plus a gap: with Width 620 and Tail 100, TailFrom is 260 against 84 + 160 + 8 = 252, so
        ' the headline gets 168 pixels; at Width 600, TailFrom is 250 and the count goes to the
        ' tooltip.
        Dim Room = Still <> "" AndAlso TailFrom >= Words.Left + Math.Min(Wanted, 160) + Gap
        If Room Then
            Words.Width = TailFrom - Gap - Words.Left
            Shadowed(e.Graphics, Still, New Rectangle(TailFrom, 0, Tail + 2, ClientSize.Height), TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix)
        End If
        Shadowed(e.Graphics, Say, Words, TextFormatFlags.VerticalCenter Or TextFormatFlags.Left Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
        ' The tooltip carries headline and count whenever the headline is clipped or the count had
        ' no room, and is cleared otherwise.
        Telling(If(Wanted > Words.Width OrElse (Still <> "" AndAlso Not Room), Say & If(Still <> "", "   (" & Still & ")", ""), ""))
    End Sub

    Private Sub DrawBar(ByVal Onto As Graphics, ByVal Percent As Integer)
        Dim Box As New Rectangle(0, 0, BarWidth - 1, ClientSize.Height - 1)
        Using Unfilled As New SolidBrush(Color.FromArgb(120, 0, 0, 0))
            Onto.FillRectangle(Unfilled, Box)
        End Using
        ' Only the fill is clamped to 0..100, while the label shows Percent as given; at 50 the
        ' fill is 74 * 50 \ 100 = 37 pixels.
        Dim Inside As New Rectangle(Box.Left + 1, Box.Top + 1, (Box.Width - 1) * Math.Max(0, Math.Min(100, Percent)) \ 100, Box.Height - 1)
        If Inside.Width > 0 Then Onto.FillRectangle(Brushes.White, Inside)
        Onto.DrawRectangle(Pens.White, Box)
        Shadowed(Onto, Percent.ToString & "%", Box, TextFormatFlags.VerticalCenter Or TextFormatFlags.HorizontalCenter Or TextFormatFlags.NoPrefix)
    End Sub

    Private Sub PaintLoudness(ByVal Onto As Graphics)
        DrawBar(Onto, Loudness.Percent)
        Dim Say = Loudness.Activity
        Dim Words As New Rectangle(BarWidth + Gap, 0, Math.Max(0, ClientSize.Width - BarWidth - Gap), ClientSize.Height)
        Shadowed(Onto, Say, Words, TextFormatFlags.VerticalCenter Or TextFormatFlags.Left Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
        ' The tooltip always ends with "Click to stop", and it starts with the activity line only
        ' when that line was clipped.
        Dim Excuse = If(TextRenderer.MeasureText(Onto, Say, Font).Width > Words.Width, Say & vbLf, "")
        Telling(Excuse & "Click to stop")
    End Sub

    ''' <summary>A line drawn with a shadow, so that it carries over pictures and documents alike.</summary>
    Private Sub Shadowed(ByVal Onto As Graphics, ByVal Text As String, ByVal Where As Rectangle, ByVal How As TextFormatFlags)
        Dim Under As Rectangle = Where
        Under.Offset(1, 1)
        ' The dark copy, one pixel down and right, is drawn first so the white text lands on top
        ' of it.
        TextRenderer.DrawText(Onto, Text, Font, Under, Color.FromArgb(200, 0, 0, 0), How)
        TextRenderer.DrawText(Onto, Text, Font, Where, Color.White, How)
    End Sub

    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        MyBase.OnClick(e)
        ' The stop prompt is offered only while no transfer runs, as the loudness bar is painted
        ' only then.
        If Transfers.Running Is Nothing AndAlso Loudness.Running Then
            Dim Answer = MessageBox.Show(FindForm(), "Stop normalizing loudness?" & vbCrLf & vbCrLf & "Tracks already done keep their ReplayGain. Run it again on the same folder to carry on.", "Normalize Loudness", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If Answer = DialogResult.Yes Then Loudness.Halt()
            Return
        End If
        If Transfers.Queued.Count = 0 Then Return
        TransfersList.Open(FindForm())
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' The cursor is a hand while anything is queued or Loudness runs, and the default
        ' otherwise; the constructor starts it as a hand.
        Cursor = If(Transfers.Queued.Count > 0 OrElse Loudness.Running, Cursors.Hand, Cursors.Default)
    End Sub

End Class
