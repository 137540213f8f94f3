Imports System.ComponentModel

Public Class FindDialog

    'A Find dialog for any IFindTarget -- a text box or a note alike (the caller passes the target).  It
    'remembers what you last typed and how, and can seed the pattern from the target or the clipboard.

    Private Shared LastFind As String = ""
    ''' <summary>
    ''' Shared, so every FindDialog in the process recalls the same last search.
    ''' </summary>
    Private Shared LastReplace As String = ""
    Private Shared LastMatchCase As Boolean = False
    Private Shared LastWholeWord As Boolean = False
    Private Shared LastUpward As Boolean = False
    Private Shared LastReading As TextSearch.Reading = TextSearch.Reading.Plain

    Private WithEvents Editor As IFindTarget

    Private Placed As Boolean = False
    Private Rewriting As Boolean = False    'True while a Replace All is writing; ignore the editor changes then
    Private Recalling As Boolean = False    'True while copying the last pattern in; ignore those changes then
    Private Working As Boolean = False      'True while a search has started; don't start a second on top of it
    Private Marking As Boolean = False      'True while matches are being marked; coalesce gestures into
    Private MarkAgain As Boolean = False    '... one more cycle if another came in the meantime

    Private _Suspended As Boolean = False
    Private _Quietly As Boolean = False

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Quietly() As Boolean
        Get
            Return _Quietly
        End Get
        Set(ByVal Value As Boolean)
            _Quietly = Value
        End Set
    End Property

    'A quiet dialog never gets activated.
    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return _Quietly
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Suspended() As Boolean
        Get
            Return _Suspended
        End Get
        Set(ByVal Value As Boolean)
            _Suspended = Value
            ' Suspending hides a visible dialog; clearing it does not show the dialog again.
            If Value AndAlso Visible Then Hide()
        End Set
    End Property

    Public Sub New(ByVal NewEditor As HighlightBox)

        Me.New(New PlainFindTarget(NewEditor))

    End Sub

    Public Sub New(ByVal NewEditor As IFindTarget)

        InitializeComponent()
        Editor = NewEditor
        Recalled()
        Permitted()
        Said(Why())

    End Sub

    Private Sub Recalled()

        'Put the last pattern and options before the keyboard.

        Recalling = True
        Try
            FindWhat.Text = LastFind
            ReplaceWith.Text = LastReplace
            chk_MatchCase.Checked = LastMatchCase
            chk_WholeWord.Checked = LastWholeWord
            chk_Upward.Checked = LastUpward

            Select Case LastReading
                Case TextSearch.Reading.Wildcards
                    chk_Wildcards.Checked = True
                Case TextSearch.Reading.Regular
                    chk_Regular.Checked = True
                Case Else
                    chk_Plain.Checked = True
            End Select
        Finally
            Recalling = False
        End Try

    End Sub

    Private Sub Remembered()

        'Remember what is asked next time -- the pattern, the options, which way the search was going.
        If Recalling Then Return
        LastFind = FindWhat.Text
        LastReplace = ReplaceWith.Text
        LastMatchCase = chk_MatchCase.Checked
        LastWholeWord = chk_WholeWord.Checked
        LastUpward = chk_Upward.Checked
        LastReading = Asked().How

    End Sub

    Private Sub Remembered_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles ReplaceWith.TextChanged, chk_Upward.CheckedChanged

        Remembered()

    End Sub

    Private Shared Function Clipped() As String

        'The clipboard's first line, trimmed -- what was just copied, to search for; "" if nothing is there.

        Try
            If Not Clipboard.ContainsText() Then Return ""
            ' Lines that are empty or only whitespace are skipped; the first line with content is
            ' returned trimmed.
            For Each Line In If(Clipboard.GetText(), "").Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
                If Line.Trim() <> "" Then Return Line.Trim()
            Next
        Catch ex As Exception
            '... nothing there.
        End Try
        Return ""

    End Function

    Public Sub Summon(ByVal ForReplacing As Boolean)

        SummonAsync(ForReplacing)

    End Sub

    Private Sub Place()

        'Put the dialog at the top right of what it searches -- the text box, the note -- without covering
        'much of it, and always inside the screen.  Then leave it -- it keeps where it was.

        Placed = True
        StartPosition = FormStartPosition.Manual
        Try
            Dim Over = Editor.ScreenBounds
            ' The working area is taken from the screen holding the target, so the dialog avoids
            ' the taskbar on that monitor.
            Location = Spot(Over, Size, Screen.FromRectangle(Over).WorkingArea)
        Catch ex As Exception
            ' If the target's bounds cannot be read, Windows centres the dialog instead.
            StartPosition = FormStartPosition.CenterScreen
        End Try

    End Sub

    Public Shared Function Spot(ByVal Over As Rectangle, ByVal Box As Size,
                                ByVal Room As Rectangle) As Point

        'Top right of the text it searches, inside Room.  If the text is short, below it or above it
        'instead where there is room; otherwise over the text, top right still.

        Dim X = Math.Max(Room.Left, Math.Min(Over.Right - Box.Width - 24, Room.Right - Box.Width))
        Dim Y = Math.Max(Room.Top, Math.Min(Over.Top + 24, Room.Bottom - Box.Height))
        ' A target less than twice the dialog's height would be mostly covered. The dialog then
        ' goes 8 pixels below it, or failing that above it. If neither fits, it stays over the
        ' target.
        If Over.Height < Box.Height * 2 Then
            If Over.Bottom + 8 + Box.Height <= Room.Bottom Then
                Y = Over.Bottom + 8
            ElseIf Over.Top - 8 - Box.Height >= Room.Top Then
                Y = Over.Top - 8 - Box.Height
            End If
        End If
        Return New Point(X, Y)

    End Function

    Private Sub FindDialog_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing

        'Closing by the user hides the dialog; only Dispose lets it go.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Hide()
        End If

    End Sub

    Private Sub cmd_Close_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmd_Close.Click

        Hide()

    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean

        'F3 and Shift+F3 work wherever the dialog is.
        If keyData = Keys.F3 Then
            FindNext(False)
            Return True
        ElseIf keyData = (Keys.Shift Or Keys.F3) Then
            FindNext(True)
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)

    End Function

    Public ReadOnly Property HasPattern As Boolean
        Get
            Return FindWhat.Text <> ""
        End Get
    End Property

    Private Function Asked() As TextSearch

        Dim How = TextSearch.Reading.Plain
        If chk_Wildcards.Checked Then How = TextSearch.Reading.Wildcards
        If chk_Regular.Checked Then How = TextSearch.Reading.Regular
        Return New TextSearch(FindWhat.Text, How, chk_MatchCase.Checked, chk_WholeWord.Checked)

    End Function

    Private Sub Asked_Changed(ByVal sender As Object, ByVal e As EventArgs) _
        Handles FindWhat.TextChanged, chk_MatchCase.CheckedChanged, chk_WholeWord.CheckedChanged,
                chk_Plain.CheckedChanged, chk_Wildcards.CheckedChanged, chk_Regular.CheckedChanged

        Remembered()
        Marked()
        ' With highlighting on, the marking pass writes the status itself. With it off, the pass
        ' only unmarks, so the reason is shown here.
        If Not chk_Highlight.Checked Then Said(Why())

    End Sub

    Private Sub Permitted()

        'A target open to be changed receives replacements; otherwise it is searched only.  Highlighting is
        'offered unless a note gives a reason why it cannot be marked.

        Dim Open As Boolean = Editor IsNot Nothing AndAlso Not Editor.IsGone AndAlso Not Editor.IsLocked
        ReplaceWith.Enabled = Open
        lbl_ReplaceWith.Enabled = Open
        cmd_Replace.Enabled = Open
        cmd_ReplaceAll.Enabled = Open
        Dim Notes = TryCast(Editor, IFindTargetNotes)
        ' Highlighting is refused only for a live note that gives a reason in MarkWhy.
        chk_Highlight.Enabled = Notes Is Nothing OrElse Editor Is Nothing OrElse Editor.IsGone OrElse Notes.MarkWhy = ""
    End Sub

    Private Sub Editor_ReadOnlyChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Editor.LockChanged

        Permitted()
        Said(Why())

    End Sub

    Private Function Why() As String

        'Why a note's dialog is limited -- the note is locked, or it cannot be marked.  Nothing for other
        'targets.

        Dim Notes = TryCast(Editor, IFindTargetNotes)
        If Notes Is Nothing OrElse Editor Is Nothing OrElse Editor.IsGone Then Return ""
        ' LockWhy wins only while the note is locked and gives a reason; otherwise MarkWhy is
        ' shown, possibly "".
        If Editor.IsLocked AndAlso Notes.LockWhy <> "" Then Return Notes.LockWhy
        Return Notes.MarkWhy

    End Function

    Private Sub Said(ByVal What As String)

        lbl_Status.Text = If(What, "")

    End Sub

    Private Sub Counted()

        'How many are lit, if highlighting is on -- else the reason things look as they do.

        If chk_Highlight.Checked AndAlso HasPattern AndAlso Editor IsNot Nothing AndAlso Not Editor.IsGone Then
            ' N0 groups digits by the current culture, e.g. 1234 reads "1,234 matches." in en-US.
            Said(Editor.Marked.ToString("N0") + If(Editor.Marked = 1, " match.", " matches."))
        Else
            Said(Why())
        End If

    End Sub

    Public Sub FindNext(ByVal Upward As Boolean)

        FindNextAsync(Upward)

    End Sub

    Private Function OnlyBreaks(ByVal Text As String, ByVal Span As TextSpan) As Boolean

        'True when a hit is nothing but line breaks -- such hits are skipped when the target ignores breaks.

        If Editor Is Nothing OrElse Not Editor.IgnoresBreaks OrElse Span.Length <= 0 Then Return False
        ' A span outside the text is not treated as breaks-only, so it is kept.
        If Span.Start < 0 OrElse Span.Start + Span.Length > Text.Length Then Return False
        For At = Span.Start To Span.Start + Span.Length - 1
            ' Only LF counts as a line break here; a hit holding any other character, CR included,
            ' is kept.
            If Text(At) <> vbLf(0) Then Return False
        Next
        Return True

    End Function

    Private Function Hits_(ByVal Look As TextSearch, ByVal Text As String) As List(Of TextSpan)

        'Every hit in the text at once, less those that are only line breaks where the target ignores them.

        Dim Found = Look.All(Text)
        If Editor Is Nothing OrElse Not Editor.IgnoresBreaks Then Return Found
        Return Found.Where(Function(S) Not OnlyBreaks(Text, S)).ToList()

    End Function

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Highlighting As Boolean
        Get
            Return chk_Highlight.Checked
        End Get
        Set(ByVal Value As Boolean)
            chk_Highlight.Checked = Value
        End Set
    End Property

    Private Sub chk_Highlight_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chk_Highlight.CheckedChanged

        Marked()

    End Sub

    Private Sub Editor_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Editor.TextEdited

        ' With highlighting off, edits need no new marks.
        If Rewriting OrElse Not chk_Highlight.Checked Then Return
        Marked()

    End Sub

    Private Sub Marked()

        MarkedAsync()

    End Sub

    Private Sub FindDialog_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Disposed

        Try
            ' The dialog owns the target it was given and disposes it along with itself. Marks are
            ' cleared first while the target can still take them.
            If Editor IsNot Nothing AndAlso Not Editor.IsGone Then Editor.UnmarkAsync()
        Catch ex As Exception
            '... no reason to disturb anything.
        End Try
        Try
            If Editor IsNot Nothing Then Editor.Dispose()
        Catch ex As Exception
            '... nothing to dispose.
        End Try

    End Sub

    Public Async Function SummonAsync(ByVal ForReplacing As Boolean) As Task

        'Show the dialog by the searched text, seeded with what the target offers or else, where allowed,
        'the clipboard's first line.

        If Editor Is Nothing OrElse Editor.IsGone OrElse _Suspended Then Return

        ' A seed from the target comes first. The clipboard is used only when that is empty, and
        ' for notes only where the note allows it.
        Dim Seed As String = Await Seeded()
        If Seed = "" Then
            Dim Notes = TryCast(Editor, IFindTargetNotes)
            If Notes Is Nothing OrElse Notes.SeedsFromClipboard Then Seed = Clipped()
        End If
        If Seed <> "" Then FindWhat.Text = Seed

        ' Checked again because the target may have gone while the seed was being awaited.
        If Editor IsNot Nothing AndAlso Not Editor.IsGone Then
            If Not Visible Then
                If Quietly Then
                    '... shown unseen and off the screen.
                    Opacity = 0
                    ShowInTaskbar = False
                    StartPosition = FormStartPosition.Manual
                    Location = New Point(-4000, -4000)
                    Placed = True
                ElseIf Not Placed Then
                    Place()
                End If
                Show(Editor.OwnerForm)
            End If
            If Not Quietly Then
                Activate()
                ' The replace box gets the focus only when replacing is allowed; otherwise the
                ' pattern box does.
                Dim Focused = If(ForReplacing AndAlso ReplaceWith.Enabled, ReplaceWith, FindWhat)
                Focused.Focus()
                Focused.SelectAll()
            End If
        End If

    End Function

    Private Async Function Seeded() As Task(Of String)

        'The first non-blank line the target offers as a seed; "" if there is none, or if asking fails.

        Try
            For Each Line In If(Await Editor.SeedAsync(), "").Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
                If Line.Trim() <> "" Then Return Line.Trim()
            Next
        Catch ex As Exception
            '... take it as there is none.
        End Try
        Return ""

    End Function

    Private Async Sub cmd_FindNext_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmd_FindNext.Click

        Await FindNextAsync(chk_Upward.Checked)

    End Sub

    Public Async Function FindNextAsync(ByVal Upward As Boolean) As Task

        'Like it says on the tin.

        If Editor Is Nothing OrElse Editor.IsGone OrElse _Suspended OrElse Working Then Return
        Working = True
        Try
            Await Found(Upward)
        Catch ex As Exception
            Said("Could not look: " + ex.Message)
        Finally
            Working = False
        End Try

    End Function

    Private Async Function Found(ByVal Upward As Boolean) As Task

        'Read the text and the selection, find the next hit from there and show it -- with a word if the
        'search ran past an end.

        If Not HasPattern Then
            ' With no pattern there is nothing to look for, so the dialog is shown instead.
            Summon(False)
            Return
        End If

        Dim Look = Asked()
        If Not Look.Usable Then
            Said(Look.Problem)
            Return
        End If
        Dim Text As String = Await Editor.TextAsync()
        Dim Span = Await Editor.SelectionAsync()
        ' Downward the search starts after the selection and upward at its start, so the selected
        ' hit itself is not found again.
        Dim At = If(Upward, Span.Start + 0, Span.Start + Span.Length)
        Dim Cycled As Boolean = False

        Dim Hit As TextSpan? = Look.Next_(Text, At, Upward, Cycled)

        '... hits that are only line breaks are passed over.

        Dim Passed = 0
        ' Passed caps the skipping at one step per character of text, so a pattern whose only hits
        ' are line breaks cannot loop forever through wrap-around. Each retry starts from the far
        ' side of the skipped hit in the search direction.
        While Hit IsNot Nothing AndAlso Passed <= Text.Length AndAlso OnlyBreaks(Text, Hit.Value)
            Passed += 1
            Dim AgainCycled As Boolean = False
            Hit = Look.Next_(Text,
                             If(Upward, Hit.Value.Start, Hit.Value.Start + Hit.Value.Length),
                             Upward, AgainCycled)
            Cycled = Cycled OrElse AgainCycled
        End While
        ' If the cap ran out while still on a break-only hit, it counts as no hit at all.
        If Hit IsNot Nothing AndAlso OnlyBreaks(Text, Hit.Value) Then Hit = Nothing

        If Hit Is Nothing Then
            Said("Not found.")
            Return
        End If

        Await Editor.ShowAsync(Hit.Value)
        ' Wrapping all the way round to the same span means there is no other hit.
        If Cycled AndAlso Hit.Value.Start = Span.Start AndAlso Hit.Value.Length = Span.Length Then
            Said("This is the only one.")
        ElseIf Cycled Then
            Said(If(Upward, "Reached the beginning; carried on from the end.", "Reached the end; carried on from the beginning."))
        Else
            Counted()
        End If

    End Function

    Private Async Sub cmd_Replace_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmd_Replace.Click

        Await ReplaceAsync()

    End Sub

    Public Async Function ReplaceAsync() As Task

        'Replace what is selected, if that is the pattern, and look for the next. Otherwise just get there.

        If Editor Is Nothing OrElse Editor.IsGone OrElse Editor.IsLocked OrElse _Suspended OrElse Working Then Return
        Working = True
        Try
            Dim Look = Asked()
            If Not Look.Usable Then
                Said(Look.Problem)
                Return
            End If
            Dim Text As String = Await Editor.TextAsync()
            Dim Span = Await Editor.SelectionAsync()
            ' Only a selection that is itself a hit is replaced. Otherwise this just moves to the
            ' next hit, as Find Next would.
            If Span.Length > 0 AndAlso Look.IsHit(Text, Span.Start, Span.Length) Then
                Dim Replacement As String = Look.Replacement(Text, Span, ReplaceWith.Text)
                If Not Await Editor.ReplaceAsync(Span, Replacement) Then
                    Said("Could not replace: the words are no longer there.")
                    Return
                End If
            End If
            ' Found is called directly because Working is already set here; FindNextAsync would
            ' return at once.
            Await Found(chk_Upward.Checked)
        Catch ex As Exception
            Said("Could not replace: " + ex.Message)
        Finally
            Working = False
        End Try

    End Function

    Private Async Sub cmd_ReplaceAll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmd_ReplaceAll.Click

        Await ReplaceAllAsync()

    End Sub

    Public Async Function ReplaceAllAsync() As Task

        'Find every place, build every replacement, and put them all in in one go -- one undo for the lot,
        'rather than one for every place.

        If Editor Is Nothing OrElse Editor.IsGone OrElse Editor.IsLocked OrElse _Suspended OrElse Working Then Return
        Working = True
        Try
            Dim Look = Asked()
            If Not Look.Usable Then
                Said(Look.Problem)
                Return
            End If
            Dim Text As String = Await Editor.TextAsync()
            Dim Found = Hits_(Look, Text)
            If Found.Count = 0 Then
                Said("Not found.")
                Return
            End If
            ' Every replacement is built from the unchanged text, one per hit and in the same
            ' order, so Replacements(i) belongs to Found(i).
            Dim Replacements As New List(Of String)(Found.Count)
            For Each S In Found
                Replacements.Add(Look.Replacement(Text, S, ReplaceWith.Text))
            Next

            Dim Span = Await Editor.SelectionAsync()
            ' Passed so the target can put the caret back where the selection began.
            Dim Keep = Span.Start
            Dim Done As Integer = 0

            ' While Rewriting is set, Editor_TextChanged ignores the edits the replacement makes.
            ' One marking pass follows once it is done.
            Rewriting = True
            Try
                Using Busy As New FenreVel.Busy(False)
                    Done = Await Editor.ReplaceAllAsync(Found, Replacements, Keep)
                End Using
            Finally
                Rewriting = False
            End Try
            Await MarkedAsync()

            ' The target reports how many it changed; zero or less means the text was left as it
            ' was.
            If Done <= 0 Then
                Said("Could not replace: nothing was changed.")
            Else
                Said("Replaced " + Done.ToString("N0") + If(Done = 1, " occurrence.", " occurrences."))
            End If
        Catch ex As Exception
            Said("Could not replace: " + ex.Message)
        Finally
            Working = False
        End Try

    End Function

    Public Async Function MarkedAsync() As Task

        'Mark what is to be marked, one pass at a time; a request during a pass makes one more pass.

        If Marking Then
            MarkAgain = True
            Return
        End If
        Marking = True
        Try
            Do
                ' Cleared before each pass, so requests arriving during this pass cause exactly
                ' one more pass, not one each.
                MarkAgain = False
                Try
                    Await MarkedOnce()
                Catch ex As Exception
                    Said("Could not look: " + ex.Message)
                End Try
            Loop While MarkAgain
        Finally
            Marking = False
        End Try

    End Function

    Private Async Function MarkedOnce() As Task

        If Editor Is Nothing OrElse Editor.IsGone Then Return
        If Not chk_Highlight.Checked OrElse Not HasPattern Then
            Await Editor.UnmarkAsync()
            Return
        End If
        Dim Look = Asked()
        If Not Look.Usable Then
            Await Editor.UnmarkAsync()
            Said(Look.Problem)
            Return
        End If
        Dim Text As String = Await Editor.TextAsync()
        Dim Found As List(Of TextSpan) = Hits_(Look, Text)
        Await Editor.MarkAsync(Found)
        Said(If(Found.Count = 0, "Not found.", Found.Count.ToString("N0") + If(Found.Count = 1, " match.", " matches.")))

    End Function

End Class
