Option Strict On

''' <summary>
''' Which browsers a person wants copied across to the Internet desktop,
''' shown for them to tick, every installed browser being ticked to start
''' with.
''' </summary>
Public Class BookmarksDialog

    ' What was offered, in order of what the list holds.
    Private ReadOnly Offered As List(Of Bookmarks.Browser)

    ''' <summary>
    ''' The browsers offered, each ticked when it is installed.
    ''' </summary>
    '''<param name="Known">What is offered to be copied across.</param>
    Public Sub New(Known As IEnumerable(Of Bookmarks.Browser))
        InitializeComponent()
        ' Nothing given makes an empty list. Offered and the list box are filled in the same
        ' order, so one index means the same browser in both.
        Offered = If(Known, {}).ToList()
        For Each Browser As Bookmarks.Browser In Offered
            ' An installed browser gets no note. Present but not installed is shown as having no
            ' bookmarks yet. Only installed browsers start ticked.
            Dim Note As String = If(Browser.Installed, "",
                                If(Browser.Present, "  (no bookmarks yet)",
                                "  (not installed)"))
            Browsers.Items.Add(Browser.Name & Note, Browser.Installed)
        Next
    End Sub

    ''' <summary>
    ''' Asks which browsers the bookmarks are to be copied from.
    ''' </summary>
    '''<param name="Owner">The window that asks.</param>
    '''<param name="Known">What is offered to be copied across.</param>
    '''<returns>Which browsers the bookmarks are wanted from, or nothing
    '''when the person says no.</returns>
    Public Shared Function Ask(Owner As IWin32Window,
                               Known As IEnumerable(Of Bookmarks.Browser)
                               ) As List(Of Bookmarks.Browser)
        Using Asked As New BookmarksDialog(Known)
            ' Any close but OK, such as Cancel or the close box, gives Nothing. An empty list
            ' means OK was pressed with nothing ticked.
            If Asked.ShowDialog(Owner) <> DialogResult.OK Then Return Nothing
            ' Read before the Using disposes the form.
            Return Asked.Chosen
        End Using
    End Function

    ''' <summary>
    ''' Which browsers the person has ticked.
    ''' </summary>
    Public ReadOnly Property Chosen As List(Of Bookmarks.Browser)
        Get
            Dim Result As New List(Of Bookmarks.Browser)
            For Box As Integer = 0 To Browsers.Items.Count - 1
                ' Rows past the end of Offered are passed over.
                If Browsers.GetItemChecked(Box) AndAlso
                   Box < Offered.Count Then Result.Add(Offered(Box))
            Next
            Return Result
        End Get
    End Property

    ''' <summary>
    ''' The line of a browser in the list, as is set out in it.
    ''' </summary>
    '''<param name="Name">The browser's name.</param>
    '''<returns>The line it is set out as.</returns>
    Public Function Label(Name As String) As String
        For Which As Integer = 0 To Offered.Count - 1
            ' Names are matched ignoring case, and the first match wins. Empty when none matches.
            If Offered(Which).Name.Equals(Name, StringComparison.OrdinalIgnoreCase) AndAlso
               Which < Browsers.Items.Count Then Return Browsers.Items(Which).ToString
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Ticks a browser, or clears it.
    ''' </summary>
    '''<param name="Name">The browser's name.</param>
    Public Sub Tick(Name As String, On_ As Boolean)
        For Which As Integer = 0 To Offered.Count - 1
            ' Every browser of that name is set, not only the first.
            If Offered(Which).Name.Equals(Name, StringComparison.OrdinalIgnoreCase) Then
                Browsers.SetItemChecked(Which, On_)
            End If
        Next
    End Sub

    Private Sub OK_Click(sender As Object, e As EventArgs) Handles OK.Click
        ' OK has no DialogResult set in the designer, so it is given here.
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
