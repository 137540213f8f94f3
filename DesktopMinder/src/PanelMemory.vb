Imports System.Runtime.CompilerServices

''' <summary>
''' Remembers, for one panel of the page editor, whether that panel
''' is open on a page.
''' </summary>
Friend NotInheritable Class PanelMemory

    '''<summary>
    '''What distinguishes one panel's remembering from another's in the
    '''desktop folder's settings, set down when the panel is made.
    '''</summary>
    Private ReadOnly Prefix As String

    '''<summary>
    '''For each page that exists right now, whether this panel is open
    '''on it. The weak table does not keep a closed page alive, and the
    '''box lets a changed value be held while the key stays where it is.
    '''</summary>
    Private ReadOnly Held As New ConditionalWeakTable(Of Document_Host,
        StrongBox(Of Boolean))

    Public Sub New(ByVal NewPrefix As String)
        Prefix = NewPrefix
    End Sub

    ''' <summary>
    ''' The desktop folder of which Host is a page: the first one above it.
    ''' It is nothing for a document that is not in a desktop folder.
    ''' </summary>
    Private Shared Function DesktopOf(Host As Document_Host) As Desktop_General
        ' Host itself first, then upward, so the nearest desktop folder wins.
        Dim Walk As Control = Host
        Do Until Walk Is Nothing
            Dim That As Desktop_General = TryCast(Walk, Desktop_General)
            If That IsNot Nothing Then Return That
            Walk = Walk.Parent
        Loop
        Return Nothing
    End Function

    '''<summary>
    '''The name a page is held under in its desktop folder's settings:
    '''this panel's prefix and the page's place among the open pages.
    '''It is empty for a document that is not in a desktop folder.
    '''</summary>
    Public Function KeyFor(ByVal Host As Document_Host) As String

        Dim Desk As Desktop_General = DesktopOf(Host)
        If Desk Is Nothing Then Return ""
        For I As Integer = 0 To Desk.Views.Count - 1
            ' The name follows the page's index in Views, so a page that moves is read and saved
            ' under another name.
            If Desk.Views(I) Is Host Then Return Prefix & "." & CStr(I)
        Next
        Return ""

    End Function

    '''<summary>
    '''Whether Host has been remembered as having this panel open.
    '''The answer comes from the desktop folder's settings the first time
    '''the page is asked, and is held the rest of the time.
    '''</summary>
    Public Function Opened(ByVal Host As Document_Host) As Boolean

        If Host Is Nothing Then Return False
        Dim Box As StrongBox(Of Boolean) = Nothing
        ' Once a page has been asked or remembered, the held value answers and the settings are
        ' not read again.
        If Me.Held.TryGetValue(Host, Box) Then Return Box.Value
        Dim IsOpen As Boolean = False
        Dim Key As String = KeyFor(Host)
        ' Only a stored "1" counts as open; any other value, or none, reads as closed.
        If Key <> "" Then IsOpen = New Desktop_Store(
            DesktopOf(Host).DesktopFolderPath).Value(Key) = "1"
        ' Add throws on a key already present; the TryGetValue above found none.
        Me.Held.Add(Host, New StrongBox(Of Boolean)(IsOpen))
        Return IsOpen

    End Function

    '''<summary>
    '''Holds whether Host has this panel open for as long as it is open,
    '''and saves it in the desktop folder's settings for a page that is in one.
    '''</summary>
    Public Sub Remember(ByVal Host As Document_Host, ByVal Open As Boolean)

        If Host Is Nothing Then Return
        Dim Box As StrongBox(Of Boolean) = Nothing
        If Me.Held.TryGetValue(Host, Box) Then
            ' Changed in place, so the table entry is never replaced.
            Box.Value = Open
        Else
            Me.Held.Add(Host, New StrongBox(Of Boolean)(Open))
        End If
        ' A page in no desktop folder is held only in memory, for as long as the page exists.
        Dim Key As String = KeyFor(Host)
        If Key <> "" Then
            Dim Store As New Desktop_Store(DesktopOf(Host).DesktopFolderPath)
            Store.Save(
                New Dictionary(Of String, String) From {{Key, If(Open, "1", "0")}},
                New Dictionary(Of String, String))
        End If

    End Sub

End Class
