Option Explicit On

Imports System.Windows.Forms

''' <summary>The as-document view of the Claude chat: <b>not</b> a
''' copy of the chat - the same live chat, <b>moved</b> here (the Calendar precedent).
''' This document is a thin host: it takes the one app-owned chat (via
''' <see cref="ClaudePane.Expand(Control)"/>), docks it into its own surface, and never
''' copies a message or the session. Closing / switching away <b>gives the chat back</b>
''' to the Home (via <see cref="Quieten"/> / <see cref="Dispose"/>); a clean re-Expand
''' re-attaches the same live chat. Because Claude <i>is</i> an interactware Document
''' always available at Home, this is what lets the window open at Claude: the
''' placement bar drives <c>Theater.ShowDocument("Claude", Document, MakeTheTab:=False)</c>,
''' simply loading this view instead of (or over) another document.</summary>
''' <remarks>A DocumentRoom plain View (Claude stays interactware - tab, no placement-bar
''' drag, the yellow full-height band; the Marks/SVG precedent, not the tray-icon).
''' Document_Base is disposed by the Room with the tab; never both the Document and its
''' previewer.</remarks>
Partial Public Class Document_Claude
    Inherits Document_Base

    ''' <summary>The host surface - the live docked chat is moved INTO this control by the
    ''' Home. Owned by the view; given back via the Document's Dispose chain
    ''' (it is the control passed to <see cref="ClaudePane.Expand(Control)"/> as host).</summary>
    Private Surface As ClaudeSurface = Nothing

    ''' <summary>The Home while the chat has moved into our <see cref="Surface"/> (so
    ''' GiveBack / Holding know whether it is lent to us).</summary>
    Private Home As ClaudePane = Nothing

#Region " Description "

    ''' <summary>
    ''' The title is fixed because the subject is always the single app chat, never a file.
    ''' </summary>
    Public Overrides Function TitleOf(Subject As FileItem) As String
        Return "Claude"
    End Function

    Public Overrides Function VerbCaption(Mode As DocumentMode) As String
        Return "Claude"
    End Function

#End Region

#Region " Built Display "

    ''' <summary>Build the host surface (a thin UserControl). The chat is MOVED in by
    ''' <see cref="LoadDocument"/>, not copied; the DropSite recursion stops at it.</summary>
    Protected Overrides Function BuiltDisplay() As Control
        Surface = New ClaudeSurface()

        DropSite.Exclude(Surface)

        Return Surface
    End Function

    ''' <summary>Take the live chat from the Pane's Home and dock it into our Surface.
    ''' The item is always null (Claude's Marker) - the chat is one app-owned session,
    ''' never a per-file thing. Never surface a red error; an error is swallowed (the
    ''' contained error boundary) and the view simply stays empty.</summary>
    Protected Overrides Function LoadDocument(NewItem As FileItem) As Threading.Tasks.Task(Of Boolean)
        Try
            If Surface Is Nothing Then
                Return Threading.Tasks.Task.FromResult(False)
            End If

            Dim NewHome As ClaudePane = ClaudePane.Existing
            ' On a refused lend, Home stays unset here and on the surface, so Holding stays
            ' False and neither GiveBack path calls Contract.
            If NewHome Is Nothing OrElse Not NewHome.Expand(Surface) Then
                Return Threading.Tasks.Task.FromResult(False)
            End If

            Me.Home = NewHome
            ' Recording the Home on the surface too lets the surface return the chat by itself
            ' when it is disposed, even if this document's own GiveBack never ran.
            Surface.Home = NewHome

            '' Ask-to-return: the Home's host (the placement bar) collapses
            '' the doc. The action is the bar's, not the chat's - it just asks.
            AddHandler NewHome.ContractAsked, AddressOf Asked
            ' The handler is added only after a successful lend, so Asked never fires for a
            ' surface the chat never entered.
            Return Threading.Tasks.Task.FromResult(True)
        Catch Ex As Exception
            Return Threading.Tasks.Task.FromResult(False)
        End Try
    End Function

    Private Sub Asked()
        '' The Pane asked to return the chat. Only ASK the host (the
        '' placement bar) to collapse this doc - never reach into the window and alter its
        '' mode ourselves. Guarded to the Claude doc actually holding the chat.
        If Surface Is Nothing OrElse Home Is Nothing OrElse Not Home.IsLentTo(Surface) Then Return
        ' A request that arrives after the chat has left this surface is dropped by the guard
        ' above.
        RaiseDismissWanted()
    End Sub

    ''' <summary>True while the live chat is docked into our Surface (the Home's lend).</summary>
    Public ReadOnly Property Holding As Boolean
        Get
            ' Home stays set after the chat is given back, so only IsLentTo tells whether the
            ' chat is still here.
            Return Surface IsNot Nothing AndAlso Home IsNot Nothing AndAlso Home.IsLentTo(Surface)
        End Get
    End Property

    ''' <summary>Claude never provokes a Save - there's no save dialog for it, so quieten
    ''' and dispose discard (the chat is the app-level truth, already with the Home).</summary>
    Public Overrides ReadOnly Property IsDirty As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>Live is live - no save. Return True so the Room proceeds (never blocks,
    ''' never asks Save/Don't-Save for Claude; quieten discards).</summary>
    Public Overrides Function SaveDocument() As Boolean
        Return True
    End Function

    ''' <summary>Discard that kind of change quietly: give the chat back to
    ''' the Home (the only thing this view holds).</summary>
    Public Overrides Sub Quieten()
        ' Quieten and Dispose both reach GiveBack. A second call does nothing, because
        ' removing an unattached handler has no effect and the surface contracts only while it
        ' still holds the lend.
        GiveBack()
    End Sub

    Private Sub GiveBack()
        Try
            '' Unsubscribe BEFORE giving the chat back - the Home's gives-back event at Contract
            '' is exactly the "collapsed by others" case, and must not bounce the doc here (it's
            '' already collapsing, in the window). Then give it back: the chat is the app's.
            If Home IsNot Nothing Then RemoveHandler Home.ContractAsked, AddressOf Asked
            Surface?.GiveBack()
        Catch Ex As Exception
            '' A failed give-back must not break the document's close.
        End Try
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        '' Free-without-breaking-the-app: hand back the chat the app owns (the Home outlives
        '' us). The user's stuff in the Home's Control survives the quieted Document.
        If disposing Then
            ' Only on the disposing path. The finalizer path touches no controls and no Home.
            GiveBack()
        End If

        MyBase.Dispose(disposing)
    End Sub

#End Region

End Class

''' <summary>The host surface for the moved chat - a plain UserControl the chat docks INTO;
''' on dispose it gives the live chat back to the Home.</summary>
Friend Class ClaudeSurface
    Inherits System.Windows.Forms.UserControl

    Friend Home As ClaudePane = Nothing

    Public Sub New()
        Me.BackColor = System.Drawing.SystemColors.Window
    End Sub

    Friend Sub GiveBack()
        Try
            Dim C As ClaudePane = Home
            ' Contract only while the chat is still in this surface, so a chat already lent
            ' elsewhere is never pulled back from there. A disposed Home is skipped, not
            ' called.
            If C IsNot Nothing AndAlso Not C.IsDisposed AndAlso C.IsLentTo(Me) Then
                C.Contract()
            End If
        Catch Ex As Exception
        End Try
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' When the document has already given the chat back, this finds no lend and does
        ' nothing.
        If disposing Then GiveBack()

        MyBase.Dispose(disposing)
    End Sub

End Class
