Imports System.ComponentModel
Imports System.IO

''' <summary>
''' The settings document for one named desktop, opened from the desktop folder's settings file.
''' <para>
''' The sheet has four parts. The name renames the desktop. The location moves the desktop
''' to another folder. The background picks the picture and how it is laid out. The side
''' tabs choose which tabs show on this desktop and on every desktop.
''' </para>
''' </summary>
<OpensFiles>
Public Class Document_DesktopSettings
    Inherits Document_Base

    ' The name of the settings file this document opens.
    Public Const StoreName As String = "Desktop.dmini"

    Private Sheet As Panel
    Private WithEvents txt_Name As TextBox
    Private WithEvents txt_Where As TextBox
    Private WithEvents cmd_Where As Button
    Private WithEvents Group As BackgroundGroup
    Private WithEvents clb_Left As CheckedListBox
    Private WithEvents clb_Right As CheckedListBox
    Private WithEvents cmd_Delete As Button
    Private lbl_Name As Label
    Private lbl_Where As Label
    Private grp_Tabs As GroupBox
    Private lbl_LeftTabs As Label
    Private lbl_RightTabs As Label
    Private lbl_Delete As Label
    Private lbl_Said As Label
    Private ReadOnly Tips As New ToolTip()
    Private Subject As Desktop_General = Nothing
    ' True while the sheet is being filled from the subject, so that the edit handlers
    ' don't act on it.
    Private Settling As Boolean = False

    ' The choice that means no background image.
    Private Const NoBackground As String = "(none)"

    ''' <summary>
    ''' Does this document claim this full path? It must be a settings file that sits in
    ''' a desktop folder.
    ''' </summary>
    Public Shared Function ClaimsFile(ByVal FullPath As String) As Boolean
        ' Any failure to parse the path, such as invalid characters, means the file is not
        ' claimed.
        Try
            If String.IsNullOrEmpty(FullPath) Then Return False
            If Not SettingsFiles.IsOurs(Path.GetFileName(FullPath)) Then Return False
            Return Desktop_General.IsDesktopFolder(Path.GetDirectoryName(FullPath))
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Build the sheet and its controls.</summary>
    Private Sub Furnish()
        Sheet = New Panel()
        lbl_Name = New Label()
        txt_Name = New TextBox()
        lbl_Where = New Label()
        txt_Where = New TextBox()
        cmd_Where = New Button()
        Group = New BackgroundGroup()
        grp_Tabs = New GroupBox()
        lbl_LeftTabs = New Label()
        clb_Left = New CheckedListBox()
        lbl_RightTabs = New Label()
        clb_Right = New CheckedListBox()
        cmd_Delete = New Button()
        lbl_Delete = New Label()
        lbl_Said = New Label()

        Dim f As New Font("Segoe UI", 9.0F)

        Sheet.Location = New Point(16, 12)
        Sheet.Size = New Size(560, 664)
        Sheet.BackColor = Color.Transparent

        ' Row one: the name.
        With lbl_Name
            .Text = "Name"
            .AutoSize = True
            .Font = f
            .Location = New Point(0, 8)
        End With
        With txt_Name
            .Location = New Point(114, 4)
            .Size = New Size(416, 23)
            .Font = f
        End With

        ' Row two: the desktop's folder.
        With lbl_Where
            .Text = "Location"
            .AutoSize = True
            .Font = f
            .Location = New Point(0, 44)
        End With
        With txt_Where
            .Location = New Point(114, 40)
            .Size = New Size(340, 23)
            .Font = f
        End With
        With cmd_Where
            .Text = "Change..."
            .Location = New Point(460, 39)
            .Size = New Size(70, 25)
            .Font = f
            .UseVisualStyleBackColor = True
        End With

        ' The background, and the tabs that go down the side.
        With Group
            .Location = New Point(0, 76)
            .Size = New Size(530, 284)
            .Font = f
        End With

        With grp_Tabs
            .Text = "Side tabs"
            .Font = f
            .Location = New Point(0, 372)
            .Size = New Size(530, 192)
        End With
        With lbl_LeftTabs
            .Text = "Left, on this desktop"
            .AutoSize = True
            .Font = New Font("Segoe UI", 8.5F)
            .ForeColor = Color.DimGray
            .Location = New Point(14, 24)
        End With
        With clb_Left
            .Location = New Point(14, 44)
            .Size = New Size(236, 134)
            .Font = f
            .CheckOnClick = True
            .IntegralHeight = False
            .BorderStyle = BorderStyle.FixedSingle
        End With
        With lbl_RightTabs
            .Text = "Right, on every desktop"
            .AutoSize = True
            .Font = New Font("Segoe UI", 8.5F)
            .ForeColor = Color.DimGray
            .Location = New Point(268, 24)
        End With
        With clb_Right
            .Location = New Point(268, 44)
            .Size = New Size(236, 134)
            .Font = f
            .CheckOnClick = True
            .IntegralHeight = False
            .BorderStyle = BorderStyle.FixedSingle
        End With

        ' Delete.
        With cmd_Delete
            .Text = "Delete This Desktop..."
            .Location = New Point(114, 576)
            .Size = New Size(160, 28)
            .Font = f
            .UseVisualStyleBackColor = True
        End With
        With lbl_Delete
            .Text = "Takes it off your desktops, closes what it launched and forgets its layout. The folder is left alone."
            .AutoSize = False
            .Size = New Size(250, 40)
            .Font = New Font("Segoe UI", 8.5F)
            .ForeColor = Color.DimGray
            .Location = New Point(284, 576)
        End With

        ' A quiet line for what the desktop said back: a clash of names, you can't
        ' delete Home, that sort of thing.
        With lbl_Said
            .AutoSize = False
            .Size = New Size(530, 36)
            .Font = New Font("Segoe UI", 8.5F)
            .ForeColor = Color.Firebrick
            .Location = New Point(0, 620)
        End With

        grp_Tabs.Controls.AddRange(New Control() {lbl_LeftTabs, clb_Left, lbl_RightTabs, clb_Right})
        Sheet.Controls.AddRange(New Control() {lbl_Name, txt_Name, lbl_Where, txt_Where, cmd_Where, Group, grp_Tabs, cmd_Delete, lbl_Delete, lbl_Said})
    End Sub

    ''' <summary>The surface, scrolling so the whole sheet can be reached.</summary>
    Protected Overrides Function BuiltDisplay() As Control
        Furnish()
        ' The sheet has a fixed size of 560 by 664. AutoScroll gives scroll bars whenever the
        ' surface is smaller than that.
        Dim Scroll As New DocumentSurface With {.AutoScroll = True}
        Scroll.Controls.Add(Sheet)
        Return Scroll
    End Function

    ''' <summary>The desktop this document is settling. Nothing if not loaded.</summary>
    Public ReadOnly Property Desktop As Desktop_General
        Get
            Return Subject
        End Get
    End Property

    ''' <summary>The background the background box shows, or empty if there is no box.</summary>
    Public ReadOnly Property BackgroundShown As String
        Get
            ' Group is Nothing until BuiltDisplay has run, so this gives a default until then.
            Return If(Group Is Nothing, "", Group.Value)
        End Get
    End Property

    ''' <summary>Can the desktop be renamed? Home keeps its name.</summary>
    Public ReadOnly Property CanRename As Boolean
        Get
            Return Subject IsNot Nothing AndAlso Not Subject.IsHome
        End Get
    End Property

    ''' <summary>Can the desktop be deleted? Its tabs decide.</summary>
    Public ReadOnly Property CanDelete As Boolean
        Get
            Return Subject IsNot Nothing AndAlso Subject.OwnerTabs IsNot Nothing AndAlso Subject.OwnerTabs.CanDelete(Subject)
        End Get
    End Property

    ''' <summary>Find the desktop whose settings file this is, then fill the sheet from it.</summary>
    Protected Overrides Function LoadDocument(ByVal NewItem As FileItem) As System.Threading.Tasks.Task(Of Boolean)
        ' A shell item is refused outright and never leads to a desktop.
        If NewItem Is Nothing OrElse NewItem.IsShellItem Then Return System.Threading.Tasks.Task.FromResult(False)
        Subject = Desktop_General.ForFolder(Path.GetDirectoryName(NewItem.FullName))
        ' When the file's folder is not a known desktop, the desktop around the document's
        ' surface is used instead. If neither is found, loading fails.
        If Subject Is Nothing Then Subject = Desktop_General.Around(Onscreen)
        If Subject Is Nothing Then Return System.Threading.Tasks.Task.FromResult(False)
        Settle()
        Return System.Threading.Tasks.Task.FromResult(True)
    End Function

    ''' <summary>Give the sheet the subject's values.</summary>
    Private Sub Settle()
        ' Filling the boxes and lists below can raise their edit events. While this is True
        ' the handlers return at once, so loading never renames, moves or re-wears anything.
        Settling = True
        Try
            txt_Name.Text = Subject.Title
            txt_Name.Enabled = CanRename
            ' An empty tip removes the tooltip when renaming is allowed.
            Tips.SetToolTip(txt_Name, If(CanRename, "", "Home keeps its name: it is the desktop everybody comes back to."))

            txt_Where.Text = Subject.DesktopFolderPath

            Group.Value = Subject.BackgroundImageName
            Group.Style = Subject.BackgroundStyle

            cmd_Delete.Enabled = CanDelete
            Tips.SetToolTip(cmd_Delete, If(CanDelete, "", If(Subject.IsHome, "Home cannot be deleted.", "The last desktop cannot be deleted.")))

            clb_Left.Items.Clear()
            For Each Tab As KeyValuePair(Of String, Boolean) In Subject.StandardTabs()
                clb_Left.Items.Add(Tab.Key, Tab.Value)
            Next
            clb_Right.Items.Clear()
            ' This list comes from the frame, so checking a tab here changes every desktop,
            ' not just this one.
            For Each Tab As KeyValuePair(Of String, Boolean) In Frame.SideTabs()
                clb_Right.Items.Add(Tab.Key, Tab.Value)
            Next
            lbl_Said.Text = ""
        Finally
            ' Reset in Finally so that a failed read from the subject cannot leave every later
            ' edit ignored.
            Settling = False
        End Try
    End Sub

    Private Sub Said(ByVal What As String)
        ' Nothing clears the line.
        lbl_Said.Text = If(What, "")
    End Sub

    ' A tab was checked or unchecked: the desktop, or the frame, shows or hides it.
    Private Sub clb_Left_ItemCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs) Handles clb_Left.ItemCheck
        If Settling OrElse Subject Is Nothing Then Exit Sub
        ' ItemCheck fires before the item's state changes, so the new state must come from
        ' e.NewValue; reading the list here would still give the old check.
        Subject.ShowStandardTab(CStr(clb_Left.Items(e.Index)), e.NewValue = CheckState.Checked)
    End Sub
    Private Sub clb_Right_ItemCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs) Handles clb_Right.ItemCheck
        If Settling OrElse Subject Is Nothing Then Exit Sub
        Frame.ShowSideTab(CStr(clb_Right.Items(e.Index)), e.NewValue = CheckState.Checked)
    End Sub

    ''' <summary>
    ''' Rename the desktop through its tabs, and show what they said about it.
    ''' </summary>
    Public Function Rename(ByVal NewName As String) As Boolean
        If Subject Is Nothing Then Return False
        Dim Tabs As Desktop_Tabs = Subject.OwnerTabs
        If Tabs Is Nothing Then Return False
        Dim Why As String = ""
        Dim Result As Boolean
        Result = Tabs.Rename(Subject, NewName, Why)
        Said(Why)
        Return Result
    End Function

    Private Sub txt_Name_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles txt_Name.Leave
        If Settling OrElse Subject Is Nothing Then Exit Sub
        ' On failure the box goes back to the current title, so it never shows a name the
        ' desktop does not have.
        If Not Rename(txt_Name.Text) Then txt_Name.Text = Subject.Title
    End Sub
    Private Sub txt_Name_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txt_Name.KeyDown
        ' SuppressKeyPress stops the Enter from reaching the box. Only Enter is acted on;
        ' every other key passes through untouched.
        If e.KeyCode <> Keys.Enter OrElse Settling OrElse Subject Is Nothing Then Exit Sub
        e.SuppressKeyPress = True
        If Not Rename(txt_Name.Text) Then txt_Name.Text = Subject.Title
    End Sub

    ''' <summary>Move the desktop to another folder, creating it if needed.</summary>
    Public Function Relocate(ByVal Folder As String) As Boolean
        If Subject Is Nothing Then Return False
        ' Nothing is treated as empty, and surrounding spaces are dropped.
        Dim Where As String = If(Folder, "").Trim()
        ' An empty entry is refused before any path work is done.
        If Where = "" Then
            Said("Say where the desktop's folder is.")
            Return False
        End If
        Try
            ' A relative entry resolves against the process's current directory. A path with
            ' bad characters throws and ends in the message below.
            Where = Path.GetFullPath(Where)
            If Not Directory.Exists(Where) Then Directory.CreateDirectory(Where)
        Catch ex As Exception
            Said("That folder cannot be used: " & ex.Message)
            Return False
        End Try
        ' The same folder written differently counts as no move: "C:\Desks\Work\" and
        ' "c:\desks\work" match, so nothing is saved or reopened.
        If Where.TrimEnd(Path.DirectorySeparatorChar).Equals(Subject.DesktopFolderPath.TrimEnd(Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase) Then
            ' The same folder is a success with nothing to save, and any earlier message is
            ' cleared.
            Said("")
            Return True
        End If
        ' Set the path and save the roster here, because the model does not do it itself.
        Dim Desk As Desktop_General = Subject
        ' The path is set before SaveRoster so the saved roster holds the new folder.
        Desk.DesktopFolderPath = Where
        If Desk.OwnerTabs IsNot Nothing Then Desk.OwnerTabs.SaveRoster()
        Said("")
        ' Reopen the settings from the new folder once this call has returned.
        Try
            ' The lambda captures the moved desktop itself, not the Subject field, so it
            ' reopens that desktop even if Subject has changed by the time it runs.
            Dim Settings As Desktop_General = Desk
            Later(Sub()
                      Try
                          ' A failed reopen is swallowed, because the move and the saved
                          ' roster already stand and the call has already reported success.
                          Settings.OpenSettings()
                      Catch
                      End Try
                  End Sub)
        Catch
        End Try
        Return True
    End Function

    Private Sub cmd_Where_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmd_Where.Click
        If Subject Is Nothing Then Exit Sub

        ' Start the picker at the desktop's current folder when it exists.
        Using Picker As New FolderBrowserDialog With {.Description = "Where the desktop's folder is", .ShowNewFolderButton = True}
            ' A stored path that cannot be used only leaves the picker at its default start.
            Try
                If Directory.Exists(Subject.DesktopFolderPath) Then Picker.SelectedPath = Subject.DesktopFolderPath
            Catch
            End Try
            ' When there is no surface, the picker opens with no owner window.
            If Picker.ShowDialog(Onscreen?.FindForm()) <> DialogResult.OK Then Exit Sub
            Relocate(Picker.SelectedPath)
            txt_Where.Text = Subject.DesktopFolderPath
        End Using
    End Sub
    Private Sub txt_Where_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles txt_Where.Leave
        If Settling OrElse Subject Is Nothing Then Exit Sub
        ' On failure the box goes back to the desktop's current folder.
        If Not Relocate(txt_Where.Text) Then txt_Where.Text = Subject.DesktopFolderPath
    End Sub
    Private Sub txt_Where_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txt_Where.KeyDown
        If e.KeyCode <> Keys.Enter OrElse Settling OrElse Subject Is Nothing Then Exit Sub
        e.SuppressKeyPress = True
        If Not Relocate(txt_Where.Text) Then txt_Where.Text = Subject.DesktopFolderPath
    End Sub

    ''' <summary>
    ''' Wear this background: none, a picture file (copied in), or a known background by name.
    ''' </summary>
    Public Function ChooseBackground(ByVal NameOrPath As String) As Boolean
        If Subject Is Nothing Then Return False
        Dim Wanted As String = If(NameOrPath, "").Trim()
        ' The "(none)" choice is treated the same as an empty entry.
        If Wanted = NoBackground Then Wanted = ""
        If Wanted = "" Then
            ' No background image at all.
            Subject.Wear("")
        ElseIf File.Exists(Wanted) Then
            ' A picture file: check it can be read, then wear a copy of it.
            If DesktopDefinition.ResolveBackgroundImage(Wanted) Is Nothing Then
                Said("That file could not be read as a picture.")
                Return False
            End If
            Subject.WearCopyOf(Wanted)
        Else
            ' A background known by name.
            If DesktopDefinition.ResolveBackgroundImage(Wanted) Is Nothing Then
                Said("There is no background called " & Wanted & ".")
                Return False
            End If
            Subject.Wear(Wanted)
        End If
        ' The box shows the name the desktop recorded, which for a copied picture need not be
        ' the path that was chosen.
        Group.Value = Subject.BackgroundImageName
        Said("")
        Return True
    End Function

    Private Sub Group_Chosen(ByVal Value As String) Handles Group.Chosen
        If Settling OrElse Subject Is Nothing Then Exit Sub
        If ChooseBackground(Value) Then Exit Sub
        ' A rejected choice puts the box back to what the desktop wears.
        Group.Value = Subject.BackgroundImageName
    End Sub
    Private Sub Group_Problem(ByVal What As String) Handles Group.Problem
        Said(What)
    End Sub

    ''' <summary>The background box itself.</summary>
    <Browsable(False)>
    Public ReadOnly Property BackgroundBox As BackgroundGroup
        Get
            Return Group
        End Get
    End Property

    ''' <summary>How the background box shows the picture: fill, fit, stretch...</summary>
    Public ReadOnly Property StyleShown As PictureStyle
        Get
            ' Fill is the answer until the box exists.
            Return If(Group Is Nothing, PictureStyle.Fill, Group.Style)
        End Get
    End Property

    ''' <summary>Choose how the background is laid out; True if the desktop now wears it.</summary>
    Public Function ChooseStyle(ByVal Style As PictureStyle) As Boolean
        If Subject Is Nothing OrElse Group Is Nothing Then Return False
        Group.ChooseStyle(Style)
        ' Success is read back from the desktop rather than from the box, so this is False
        ' unless the subject's style now matches.
        Return Subject.BackgroundStyle = Style
    End Function

    Private Sub Group_StyleChosen(ByVal Style As PictureStyle) Handles Group.StyleChosen
        If Settling OrElse Subject Is Nothing Then Exit Sub
        Subject.WearStyle(Style)
    End Sub

    ''' <summary>
    ''' A colour typed as text, by name or as a hex value, passed to the background box.
    ''' </summary>
    Public Function ChooseColorText(ByVal Typed As String) As Boolean
        ' Nothing is typed into the box before a desktop is loaded.
        If Subject Is Nothing OrElse Group Is Nothing Then Return False
        Return Group.TypeColor(Typed)
    End Function

    ''' <summary>
    ''' Delete this desktop through its tabs, if it may be deleted.
    ''' </summary>
    Public Function Delete(Optional ByVal Sure As Boolean = False) As Boolean
        If Subject Is Nothing OrElse Not CanDelete Then Return False
        ' CanDelete has already checked that OwnerTabs is not Nothing.
        Return Subject.OwnerTabs.DeleteDesktop(Subject, Sure)
    End Function

    Private Sub cmd_Delete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmd_Delete.Click
        Delete(False)
    End Sub

    ''' <summary>The tab name reads: the desktop's own title and what this document is.</summary>
    Public Overrides Function TitleOf(ByVal Subject As FileItem) As String
        ' A missing item, an unknown folder or any failure falls back to the plain title.
        If Subject Is Nothing Then Return "Desktop Settings"
        Try
            Dim Desk As Desktop_General = Desktop_General.ForFolder(Path.GetDirectoryName(Subject.FullName))
            If Desk IsNot Nothing Then Return Desk.Title & " (Desktop Settings)"
        Catch
        End Try
        Return "Desktop Settings"
    End Function

    Public Overrides ReadOnly Property IsDirty As Boolean
        Get
            ' Never dirty, as every change is applied as the user makes it.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Nothing to save: every change is applied as the user makes it.
    ''' </summary>
    Public Overrides Function SaveDocument() As Boolean
        Return True
    End Function

End Class
