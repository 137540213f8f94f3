' Declares the public delegate signatures and the two enumerations for the Document_Host panel,
' with no executable logic of its own.
Option Strict On
Option Explicit On
Imports FenreVel

Partial Public Class Document_Host
    Inherits Panel
    Implements IHelpTopic

#Region "Variables"

#Region "Events & Delegates"

    Public Delegate Sub ItemActivatedEventHandler(ByVal Item As FileItem)
    Public Delegate Sub SubjectChangedEventHandler()
    Public Delegate Sub LauncherWantedEventHandler(ByVal FullPath As String)

    ''' <summary>
    ''' Values run from 0 (Save) to 2 (Cancel) in declaration order, because none is assigned
    ''' explicitly.
    ''' </summary>
    Public Enum ButterflyAnswer As Integer
        Save
        Discard
        Cancel
    End Enum

    ''' <summary>
    ''' Private, so only Document_Host code can use it; values run from 0 (Arrived) to 4 (Failed).
    ''' </summary>
    Private Enum Outcome As Integer
        Arrived
        Elsewhere
        Refused
        Overtaken
        Failed
    End Enum

#End Region

#End Region

End Class
