''' <summary>
''' Remembers, per page, whether the Styles panel should open itself.
''' </summary>
Friend NotInheritable Class StylesMemory

    ''' <summary>
    ''' The memory of the Styles panel.
    ''' </summary>
    Private Shared ReadOnly Memory As New PanelMemory("StylesOpen")

    ''' <summary>
    ''' No instance is made; every member is shared and passes to the one PanelMemory.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' The name a page is held under.
    ''' </summary>
    Friend Shared Function KeyFor(Host As Document_Host) As String
        ' The third page of a desktop folder is held under "StylesOpen.2"; a page in no desktop
        ' folder gives "".
        Return Memory.KeyFor(Host)
    End Function

    '''<summary>
    '''Whether Host has been remembered as having its styles panel open.
    '''</summary>
    Public Shared Function Opened(Host As Document_Host) As Boolean
        Return Memory.Opened(Host)
    End Function

    '''<summary>
    '''Holds whether Host has its styles panel open for as long as it is open,
    '''and in the desktop folder's settings where it can be.
    '''</summary>
    Public Shared Sub Remember(Host As Document_Host, Open As Boolean)
        Memory.Remember(Host, Open)
    End Sub

End Class
