Public NotInheritable Class Thing_Step
    Inherits Thing_Base

    ' A single undoable step on the Advanced Setup's Undo/Redo list, to look inside and manage one step at a time
    Private ReadOnly Owner As IHistoryOwner
    Private _Index As Int32
    Public ReadOnly Property Index As Int32
        Get
            Return _Index
        End Get
    End Property

    Friend Sub New(Owner As IHistoryOwner, Index As Int32)
        Me.Owner = Owner
        _Index = Index
    End Sub

    ' The owner's current list, if that list still holds the step
    Private ReadOnly Property Listed As IHistory
        Get
            Dim History As IHistory = Owner.History
            ' Length, not Count, bounds the list, so undone steps past Count stay listed and can
            ' still be redone.
            If History Is Nothing OrElse Index < 0 OrElse Index >= History.Length Then
                Return Nothing
            Else
                Return History
            End If
        End Get
    End Property

    ' True when this step lies beyond the list end, the Undo-ed part
    Public ReadOnly Property Undone As Boolean
        Get
            Dim History As IHistory = Owner.History
            ' Count ends the steps in force; with Count 3, Index 3 and up are undone.
            Return History IsNot Nothing AndAlso Index >= History.Count
        End Get
    End Property

    Public Overrides ReadOnly Property Caption As String
        Get
            Dim History As IHistory = Listed
            ' The step has left the list, so no summary exists.
            If History Is Nothing Then Return "A step"
            ' Index is zero-based, so the first step shows as "1.".
            Return (Index + 1).ToString & ". " & History.SummaryOf(Index) & If(Undone, " (undone)", "")
        End Get
    End Property

    Public Overrides ReadOnly Property Within As Thing_Base
        Get
            Return Owner.Holder
        End Get
    End Property

    Protected Overrides Sub Declare_Commands(Declared As Menu_Commands)
        MyBase.Declare_Commands(Declared)

        ' Go back to exactly this step; redo if it is on the Undone side
        Declared.Document_Commands.Add_With("Go Back to Here",
                Sub(S As Menu_Selection) Owner.Rewind(Index + 1),
                Function(S As Menu_Selection) Listed IsNot Nothing).
            Refresh = Sub(S, Made)
                          Dim History As IHistory = Listed
                          ' Rewind takes a step count, so Index 2 rewinds to 3 steps; when Count
                          ' already equals that, this step is the latest one in force.
                          If Index + 1 = History.Count Then
                              ' Already here, so the title reports where the Setup is instead of offering a no-op
                              Made.Caption = "This Is Where the " & Owner.Subject & " Is"
                              Made.Enabled = False
                          ElseIf Undone Then
                              Made.Caption = "Redo Up to Here"
                          End If
                      End Sub

        ' Take this one step out of the list without going back to it first
        Declared.Document_Commands.Add_With("Take This Step Out",
                Sub(S As Menu_Selection) Owner.TakeOut(Index),
                Function(S As Menu_Selection) Listed IsNot Nothing).
            Refresh = Sub(S, Made)
                          ' The tip carries the reason from the shared check
                          Dim Objected As String = Listed.WhyNotRemove(Index)
                          ' An empty reason allows removal; any text disables the command and
                          ' becomes its tip.
                          Made.Enabled = (Objected = "")
                          Made.Tip = Objected
                      End Sub
    End Sub

End Class
