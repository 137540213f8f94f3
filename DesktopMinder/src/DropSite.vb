Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
'''     One place decides what a drop means, for every window alike. Window code only registers: a
'''     window is never classified here, so adding one costs nothing.
'''
'''     Cover, handed its top-level window, registers that window and every control inside it, and it
'''     follows from then on: as controls are added later, until every one of them is disposed.
'''
'''     A drop is settled by walking the handover from the innermost thing under the pointer outward
'''     through each thing's parent; the first thing that takes it answers. Where nothing takes it, the
'''     owner answers. A window may carry an Intercept: it is asked once, before the walk, and answers
'''     True when it has settled the drag or drop itself.
''' </summary>
Public NotInheritable Class DropSite
    ''' <summary>
    ''' The modifier keys held right now. A seam: a test swaps this for a stub; everything else stays
    ''' the real thing.
    ''' </summary>
    Friend Shared Property HeldKeys As Func(Of Keys) = Function() Control.ModifierKeys
    ReadOnly Window As Control
    Dim Owner As Thing_Base
    Dim ThingAt As Func(Of Point, Thing_Base)
    ReadOnly Lit As Action(Of Thing_Base)
    ReadOnly Redraw As Action
    ReadOnly Intercept As Func(Of DragEventArgs, Boolean)
    ' Every control taking part in a cover. Cover adds to it, Uncover takes from it, and a control's
    ' Disposed event takes a lone one away.
    ReadOnly Covered As New HashSet(Of Control)
    ' Controls that keep drops of their own but are still followed for the controls added to them.
    ReadOnly Watched As New HashSet(Of Control)
    ' The tooltip state, one per attach. Nothing is shared between attaches.
    ReadOnly Tip As New ToolTip() With {.ShowAlways = True}
    ''' <summary>
    ''' It starts empty, so hiding the tip before anything was shown does nothing.
    ''' </summary>
    Dim Saying As String = ""

    ' A control pinned out of every window's cover; survives a rebind, a detach, and a cover of it.
    Shared ReadOnly Excluded As New Runtime.CompilerServices.ConditionalWeakTable(Of Control, Object)

    Private Sub New(ByVal NewWindow As Control, ByVal NewOwner As Thing_Base,
                    ByVal NewThingAt As Func(Of Point, Thing_Base),
                    ByVal NewLit As Action(Of Thing_Base), ByVal NewRedraw As Action,
                    ByVal NewIntercept As Func(Of DragEventArgs, Boolean))
        Window = NewWindow
        Owner = NewOwner
        ThingAt = NewThingAt
        Lit = NewLit
        Redraw = NewRedraw
        Intercept = NewIntercept
    End Sub

    ''' <summary>
    ''' Cover every control inside a window, and the window itself. The returned site holds the
    ''' covering; detaching removes it.
    ''' </summary>
    Public Shared Function Attach(ByVal Onto As Control, ByVal Owner As Thing_Base,
                                  ByVal ThingAt As Func(Of Point, Thing_Base),
                                  ByVal Lit As Action(Of Thing_Base), ByVal Redraw As Action,
                                  Optional ByVal Intercept As Func(Of DragEventArgs, Boolean) = Nothing) _
                                  As DropSite
        Dim site = New DropSite(Onto, Owner, ThingAt, Lit, Redraw, Intercept)
        site.Cover(Onto)
        Return site
    End Function

    ''' <summary>
    ''' Take in a new owner and lookup without covering again.
    ''' </summary>
    Public Sub Rebind(ByVal NewOwner As Thing_Base, ByVal NewThingAt As Func(Of Point, Thing_Base))
        Owner = NewOwner
        ThingAt = NewThingAt
    End Sub

    ''' <summary>
    ''' Remove the covering from every control taking part, and let the tooltip go.
    ''' </summary>
    Public Sub Detach()
        ' The set is copied first because Uncover removes from Covered while the loop runs.
        For Each One In Covered.ToArray
            Uncover(One)
        Next
        For Each One In Watched.ToArray
            RemoveHandler One.ControlAdded, AddressOf Added
            RemoveHandler One.Disposed, AddressOf Gone
        Next
        Watched.Clear()
        Tip.Dispose()
    End Sub

    ''' <summary>
    ''' Whether a control is a live part of this attach.
    ''' </summary>
    Public Function Covers(ByVal One As Control) As Boolean
        Return Covered.Contains(One)
    End Function

    ''' <summary>
    ''' Pin a control, and everything inside it, out of every window's cover.
    ''' </summary>
    Public Shared Sub Exclude(ByVal One As Control)
        ' Exclusion is checked only while covering, so a control already covered stays covered
        ' until detached.
        If One IsNot Nothing Then Excluded.Remove(One) : Excluded.Add(One, Nothing)
    End Sub

    ''' <summary>
    ''' Register a control and, recursively, everything inside it for drops. A control pinned out
    ''' stays out, with all it holds.
    ''' </summary>
    Private Sub Cover(ByVal One As Control)
        If One Is Nothing OrElse One.IsDisposed Then Return
        Dim Pin As Object = Nothing
        ' Returning before the loop over children keeps everything inside a pinned control out as
        ' well.
        If Excluded.TryGetValue(One, Pin) Then Return
        ' A control that already takes drops on its own keeps them; the window itself is always covered.
        If One Is Window OrElse Not One.AllowDrop Then
            ' Add is False for a control covered before, so a second cover never binds the
            ' handlers twice.
            If Covered.Add(One) Then
                One.AllowDrop = True
                AddHandler One.DragEnter, AddressOf Entered
                ' DragOver shares the entry handler, so every move walks again and the tip follows
                ' the pointer.
                AddHandler One.DragOver, AddressOf Entered
                AddHandler One.DragLeave, AddressOf Left_
                AddHandler One.DragDrop, AddressOf Dropped
                ' A control added after the cover is covered as it arrives.
                AddHandler One.ControlAdded, AddressOf Added
                AddHandler One.Disposed, AddressOf Gone
            End If
        ElseIf Watched.Add(One) Then
            ' A control that keeps its own drops still has the controls added to it later covered.
            AddHandler One.ControlAdded, AddressOf Added
            AddHandler One.Disposed, AddressOf Gone
        End If
        ' Children are visited even when their parent was skipped, so controls inside one with its
        ' own AllowDrop are still covered.
        For Each X As Control In One.Controls
            Cover(X)
        Next
    End Sub

    ''' <summary>
    ''' Detach the covering from one control: the handlers Cover bound.
    ''' </summary>
    Private Sub Uncover(ByVal One As Control)
        ' Only a control still in Covered is unhooked; a second Uncover of the same control does
        ' nothing.
        If Covered.Remove(One) Then
            Try
                RemoveHandler One.DragEnter, AddressOf Entered
                RemoveHandler One.DragOver, AddressOf Entered
                RemoveHandler One.DragLeave, AddressOf Left_
                RemoveHandler One.DragDrop, AddressOf Dropped
                RemoveHandler One.ControlAdded, AddressOf Added
                RemoveHandler One.Disposed, AddressOf Gone
                ' Hand back the AllowDrop that Cover gave it.
                If Not One.IsDisposed Then One.AllowDrop = False
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' A control not seen until the cover was running is covered as it arrives.
    ''' </summary>
    Private Sub Added(ByVal sender As Object, ByVal e As ControlEventArgs)
        Cover(e.Control)
    End Sub

    ''' <summary>
    ''' A control disposed leaves Covered and Watched, so neither keeps one alive.
    ''' </summary>
    Private Sub Gone(ByVal sender As Object, ByVal e As EventArgs)
        Dim One = TryCast(sender, Control)
        If One IsNot Nothing Then Covered.Remove(One) : Watched.Remove(One)
    End Sub

    ''' <summary>
    ''' The last failure the drop handling met, kept rather than silently swallowed.
    ''' </summary>
    Friend Shared Property LastFailure As Exception = Nothing

    ''' <summary>
    ''' On entry and while dragging over: walk to the thing that takes the handover, set the effect,
    ''' light the thing and show a word on what a drop would do or why it cannot.
    ''' </summary>
    Private Sub Entered(ByVal sender As Object, ByVal e As DragEventArgs)
        ' The effect starts as None, so an intercept that settles the drag without setting it
        ' refuses the drop.
        e.Effect = DragDropEffects.None
        Dim Where As Walked = Nothing
        Dim Take As String
        Try
            If Intercept IsNot Nothing AndAlso Intercept(e) Then Return
            Where = Aim(e)
            e.Effect = Where.Landing.Effect
        Catch ex As Exception
            LastFailure = ex
            e.Effect = DragDropEffects.None
            Show("This cannot be dropped here: " & ex.Message, e)
            Return
        End Try
        Try
            ' Only a thing that takes the drop is lit. A failure here is kept, and the word is
            ' still shown.
            Lit?.Invoke(If(Where.Landing.Allowed, Where.Thing, Nothing))
        Catch ex As Exception
            LastFailure = ex
        End Try
        ' A drop point says what takes it; any other point says why it does not.
        Take = If(Where.Landing.Allowed, Where.Landing.Question, Where.Landing.WhyNot)
        Show(Take, e)
    End Sub

    Private Sub Left_(ByVal sender As Object, ByVal e As EventArgs)
        ' The drag left: the highlight goes, and the word withdraws.
        Lit?.Invoke(Nothing)
        Show("", Nothing)
    End Sub

    ''' <summary>
    ''' True while the intercept is asked about an actual drop rather than an entry.
    ''' </summary>
    Friend Property Dropping As Boolean

    Private Sub Dropped(ByVal sender As Object, ByVal e As DragEventArgs)
        ' Clear the highlight and the word first.
        Lit?.Invoke(Nothing)
        Show("", Nothing)
        If Intercept IsNot Nothing Then
            Dropping = True
            Try
                ' An intercept answering True ends the drop: nothing is walked and nothing takes
                ' it.
                If Intercept(e) Then Return
            Finally
                Dropping = False
            End Try
        End If
        ' The walk runs again at the drop itself, so the keys held at that moment decide it.
        Dim Where As Walked = Aim(e)
        e.Effect = Where.Landing.Effect
        If Where.Landing.Allowed Then
            Dim Load = Handover.From(e.Data, False)
            Where.Thing.Take(Load, HeldKeys.Invoke(), New MenuContext(Load.Files(), Window, Redraw))
        End If
    End Sub

    ''' <summary>
    ''' The thing the pointer is over, and the walk outward from it.
    ''' </summary>
    Private Function Aim(ByVal e As DragEventArgs) As Walked
        Dim Load = Handover.From(e.Data, False)
        Dim Innermost As Thing_Base = Nothing
        If ThingAt IsNot Nothing Then
            Try
                ' The event gives screen coordinates; ThingAt is asked in window coordinates. If
                ' it throws, the walk starts at the owner.
                Innermost = ThingAt(Window.PointToClient(New Point(e.X, e.Y)))
            Catch ex As Exception
                Innermost = Nothing
            End Try
        End If
        Return Walk(Innermost, Owner, Load, HeldKeys.Invoke())
    End Function

    ''' <summary>
    ''' Walk a handover from its innermost thing out through each thing's parent, stopping at the
    ''' first thing that takes it, and return it with what it takes; the owner's own answer where
    ''' nothing on the way takes it.
    ''' </summary>
    Public Shared Function Walk(ByVal Innermost As Thing_Base, ByVal Owner As Thing_Base,
                                ByVal Load As Handover, ByVal Held As Keys) As Walked
        If Load Is Nothing Then Return New Walked(Owner, Landing.No("Nothing here can be dropped"))
        Dim Walking = If(Innermost, Owner)
        Dim Up As Integer = 0
        ' The walk stops after 32 steps outward, so a parent chain that loops cannot hang a drag.
        Do While Walking IsNot Nothing AndAlso Up < 32
            Dim Said = Walking.Takes(Load, Held)
            If Said.Allowed Then Return New Walked(Walking, Said)
            ' Past the owner nothing is asked.
            If Walking Is Owner Then Exit Do
            Walking = Walking.Within
            Up += 1
        Loop
        ' With no taker the owner is asked again and its refusal is returned, so its WhyNot
        ' reaches the tip.
        Return If(Owner Is Nothing,
            New Walked(Nothing, Landing.No("Nothing here can be dropped")),
            New Walked(Owner, Owner.Takes(Load, Held)))
    End Function

    ''' <summary>
    ''' The thing that takes a drop, and what it takes it as.
    ''' </summary>
    Public NotInheritable Class Walked
        Public ReadOnly Thing As Thing_Base
        Public ReadOnly Landing As Landing

        Friend Sub New(ByVal Found As Thing_Base, ByVal Said As Landing)
            Thing = Found
            Landing = Said
        End Sub
    End Class

    ''' <summary>
    ''' Show by the pointer what a drop here will do, or withdraw the word when it is empty.
    ''' </summary>
    Private Sub Show(ByVal Words As String, ByVal e As DragEventArgs)
        ' The tip is touched only when the words change, not on every DragOver.
        If Words = Saying Then Return
        Saying = Words
        Try
            If Words = "" OrElse e Is Nothing Then
                Tip.Hide(Window)
            Else
                ' The tip sits 16 pixels right of and 20 below the pointer on screen: a pointer at
                ' (500, 300) puts it at (516, 320), then turned into window coordinates.
                Dim At = Window.PointToClient(New Point(e.X + 16, e.Y + 20))
                Tip.Show(Words, Window, At)
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
