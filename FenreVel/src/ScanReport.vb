''' <summary>What a check of the mail did.</summary>
Public Class ScanReport

    ''' <summary>True when the check ran without trouble, whether or not
    ''' new mail arrived; Found says that.</summary>
    Public ReadOnly Property Ok As Boolean
        Get
            ' Ok rests on Trouble alone. A cancelled check sets no trouble, so it reads as Ok with
            ' smaller counts. Found counts only owed mail, leaving out what was already on disk
            ' and the twins, so it is not the total the host listed.
            Return Trouble = ""
        End Get
    End Property

    ''' <summary>What interrupted the check of the mail, if something did.</summary>
    Public Property Trouble As String = ""

    ''' <summary>How many new messages this check owed the vault.</summary>
    Public Property Found As Integer

    ''' <summary>How many new messages were stored in the vault.</summary>
    Public Property Stored As Integer

    ''' <summary>How many were already in the vault.</summary>
    Public Property Already As Integer

    ''' <summary>How many could not be collected and stay on the server.</summary>
    Public Property Refused As Integer

    ''' <summary>How many are already waiting on the desk.</summary>
    Public Property Waiting As Integer

    ''' <summary>How many were sent to Spam or Bulk mail.</summary>
    Public Property Scams As Integer

    ''' <summary>How many were sent to the Newsletters folder.</summary>
    Public Property Newsletters As Integer

    ''' <summary>How many are from a sender the account does not know yet.</summary>
    Public Property Strangers As Integer

    ''' <summary>How many more copies of a message the host holds twice
    ''' were not collected again.</summary>
    Public Property Twins As Integer

    ''' <summary>How many messages the host would not give the headers of.</summary>
    Public Property Unreadable As Integer

    ''' <summary>What the judgment moved between the piles.</summary>
    Public Property Sorted As New SortReport

    ''' <summary>What was tidied out of the box toward the account's
    ''' limit at the end of the check.</summary>
    Public Property Tidied As New TidyReport

    ''' <summary>What happened to the messages on the server.</summary>
    Public ReadOnly Property Sweep As New SweepReport

End Class
