Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO

''' <summary>
''' Holds the outcome of a server probe. Ok is true only when both Reached and Certified are set, so
''' a server that answers but is not certified still reports not Ok.
''' </summary>
Public Class ProbeResult
    Public Property Reached As Boolean = False
    Public Property Certified As Boolean = False
    Public Property Greeting As String = ""
    Public Property GoodFor As String = ""
    ''' <summary>
    ''' Expires has no initializer, so it holds Date.MinValue until something assigns it.
    ''' </summary>
    Public Property Expires As Date
    Public Property Trouble As String = ""
    Public Property Instead As String = ""
    Public ReadOnly Property Ok As Boolean
        Get
            Return Reached AndAlso Certified
        End Get
    End Property
End Class


Public Class DeleteReport
    Public Property Committed As Boolean = False
    ''' <summary>
    ''' Asked is a read-only reference to a list created with the report, so callers add to it
    ''' rather than replace it.
    ''' </summary>
    Public ReadOnly Property Asked As New List(Of String)
    Public Property Trouble As String = ""
End Class

''' <summary>
''' Adapts a Pop3Service to IMailPort and passes most members straight through. Only CanDelete and
''' Listing add logic of their own.
''' </summary>
Public Class Pop3Transport
    Implements IMailPort

    Private ReadOnly Service As Pop3Service

    Public Sub New(ByVal NewService As Pop3Service)
        ' A Nothing argument is replaced by a new default Pop3Service, so Service is never Nothing
        ' after construction.
        Service = If(NewService, New Pop3Service())
    End Sub

    Public ReadOnly Property Name As String Implements IMailPort.Name
        Get
            Return Service.Host
        End Get
    End Property

    Public ReadOnly Property IsConfigured As Boolean Implements IMailPort.IsConfigured
        Get
            Return Service.IsConfigured
        End Get
    End Property

    Public ReadOnly Property CanDelete As Boolean Implements IMailPort.CanDelete
        Get
            ' Deletion is reported as unavailable whenever Googles matches the service's host.
            Return Not Googles(Service.Host)
        End Get
    End Property

    Public Shared Function Googles(ByVal Host As String) As Boolean
        ' The host is normalised before matching: Nothing becomes empty, surrounding spaces and
        ' trailing dots are removed, and case is lowered. For example, " Pop.GMAIL.com. " becomes
        ' "pop.gmail.com".
        Dim Name As String = (If(Host, "")).Trim().TrimEnd("."c).ToLowerInvariant()
        ' Matches either the bare domain or any subdomain. The leading dot in each suffix keeps
        ' "notgmail.com" from matching, while "pop.gmail.com" does match.
        Return Name = "gmail.com" OrElse Name.EndsWith(".gmail.com", StringComparison.Ordinal) _
               OrElse Name = "googlemail.com" OrElse Name.EndsWith(".googlemail.com", StringComparison.Ordinal)
    End Function
    Public Function HasUids() As Boolean Implements IMailPort.HasUids
        Return Service.HasUids()
    End Function

    Public Function Session() As IDisposable Implements IMailPort.Session
        Return Service.Session()
    End Function

    Public Function Listing() As List(Of String) Implements IMailPort.Listing
        Dim Items As HashSet(Of String) = Service.CurrentUids()
        ' A Nothing set becomes an empty list, and the list order is whatever the set enumerates.
        Return If(Items Is Nothing, New List(Of String)(), Items.ToList())

    End Function

    Public Function Uids() As HashSet(Of String) Implements IMailPort.Uids
        ' Unlike Listing, this returns the service's set as it is, without converting Nothing.
        Return Service.CurrentUids()
    End Function

    Public Function HostCount() As Integer Implements IMailPort.HostCount
        Return Service.HostCount()
    End Function

    Public Function Identify(ByVal Uid As String) As MailSummary Implements IMailPort.Identify
        Return Service.Identify(Uid)
    End Function

    Public Function Mark(ByVal Uid As String) As Boolean Implements IMailPort.Mark
        Return Service.Mark(Uid)
    End Function

    Public Sub Abandon() Implements IMailPort.Abandon
        Service.Abandon()
    End Sub

    Public Function Summaries(ByVal Known As ICollection(Of String)) As List(Of MailSummary) Implements IMailPort.Summaries
        Return Service.FetchSummaries(Known)
    End Function

    Public ReadOnly Property Unreadable As Integer Implements IMailPort.Unreadable
        Get
            Return Service.Unreadable
        End Get
    End Property

    Public Function Collect(ByVal Uid As String, ByVal Into As Stream) As Long Implements IMailPort.Collect
        Return Service.Collect(Uid, Into)
    End Function

    Public Function Remove(ByVal Uids As IEnumerable(Of String)) As DeleteReport Implements IMailPort.Remove
        Return Service.DeleteMessages(Uids)
    End Function
End Class
