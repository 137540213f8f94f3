' Declares the callback signatures and the enumerations of phases, port states and verbs that the
' partial Torrenting class shares.
Partial Public NotInheritable Class Torrenting

    Public Delegate Sub FinishedEventHandler(Folder As String)

    Public Delegate Sub ListChangedEventHandler()

    Public Enum Phases
        ''' <summary>
        ''' As the first member, Preview has value zero, so any Phases variable that is never
        ''' assigned holds Preview.
        ''' </summary>
        Preview
        Finding
        NotRunning
        Checking
        Downloading
        Paused
        Sharing
        Complete
        SharingEnded
        Failed
        WaitingForConnection
    End Enum

    Public Enum PortStates
        ''' <summary>
        ''' Unknown is zero, so it is the default for any PortStates variable that is never
        ''' assigned.
        ''' </summary>
        Unknown
        Asking
        Open
        Closed
    End Enum

    Public Enum Verbs
        Download
        Pause
        Accept
    End Enum

End Class
