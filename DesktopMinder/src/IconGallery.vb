''' <summary>
''' Choosing an icon for a folder. The window lists the pictures in IconLibrary; picking one puts it on the
''' folder when you accept, dragging or browsing a picture in adds it to the list, and the No Icon button
''' takes the folder's icon off. Pictures that came with the program can not be removed or renamed.
''' </summary>
Public Class IconGallery

    ''' <summary>The window already open for each folder, so asking again for the same folder brings that
    ''' window to the front rather than opening a second one. Keyed by the folder without a trailing slash.</summary>
    Private Shared ReadOnly Standing As New Dictionary(Of String, IconGallery)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>The folder the icon is for.</summary>
    Private ReadOnly Target As String
    ''' <summary>What is called after each change to the folder's icon.</summary>
    Private Told As Action = Nothing
    ''' <summary>The images that were put into the pictures list, so their memory can be given back.</summary>
    Private ReadOnly Handed As New List(Of Image)

    Public ReadOnly Property Chosen As String = ""
    Public ReadOnly Property Clearing As Boolean = False

    ''' <summary>True while a name is being written down.</summary>
    Private Naming As Boolean = False

    Public Sub New(ForWhat As String)
        InitializeComponent
        ' A drop is accepted when at least one path is an existing file. Directories do not pass
        ' File.Exists.
        DropSite.Attach(Me, New Thing_Taker("The icon library", Function(Load As Handover) If(Load.Files.Any(Function(File) IO.File.Exists(File)), Landing.Yes(DragDropEffects.Copy, ""), Landing.No("The icon library takes picture files")), AddressOf Dropped), Nothing, Nothing, Nothing, Nothing)
        Me.Target = If(ForWhat, "")
        Dim Folder As String = If(Me.Target = "", "", IO.Path.GetFileName(Me.Target.TrimEnd(IO.Path.DirectorySeparatorChar)))
        If Folder <> "" Then
            Me.Question.Text = "Choose an icon for " & Folder & "."
            Me.Text = "Choose Icon  --  " & Folder
        End If
        Me.Fill(Dressing.Wearing(Me.Target))
    End Sub

    ''' <summary>
    ''' Open the icon gallery for the folder at FullPath, with Owner as the window it stays in front of, or
    ''' none. Nothing is opened when Dressing says the folder can not wear an icon. AfterChange is called
    ''' after each change. When a window for the folder is already open, it is given the new AfterChange
    ''' and brought to the front.
    ''' </summary>
    Public Shared Sub Ask(FullPath As String, Owner As IWin32Window, Optional AfterChange As Action = Nothing)
        If Not Dressing.Wears(FullPath) Then Exit Sub
        ' Both slash kinds are trimmed and case is ignored, so "C:\Photos\" and "c:\photos" share
        ' one window.
        Dim Key As String = FullPath.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        Dim AlreadyHere As IconGallery = Nothing
        If Standing.TryGetValue(Key, AlreadyHere) Then
            If AlreadyHere IsNot Nothing AndAlso Not AlreadyHere.IsDisposed Then
                Try
                    AlreadyHere.Told = AfterChange
                    If AlreadyHere.WindowState = FormWindowState.Minimized Then AlreadyHere.WindowState = FormWindowState.Normal
                    AlreadyHere.Activate
                    Exit Sub
                Catch ex As Exception
                    ' The window could not be shown, let it be gone, and open a fresh one in its place.
                End Try
            End If
            ' A stale or disposed entry is removed, and a new window takes its place.
            Standing.Remove(Key)
        End If
        Dim Gallery As New IconGallery(FullPath)
        Gallery.Told = AfterChange
        Standing(Key) = Gallery
        ' Key is captured here, so closing removes exactly the entry this window was stored under.
        AddHandler Gallery.FormClosed, Sub(Who As Object, What As FormClosedEventArgs) Standing.Remove(Key)
        If Owner Is Nothing Then Gallery.Show Else Gallery.Show(Owner)
    End Sub

    ''' <summary>Put the chosen icon on the folder, or take it off, and say so when that can not be done,
    ''' then call Told when there is one.</summary>
    Private Sub Apply()
        Dim Changed As Boolean = False
        Dim Said As String = ""
        Try
            If Me.Clearing Then
                Changed = Dressing.Undress(Me.Target)
            ElseIf Me.Chosen <> "" Then
                Changed = Dressing.Dress(Me.Target, Me.Chosen)
            Else
                ' With nothing chosen and no clearing, nothing is changed and Told is not called.
                Exit Sub
            End If
        Catch ex As Exception
            Said = ex.Message
        End Try
        ' A False result with no exception still warns, just without a reason line.
        If Not Changed Then
            Dim Folder As String = IO.Path.GetFileName(Me.Target.TrimEnd(IO.Path.DirectorySeparatorChar))
            MessageBox.Show(Me, If(Me.Clearing, "The icon could not be taken off ", "The icon could not be put on ") & If(Folder = "", "it", Folder) & "." & If(Said = "", "", vbCrLf & vbCrLf & Said), "Choose Icon", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        If Me.Told IsNot Nothing Then
            Try
                ' A failing callback is ignored, so the window still closes.
                Me.Told()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>Put the chosen icon on, or take it off, and close the window.</summary>
    Private Sub Settled()
        Apply
        ' The window closes even when Apply failed, after its warning was shown.
        Me.Close
    End Sub

    ''' <summary>Put the library's pictures back into the list, with Select_ selected when it is there.
    ''' A picture that could not be read is left out.</summary>
    Private Sub Fill(Optional Select_ As String = "")
        Dim Chosen As ListViewItem = Nothing
        Me.Icons.BeginUpdate()
        Try
            Me.Icons.Items.Clear()
            Me.Pictures.Images.Clear()
            ' Old bitmaps are disposed only after the list and image list have stopped using them.
            For Each Old As Image In Me.Handed
                Try
                    Old.Dispose
                Catch ex As Exception
                End Try
            Next
            Me.Handed.Clear()
            Dim Rows As New List(Of ListViewItem)
            For Each File As String In IconLibrary.All
                Dim Drawn As Image = Me.Drew(File)
                If Drawn Is Nothing Then Continue For
                Me.Pictures.Images.Add(File, Drawn)
                Me.Handed.Add(Drawn)
                Dim Name As String = IO.Path.GetFileNameWithoutExtension(File)
                Dim Row As New ListViewItem(Name) With {.ImageKey = File, .Tag = File}
                If IconLibrary.IsShipped(File) Then Row.ToolTipText = Name & " (came with Desktop Minder)"
                Rows.Add(Row)
                ' The first row whose name matches, ignoring case, is selected.
                If Chosen Is Nothing AndAlso Name.Equals(Select_, StringComparison.OrdinalIgnoreCase) Then Chosen = Row
            Next
            Me.Icons.Items.AddRange(Rows.ToArray)
            If Chosen IsNot Nothing Then Chosen.Selected = True
        Catch ex As Exception
            ' After a failure nothing is selected or scrolled to.
            Chosen = Nothing
        Finally
            Me.Icons.EndUpdate
        End Try
        Try
            If Chosen IsNot Nothing Then Chosen.EnsureVisible
        Catch ex As Exception
        End Try
        Me.Icons.ShowItemToolTips = True
        Me.Mind
    End Sub

    ''' <summary>The icon at FullPath drawn at the list's picture size, as a separate bitmap; Nothing when
    ''' it can not be read.</summary>
    Private Function Drew(FullPath As String) As Image
        Try
            ' The icon image nearest 48x48 is used. ToBitmap makes a separate bitmap, so the Icon
            ' can be disposed.
            Using Ico As New Icon(FullPath, Me.Pictures.ImageSize.Width, Me.Pictures.ImageSize.Height)
                Return Ico.ToBitmap
            End Using
        Catch ex As ArgumentException
            ' Mono's Icon reads no picture kept as PNG; FenreVel reads it as it is.
            Return FenreVel.Favicons.Largest(IO.File.ReadAllBytes(FullPath))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>The file name behind the one picture that is picked, or "" when it is not just one.</summary>
    Private ReadOnly Property Picked As String
        Get
            If Me.Icons.SelectedItems.Count <> 1 Then Return ""
            Return If(TryCast(Me.Icons.SelectedItems(0).Tag, String), "")
        End Get
    End Property

    ''' <summary>Make the buttons show what can be done. A picture that came with the program can not be
    ''' removed or renamed, and No Icon needs an icon on the folder.</summary>
    Private Sub Mind()
        Dim This_ As String = Me.Picked
        Me.cmd_OK.Enabled = Not This_ = ""
        Me.cmd_Remove.Enabled = Not This_ = "" AndAlso Not IconLibrary.IsShipped(This_)
        Me.cmd_Rename.Enabled = Me.cmd_Remove.Enabled
        ' No Icon is only offered while the folder wears an icon.
        Me.cmd_None.Enabled = Not Dressing.Wearing(Me.Target) = ""
    End Sub

    Private Sub Icons_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Icons.SelectedIndexChanged
        Me.Mind
    End Sub

    Private Sub Icons_DoubleClick(sender As Object, e As EventArgs) Handles Icons.DoubleClick
        If Not Me.Picked = "" Then
            Me._Chosen = Me.Picked
            Me.Settled
        End If
    End Sub

    Private Sub cmd_OK_Click(sender As Object, e As EventArgs) Handles cmd_OK.Click
        If Not Me.Picked = "" Then
            Me._Chosen = Me.Picked
            Me.Settled
        End If
    End Sub

    Private Sub cmd_None_Click(sender As Object, e As EventArgs) Handles cmd_None.Click
        ' Apply checks Clearing before Chosen, so clearing wins.
        Me._Clearing = True
        Me.Settled
    End Sub

    Private Sub cmd_Cancel_Click(sender As Object, e As EventArgs) Handles cmd_Cancel.Click
        Me.Close
    End Sub

    ''' <summary>Empty the list and give back the drawn copies, as the form is gone.</summary>
    Private Sub IconGallery_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        Try
            Me.Icons.Items.Clear
            Me.Pictures.Images.Clear
        Catch ex As Exception
        End Try
        For Each Old As Image In Me.Handed
            Try
                Old.Dispose
            Catch ex As Exception
            End Try
        Next
        Me.Handed.Clear
    End Sub

    Private Sub cmd_Add_Click(sender As Object, e As EventArgs) Handles cmd_Add.Click
        Using Chooser As New OpenFileDialog
            Chooser.Title = "Add a picture to the icons"
            Chooser.Multiselect = True
            Chooser.Filter = "Pictures and icons|*.ico;*.png;*.jpg;*.jpeg;*.bmp;*.gif;*.webp;*.tif;*.tiff;*.avif;*.heic|All files|*.*"
            If Chooser.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Me.Took(Chooser.FileNames)
        End Using
    End Sub

    Private Sub cmd_Remove_Click(sender As Object, e As EventArgs) Handles cmd_Remove.Click
        Dim This_ As String = Me.Picked
        If This_ = "" OrElse IconLibrary.IsShipped(This_) Then Exit Sub
        Dim IconName As String = IO.Path.GetFileNameWithoutExtension(This_)
        If MessageBox.Show(Me, "Take " & IconName & " out of your icons?" & vbCrLf & vbCrLf & "Anything already wearing it keeps the copy it was given.", "Remove icon", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
        Me.Icons.Items.Clear
        Me.Pictures.Images.Clear
        IconLibrary.Drop(This_)
        Me.Fill
    End Sub

    Private Sub cmd_Rename_Click(sender As Object, e As EventArgs) Handles cmd_Rename.Click
        Me.StartNaming
    End Sub

    Private Sub Icons_KeyDown(sender As Object, e As KeyEventArgs) Handles Icons.KeyDown
        If e.KeyCode = Keys.F2 Then
            e.Handled = True
            Me.StartNaming
        End If
    End Sub

    ''' <summary>Start editing the picked picture's name, unless it came with the program.</summary>
    Private Sub StartNaming()
        Dim This_ As String = Me.Picked
        If This_ = "" OrElse IconLibrary.IsShipped(This_) Then Exit Sub
        Me.Icons.Focus
        ' A non-empty Picked means exactly one row is selected, so item 0 is that row.
        Me.Icons.SelectedItems(0).BeginEdit
    End Sub

    Private Sub Icons_BeforeLabelEdit(sender As Object, e As LabelEditEventArgs) Handles Icons.BeforeLabelEdit
        ' This is checked again because a slow click on a selected row also starts an edit, not
        ' only StartNaming.
        If String.IsNullOrEmpty(TryCast(Me.Icons.Items(e.Item).Tag, String)) OrElse IconLibrary.IsShipped(TryCast(Me.Icons.Items(e.Item).Tag, String)) Then
            e.CancelEdit = True
            Exit Sub
        End If
        ' Naming is only set when the edit really starts. AfterLabelEdit clears it.
        Me.Naming = True
    End Sub

    ''' <summary>Take the typed name and rename the icon once the edit has finished; the list's own edit is
    ''' always cancelled, as Renamed puts the new name on the row.</summary>
    Private Sub Icons_AfterLabelEdit(sender As Object, e As LabelEditEventArgs) Handles Icons.AfterLabelEdit
        Me.Naming = False
        ' The edit is always cancelled here. When the rename works, Renamed sets the row's text,
        ' and when it fails, the old name stays.
        e.CancelEdit = True
        ' Label is Nothing when the edit was escaped or the text was left unchanged, so no rename
        ' is tried.
        If e.Label Is Nothing Then Exit Sub
        Dim One As String = TryCast(Me.Icons.Items(e.Item).Tag, String)
        Dim Called As String = e.Label
        Try
            ' The rename is queued to run after this event returns, so rows are not retitled or
            ' removed while the list is still ending its own edit. One and Called are read now
            ' because by then e.Item may point at a different row.
            Me.BeginInvoke(Sub() Me.Rename(One, Called))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Rename the icon at One to Called, and say when that could not be done or when not
    ''' everything that wore it could be changed.</summary>
    Private Sub Rename(One As String, Called As String)
        Dim Trouble As String = ""
        Dim Behind As New List(Of String)
        Dim Made As String = Me.Renamed(One, Called, Trouble, Behind)
        If Made = "" Then
            MessageBox.Show(Me, IO.Path.GetFileNameWithoutExtension(One) & " could not be renamed: " & Trouble & ".", "Rename Icon", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        If Behind.Count > 0 Then MessageBox.Show(Me, IO.Path.GetFileNameWithoutExtension(One) & " is now called " & IO.Path.GetFileNameWithoutExtension(Made) & ", but not everything that wore it could be changed:" & vbCrLf & vbCrLf & String.Join(vbCrLf & vbCrLf, Behind), "Rename Icon", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    ''' <summary>Rename the icon at One to Called through IconLibrary, passing the folders around this one,
    ''' and bring the list up to date. What could not be changed is put in Behind. Returns the new file,
    ''' or "" when the icon couldn't be renamed (Trouble says why).</summary>
    Public Function Renamed(One As String, Called As String, ByRef Trouble As String, Optional Behind As List(Of String) = Nothing) As String
        Trouble = ""
        Dim Made As String = IconLibrary.Rename(One, Called, Trouble, Me.Around, Behind)
        ' A result equal to One, ordinally, means nothing moved, so the list is left alone. A
        ' change only in case still counts as a rename.
        If Made = "" OrElse String.Equals(Made, One, StringComparison.Ordinal) Then Return Made
        Dim IconName As String = IO.Path.GetFileNameWithoutExtension(Made)
        ' The rows are copied first because rows may be removed during the loop.
        For Each Row As ListViewItem In Me.Icons.Items.Cast(Of ListViewItem)().ToList
            Dim File As String = TryCast(Row.Tag, String)
            If String.Equals(File, One, StringComparison.OrdinalIgnoreCase) Then
                Row.Text = IconName
                Row.Tag = Made
            ElseIf IconLibrary.IsShipped(File) AndAlso Row.Text.Equals(IconName, StringComparison.OrdinalIgnoreCase) Then
                Me.Icons.Items.Remove(Row)
            End If
        Next
        Me.Uncovered(IO.Path.GetFileNameWithoutExtension(One), IconName)
        Me.Mind
        Return Made
    End Function

    ''' <summary>Put a picture that came with the program under the old name back into the list, when it
    ''' is there and not already shown.</summary>
    Private Sub Uncovered(OldName As String, NewName As String)
        Try
            If OldName.Equals(NewName, StringComparison.OrdinalIgnoreCase) Then Exit Sub
            ' Shipped pictures are looked up by name, for example "Blue" as Blue.ico in
            ' IconLibrary.Shipped.
            Dim Old As String = IO.Path.Combine(IconLibrary.Shipped, OldName & ".ico")
            If Not IO.File.Exists(Old) Then Exit Sub
            If Me.Icons.Items.Cast(Of ListViewItem)().Any(Function(Row) String.Equals(TryCast(Row.Tag, String), Old, StringComparison.OrdinalIgnoreCase)) Then Exit Sub
            Dim Drawn As Image = Me.Drew(Old)
            If Drawn Is Nothing Then Exit Sub
            ' The image list may still hold this key from an earlier fill. In that case the stored
            ' picture is reused and the new copy is disposed, so Handed only holds images that
            ' were added.
            If Not Me.Pictures.Images.ContainsKey(Old) Then
                Me.Pictures.Images.Add(Old, Drawn)
                Me.Handed.Add(Drawn)
            Else
                Drawn.Dispose
            End If
            Me.Icons.Items.Add(New ListViewItem(OldName) With {.ImageKey = Old, .Tag = Old, .ToolTipText = OldName & " (came with Desktop Minder)"})
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>The folders that may wear icons, with this one's own first.</summary>
    Private Function Around() As List(Of String)
        Dim Folders As New List(Of String)
        If Me.Target <> "" Then Folders.Add(Me.Target)
        ' When the other folders can not be listed, this folder alone is passed.
        Try
            Folders.AddRange(Desktop_General.FoldersShown)
            Folders.AddRange(Document_Folder.FoldersShown)
        Catch ex As Exception
        End Try
        Return Folders
    End Function

    ''' <summary>While a name is being written down, Enter and Escape are left to the name edit rather than
    ''' the form's OK and Cancel buttons.</summary>
    Protected Overrides Function ProcessDialogKey(keyData As Keys) As Boolean
        If Me.Naming AndAlso (keyData = Keys.Enter OrElse keyData = Keys.Escape) Then Return False
        Return MyBase.ProcessDialogKey(keyData)
    End Function

    ''' <summary>Pictures dropped on the window, taken in after the drop has finished.</summary>
    Private Sub Dropped(Load As Handover)
        ' Only paths that are existing files are kept, so folders and missing paths in a drop are
        ' dropped without a message.
        Dim Pictures As List(Of String) = Load.Files.Where(Function(File) IO.File.Exists(File)).ToList
        Try
            ' BeginInvoke throws when the window has no handle yet, and then the pictures are
            ' taken in at once.
            Me.BeginInvoke(Sub() Me.Took(Pictures))
        Catch ex As Exception
            Me.Took(Pictures)
        End Try
    End Sub

    ''' <summary>Bring each picture into the icons, showing the list again with the last one that went in
    ''' selected, and say which could not be added.</summary>
    Private Sub Took(Paths As IEnumerable(Of String))
        Dim Newest As String = ""
        Dim Failed As New List(Of String)
        Using New FenreVel.Busy(False)
            Try
                ' A Nothing argument is taken as no pictures.
                For Each Path As String In If(Paths, Array.Empty(Of String))
                    Dim Said As String = ""
                    Dim Made As String = IconLibrary.Bring(Path, "", Said)
                    If Made = "" Then
                        Failed.Add(IO.Path.GetFileName(Path) & If(Said = "", "", " -- " & Said))
                    Else
                        ' The last picture that went in is the one selected. Fill matches it by
                        ' name without extension.
                        Newest = IO.Path.GetFileNameWithoutExtension(Made)
                    End If
                Next
            Catch ex As Exception
                ' An exception stops the remaining files. Those already added stay and are still
                ' shown.
                Failed.Add("the drop could not be finished -- " & ex.Message)
            End Try
        End Using
        ' The list is only refilled when something was added.
        If Newest <> "" Then Me.Fill(Newest)
        If Failed.Count > 0 Then MessageBox.Show(Me, "This could not be added to your icons:" & vbCrLf & vbCrLf & String.Join(vbCrLf, Failed), "Choose Icon", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

End Class
