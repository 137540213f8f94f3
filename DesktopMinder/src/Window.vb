Imports Microsoft.Web.WebView2.Core
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions

''' <summary>
''' Adapts a plain <see cref="TextBox"/> or a <see cref="RichTextBox"/> to
''' <see cref="IFindTarget"/>. The text that is searched is the editor's text
''' with each carriage return and line feed pair counted as one line feed; a
''' match is shown by selecting it and scrolling it into view, and Mark All
''' paints the matches with a highlight color, which only a RichTextBox can
''' show.
''' </summary>
Public NotInheritable Class TextBoxFindTarget
    Implements IFindTarget, IFindTargetNotes

    Private Box As TextBoxBase
    Private ReadOnly Rich As RichTextBox
    Private _Marked As Integer = 0
    Private Painting As Boolean = False
    ''' <summary>
    ''' Nothing means no search has changed HideSelection since the last Settle.
    ''' </summary>
    Private Hiding As Boolean?
    ''' <summary>
    ''' -1 means no match is recorded as shown.
    ''' </summary>
    Private ShownAt As Integer = -1
    Private ShownLength As Integer = 0
    Private ShownWords As String = ""

    ' Mark All paints at most this many matches, and keeps each stain it has
    ' painted so that its color can be taken off again.
    Private Const MostWashed As Integer = 2000
    Private ReadOnly Painted As New List(Of Stain)

    ''' <summary>
    ''' Each stain painted by Mark All keeps the place it starts at in the text
    ''' the editor reports, how many characters it covers, and the back color
    ''' the place had before (<see cref="Color.Empty"/> where it had none), so
    ''' that the color comes back when the marks are taken off.
    ''' </summary>
    Private NotInheritable Class Stain
        Public Start As Integer
        Public Length As Integer
        Public Was As Color
    End Class

    ' PaintedText is the text the editor reported when the stains were last
    ' painted or moved with an edit, which is the text their places refer to.
    Private PaintedText As String = ""
    Public Event LockChanged As EventHandler Implements IFindTarget.LockChanged
    Public Event TextEdited As EventHandler Implements IFindTarget.TextEdited
    Private _ClipboardSeeds As Boolean

    Public Sub New(Editor As TextBoxBase)
        SeedsFromClipboard = True
        Box = Editor
        Rich = TryCast(Editor, RichTextBox)
        AddHandler Box.TextChanged, AddressOf Box_TextChanged
        AddHandler Box.ReadOnlyChanged, AddressOf Box_ReadOnlyChanged

    End Sub

    Private Sub Box_ReadOnlyChanged(sender As Object, e As EventArgs)
        RaiseEvent LockChanged(Me, e)

    End Sub

    Private Sub Box_TextChanged(sender As Object, e As EventArgs)
        If Painting = False Then

            ' The stains Mark All holds are moved in step with the edit.
            If Painted.Count > 0 Then Followed()

            ' The words have changed, so the text that Find holds is no longer
            ' the text of the box.
            RaiseEvent TextEdited(Me, e)

        End If

    End Sub
    ''' <summary>
    ''' True once the editor has been disposed or this target has been
    ''' released, so that its stale text is never touched.
    ''' </summary>
    Public ReadOnly Property IsGone As Boolean Implements IFindTarget.IsGone
        Get
            Return Box Is Nothing OrElse Box.IsDisposed
        End Get
    End Property
    Public ReadOnly Property IsLocked As Boolean Implements IFindTarget.IsLocked
        Get
            Return Box Is Nothing OrElse Box.ReadOnly
        End Get
    End Property

    Public ReadOnly Property IgnoresBreaks As Boolean Implements IFindTarget.IgnoresBreaks
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property OwnerForm As Form Implements IFindTarget.OwnerForm
        Get
            Return Box.FindForm
        End Get
    End Property

    ' The box's own rectangle in screen coordinates.
    Public ReadOnly Property ScreenBounds As Rectangle Implements IFindTarget.ScreenBounds
        Get
            Return Box.RectangleToScreen(Box.ClientRectangle)
        End Get
    End Property
    Public ReadOnly Property Marked As Integer Implements IFindTarget.Marked
        Get
            Return _Marked
        End Get
    End Property

    Public ReadOnly Property LockWhy As String Implements IFindTargetNotes.LockWhy
        Get
            Return "This box can only be read, so there is nothing to replace."

        End Get
    End Property

    Public Property SeedsFromClipboard As Boolean Implements IFindTargetNotes.SeedsFromClipboard
        Get
            Return _ClipboardSeeds
        End Get
        Set(value As Boolean)
            _ClipboardSeeds = value
        End Set
    End Property

    Public ReadOnly Property MarkWhy As String Implements IFindTargetNotes.MarkWhy
        Get  ' A TextBox paints no color at all, so no matches can show in one.
            If Rich Is Nothing Then Return "A plain text box cannot show the matches in color."
            Return ""

        End Get
    End Property


    ' The editor's text with each carriage return and line feed pair counted
    ' as one line feed.
    Private Function Words() As Breaks
        Return New Breaks(Box.Text)

    End Function


    ' Turns the line breaks of a replacement into the editor's own: a
    ' RichTextBox keeps line feeds alone, a plain TextBox carriage return and
    ' line feed pairs.
    Private Function Kept(Replacement As String) As String
        ' For a RichTextBox, a pair and a lone carriage return both become a line feed. For a
        ' plain TextBox, a line feed with or without a carriage return before it becomes a pair,
        ' and a lone carriage return is left. A replacement without the break looked for is
        ' returned as it is.
        If Rich IsNot Nothing Then Return If(Replacement.IndexOf(vbCr, StringComparison.Ordinal) < 0, Replacement, Regex.Replace(Replacement, "\r\n?", vbLf))

        Return If(Replacement.IndexOf(vbLf, StringComparison.Ordinal) < 0, Replacement, Regex.Replace(Replacement, "\r?\n", vbCrLf))

    End Function


    Public Function TextAsync() As Task(Of String) Implements IFindTarget.TextAsync
        ' The words the user sees, with each break of the editor counted as one
        ' line feed.
        Return Task.FromResult(Words().Flat)

    End Function


    Public Function SelectionAsync() As Task(Of TextSpan) Implements IFindTarget.SelectionAsync
        Dim Map = Words()
        ' Each end is mapped on its own, so a selection over a pair is one shorter for each pair.
        ' Math.Max keeps the length from going negative.
        Return Task.FromResult(New TextSpan(Map.FromBox(Box.SelectionStart),
                                 Math.Max(0, Map.FromBox(Box.SelectionStart + Box.SelectionLength) - Map.FromBox(Box.SelectionStart))))

    End Function


    Public Function SeedAsync() As Task(Of String) Implements IFindTarget.SeedAsync
        ' The selection is offered only when it is short and on one line, and
        ' not when it is the match that was shown last.
        Dim Chosen = Box.SelectedText

        ' A selection with the place and length of the shown match but other words, as after an
        ' edit, is still offered.
        If ShownAt >= 0 AndAlso Box.SelectionStart = ShownAt AndAlso
           Box.SelectionLength = ShownLength AndAlso Chosen = ShownWords Then Return Task.FromResult("")

        If Chosen.Length = 0 OrElse Chosen.Length > 200 OrElse
           Chosen.IndexOfAny({ControlChars.Cr, ControlChars.Lf}) >= 0 Then Return Task.FromResult("")

        Return Task.FromResult(Chosen)

    End Function


    Public Function ShowAsync(Span As TextSpan) As Task Implements IFindTarget.ShowAsync
        ' Only the first ShowAsync after a Settle records HideSelection. Later calls, which find
        ' it already False, do not overwrite the value Settle restores.
        If Hiding Is Nothing Then Hiding = Box.HideSelection
        Box.HideSelection = False
        Dim Map = Words()
        Dim At = Map.ToBox(Span.Start)

        ' The caret is put at the beginning of the match first, so the box
        ' scrolls to show it, and the match is selected after.
        Dim Ending = Map.ToBox(Span.Start + Span.Length)
        Box.Select(At, 0)
        Box.ScrollToCaret()
        Box.Select(At, Ending - At)
        Shown_()
        Return Task.CompletedTask

    End Function
    ''' <summary>
    ''' Keeps the place and the words of the match that is shown, so that
    ''' <see cref="SeedAsync"/> offers none of it again.
    ''' </summary>
    Private Sub Shown_()
        ShownAt = Box.SelectionStart
        ShownLength = Box.SelectionLength
        ShownWords = Box.SelectedText

    End Sub


    Public Sub Settle() Implements IFindTargetNotes.Settle
        ' The box hides its selection again as it did before the search.
        Try
            ' With Hiding Nothing this does nothing, so Settle may be called without a ShowAsync
            ' before it.
            If Box Is Nothing OrElse Box.IsDisposed OrElse Hiding Is Nothing Then Return
            Box.HideSelection = Hiding.Value
            Hiding = Nothing
        Catch OhNo As Exception
        End Try

    End Sub


    ' The words are put in place of the selection; a plain TextBox takes them
    ' by EM_REPLACESEL, so that the change can be undone.
    Private Sub Typed(Words_ As String)
        ' Without a handle there is no window to send to, so the box takes the words through
        ' SelectedText.
        If Rich Is Nothing AndAlso Box.IsHandleCreated Then
            ' A wParam of 1 asks EM_REPLACESEL to let the replacement be undone.
            SendText(Box.Handle, EM_REPLACESEL, New IntPtr(1), Words_)
            Return
        End If
        Box.SelectedText = Words_

    End Sub


    Public Function ReplaceAsync(Span As TextSpan, With_ As String) As Task(Of Boolean) Implements IFindTarget.ReplaceAsync

        If Box.ReadOnly Then Return Task.FromResult(False)

        Dim Map = Words()
        Dim At = Map.ToBox(Span.Start)
        Dim Ending = Map.ToBox(Span.Start + Span.Length)

        ' A match that no longer lies inside the text is refused.
        If At < 0 OrElse Ending > Box.TextLength OrElse Ending < At Then Return Task.FromResult(False)

        Dim Replacement = Kept(With_)

        ' A replacement that would make the text longer than the box allows
        ' is refused.
        Dim Cut = Box.TextLength - (Ending - At) + Replacement.Length
        ' Cut is counted in the editor's characters after Kept, so a pair counts as two. For
        ' example, a text of 10 characters with a 3-character match and a 5-character replacement
        ' gives 12.
        If Cut > Box.MaxLength Then Return Task.FromResult(False)

        ' The match is replaced and the replacement is selected.
        Box.Select(At, Ending - At)
        Typed(Replacement)
        ' Replacement.Length is counted with the editor's breaks, so the selection covers exactly
        ' the inserted text.
        Box.Select(At, Replacement.Length)
        Shown_()
        Return Task.FromResult(True)

    End Function


    Public Function ReplaceAllAsync(Spans As IList(Of TextSpan), With_ As IList(Of String),
                                    CaretAt As Integer) As Task(Of Integer) Implements IFindTarget.ReplaceAllAsync

        ' Spans must be in ascending order without overlap, and With_ must hold one replacement
        ' for each span. A refused match gives 0 with nothing changed; otherwise the result is
        ' Spans.Count.
        If Box.ReadOnly OrElse Spans.Count = 0 Then Return Task.FromResult(0)

        ' Every match is checked, and the length of the text after all the
        ' replacements is counted, before anything is changed.
        Dim Map = Words()
        Dim Cut = Box.TextLength
        Dim Lines As New List(Of String)(Spans.Count)

        For Number = 0 To Spans.Count - 1
            Dim At = Map.ToBox(Spans(Number).Start)
            Dim Ending = Map.ToBox(Spans(Number).Start + Spans(Number).Length)

            ' A match outside the text stops the whole replacement.
            If At < 0 OrElse Ending > Box.TextLength OrElse Ending < At Then Return Task.FromResult(0)

            ' The replacement is kept with the editor's own line breaks.
            Lines.Add(Kept(With_(Number)))
            Cut += Lines(Number).Length - (Ending - At)

        Next
        If Cut > Box.MaxLength Then Return Task.FromResult(0)

        ' The marks are taken off before the text changes under them.
        If Rich IsNot Nothing AndAlso Painted.Count > 0 Then Wash_(Nothing)
        ' ShownAt is cleared because the shown match no longer stands where it was recorded, so
        ' SeedAsync offers the selection again.
        ShownAt = -1

        ' The editor is not drawn while its text is edited.
        Stilled(True)

        Try
            If Rich Is Nothing Then

                ' The whole change is one paste over the text from the first
                ' match to the last, so that it can be undone at once.
                Dim At = Map.ToBox(Spans(0).Start)
                Dim Ending = Map.ToBox(Spans(Spans.Count - 1).Start + Spans(Spans.Count - 1).Length)
                Dim Text = Box.Text
                Dim Whole As New StringBuilder()
                ' The text between matches is copied into Whole unchanged, and Come is where the
                ' copy resumes after each match.
                Dim Come = At

                For Number = 0 To Spans.Count - 1
                    Whole.Append(Text, Come, Map.ToBox(Spans(Number).Start) - Come)

                    Whole.Append(Lines(Number))
                    Come = Map.ToBox(Spans(Number).Start + Spans(Number).Length)
                Next

                Box.Select(At, Ending - At)
                Typed(Whole.ToString())
            Else

                For Number = Spans.Count - 1 To 0 Step -1

                    ' The last match is replaced first, so that the places of
                    ' the matches before it do not move.
                    Dim At = Map.ToBox(Spans(Number).Start)
                    Box.Select(At, Map.ToBox(Spans(Number).Start + Spans(Number).Length) - At)

                    ' Each replacement raises TextChanged and so TextEdited. Painted was emptied
                    ' above, so Followed does not run.
                    Typed(Lines(Number))
                Next
            End If

        Finally
            Stilled(False)

        End Try

        ' The caret is put where the view asks for it, and the box scrolls to it.
        Dim Placed = Words()

        Box.Select(Math.Min(Placed.ToBox(Math.Min(CaretAt, Placed.Flat.Length)), Box.TextLength), 0)
        Box.ScrollToCaret()
        Return Task.FromResult(Spans.Count)

    End Function


    Public Function MarkAsync(Spans As IList(Of TextSpan)) As Task Implements IFindTarget.MarkAsync
        _Marked = Spans.Count

        ' The matches are painted only in a RichTextBox.
        If Rich IsNot Nothing Then Wash_(Spans)
        Return Task.CompletedTask

    End Function


    Public Function UnmarkAsync() As Task Implements IFindTarget.UnmarkAsync
        _Marked = 0

        ' The marks are taken off in a RichTextBox.
        If Rich IsNot Nothing AndAlso Painted.Count > 0 Then Wash_(Nothing)
        Return Task.CompletedTask

    End Function
    ''' <summary>
    ''' Takes off the marks painted before, giving each place its old back
    ''' color, and then, unless <paramref name="Spans"/> is Nothing, paints
    ''' its matches with the highlight color. The selection, the modified flag
    ''' and the change notifications of the box are kept as they were, and the
    ''' box is not drawn until the work is done.
    ''' </summary>
    Private Sub Wash_(Spans As IList(Of TextSpan))
        If Rich Is Nothing OrElse Rich.IsDisposed Then Return
        Dim Shown As New TextSpan(Rich.SelectionStart, Rich.SelectionLength)
        ' Coloring a selection can set Modified, so the flag is put back afterwards and marking
        ' never makes the text count as changed.
        Dim WasModified As Boolean = Rich.Modified

        ' The change notification is turned off while the colors change.
        Dim EventMask = If(Rich.IsHandleCreated, SendMessage(Rich.Handle, EM_GETEVENTMASK, IntPtr.Zero, IntPtr.Zero), IntPtr.Zero)

        If Rich.IsHandleCreated Then SendMessage(Rich.Handle, EM_SETEVENTMASK, IntPtr.Zero, New IntPtr(EventMask.ToInt64() And Not ENM_CHANGE))

        ' Painting makes Box_TextChanged ignore the selecting and coloring done here, so no stain
        ' moves and no TextEdited is raised for them.
        Painting = True
        Stilled(True)
        Try
            ' Each stain gets back the color it had, or the automatic back
            ' color where it had none.
            For Number = Painted.Count - 1 To 0 Step -1
                Dim Stain = Painted(Number)

                If Stain.Length > 0 AndAlso Stain.Start + Stain.Length <= Rich.TextLength Then
                    Rich.Select(Stain.Start, Stain.Length)
                    If Stain.Was.IsEmpty Then
                        AutoBackground()
                    Else
                        Rich.SelectionBackColor = Stain.Was
                    End If
                End If
            Next

            Painted.Clear()

            ' PaintedText is taken before painting, so later edits are measured from the text
            ' these stains were laid on. The spans are selected as they come, without the Breaks
            ' mapping. That lines up with Flat only while the RichTextBox text holds no carriage
            ' return and line feed pair.
            If Spans IsNot Nothing Then
                PaintedText = Rich.Text
                ' Only the first MostWashed matches are painted, while Marked still reports the
                ' count of all of them.
                For Number = 0 To Math.Min(Spans.Count, MostWashed) - 1
                    If Spans(Number).Length > 0 AndAlso
                       Spans(Number).Start + Spans(Number).Length <= Rich.TextLength Then
                        Rich.Select(Spans(Number).Start, Spans(Number).Length)

                        ' A back color that is the box's own counts as none.
                        Dim Was = Rich.SelectionBackColor
                        ' Recording such a color as Color.Empty gives the place the automatic back
                        ' color when it is washed, rather than a fixed copy of the box's
                        ' BackColor.
                        If Was.IsEmpty OrElse Was.ToArgb() = Rich.BackColor.ToArgb() Then Was = Color.Empty

                        Painted.Add(New Stain With {.Start = Spans(Number).Start,
                                                    .Length = Spans(Number).Length, .Was = Was})
                        Rich.SelectionBackColor = Wash
                    End If
                Next
            End If

            ' The user's selection is put back before drawing resumes, because every stain was
            ' selected along the way.
            Rich.Select(Shown.Start, Shown.Length)
        Finally
            Stilled(False)
            ' The event mask is restored in Finally, so an exception while painting never leaves
            ' the change notification off. EventMask is Zero without a handle and is then never sent.
            If Rich.IsHandleCreated Then SendMessage(Rich.Handle, EM_SETEVENTMASK, IntPtr.Zero, EventMask)
            Rich.Modified = WasModified
            Painting = False
        End Try

    End Sub
    Private Sub AutoBackground()
        If Not Rich.IsHandleCreated Then Return
        ' This gives the current selection the automatic back color through EM_SETCHARFORMAT,
        ' which SelectionBackColor cannot express. The caller selects the stain first. The buffer
        ' is zeroed so that every field but the first three is left unused.
        Dim Format_ = Marshal.AllocHGlobal(SizeOfCharFormat2)

        Try
            For Number = 0 To SizeOfCharFormat2 - 1
                Marshal.WriteByte(Format_, Number, 0)
            Next

            Marshal.WriteInt32(Format_, 0, SizeOfCharFormat2)
            Marshal.WriteInt32(Format_, 4, CFM_BACKCOLOR)
            Marshal.WriteInt32(Format_, 8, CFE_AUTOBACKCOLOR)
            SendMessage(Rich.Handle, EM_SETCHARFORMAT, New IntPtr(SCF_SELECTION), Format_)

        Finally
            Marshal.FreeHGlobal(Format_)

        End Try

    End Sub


    ''' <summary>
    ''' Moves the stains with the edit that turned <see cref="PaintedText"/>
    ''' into the text the editor now reports. The edit is taken as the one
    ''' region between the longest common start and the longest common end of
    ''' the two texts; a stain after the region moves by the change in length,
    ''' a stain that reaches into the region is cut to fit, and the new text of
    ''' the region is kept as a stain with no color of its own, joined to the
    ''' last stain where that one touches it.
    ''' </summary>
    Private Sub Followed()
        Dim Now = Rich.Text, Before = PaintedText
        If Now = Before Then Return

        ' The length of the common start.
        Dim Limit = Math.Min(Now.Length, Before.Length)
        Dim First = 0
        While First < Limit AndAlso Now.Chars(First) = Before.Chars(First)
            First += 1
        End While

        ' Limit - First keeps the common end from reaching back into the common start. For "aa"
        ' grown to "aaa", First is 2 and Last is 0 rather than 2.
        Dim Last = 0

        ' The length of the common end, which never overlaps the common start.
        While Last < Limit - First AndAlso
              Now.Chars(Now.Length - 1 - Last) = Before.Chars(Before.Length - 1 - Last)
            Last += 1
        End While

        ' Where the edited region ends in the old text and in the new one, and
        ' how much longer the new text is.
        Dim OldEnd = Before.Length - Last, NewEnd = Now.Length - Last, Grew = Now.Length - Before.Length

        ' For example, "abcd" edited to "abXcd" gives First 2, Last 2, OldEnd 2, NewEnd 3 and Grew
        ' 1. A stain on d at 3 moves to 4, a stain on bc from 1 grows to cover bXc, and the new X
        ' at 2 becomes a stain of its own. The loop runs from the end so that RemoveAt skips no
        ' stain.
        For Number = Painted.Count - 1 To 0 Step -1

            Dim StainStart = Painted(Number).Start, StainEnd = Painted(Number).Start + Painted(Number).Length

            ' A stain that ends before the edit stays where it is.
            If StainEnd <= First Then Continue For

            If StainStart >= OldEnd Then

                ' A stain after the edited region moves with it.
                StainStart += Grew
                StainEnd += Grew

            Else

                ' A stain that reaches into the edited region is cut to fit.
                StainStart = Math.Min(StainStart, First)
                StainEnd = If(StainEnd >= OldEnd, StainEnd + Grew, NewEnd)
            End If

            StainStart = Math.Max(0, Math.Min(StainStart, Now.Length))
            StainEnd = Math.Max(StainStart, Math.Min(StainEnd, Now.Length))

            Painted(Number).Start = StainStart
            Painted(Number).Length = StainEnd - StainStart

            ' A stain with nothing left under it is dropped.
            If Painted(Number).Length = 0 Then Painted.RemoveAt(Number)

        Next Number

        ' The new text of the edited region is kept as a stain of its own,
        ' joined to the last stain where that one has no color and touches it.
        If NewEnd > First Then
            Dim LastStain = If(Painted.Count > 0, Painted(Painted.Count - 1), Nothing)
            If LastStain IsNot Nothing AndAlso LastStain.Was.IsEmpty AndAlso
               LastStain.Start <= First AndAlso LastStain.Start + LastStain.Length >= First Then
                LastStain.Length = Math.Max(LastStain.Start + LastStain.Length, NewEnd) - LastStain.Start
            Else
                Dim LaidDown As New Stain
                With LaidDown
                    .Start = First
                    .Length = NewEnd - First
                    .Was = Color.Empty
                End With
                Painted.Add(LaidDown)
            End If
        End If
        PaintedText = Now
    End Sub


    ''' <summary>
    ''' Maps places between the text the editor reports, where a line break
    ''' may be a carriage return and line feed pair, and <see cref="Flat"/>,
    ''' the same text with each such pair given as one line feed. Pairs holds
    ''' the place of each pair in the editor's text, in order, so that both
    ''' mappings can look a place up instead of reading the text.
    ''' </summary>
    Private NotInheritable Class Breaks

        Private ReadOnly Pairs As New List(Of Integer)
        Public ReadOnly Flat As String

        Public Sub New(Text As String)
            ' With no pair in the text, Flat is the text itself.
            Dim Break = Text.IndexOf(vbCrLf, StringComparison.Ordinal)
            If Break < 0 Then
                Flat = Text
                Exit Sub

            End If

            ' Flat is Text, except that every pair gives up its carriage return.
            Dim Words As New StringBuilder(Text.Length)
            Dim Come_ = 0


            While Break >= 0
                Words.Append(Text, Come_, Break - Come_).Append(ControlChars.Lf)

                ' The place of the pair is kept, and the next one is searched
                ' for after it.
                Pairs.Add(Break)
                Come_ = Break + 2
                Break = Text.IndexOf(vbCrLf, Come_, StringComparison.Ordinal)

            End While

            ' The text after the last pair.
            Words.Append(Text, Come_, Text.Length - Come_)
            Flat = Words.ToString()
        End Sub


        Public Function ToBox(Place As Integer) As Integer
            ' Counts, by a binary search, the pairs that stand before Place in
            ' Flat, and adds one character for each.
            Dim Low = 0
            Dim High = Pairs.Count

            While Low < High
                Dim Look = (Low + High) \ 2
                ' Pairs(Look) - Look is where pair Look stands in Flat, because each pair before
                ' it lost its carriage return there. For the text a, pair, b, pair, c, Pairs is
                ' {1, 4}, the flat places are 1 and 3, and ToBox(2) finds one pair before it and
                ' gives 3, the b. A place on a line break maps to its carriage return.
                If Pairs(Look) - Look < Place Then
                    Low = Look + 1

                Else
                    High = Look

                End If

            End While

            Return Place + Low

        End Function


        Public Function FromBox(Place As Integer) As Integer
            ' Counts, by a binary search, the pairs that stand before Place in
            ' the editor's text, and takes one character off for each.
            Dim Low = 0
            Dim High = Pairs.Count


            While Low < High
                Dim Look = (Low + High) \ 2
                ' A place on the line feed of a pair counts that pair as before it, so both halves
                ' of a pair map to the flat place of its one line feed. With Pairs {1, 4},
                ' FromBox(1) and FromBox(2) both give 1.
                If Pairs(Look) < Place Then
                    Low = Look + 1

                Else
                    High = Look

                End If

            End While

            Return Place - Low

        End Function
    End Class
    ''' <summary>
    ''' Releases the editor: its events are no longer watched, the marks are
    ''' taken off and the selection is hidden again as it was. It may be called
    ''' more than once.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        Try
            If Box IsNot Nothing Then
                RemoveHandler Box.TextChanged, AddressOf Box_TextChanged
                RemoveHandler Box.ReadOnlyChanged, AddressOf Box_ReadOnlyChanged

                If Not Box.IsDisposed Then
                    If Painted.Count > 0 Then Wash_(Nothing)
                    If Hiding IsNot Nothing Then Box.HideSelection = Hiding.Value
                End If
            End If
        Catch OhNo As Exception
        End Try

        ' With Box set to Nothing, IsGone and IsLocked become true and a later Dispose skips the
        ' work above.
        Box = Nothing

    End Sub


    ''' <summary>
    ''' Turns the drawing of the box off while it is edited or painted, and
    ''' back on with a repaint afterwards.
    ''' </summary>

    Private Sub Stilled(Still As Boolean)
        ' Without a handle there is nothing drawn yet.
        If Box.IsHandleCreated Then

            ' A wParam of 0 stops drawing. Turning drawing back on does not repaint by itself,
            ' hence the Invalidate.
            SendMessage(Box.Handle, WM_SETREDRAW, If(Still, IntPtr.Zero, New IntPtr(1)), IntPtr.Zero)

            If Not Still Then Box.Invalidate()

        End If

    End Sub


    ' SendText puts text in place of the selection; SendMessage sends the
    ' other messages to the editor.
    <DllImport("user32.dll", CharSet:=CharSet.Unicode, EntryPoint:="SendMessageW")>
    Private Shared Function SendText(hWnd As IntPtr, Msg As Integer, wParam As IntPtr,
                                     lParam As String) As IntPtr
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto, EntryPoint:="SendMessage")>
    Private Shared Function SendMessage(hWnd As IntPtr, Msg As Integer, wParam As IntPtr,
                                        lParam As IntPtr) As IntPtr
    End Function


    Private Const EM_REPLACESEL As Integer = &HC2
    Private Const EM_SETCHARFORMAT As Integer = &H444
    Private Const SCF_SELECTION As Integer = &H1
    Private Const CFM_BACKCOLOR As Integer = &H4000000
    Private Const CFE_AUTOBACKCOLOR As Integer = &H4000000

    ' The size of CHARFORMAT2W, whose first field is its own size, followed by
    ' the mask and the effects.
    Private Const SizeOfCharFormat2 As Integer = 116

    Private Const WM_SETREDRAW As Integer = &HB
    Private Const EM_GETEVENTMASK As Integer = &H43B
    Private Const EM_SETEVENTMASK As Integer = &H445

    ' The change notification among the events of the mask.
    Private Const ENM_CHANGE As Long = &H1

    Private Shared ReadOnly Wash As Color = Color.FromArgb(255, 238, 119)

End Class

''' <summary>
''' Keeps, for each browser, the DevTools sessions of the frames embedded in
''' its page, by asking the browser to attach to them automatically; other
''' kinds of targets are detached again.
''' </summary>
Friend NotInheritable Class FrameSessions

    ''' <summary>
    ''' With flatten, each child session is addressed by its sessionId on the browser's own
    ''' connection, as CallDevToolsProtocolMethodForSessionAsync needs. With waitForDebuggerOnStart
    ''' false, new frames keep running.
    ''' </summary>
    Private Const AutoAttach As String = "{""autoAttach"":true,""waitForDebuggerOnStart"":false,""flatten"":true}"
    Private ReadOnly Core As CoreWebView2
    Private ReadOnly Sessions As New List(Of String)
    Private Asked As Task = Nothing
    Private ReadOnly Coming As CoreWebView2DevToolsProtocolEventReceiver
    Private ReadOnly Going As CoreWebView2DevToolsProtocolEventReceiver
    ''' <summary>
    ''' ConditionalWeakTable keeps one FrameSessions for each CoreWebView2 and holds no strong
    ''' reference to it, so an entry goes once its browser is collected.
    ''' </summary>
    Private Shared ReadOnly Known As New ConditionalWeakTable(Of CoreWebView2, FrameSessions)

    Public Shared Function Of_(Browser As CoreWebView2) As FrameSessions
        Dim Found As FrameSessions = Nothing
        If Known.TryGetValue(Browser, Found) Then Return Found

        Found = New FrameSessions(Browser)
        Known.Add(Browser, Found)
        Return Found

    End Function

    Private Sub New(Browser As CoreWebView2)
        Core = Browser
        Coming = Core.GetDevToolsProtocolEventReceiver("Target.attachedToTarget")
        Going = Core.GetDevToolsProtocolEventReceiver("Target.detachedFromTarget")
        AddHandler Coming.DevToolsProtocolEventReceived, AddressOf Attached
        AddHandler Going.DevToolsProtocolEventReceived, AddressOf Detached

    End Sub

    ' A copy of the sessions that are open now.
    Public Function Open() As List(Of String)
        ' A copy is handed out because Attached and Detached change Sessions as frames come and
        ' go.
        Return Sessions.ToList()

    End Function

    ' Asks for the automatic attaching once, and gives the same task after.
    Public Function Ready() As Task
        ' Start swallows its errors, so Asked is kept even when the request fails, and attaching
        ' is asked for only once for each browser.
        If Asked Is Nothing Then Asked = Start()
        Return Asked

    End Function

    Private Sub Attached(sender As Object, e As CoreWebView2DevToolsProtocolEventReceivedEventArgs)
        Try
            ' Event parameters that cannot be read are ignored.
            Dim Root = JsonDocument.Parse(e.ParameterObjectAsJson).RootElement
            Dim Session = Root.GetProperty("sessionId").GetString()

            If Root.GetProperty("targetInfo").GetProperty("type").GetString() = "iframe" Then
                ' An attach event for a session already held adds no duplicate.
                If Not Sessions.Contains(Session) Then Sessions.Add(Session)

                ' Frames inside the frame are attached to as well.
                Core.CallDevToolsProtocolMethodForSessionAsync(Session, "Target.setAutoAttach", AutoAttach)
            Else
                ' Only frame sessions are kept, and any other target that was attached
                ' automatically is detached, so it is not held open.
                Core.CallDevToolsProtocolMethodAsync("Target.detachFromTarget", "{""sessionId"":" & JsonSerializer.Serialize(Session) & "}")
            End If
        Catch OhNo As Exception
        End Try

    End Sub

    Private Sub Detached(sender As Object, e As CoreWebView2DevToolsProtocolEventReceivedEventArgs)
        Try
            ' Removing a session that was never held changes nothing.
            Sessions.Remove(JsonDocument.Parse(e.ParameterObjectAsJson).RootElement.GetProperty("sessionId").GetString())
        Catch OhNo As Exception
        End Try

    End Sub

    Private Async Function Start() As Task
        Try
            ' The wait after this lets attach events for the frames already in the page arrive
            ' before Ready completes. It is a fixed delay, not a signal that they have all come.
            Await Core.CallDevToolsProtocolMethodAsync("Target.setAutoAttach", AutoAttach)

            ' The frames that are there already are given a moment to attach.
            Await Task.Delay(150)
        Catch OhNo As Exception
        End Try

    End Function

End Class
