' Decides whether a delete may go ahead, asking the user only when no remembered choice covers the
' files' folder. Allowed reduces the paths to their distinct parent folders through FoldersOf and
' Normal. It skips the question when every folder is already remembered for the Document_Host
' found by ViewAbove. For exactly one folder it asks through Asking, which by default is Show, a
' task dialog with a "don't ask again" check box, and stores the folder on a ticked Yes.
' Remembered folders are kept per host in a weak table, and a host's entry is dropped when that
' host is disposed.
Imports System.Windows.Forms

Public NotInheritable Class DeleteAsks

    Public Const BoxText As String = "Don't ask again for this folder"

    ''' <summary>
    ''' Result of one question; Ticked is only acted on together with Yes.
    ''' </summary>
    Public Structure Reply
        Public ReadOnly Yes As Boolean

        Public ReadOnly Ticked As Boolean

        Public Sub New(SaidYes As Boolean, BoxTicked As Boolean)
            Yes = SaidYes
            Ticked = BoxTicked
        End Sub
    End Structure

    ''' <summary>
    ''' Defaults to Show; replacing it through Asking changes how Allowed asks whenever the check
    ''' box is offered.
    ''' </summary>
    Private Shared _Asking As Func(Of String, String, Reply) = AddressOf Show

    Private Sub New()
    End Sub

    Public Shared Property Asking As Func(Of String, String, Reply)
        Get
            Return _Asking
        End Get
        Set(value As Func(Of String, String, Reply))
            _Asking = value
        End Set
    End Property

    ''' <summary>
    ''' Walks the Parent chain starting with Start itself and returns the first Document_Host, or
    ''' Nothing if none is found or Start is Nothing.
    ''' </summary>
    Public Shared Function ViewAbove(Start As Control) As Document_Host
        Dim Here As Control = Start
        Do Until Here Is Nothing
            Dim Host As Document_Host = TryCast(Here, Document_Host)
            If Host IsNot Nothing Then Return Host
            Here = Here.Parent
        Loop
        Return Nothing
    End Function

    Public Shared Function Allowed(View As Document_Host, Paths As IEnumerable(Of String), Question As String, Optional ForGood As Boolean = False) As Boolean
        ' Calls with no view, and ForGood deletes, always get the plain confirmation and never
        ' read or update remembered folders.
        If View Is Nothing OrElse ForGood Then Return ItemMenu.Confirming.Invoke(Question, "Delete")
        Dim Folders As List(Of String) = FoldersOf(Paths)
        ' The Count check matters because All is True on an empty list, and FoldersOf returns an
        ' empty list whenever any path has no folder. For example, C:\A\x.txt and C:\A\y.txt give
        ' the single folder C:\A, and if it is remembered the delete goes ahead unasked.
        If Folders.Count > 0 AndAlso Folders.All(Function(One As String) Remembers(View, One)) Then Return True
        ' The check box is offered only for a single folder, so one tick always names one folder.
        If Folders.Count <> 1 Then Return ItemMenu.Confirming.Invoke(Question, "Delete")
        Dim Answer As Reply = Asking.Invoke(Question, "Delete")
        ' A tick with No stores nothing.
        If Answer.Yes AndAlso Answer.Ticked Then Remember(View, Folders(0))
        Return Answer.Yes
    End Function

    ''' <summary>
    ''' Hosts are weak keys, so this table alone does not keep a host alive; each set compares
    ''' folders case-insensitively.
    ''' </summary>
    Private Shared ReadOnly Held As New System.Runtime.CompilerServices.ConditionalWeakTable(Of Document_Host, HashSet(Of String))

    Public Shared Function Remembers(View As Document_Host, Folder As String) As Boolean
        If View Is Nothing Then Return False
        Dim Kept As HashSet(Of String) = Nothing
        ' Normal makes "C:\A\" and "C:\A" match.
        Return Held.TryGetValue(View, Kept) AndAlso Kept.Contains(Normal(Folder))
    End Function

    Public Shared Function Remembered(View As Document_Host) As IReadOnlyList(Of String)
        Dim Kept As HashSet(Of String) = Nothing
        If View IsNot Nothing AndAlso Held.TryGetValue(View, Kept) Then
            ' Returns a new sorted list, so callers cannot change the stored set through it.
            Return Kept.OrderBy(Function(One As String) One, StringComparer.OrdinalIgnoreCase).ToList
        End If
        Return New List(Of String)
    End Function

    Public Shared Sub Remember(View As Document_Host, Folder As String)
        If View Is Nothing OrElse String.IsNullOrEmpty(Folder) Then Return
        Dim Kept As HashSet(Of String) = Nothing
        ' The first folder stored for a host creates its set and hooks Disposed, so the remembered
        ' folders last only as long as the host.
        If Not Held.TryGetValue(View, Kept) Then
            Kept = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Held.Add(View, Kept)
            AddHandler View.Disposed, Sub() Held.Remove(View)
        End If
        Kept.Add(Normal(Folder))
    End Sub

    Public Shared Sub Forget(View As Document_Host)
        If View Is Nothing Then Return
        Dim Kept As HashSet(Of String) = Nothing
        ' Empties the set but keeps the entry and its Disposed handler, which later Remember calls
        ' reuse.
        If Held.TryGetValue(View, Kept) Then Kept.Clear()
    End Sub

    Private Shared Function FoldersOf(Paths As IEnumerable(Of String)) As List(Of String)
        Dim Found As New List(Of String)
        ' Paths of Nothing is treated as empty, which gives an empty list.
        For Each OnePath As String In If(Paths, Array.Empty(Of String))
            Dim Folder As String = ""
            Try
                ' GetFullPath resolves relative paths against the current directory; any failure,
                ' or a root path with no parent, leaves Folder empty.
                Folder = Normal(IO.Path.GetDirectoryName(IO.Path.GetFullPath(OnePath)))
            Catch ex As Exception
            End Try
            ' One unresolvable path discards the whole list, so Allowed falls back to the plain
            ' confirmation.
            If Folder = "" Then Return New List(Of String)
            If Not Found.Contains(Folder, StringComparer.OrdinalIgnoreCase) Then Found.Add(Folder)
        Next
        Return Found
    End Function

    Private Shared Function Normal(Folder As String) As String
        If String.IsNullOrEmpty(Folder) Then Return ""
        Return Folder.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
    End Function

    Public Shared Function PageFor(Question As String, Title As String) As TaskDialogPage
        ' The box starts unticked and No is the default button.
        Dim Page As New TaskDialogPage With {.Caption = Title, .Text = Question, .Icon = TaskDialogIcon.Warning, .Verification = New TaskDialogVerificationCheckBox(BoxText, False)}
        Dim YesButton As TaskDialogButton = TaskDialogButton.Yes
        Dim NoButton As TaskDialogButton = TaskDialogButton.No
        Page.Buttons.Add(YesButton)
        Page.Buttons.Add(NoButton)
        Page.DefaultButton = NoButton
        Return Page
    End Function

    Private Shared Function Show(Question As String, Title As String) As Reply
        ' When Confirming is not PlainConfirming, that delegate answers instead, with no check
        ' box, so Ticked is False.
        If Not Object.ReferenceEquals(ItemMenu.Confirming, ItemMenu.PlainConfirming) Then Return New Reply(ItemMenu.Confirming.Invoke(Question, Title), False)
        Try
            Dim Page As TaskDialogPage = PageFor(Question, Title)
            ' ActiveForm is Nothing when no form of this application is active, and the dialog is
            ' then shown without an owner.
            Dim Owner As Form = Form.ActiveForm
            Dim Pressed As TaskDialogButton = If(Owner Is Nothing, TaskDialog.ShowDialog(Page, TaskDialogStartupLocation.CenterOwner), TaskDialog.ShowDialog(Owner, Page, TaskDialogStartupLocation.CenterOwner))
            ' Item(0) is the Yes button, because PageFor adds it first.
            Return New Reply(PressedYes(Pressed, Page.Buttons.Item(0)), Page.Verification.Checked)
        Catch ex As Exception
            ' If the task dialog fails, the plain confirmation answers, with Ticked False.
            Return New Reply(ItemMenu.PlainConfirming.Invoke(Question, Title), False)
        End Try
    End Function

    ''' <summary>
    ''' Compares by reference with the page's Yes button first, then by Equals with the standard
    ''' Yes; a Nothing button or a failing comparison counts as No.
    ''' </summary>
    Public Shared Function PressedYes(Pressed As TaskDialogButton, PageYes As TaskDialogButton) As Boolean
        If Pressed Is Nothing Then Return False
        If Object.ReferenceEquals(Pressed, PageYes) Then Return True
        Try
            Return Pressed.Equals(TaskDialogButton.Yes)
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
