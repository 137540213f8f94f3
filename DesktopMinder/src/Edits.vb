Imports FenreVel

''' <summary>
''' The generic undo/redo machine. Used by both the sound editor and the
''' image editor. The machine knows nothing about what a sound is, what an
''' image is, or what a "thing" a step does — that is the point of it.
''' Words are supplied by the step itself.
''' </summary>
''' <remarks>
''' This module is pure logic. It does not save, does not render, and
''' does no I/O.
''' </remarks>
Public Class Edits(Of T)
    Implements IHistory, IDisposable

    ''' <summary>Disposes its values only when the element type really is a disposable class type; anything else never enters the disposal path.</summary>
    Private Shared ReadOnly Disposes As Boolean = GetType(IDisposable).IsAssignableFrom(GetType(T)) AndAlso Not GetType(T).IsValueType

    Private ReadOnly Source As T                 'The opened original.
    Private ReadOnly Steps As New List(Of IEditStep(Of T))
    Private Applied As Integer = 0               'How many steps are currently applied.
    Private Now_ As T
    Private ReadOnly KeepsEach As Boolean        'True when every value is kept; needed for reversible undo.
    Private States As List(Of T)                'The value after each applied step; only when KeepsEach is true.
    Private ReadOnly Copying As Func(Of T, T)    'Copies the fresh starting value for disposable element types.
    Private ReadOnly Rule As Func(Of IReadOnlyList(Of IEditStep(Of T)), Integer, String)  'Rejects a remove that would break a later step; from the step's Removable declaration.
    Private _Revision As Integer                'Bumps on each applied change; lets the owner snapshot the view state without copying the value.

    ''' <summary>Each added step makes a new value. The earlier values are released as nothing else uses them.</summary>
    ''' <param name="Opened">The starting point.</param>
    ''' <param name="KeepEach">Keep the value at each step instead of replaying from the original for earlier values, so undo stays a pointer move.</param>
    ''' <param name="Copy">Copies a disposable starting value. When supplied it makes the first value a detached copy, so the owner's opened value stays intact and is not aliased by any steps that follow.</param>
    ''' <param name="Removable">Rejects a remove that would break a later step by stating why not.</param>
    Public Sub New(Opened As T,
                   Optional KeepEach As Boolean = False,
                   Optional Copy As Func(Of T, T) = Nothing,
                   Optional Removable As Func(Of IReadOnlyList(Of IEditStep(Of T)), Integer, String) = Nothing)
        Source = Opened
        KeepsEach = KeepEach
        Copying = Copy
        Rule = Removable
        ' Without a copier the first value is Source itself; Held keeps it from ever being
        ' released.
        Now_ = Fresh()
        If KeepsEach Then
            ' In keep mode States(n) is the value after n steps, so States.Count stays Steps.Count
            ' + 1 and States(0) is the starting value.
            States = New List(Of T) From {Now_}
            ' Starting Agreed at the opened value keeps Undecided false until a change is made.
            Agreed = Now_
        End If
    End Sub

    ''' <summary>Goes up by one on each applied change.</summary>
    Public ReadOnly Property Revision As Integer
        Get
            Return _Revision
        End Get
    End Property

    ''' <summary>The current value.</summary>
    Public ReadOnly Property Current As T
        Get
            Return Now_
        End Get
    End Property

    ''' <summary>The value the machine started with.</summary>
    Public ReadOnly Property Original As T
        Get
            Return Source
        End Get
    End Property

    ''' <summary>The whole known sequence, applied and undone steps alike.</summary>
    Public ReadOnly Property All As IReadOnlyList(Of IEditStep(Of T))
        Get
            Return Steps
        End Get
    End Property

    ''' <summary>The number of steps currently in the sequence.</summary>
    Public ReadOnly Property Length As Integer Implements IHistory.Length
        Get
            Return Steps.Count
        End Get
    End Property

    ''' <summary>The number of steps currently applied.</summary>
    Public ReadOnly Property Count As Integer Implements IHistory.Count
        Get
            Return Applied
        End Get
    End Property

    ''' <summary>True when at least one step is applied and can be undone.</summary>
    Public ReadOnly Property CanUndo As Boolean Implements IHistory.CanUndo
        Get
            Return Applied > 0
        End Get
    End Property

    ''' <summary>True when a later step is available and can be redone.</summary>
    Public ReadOnly Property CanRedo As Boolean Implements IHistory.CanRedo
        Get
            Return Applied < Steps.Count
        End Get
    End Property

    ''' <summary>The step at the top of the applied sequence, or nothing when none is applied.</summary>
    Public ReadOnly Property Last As IEditStep(Of T)
        Get
            If Applied <= 0 Then Return Nothing
            Return Steps(Applied - 1)
        End Get
    End Property

    ''' <summary>The step that a redo would apply next, or nothing when nothing is undone.</summary>
    Public ReadOnly Property Next_ As IEditStep(Of T)
        Get
            If Applied >= Steps.Count Then Return Nothing
            Return Steps(Applied)
        End Get
    End Property

    ''' <summary>The applied steps as they were when last marked saved.</summary>
    Private Kept As List(Of IEditStep(Of T)) = New List(Of IEditStep(Of T))

    ''' <summary>True when there are changes not yet marked saved.</summary>
    Public ReadOnly Property IsDirty As Boolean Implements IHistory.IsDirty
        Get
            ' Steps are compared by reference and in order. Undoing below the saved point makes it
            ' dirty, and redoing back makes it clean again.
            Return Not Kept.SequenceEqual(Steps.Take(Applied))
        End Get
    End Property

    ''' <summary>Records the current applied sequence as what was last kept, clearing any unsaved change.</summary>
    Public Sub Saved()
        Kept = Steps.Take(Applied).ToList()
    End Sub

    ''' <summary>The value the owner last decided to keep, which a GoBackToAgreed returns to. Given an initial value when every value is kept, so the machine knows from the start what it was opened at.</summary>
    Private Agreed As T

    ''' <summary>True when the value differs from the value the owner last decided to keep. Always false when keep every value is off, because then there is no agreed value at all.</summary>
    Public ReadOnly Property Undecided As Boolean
        Get
            Return KeepsEach AndAlso Not Object.ReferenceEquals(Now_, Agreed)
        End Get
    End Property

    ''' <summary>Marks the current value as the one the owner decided to keep. Does nothing without keep every value.</summary>
    Public Sub Decide()
        If Not KeepsEach Then Return
        Dim Was As T = Agreed
        Agreed = Now_
        ' The value agreed before is released once nothing else holds it.
        Release(Was)
    End Sub

    ''' <summary>Goes back to the agreed value. When the agreed value still sits among the kept values, the machine rewinds or redoes to it; otherwise it adds a step carrying it back. Returns true at once when the current value already is the agreed one, or when keep every value is off.</summary>
    Public Function GoBackToAgreed() As Boolean
        ' With keep every value off Undecided is false, so this returns before the unset States
        ' list is touched.
        If Not Undecided Then Return True
        Dim Back As Integer = States.IndexOf(Agreed)
        ' An index into States equals an applied count, so rewinding to it lands on the agreed
        ' value.
        If Back >= 0 Then Return Rewind(Back)
        Return Add(New AgreedStep(Of T)(Agreed))
    End Function

    ''' <summary>Goes back to the value that was last marked saved, by undoing or redoing steps. Declined, returning false, when the saved steps are no longer all in the sequence.</summary>
    Public Function Reverted() As Boolean
        ' The kept steps must still be the leading part of the sequence. If 3 steps were saved,
        ' then one is undone and a different step added, the third step differs and the revert is
        ' declined.
        If Kept.Count > Steps.Count OrElse Not Steps.Take(Kept.Count).SequenceEqual(Kept) Then Return False
        Return Rewind(Kept.Count)
    End Function

    ''' <summary>The words the step at the given place is identified by, or the empty string when there is none.</summary>
    Public Function SummaryOf(Index As Integer) As String Implements IHistory.SummaryOf
        If Index < 0 OrElse Index >= Steps.Count Then Return ""
        Return Steps(Index).Summary
    End Function

    ''' <summary>Adds a step and applies it. Anything undone is thrown away first. A step that could not be applied, either because it declined or because it threw, is not added and leaves things as they were.</summary>
    Public Function Add(Step_ As IEditStep(Of T)) As Boolean
        If Step_ Is Nothing Then Return False
        ' The step is tried before anything is changed, so a decline or a throw leaves history,
        ' redo and value as they were.
        Dim Outcome As EditResult(Of T) = Tried(Step_, Now_)
        If Not Outcome.Succeeded Then Return False

        Dim Before As T = Now_
        Dim Discarded As New List(Of T)
        If Applied < Steps.Count Then
            'The undone future shares values with Before or with kept states; release only the ones nothing else still reaches.
            Steps.RemoveRange(Applied, Steps.Count - Applied)
            If KeepsEach Then
                ' States(Applied) is the current value and stays; only the values of the undone
                ' steps go. With 5 steps and 2 applied, States holds 6 entries and indices 3 to 5
                ' are dropped.
                Discarded.AddRange(States.Skip(Applied + 1))
                States.RemoveRange(Applied + 1, States.Count - Applied - 1)
            End If
        End If

        Steps.Add(Step_)
        Applied = Steps.Count
        Now_ = Outcome.Value

        If KeepsEach Then States.Add(Now_)
        _Revision += 1
        If KeepsEach Then
            For Each Gone As T In Discarded
                Release(Gone)
            Next
        Else
            ' Release runs after Now_ has moved, because Held treats the current value as held. A
            ' step that returns its input unchanged is therefore never released.
            Release(Before)
        End If
        Return True
    End Function

    ''' <summary>Steps back one applied step. False when there is nothing applied to undo.</summary>
    Public Function Undo() As Boolean
        If Not CanUndo Then Return False
        Return Rewind(Applied - 1)
    End Function

    ''' <summary>Applies the next undone step. False when there is nothing undone left to apply. When each value is kept, the kept value is taken back; otherwise the next step is applied to produce the next value instead.</summary>
    Public Function Redo() As Boolean
        If Not CanRedo Then Return False

        If KeepsEach Then
            Applied += 1
            Now_ = States(Applied)
            _Revision += 1
            Return True
        End If

        'Without a kept state for that point, the next step is applied to the current value to produce it.
        Dim Outcome As EditResult(Of T) = Tried(Steps(Applied), Now_)
        If Not Outcome.Succeeded Then Return False
        Dim Before As T = Now_
        Now_ = Outcome.Value
        Applied += 1
        _Revision += 1
        Release(Before)
        Return True
    End Function

    ''' <summary>Goes to the state with the given number of steps applied. 0 is as it was opened; the number of steps is the latest.</summary>
    Public Function Rewind(ToCount As Integer) As Boolean
        ' The count is clamped. -3 becomes 0, and 99 with 4 steps becomes 4.
        Dim Target As Integer = Math.Max(0, Math.Min(Steps.Count, ToCount))
        If Target = Applied Then Return True

        If KeepsEach Then
            Applied = Target
            Now_ = States(Target)
            _Revision += 1
            Return True
        End If

        Dim Made As T = Nothing
        ' The value is replayed from the start, not from the current value, so the cost grows with
        ' the target count.
        If Not Replayed(Target, Steps, Made) Then Return False
        Dim Before As T = Now_
        Now_ = Made
        Applied = Target
        _Revision += 1
        Release(Before)
        Return True
    End Function

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        If Not Disposes Then Return
        'Each distinct value is released once: the current value, each kept value, and the source.
        Dim Seen As New HashSet(Of Object)(Net48.SameObjects)
        Dim Owned As New List(Of T) From {Now_}
        If KeepsEach Then Owned.AddRange(States)
        If KeepsEach Then Owned.Add(Agreed)
        ' The source is disposed too, so the opened value is unusable after the machine is
        ' disposed.
        Owned.Add(Source)
        For Each Item As T In Owned
            If Item IsNot Nothing AndAlso Seen.Add(Item) Then
                Try
                    ' Errors are swallowed so one failing value does not stop the rest from being
                    ' released.
                    CType(CObj(Item), IDisposable).Dispose()
                Catch
                End Try
            End If
        Next
    End Sub

    'The first value is a detached copy of the opened value when a copier is supplied.
    Private Function Fresh() As T
        Return If(Copying Is Nothing, Source, Copying(Source))
    End Function

    'A value is held by the source, the current value, or a kept state, and must not be released.
    Private Function Held(Value As T) As Boolean
        If Object.ReferenceEquals(Value, Source) OrElse Object.ReferenceEquals(Value, Now_) Then Return True
        If KeepsEach AndAlso Object.ReferenceEquals(Value, Agreed) Then Return True
        Return KeepsEach AndAlso States.Any(Function(One) Object.ReferenceEquals(One, Value))
    End Function

    'Releases a value when it is a disposable type and is not held elsewhere.
    Private Sub Release(Value As T)
        If Not Disposes OrElse Value Is Nothing OrElse Held(Value) Then Return
        Try
            CType(CObj(Value), IDisposable).Dispose()
        Catch
        End Try
    End Sub

    'A step that throws never escapes to the host; it is treated exactly as if it had declined.
    Private Shared Function Tried(One As IEditStep(Of T), Before As T) As EditResult(Of T)
        Try
            Return One.Apply(Before)
        Catch Problem As Exception
            Return EditResult(Of T).Lost("It could not be done: " & Problem.Message)
        End Try
    End Function

    'Used when values are not kept. Builds the value up to the point required by applying the steps one by one from a fresh starting value; a step that declines is passed over.
    Private Function Replayed(Upto As Integer, From As IReadOnlyList(Of IEditStep(Of T)), ByRef Made As T) As Boolean
        Dim Current As T = Nothing
        Try
            Current = Fresh()
            For Number As Integer = 0 To Math.Min(Upto, From.Count) - 1
                Dim Outcome As EditResult(Of T) = Tried(From(Number), Current)
                ' In a replay a declining step is passed over, unlike Add, which refuses it.
                If Not Outcome.Succeeded Then Continue For
                Dim Before As T = Current
                Current = Outcome.Value
                ' A step may hand back its own input; only a replaced value is released.
                If Not Object.ReferenceEquals(Before, Current) Then Release(Before)
            Next
            Made = Current
            Return True
        Catch Problem As Exception
            Release(Current)
            Made = Nothing
            Return False
        End Try
    End Function

    ''' <summary>True when the step at the given place may be removed.</summary>
    Public Function CanRemove(Index As Integer) As Boolean
        Return WhyNotRemove(Index) = ""
    End Function

    ''' <summary>Why a step may not be removed, or the empty string when it may. Shown to the user.</summary>
    Public Function WhyNotRemove(Index As Integer) As String Implements IHistory.WhyNotRemove
        If Index < 0 OrElse Index >= Steps.Count Then Return "There is no such step."
        ' A rule that returns Nothing counts as allowing the removal.
        If Rule IsNot Nothing Then Return If(Rule(Steps, Index), "")
        Return FirstLost(Index)
    End Function

    'Without a rule, the machine finds out whether a later step would notice by applying the later steps to what the earlier ones gave, releasing each result afterwards.
    Private Function FirstLost(Index As Integer) As String
        Dim Across As T = Nothing
        Dim Given As New List(Of T)
        If KeepsEach Then
            ' The value before the removed step. It is kept, so it is not added to Given.
            Across = States(Index)
        ElseIf Replayed(Index, Steps, Across) Then
            Given.Add(Across)
        Else
            Return "The steps before it could not be replayed."
        End If
        Try
            For Next_ As Integer = Index + 1 To Steps.Count - 1
                Dim Trial As EditResult(Of T) = Tried(Steps(Next_), Across)
                ' Next_ + 1 makes the number 1-based for the user: index 2 reads as Step 3.
                If Not Trial.Succeeded Then Return "Step " & (Next_ + 1) & " (" & Steps(Next_).Summary & ") would no longer find what it expects" & If(Trial.Why = "", ".", ": " & Trial.Why & If(Trial.Why.EndsWith("."), "", "."))
                Across = Trial.Value
                Given.Add(Across)
            Next
            Return ""
        Finally
            ' Runs on the early return as well, so every trial value is released.
            For Each Made As T In Given
                Release(Made)
            Next
        End Try
    End Function

    ''' <summary>Removes the step at the given place, anywhere in the history, and rebuilds the values after it. Returns false and changes nothing when the removal is not allowed or the values could not be rebuilt.</summary>
    Public Function Remove(Index As Integer) As Boolean
        If Not CanRemove(Index) Then Return False

        Dim RemainingSteps As New List(Of IEditStep(Of T))(Steps)
        RemainingSteps.RemoveAt(Index)
        ' Removing an applied step lowers the applied count. With 4 applied, removing index 1
        ' leaves 3 applied, while removing index 5, an undone step, leaves 4.
        Dim NewCount As Integer = If(Index < Applied, Applied - 1, Applied)

        If KeepsEach Then
            Dim NewStates As New List(Of T)(States.Take(Index + 1))
            Dim Across As T = NewStates(Index)
            ' Undone steps are rebuilt too, so redo still has a value for each of them.
            For Next_ As Integer = Index To RemainingSteps.Count - 1
                Dim Trial As EditResult(Of T) = Tried(RemainingSteps(Next_), Across)
                ' A step that declines carries the previous value forward, so the same reference
                ' can sit in two kept states; Held and Dispose both cope with that.
                If Trial.Succeeded Then Across = Trial.Value
                NewStates.Add(Across)
            Next
            Dim OldStates = States
            States = NewStates
            Steps.Clear()
            Steps.AddRange(RemainingSteps)
            Applied = NewCount
            Now_ = States(Applied)
            _Revision += 1
            ' Released only after States has been swapped, so any old value carried into NewStates
            ' is still held and survives.
            For Each Lost As T In OldStates.Skip(Index + 1)
                Release(Lost)
            Next
            Return True
        End If

        Dim Made As T = Nothing
        ' Only the applied steps are replayed; undone ones are worked out again on redo.
        If Not Replayed(NewCount, RemainingSteps, Made) Then Return False
        ' Steps changes only after the replay succeeded, so a failure changes nothing.
        Steps.Clear()
        Steps.AddRange(RemainingSteps)
        Dim Before As T = Now_
        Now_ = Made
        Applied = NewCount
        _Revision += 1
        Release(Before)
        Return True
    End Function
End Class
