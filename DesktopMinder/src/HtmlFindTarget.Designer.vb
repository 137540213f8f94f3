Imports System.Threading.Tasks
Imports FenreVel

Public NotInheritable Class HtmlFindTarget
    Implements IFindTarget

    Private Box As HtmlBox

#Region "Setup"

    Private _Marked As Integer = 0
    Public Sub New(Editor As HtmlBox)
        Box = Editor

        AddHandler Box.Changed, AddressOf Box_Changed
        AddHandler Box.ReadOnlyChanged, AddressOf Box_ReadOnlyChanged
        AddHandler Box.Mounted, AddressOf Box_Changed

    End Sub

#End Region

#Region "Edits"

    Public Event LockChanged As EventHandler Implements IFindTarget.LockChanged
    Public Event TextEdited As EventHandler Implements IFindTarget.TextEdited
    Private Sub Box_Changed()
        RaiseEvent TextEdited(Me, EventArgs.Empty)
    End Sub
    Private Sub Box_ReadOnlyChanged(sender As Object, e As EventArgs)
        RaiseEvent LockChanged(Me, e)
    End Sub

    Public Function ReplaceAsync(Span As TextSpan, With_ As String) As Task(Of Boolean) Implements IFindTarget.ReplaceAsync
        Return Box.FindReplaceAsync(Span.Start, Span.Length, With_)
    End Function
    Public Function ReplaceAllAsync(Spans As IList(Of TextSpan), With_ As IList(Of String), CaretAt As Integer) As Task(Of Integer) Implements IFindTarget.ReplaceAllAsync
        Return Box.FindReplaceAllAsync(Spans.Select(Function(S) S.Start).ToList, Spans.Select(Function(S) S.Length).ToList, With_, CaretAt)
    End Function

#End Region

#Region "State"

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
            Return True
        End Get
    End Property
    ' The word-anchored replace loupe floats over this control's hWnd (covers the
    ' WebView2 window too), so there is no separate overlay host.
    Public ReadOnly Property OwnerForm As Form Implements IFindTarget.OwnerForm
        Get
            Return Box.FindForm
        End Get
    End Property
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

    Public Async Function SelectionAsync() As Task(Of TextSpan) Implements IFindTarget.SelectionAsync
        Dim Selection As KeyValuePair(Of Integer, Integer) = Await Box.FindSelectionAsync
        Return New TextSpan(Selection.Key, Math.Max(0, Selection.Value - Selection.Key))
    End Function

    ' Seed is current text selection
    Public Async Function SeedAsync() As Task(Of String) Implements IFindTarget.SeedAsync
        Return If(Await Box.FindSeedAsync, "")
    End Function

    Public Function TextAsync() As Task(Of String) Implements IFindTarget.TextAsync
        Return Box.FindTextAsync()
    End Function

#End Region

#Region "Navigation"
    Public Async Function ShowAsync(Span As TextSpan) As Task Implements IFindTarget.ShowAsync
        Await Box.FindSelectAsync(Span.Start, Span.Length)
    End Function

    Public Async Function MarkAsync(Spans As IList(Of TextSpan)) As Task Implements IFindTarget.MarkAsync
        _Marked = Spans.Count
        Await Box.FindMarkAsync(Spans.Select(Function(S) S.Start).ToList, Spans.Select(Function(S) S.Length).ToList)
    End Function

    Public Async Function UnmarkAsync() As Task Implements IFindTarget.UnmarkAsync
        If _Marked Then
            _Marked = 0
            Await Box.FindUnmarkAsync
        End If
    End Function

#End Region


#Region "Disposal"

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If Box IsNot Nothing Then
                RemoveHandler Box.Changed, AddressOf Box_Changed
                RemoveHandler Box.ReadOnlyChanged, AddressOf Box_ReadOnlyChanged
                RemoveHandler Box.Mounted, AddressOf Box_Changed
            End If
        Catch ex As Exception
        End Try

        Box = Nothing
    End Sub

#End Region

End Class
