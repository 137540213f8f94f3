''' <summary>
''' Eight values, UpToDate through Available, numbered zero to seven in declared order.
''' </summary>
Public Enum UpdateOutcome
    UpToDate
    Staged
    NotNewer
    FullSetup
    Unreachable
    Rejected
    Failed
    Available
End Enum
