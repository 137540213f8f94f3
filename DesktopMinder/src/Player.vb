Imports FenreVel

''' <summary>
'''     The document that plays. It paints nothing of its own: it lends its
'''     whole page to the one jukebox (<c>Jukebox.Existing</c>) while it is
'''     showing, and gives the jukebox back when it goes off the page.
'''     Nothing saves.
''' </summary>
Partial Public Class Document_Player
    Inherits Document_Base

    ''' <summary>
    '''     The surface we lend the jukebox to while the player is showing.
    '''     Nothing but the jukebox goes on it.
    ''' </summary>
    Private Surface As LendingSurface = Nothing

    ''' <summary>
    '''     The one jukebox, kept so its request for the surface back can be
    '''     heard and the handler dropped again.
    ''' </summary>
    Private Queue As PlaylistBox = Nothing

    ''' <summary>
    '''     I give the caption. The player calls the page a JUKEBOX.
    ''' </summary>
    Public Overrides Function TitleOf(Subject As FileItem) As String
        Return "Jukebox"
    End Function

    ''' <summary>
    '''     I give the dropdown the verb I do: Player.
    ''' </summary>
    Public Overrides Function VerbCaption(Mode As DocumentMode) As String
        Return "Player"
    End Function

    ''' <summary>
    ''' I build the surface the jukebox will ride, and nothing else.
    ''' </summary>
    ''' <returns>The surface, to fill the page.</returns>
    Protected Overrides Function BuiltDisplay() As Control
        ' The surface is only kept for lending. LoadDocument returns False if it runs before this.
        Surface = New LendingSurface()

        ' The page is not a drop site: playing a dropped file is the
        ' jukebox's job, not this page's.
        DropSite.Exclude(Surface)
        Return Surface
    End Function

    ''' <summary>
    '''     I lend my surface to the jukebox. False when there is no surface,
    '''     no jukebox, or the jukebox will not expand onto the surface.
    ''' </summary>
    Protected Overrides Function LoadDocument(NewItem As FileItem) As Task(Of Boolean)
        Try
            If Surface Is Nothing Then Return Task.FromResult(False)
            Dim Box As PlaylistBox = Jukebox.Existing
            ' Queue, Home and the handler are set only after Expand succeeds, so a failed
            ' expansion leaves nothing to hand back.
            If Box Is Nothing OrElse Not Box.Expand(Surface) Then Return Task.FromResult(False)
            Queue = Box
            Surface.Home = Box
            ' Removed again in GiveBack. Each successful load adds it once.
            AddHandler Box.ContractAsked, AddressOf Asked
            Return Task.FromResult(True)
        Catch ex As Exception
            Return Task.FromResult(False)
        End Try
    End Function

    ''' <summary>
    '''     The jukebox wants its surface back. If it is still lent to me,
    '''     the page asks to be dismissed (<c>RaiseDismissWanted</c>).
    ''' </summary>
    Private Sub Asked()
        If Surface Is Nothing OrElse Queue Is Nothing Then Return
        ' The jukebox may have moved to another surface since it was lent here. Only a jukebox
        ' still on this surface dismisses the page.
        If Not Queue.IsLentTo(Surface) Then Return
        RaiseDismissWanted()
    End Sub

    ''' <summary>
    '''     <c>True</c> while the jukebox is lent to my surface.
    ''' </summary>
    Public ReadOnly Property Holding As Boolean
        Get
            Return Surface IsNot Nothing AndAlso Queue IsNot Nothing AndAlso
                   Queue.IsLentTo(Surface)
        End Get
    End Property

    ''' <summary>
    ''' I play. I am not written; I never dirty.
    ''' </summary>
    Public Overrides ReadOnly Property IsDirty As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' I play. There is nothing to write.
    ''' </summary>
    ''' <returns>Always True</returns>
    Public Overrides Function SaveDocument() As Boolean
        Return True
    End Function

    ''' <summary>
    '''     I am going off the page. Give the jukebox back if it is lent to me.
    ''' </summary>
    Public Overrides Sub Quieten()
        GiveBack()
    End Sub

    ''' <summary>Give the jukebox back and drop my handler. Safe to call twice.</summary>
    Private Sub GiveBack()
        Try
            ' The handler is dropped first, so nothing the jukebox raises while it contracts
            ' reaches Asked.
            If Queue IsNot Nothing Then RemoveHandler Queue.ContractAsked, AddressOf Asked
            ' This contracts only while the jukebox is still lent to this surface, so a second
            ' call does nothing.
            If Surface IsNot Nothing Then Surface.GiveBack()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>The page is tearing down for good — clean up.</summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Only on disposing, because GiveBack touches other managed objects.
        If disposing Then GiveBack()
        MyBase.Dispose(disposing)
    End Sub

End Class

''' <summary>
'''     The surface the player lends the jukebox.
''' </summary>
Friend Class LendingSurface
    Inherits UserControl

    ''' <summary>
    '''     The jukebox to give back to when this page goes away. Set once,
    '''     as the jukebox expands onto the surface.
    ''' </summary>
    Friend Home As PlaylistBox = Nothing

    Public Sub New()
        BackColor = Color.FromArgb(24, 24, 24)
    End Sub

    ''' <summary>
    '''     If the jukebox is still lent to this surface, tell it to contract.
    ''' </summary>
    Friend Sub GiveBack()
        Try
            Dim h = Home
            ' The jukebox may be torn down before the page. One lent to another surface is left
            ' where it is.
            If h IsNot Nothing AndAlso Not h.IsDisposed AndAlso h.IsLentTo(Me) Then h.Contract()
        Catch ex As Exception
        End Try
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The surface gives the jukebox back when it is destroyed on its own, even if the page
        ' never called GiveBack.
        If disposing Then GiveBack()
        MyBase.Dispose(disposing)
    End Sub

End Class
