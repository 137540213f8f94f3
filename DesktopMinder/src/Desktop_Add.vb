' A tab page for creating a new desktop: the user picks or types a title, and the description,
' folder path and background picker are filled from a list of definitions. RefreshPrevious builds
' that list from the built-in definitions in Defs, minus those whose folder is already open as a
' tab, followed by previously used ones, and it runs at construction and each time the page is
' shown. The title handlers keep CurrentDefinition and the fields in step. Refreshing stops these
' handlers from reacting to the page's own updates, and Touched keeps a background the user
' picked. Create checks the title, can copy browser bookmarks, and MakeDesktop adds, dresses and
' saves the new tab.
Imports System.ComponentModel
Imports FenreVel

Partial Public Class Desktop_Add
    Inherits DesktopMinder.Desktop_Base

    ''' <summary>
    ''' Tab strip that new desktops are added to and that duplicate titles are checked against;
    ''' RefreshPrevious also reads its open folders.
    ''' </summary>
    Public MyDesktops As Desktop_Tabs

    ''' <summary>
    ''' Definition whose fields are shown; Nothing while the typed title matches no entry, and
    ''' MakeDesktop resets the picker from it.
    ''' </summary>
    Public CurrentDefinition As DesktopDefinition = Nothing
    Private Defs As New DesktopDefinitions
    ''' <summary>
    ''' Data source of the title combo; RefreshPrevious clears and refills this same list rather
    ''' than replacing it, so the binding stays in place.
    ''' </summary>
    Private Listed As BindingList(Of DesktopDefinition)

    ''' <summary>
    ''' Set while the page itself changes the combo, so the text and selection handlers return early
    ''' and RefreshPrevious is not re-entered.
    ''' </summary>
    Private Refreshing As Boolean = False
    ''' <summary>
    ''' True once the user picks a colour or a picture other than the selected definition's; while
    ''' set, changing titles leaves the picker alone, and MakeDesktop clears it.
    ''' </summary>
    Private Touched As Boolean = False

    ''' <summary>
    ''' Well known titles of desktops that perform unique functions
    ''' </summary>
    Public Const InternetTitle As String = "Internet"

    ''' <summary>
    ''' Compared case-insensitively: Internet and Browsing offer bookmark copying, Social prepares
    ''' web-link folders, and Movies plants genre folders.
    ''' </summary>
    Public Const BrowsingTitle As String = "Browsing"
    Public Const SocialTitle As String = "Social"
    Public Const MoviesTitle As String = "Movies"

    Private ReadOnly ToolTips As New ToolTip

    Public Sub New(Desktops As Desktop_Tabs)
        MyDesktops = Desktops

        '
        'Layout Helper
        '
        Dim MyLayout As LayoutHelper = New LayoutHelper(Me.Controls, 50, 600, 20, 200, 525, 2)

        '
        ' Page Title
        '
        Me.PageTitle.AutoSize = True
        Me.PageTitle.Font = New Font("Segoe UI", 14.25!, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
        Me.PageTitle.Location = New Point(8, 3)
        Me.PageTitle.Size = New Size(162, 25)
        Me.PageTitle.TabIndex = 0
        Me.PageTitle.Text = "New Desktop"
        Me.Controls.Add(Me.PageTitle)
        '
        ' TitleLabel
        '
        Me.TitleLabel.AutoSize = True
        Me.TitleLabel.Size = New Size(39, 15)
        Me.TitleLabel.Text = "Title"
        '
        ' cmb_DesktopTitle
        '
        Listed = New BindingList(Of DesktopDefinition)(Defs.ToList)
        With Me.cmb_DesktopTitle
            .Name = "cmb_DesktopTitle"
            .FormattingEnabled = True
            .Size = New Size(312, 23)
            .DataSource = Listed
            .DisplayMember = "Title"
            .TabIndex = 2
        End With
        ' 
        ' cmd_DeleteDesktop 
        ' 
        With Me.cmd_DeleteDesktop
            .Name = "cmd_DeleteDesktop"
            .Text = "Delete"
            .AutoSize = False
            .UseVisualStyleBackColor = True
            ' ShowDelete enables this only for a previously used definition.
            .Enabled = False
        End With
        ToolTips.SetToolTip(Me.cmd_DeleteDesktop, "Forget this desktop: removes its Desktop.dmini. The folder and what is in it stay.")
        MyLayout.Position(Me.TitleLabel, Me.cmb_DesktopTitle, Me.cmd_DeleteDesktop)
        '
        ' DescriptionLabel
        '
        Me.DescriptionLabel.AutoSize = True
        Me.DescriptionLabel.Size = New Size(67, 15)
        Me.DescriptionLabel.Text = "Description"
        '
        ' txt_Description
        '
        With Me.txt_Description
            .Multiline = True
            .Name = "txt_Description"
            .Size = New Size(312, 69)
            .TabIndex = 3
        End With
        FindKeys.Attach(Me.txt_Description, True)
        MyLayout.Position(Me.DescriptionLabel, Me.txt_Description, 0.0)
        ' 
        ' FolderLabel 
        ' 
        Me.FolderLabel.AutoSize = True
        Me.FolderLabel.Size = New Size(67, 15)
        Me.FolderLabel.Text = "Desktop Folder"
        ' 
        ' txt_DesktopFolder 
        ' 
        With Me.txt_DesktopFolderPath
            .Size = New Size(312, 69)
            .TabIndex = 4
        End With
        ' 
        ' BrowseDesktopFolder 
        ' 
        With Me.BrowseDesktopFolderPath
            .Text = "Browse"
            .AutoSize = False
            .UseVisualStyleBackColor = True
        End With
        MyLayout.Position(Me.FolderLabel, Me.txt_DesktopFolderPath, Me.BrowseDesktopFolderPath)
        '
        ' PictureLabel
        '
        Me.PictureLabel.AutoSize = True
        Me.PictureLabel.Size = New Size(67, 15)
        Me.PictureLabel.Text = ""
        '
        ' Picker
        ' 
        With Picker
            .Name = "Picker"
            .TabIndex = 5
        End With
        MyLayout.Position(Me.PictureLabel, Me.Picker, 0.0)
        Me.Picker.Size = New Size(530, 284)
        ' 
        ' cmd_AddDesktop
        ' 
        With Me.cmd_AddDesktop
            .Name = "cmd_AddDesktop"
            .Size = New Size(75, 23)
            .TabIndex = 6
            .Text = "Create"
            .UseVisualStyleBackColor = True
        End With

        MyLayout.Position(Me.cmd_AddDesktop)

        '
        'Form
        '
        Me.BackColor = Color.PaleGoldenrod
        Me.Name = "DesktopAdd"
        Me.Text = "+"
        Me.Location = New Point(4, 24)
        Me.Padding = New Padding(3)
        Me.AutoScroll = True
        Me.Size = New Size(886, 460)
        Me.TabIndex = 1

        ' The fields are filled from the first definition before the title handlers are attached,
        ' so these assignments fire none of them.
        CurrentDefinition = Defs.Item(0)
        With CurrentDefinition
            cmb_DesktopTitle.Text = .Title
            txt_Description.Text = .Description
            txt_DesktopFolderPath.Text = .DesktopPath
            Picker.Value = .BackgroundImagePath
        End With
        AddHandler cmb_DesktopTitle.SelectedIndexChanged, AddressOf cmb_DesktopTitle_SelectedIndexChanged
        AddHandler cmb_DesktopTitle.TextChanged, AddressOf cmb_DesktopTitle_TextChanged

        ' In case anything has changed since last time creating
        ' Me Could have created and forgotten, or forgotten 
        ' it there were others
        RefreshPrevious()

        'Hook my special code to VisibleChanged
        AddHandler Me.VisibleChanged, AddressOf MeShowing
    End Sub

    ''' <summary>
    ''' Rebuilds the list and then tries to keep the user's title: if it is still listed it is
    ''' reselected; if it was a definition's or an open desktop's, the page moves to the first
    ''' entry; otherwise it is a new title and the fields stay as typed.
    ''' </summary>
    Public Sub RefreshPrevious()
        If Refreshing Then Return
        Refreshing = True
        Try

            ' Read before the list is cleared, as clearing the bound list can change what the
            ' combo shows.
            Dim TypedTitle As String = cmb_DesktopTitle.Text

            'Folder paths (first to match a new desktop as a continuation)
            Dim DesktopPaths As IEnumerable(Of String) = Enumerable.Empty(Of String)()
            If Me.MyDesktops IsNot Nothing Then
                ' Materialized once, so each Any test below does not rerun the query over the
                ' tabs.
                DesktopPaths = Me.MyDesktops.TabPages.OfType(Of Desktop_General).Select(Function(D) D.DesktopFolderPath).ToList
            End If
            Listed.Clear()

            'Define first, as they stay as is and trump the saved ones
            For Each E In Defs
                ' A built-in whose folder is already open on a tab is not offered again.
                If DesktopPaths.Any(Function(R) DesktopDefinition.SameFolder(R, E.DesktopPath)) Then Continue For
                Listed.Add(E)
            Next


            ' Previously used definitions follow the built-ins, so index 0, which the fallback
            ' below and Delete both select, is a built-in whenever one remains.
            For Each E In Defs.Previously(DesktopPaths, "")
                Listed.Add(E)
            Next

            ' Case-insensitive, so a typed "movies" reselects the Movies entry.
            Dim InList As DesktopDefinition = Listed.FirstOrDefault(Function(D) D.Title.Equals(TypedTitle, StringComparison.InvariantCultureIgnoreCase))
            If InList IsNot Nothing Then
                cmb_DesktopTitle.SelectedItem = InList
                CurrentDefinition = InList
            ElseIf Listed.Count > 0 AndAlso (Defs.Any(Function(D) D.Title.Equals(TypedTitle, StringComparison.InvariantCultureIgnoreCase)) OrElse
                    (MyDesktops IsNot Nothing AndAlso MyDesktops.HasDesktop(TypedTitle))) Then
                ' The title was a definition's, or a desktop's now on the strip: the page moves on to
                ' the first entry, its fields with it, and keeps no folder of an open desktop.
                Dim D As DesktopDefinition = Listed.Item(0)
                cmb_DesktopTitle.SelectedItem = D
                CurrentDefinition = D
                cmb_DesktopTitle.Text = D.Title
                txt_Description.Text = D.Description
                txt_DesktopFolderPath.Text = D.DesktopPath
                ' A background the user picked survives the move to another entry.
                If Not Touched Then
                    Picker.Value = D.BackgroundImagePath
                End If

            End If
        Catch ex As Exception

        Finally
            ' Cleared even after an exception, otherwise the title handlers would stay switched
            ' off.
            Refreshing = False
        End Try
        ShowDelete()

    End Sub

    Private Sub ShowDelete()
        Dim Doomed As DesktopDefinition = TryCast(cmb_DesktopTitle.SelectedItem, DesktopDefinition)
        ' Built-in entries and a typed new title (no selected item) leave Delete disabled.
        cmd_DeleteDesktop.Enabled = Doomed IsNot Nothing AndAlso Doomed.IsPrevious
    End Sub

    Private Sub cmd_DeleteDesktop_Click(sender As Object, e As EventArgs) Handles cmd_DeleteDesktop.Click
        Dim Doomed As DesktopDefinition = TryCast(cmb_DesktopTitle.SelectedItem, DesktopDefinition)
        If Doomed Is Nothing OrElse Not Doomed.IsPrevious Then Return
        ' Forget returns False when the file could not be removed; the list is then left
        ' unchanged.
        If Not Doomed.Forget(True) Then
            MessageBox.Show(Me.FindForm(), "The Desktop.dmini in " & Doomed.DesktopPath & " could not be removed.", "New Desktop", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Listed.Remove(Doomed)
        ' Moving to the first entry raises SelectedIndexChanged, which refills the fields from it.
        cmb_DesktopTitle.SelectedIndex = 0
        ShowDelete()
    End Sub

    Public Function ChooseBackground(PicturePath As String) As Boolean
        Return Picker.UsePicture(PicturePath, True)
    End Function

    Public Sub UseColor(Picked As Color)
        Picker.UseColor(Picked)
    End Sub

    Public ReadOnly Property BackgroundChosen As String
        Get
            Dim Picked As String = Picker.Value
            ' Only a background the user changed and that is an existing file is returned; the
            ' definition's default, or anything that is not an existing file, gives an empty
            ' string.
            If Not Touched OrElse Picked = "" OrElse Not IO.File.Exists(Picked) Then Return ""
            Return Picked
        End Get
    End Property

    Public ReadOnly Property BackgroundValue As String
        Get
            ' Raw picker value, whether or not the user changed it.
            Return Picker.Value
        End Get
    End Property

    Private Sub Picker_Chosen(Value As String) Handles Picker.Chosen
        Dim Current As DesktopDefinition = TryCast(cmb_DesktopTitle.SelectedItem, DesktopDefinition)
        ' With the selection's background "a.jpg", picking "a.jpg" again leaves Touched False,
        ' picking "b.jpg" sets it, and any colour sets it; with nothing selected, any non-empty
        ' value sets it.
        Touched = Picker.IsColor OrElse Value <> If(Current Is Nothing, "", Current.BackgroundImagePath)
    End Sub

    Private Sub Picker_Problem(What As String) Handles Picker.Problem
        MessageBox.Show(Me.FindForm, What, "Background", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    ''' <summary>
    ''' A typed title matching an entry selects it, and the selection handler fills the fields; no
    ''' match blanks them for a new definition.
    ''' </summary>
    Private Sub cmb_DesktopTitle_TextChanged(sender As Object, e As EventArgs)
        If Refreshing Then Return

        Dim MatchingFound As Boolean = False
        For Each I As DesktopDefinition In cmb_DesktopTitle.Items
            If I.Title.Equals(cmb_DesktopTitle.Text, StringComparison.InvariantCultureIgnoreCase) Then
                cmb_DesktopTitle.SelectedItem = I
                CurrentDefinition = I
                MatchingFound = True
                Exit For
            End If
        Next

        'no match, new definition
        If Not MatchingFound Then
            ' Refreshing is held while the selection is cleared so the selection handler does not
            ' also blank the typed title.
            Refreshing = True
            cmb_DesktopTitle.SelectedItem = Nothing
            Refreshing = False
            CurrentDefinition = Nothing
            txt_Description.Text = ""
            txt_DesktopFolderPath.Text = ""
            If Not Touched Then
                Picker.Value = ""
            End If

        End If

        ShowDelete()
    End Sub

    Private Sub cmb_DesktopTitle_SelectedIndexChanged(sender As Object, e As EventArgs)
        If Refreshing Then Return
        ' Detached so that setting the combo text below does not rerun the title lookup; it is
        ' attached again before ShowDelete.
        RemoveHandler cmb_DesktopTitle.TextChanged, AddressOf cmb_DesktopTitle_TextChanged
        If cmb_DesktopTitle.SelectedItem Is Nothing Then
            CurrentDefinition = Nothing
            cmb_DesktopTitle.Text = ""
            txt_Description.Text = ""
            txt_DesktopFolderPath.Text = ""
            If Not Touched Then
                Picker.Value = ""
            End If
            ' With no selection, Create stays off until a folder path is typed, which re-enables
            ' it through the folder box's handler.
            cmd_AddDesktop.Enabled = False
        Else
            Dim Current As DesktopDefinition = cmb_DesktopTitle.SelectedItem
            CurrentDefinition = Current
            cmb_DesktopTitle.Text = Current.Title
            txt_Description.Text = Current.Description
            txt_DesktopFolderPath.Text = Current.DesktopPath
            cmd_AddDesktop.Enabled = txt_DesktopFolderPath.Text <> ""
            If Not Touched Then
                Picker.Value = Current.BackgroundImagePath
            End If
            ' This is the value that stands; IsValidFolderPath also rejects an empty path.
            cmd_AddDesktop.Enabled = IsValidFolderPath(txt_DesktopFolderPath.Text)
        End If
        AddHandler cmb_DesktopTitle.TextChanged, AddressOf cmb_DesktopTitle_TextChanged
        ShowDelete()
    End Sub

    Private Sub cmd_AddDesktop_Click(sender As Object, e As EventArgs) Handles cmd_AddDesktop.Click
        ' Trimmed, so "  Movies " is checked and created as "Movies".
        Dim Title As String = cmb_DesktopTitle.Text.Trim
        If Title = "" Then
            SuperMessages.MsgBox("Give the desktop a title first.", "New Desktop", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If MyDesktops.HasDesktop(Title) Then
            SuperMessages.MsgBox("There is already a desktop called " & Title & ".", "New Desktop", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        'For Internet specifically, collect bookmarks to be copied to the new desktop
        If Title.Equals(InternetTitle, StringComparison.InvariantCultureIgnoreCase) OrElse Title.Equals(BrowsingTitle, StringComparison.InvariantCultureIgnoreCase) Then
            'Ask what browser's bookmarks to use
            Dim Browsers As List(Of Bookmarks.Browser) = BookmarksDialog.Ask(Me.FindForm, Bookmarks.Known)
            'Assume Nothing is cancel
            If Browsers Is Nothing Then Return

            ' An empty choice means going on without bookmarks; only Nothing stops creation.
            If Browsers.Count > 0 Then
                'Anything found
                Dim Copied As Integer = 0
                Using New Busy(False)
                    'Write to what is about to become this desktop
                    Copied = Bookmarks.Written(txt_DesktopFolderPath.Text, Bookmarks.Consolidated(Browsers))
                End Using
                ' Finding no bookmarks is only reported; the desktop is still made.
                If Copied = 0 Then
                    MessageBox.Show(Me.FindForm, "No bookmarks were found to copy.", "Bookmarks", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End If
        End If

        MakeDesktop(Title, txt_Description.Text, txt_DesktopFolderPath.Text)
    End Sub

    ''' <summary>
    ''' Whether the desktop is to create, or update on the event of being added again,
    ''' a folder for genres
    ''' </summary>
    ''' <param name="Title">Title of the desktop to create</param>
    ''' <param name="FolderPath">Folder path where it links</param>
    ''' <returns>True if needed</returns>
    Public Shared Function BringsGenres(Title As String, FolderPath As String) As Boolean
        ' A Nothing title counts as empty. " movies" with any folder gives True, and so does any
        ' title whose folder is MovieGenres.StandardFolder.
        Return (If(Title, "").Trim.Equals(MoviesTitle, StringComparison.InvariantCultureIgnoreCase)) OrElse DesktopDefinition.SameFolder(FolderPath, MovieGenres.StandardFolder)
    End Function

    Public Function MakeDesktop(NewTitle As String, Description As String, FolderPath As String) As Desktop_General

        'Background picture or folder
        Dim BackgroundPath As String = Picker.Value
        Dim PictureToCopy As String = ""
        ' A picture outside the desktop folder is copied in after the tab exists, and the tab
        ' starts with no background path; one already inside the folder, such as D\x.jpg for
        ' folder D, is used in place.
        If BackgroundPath <> "" AndAlso IO.File.Exists(BackgroundPath) Then
            ' GetDirectoryName gives Nothing for a root path, which becomes an empty string here.
            Dim NewFolder = If(IO.Path.GetDirectoryName(BackgroundPath), "")
            If Not DesktopDefinition.SameFolder(NewFolder, FolderPath) Then
                'Wallpapered, put into the background as part of the desktop once known
                PictureToCopy = BackgroundPath
                BackgroundPath = ""
            End If
        End If

        'Fix speciality folders
        If NewTitle.Equals(Desktop_Add.SocialTitle, StringComparison.InvariantCultureIgnoreCase) OrElse DesktopDefinition.SameFolder(FolderPath, PimFolders.PimPath) Then
            PimFolders.WebLinks(FolderPath)
        End If
        ' Genres are planted only for a folder that was not already a desktop, so adding the same
        ' folder again does not plant them anew.
        If BringsGenres(NewTitle, FolderPath) AndAlso Not DesktopDefinition.WasDesktop(FolderPath) Then
            'Create genres
            Using New Busy(False)
                MovieGenres.Plant(FolderPath)
            End Using
        End If
        ' The picture copy and style below need the new tab, so they come after it is added.
        Dim NewDesk As Desktop_General = MyDesktops.AddDesktopAsLeft(NewTitle, Description, FolderPath, BackgroundPath)
        If PictureToCopy <> "" Then
            'bring along wallbackground
            NewDesk.WearCopyOf(PictureToCopy)
        End If
        ' Fill is applied unless stated, so only a different style the picker offers is passed on.
        If Picker.StyleOffered AndAlso Picker.Style <> PictureStyle.Fill Then
            NewDesk.WearStyle(Picker.Style)
        End If
        MyDesktops.SelectedTab = NewDesk

        'Ready as before
        DesktopsKnown.Remember(NewTitle, FolderPath)
        ' Resets the picker to the current definition's background and to Fill, so the page is
        ' ready for another desktop.
        Touched = False
        Picker.Value = If(CurrentDefinition Is Nothing, "", CurrentDefinition.BackgroundImagePath)

        Picker.ChooseStyle(PictureStyle.Fill)

        ' Saved last, once background, style and selection are set on the new tab.
        MyDesktops.SaveDesktops(False)
        Return NewDesk

    End Function

#Region "Folder"

    Private Sub txt_DesktopFolderPath_TextChanged(sender As Object, e As EventArgs) Handles txt_DesktopFolderPath.TextChanged
        cmd_AddDesktop.Enabled = IsValidFolderPath(txt_DesktopFolderPath.Text)
    End Sub

    Private Sub BrowseDesktopFolderPath_Click(sender As Object, e As EventArgs) Handles BrowseDesktopFolderPath.Click
        Using Browse As New FolderBrowserDialog
            Browse.Description = "Select a Desktop Folder"
            Browse.ShowNewFolderButton = True
            If Browse.ShowDialog = DialogResult.OK Then
                txt_DesktopFolderPath.Text = Browse.SelectedPath
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Checks only for invalid characters and emptiness, not existence, so a folder still to be
    ''' created passes.
    ''' </summary>
    Private Function IsValidFolderPath(folderPath As String) As Boolean
        Dim invalidChars As Char() = IO.Path.GetInvalidPathChars()
        If folderPath.IndexOfAny(invalidChars) >= 0 Then
            Return False
        End If
        If folderPath = "" Then
            Return False
        End If
        Return True

    End Function


#End Region

    Private Sub MeShowing(sender As Object, e As EventArgs)
        ' Runs only when the page becomes visible, not when it is hidden.
        If Not Me.Visible Then Return
        ' Mono joins a list bound before its page had a window to its source only once the list
        ' is handed a binding context.
        If cmb_DesktopTitle.Items.Count <> Listed.Count Then cmb_DesktopTitle.BindingContext = BindingContext
        ' Refreshed on each showing so that desktops opened, closed or forgotten elsewhere are
        ' reflected in the list.
        RefreshPrevious()
    End Sub

End Class
