''' <summary>
''' Ways a page's words can become a different kind of file. Every entry has the same
''' shape, a label and a function from the page's words to a written file, so a new
''' format is a new entry.
''' </summary>
Public NotInheritable Class TextConversions

    ''' <summary>
    ''' One way of converting: what it is called, and the function that does it. Make
    ''' takes the page's words and the folder the new file should go in, and returns
    ''' the path of the file it wrote, or Nothing when the conversion did not apply.
    ''' </summary>
    Public NotInheritable Class Entry
        Public ReadOnly Property Caption As String
        Public ReadOnly Property Make As Func(Of String, String, String)

        Public Sub New(NewCaption As String, NewMake As Func(Of String, String, String))
            Caption = NewCaption
            Make = NewMake
        End Sub
    End Class

    ' The registered conversions, in the order they were added.
    Private Shared ReadOnly Known As New List(Of Entry)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Adds one conversion. A duplicate caption replaces the one before it.
    ''' </summary>
    Public Shared Sub Register(One As Entry)
        If One Is Nothing OrElse String.IsNullOrWhiteSpace(One.Caption) OrElse One.Make Is Nothing Then
            Return
        End If
        SyncLock Known
            ' Captions are compared without regard to case, so "PDF" replaces "pdf". The new
            ' entry goes to the end of the list, not into the old one's place.
            Known.RemoveAll(Function(E As Entry) String.Equals(E.Caption, One.Caption, StringComparison.OrdinalIgnoreCase))
            Known.Add(One)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The conversions in the order they were registered, as a copy that can be
    ''' offered by the Convert to menu or anything else.
    ''' </summary>
    Public Shared Function All() As List(Of Entry)
        SyncLock Known
            ' The copy is taken under the same lock that Register uses, so the menu can go
            ' through it while another registration changes Known.
            Return Known.ToList()
        End SyncLock
    End Function

    ''' <summary>
    ''' Builds the Convert to menu, or returns Nothing when there is no conversion
    ''' to offer.
    ''' </summary>
    Public Shared Function MenuFor(Selected As Func(Of String), Folder As Func(Of String), Owner As Func(Of Control)) As ToolStripMenuItem
        Dim Menu As New ToolStripMenuItem("Convert to")

        AddTo(Menu, Selected, Folder, Owner)

        ' Nothing lets the caller leave the menu out instead of showing an empty one.
        Return If(Menu.DropDownItems.Count > 0, Menu, Nothing)
    End Function

    ''' <summary>
    ''' Fills a menu that already exists with one item per conversion, enabled only
    ''' when there are words to convert.
    ''' </summary>
    Public Shared Sub AddTo(Menu As ToolStripMenuItem, Selected As Func(Of String), Folder As Func(Of String), Owner As Func(Of Control))
        Dim Enabled As Boolean = False
        Try
            ' If reading the selection throws, the items are still added but left disabled,
            ' rather than the menu failing to build.
            Enabled = Not String.IsNullOrWhiteSpace(Selected())
        Catch ex As Exception
        End Try

        For Each One As Entry In All()
            Dim Item As New ToolStripMenuItem(One.Caption) With {.Enabled = Enabled}
            ' Selected, Folder and Owner are read when the item is clicked, not when the menu
            ' is built, so the words converted are the ones selected at that moment.
            AddHandler Item.Click, Sub() Convert(One, Selected(), Folder(), Owner())
            Menu.DropDownItems.Add(Item)
        Next
    End Sub

    ''' <summary>
    ''' Makes one file from the page's words in the given folder, or in the desktop's
    ''' own folder when that is missing, and opens the new file on the desktop.
    ''' </summary>
    Public Shared Async Sub Convert(One As Entry, Text As String, Folder As String, Owner As Control)
        ' Async Sub returns nothing the caller can wait on or catch from, so every failure
        ' after this point has to be handled inside this method.
        If One Is Nothing OrElse String.IsNullOrWhiteSpace(Text) Then Return

        Try
            Dim Desktop As Desktop_General = Desktop_General.Around(Owner)
            ' A missing or vanished folder falls back to the desktop's folder. If that is
            ' missing too, the check below returns without a message.
            If String.IsNullOrEmpty(Folder) OrElse Not IO.Directory.Exists(Folder) Then
                Folder = If(Desktop Is Nothing, "", Desktop.DesktopFolderPath)
            End If

            If String.IsNullOrEmpty(Folder) OrElse Not IO.Directory.Exists(Folder) Then Return

            Dim Made As String = One.Make(Text, Folder)
            ' Nothing or "" means the conversion did not apply, which is not an error, so
            ' nothing is shown.
            If String.IsNullOrEmpty(Made) Then Return

            ' Without a desktop around Owner the file is still written but is not opened.
            If Desktop IsNot Nothing Then Await Desktop.OpenFresh(New FileItem(Made))
        Catch ex As Exception
            ' Owner may be Nothing. The box then has no owner form.
            MessageBox.Show(Owner?.FindForm(), "The words could not be made into a " & One.Caption & ": " & ex.Message, "Convert to " & One.Caption, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
