Option Explicit On
Option Strict On

''' <summary>
''' What a staging came to: its outcome, words about it, and the plan that
''' is ready to be put in place.
''' </summary>
Public NotInheritable Class StageResult

    ''' <summary>
    ''' Its numeric value becomes the exit code of /check and /look.
    ''' </summary>
    Public ReadOnly Property Outcome As UpdateOutcome

    ''' <summary>Words on the outcome, as shown to the user.</summary>
    Public ReadOnly Property Detail As String

    ''' <summary>What is to be put in place, or Nothing if there is none.</summary>
    Public ReadOnly Property Plan As ReadyPlan

    ''' <summary>
    ''' Only code in this assembly creates a result. The plan is Nothing unless one is given.
    ''' </summary>
    Friend Sub New(NewOutcome As UpdateOutcome, NewDetail As String, Optional NewPlan As ReadyPlan = Nothing)
        Outcome = NewOutcome : Detail = NewDetail : Plan = NewPlan
    End Sub

End Class
