' Declares three mail contracts: IMailPort for a mailbox that lists messages by uid, summarises
' them, copies one into a stream and removes batches; IReplyingPort for a reply text; and
' ISmtpPort for sending a MimeMessage from one address to a list of recipients.
Option Strict On
Imports MimeKit
Imports System.Collections.Generic
Imports System.IO

Public Interface IMailPort
    ReadOnly Property Name As String
    ReadOnly Property IsConfigured As Boolean
    ReadOnly Property CanDelete As Boolean
    Function HasUids() As Boolean
    ''' <summary>
    ''' Session returns an IDisposable, so a caller can scope a batch of work in a Using block.
    ''' </summary>
    Function Session() As IDisposable
    Function Listing() As List(Of String)
    Function Uids() As HashSet(Of String)
    Function HostCount() As Integer
    Function Identify(Uid As String) As MailSummary
    Function Mark(Uid As String) As Boolean
    Sub Abandon()
    Function Summaries(Known As ICollection(Of String)) As List(Of MailSummary)
    ReadOnly Property Unreadable As Integer
    Function Collect(Uid As String, Into As Stream) As Long
    Function Remove(Uids As IEnumerable(Of String)) As DeleteReport
End Interface

Public Interface IReplyingPort
    ReadOnly Property Reply As String
End Interface

''' <summary>
''' Inheriting IDisposable lets a Using block own an instance.
''' </summary>
Public Interface ISmtpPort
    Inherits IDisposable
    Sub Connect()
    Sub Authenticate()
    Sub Send(Message As MimeMessage,
             From As MailboxAddress,
             Recipients As IList(Of MailboxAddress))
    Sub Disconnect()
End Interface
