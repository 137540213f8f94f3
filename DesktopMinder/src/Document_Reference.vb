Imports FenreVel

''' <summary>
'''     The document that edits a shortcut: it shows where the link points,
'''     lets the target be typed, dropped, browsed for or looked up in
'''     OneDrive, and writes the new target when the page is saved.
''' </summary>
<Opens(".dmref")>
Partial Public Class Document_Reference
    Inherits Document_Base

    ''' <summary>
    '''     Says whether the target is there and whether it is written yet.
    ''' </summary>
    Private Says As Label
    Private WithEvents Target As TextBox                    ' The path the link points at
    Private WithEvents cmd_Browse As Button                        ' Browse for the new path by hand
    Private WithEvents cmd_Search As Button                        ' Look for the target in OneDrive
    Private Loading As Boolean = False                     ' True while the page fills Target itself
    ''' <summary>The target changed since the last save.</summary>
    Private _IsDirty As Boolean = False
    ''' <summary>A search is running.</summary>
    Private Searching As Boolean = False

    ''' <summary>
    '''     I build the screen: the target readout, its caption, the
    '''     Browse and OneDrive buttons, and the line that says how it stands.
    ''' </summary>
    ''' <returns>The control to fill the page</returns>
    Protected Overrides Function BuiltDisplay() As Control
        Says = New Label()
        Target = New TextBox()
        cmd_Browse = New Button()
        cmd_Search = New Button()

        Dim Surface As New DocumentSurface() With {
            .Padding = New Padding(16, 14, 16, 14)}
        With Says
            .Dock = DockStyle.Top : .AutoSize = False : .Height = 48
            .Padding = New Padding(0, 8, 0, 0)
            .Font = New Font("Segoe UI", 9)
            .BackColor = Color.Transparent
        End With
        Dim MoveTitle As New Label() With {
            .Dock = DockStyle.Top, .AutoSize = False, .Height = 24,
            .Text = "Points at", .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .BackColor = Color.Transparent}
        With Target
            .Dock = DockStyle.Fill : .BorderStyle = BorderStyle.FixedSingle
            .Font = New Font("Segoe UI", 9)
        End With
        With cmd_Browse
            .Dock = DockStyle.Right : .Width = 84 : .Text = "Browse..."
            .FlatStyle = FlatStyle.System
        End With
        With cmd_Search
            .Dock = DockStyle.Right : .Width = 124 : .Text = "Look in OneDrive"
            .FlatStyle = FlatStyle.System
        End With
        Dim Row As New Panel() With {
            .Dock = DockStyle.Top, .Height = 26, .BackColor = Color.Transparent}
        ' The Fill box goes in first so it docks last and takes the width the buttons leave. The
        ' last one added docks outermost, so Browse sits at the far right with OneDrive to its
        ' left.
        Row.Controls.Add(Target) : Row.Controls.Add(cmd_Search) : Row.Controls.Add(cmd_Browse)
        ' The last one added docks topmost. The caption ends up above the row, and Says sits below
        ' it.
        Surface.Controls.Add(Says)
        Surface.Controls.Add(Row)
        Surface.Controls.Add(MoveTitle)
        ' A file dropped on this page becomes the link's target.
        DropSite.Attach(Surface, New Thing_Taker("The link's target",
            Function(Load As Handover) If(Load.Files().Count > 0,
                                          Landing.Yes(DragDropEffects.Link, ""),
                                          Landing.No("A link points at a file")),
            Sub(Load As Handover)
                ' This is safe because the check above refuses a drop with no files. When several
                ' files are dropped, only the first becomes the target.
                Pointed(Load.Files()(0))
            End Sub), Nothing, Nothing, Nothing, Nothing)
        Return Surface
    End Function

    ''' <summary>
    '''     I read the shortcut and put what it points at on the screen.
    ''' </summary>
    Protected Overrides Function LoadDocument(NewItem As FileItem) As Task(Of Boolean)
        ' A shell item has no file path for Reference.Read.
        If NewItem Is Nothing OrElse NewItem.IsShellItem Then Return Task.FromResult(False)
        ' Filling Target raises TextChanged. Loading keeps that from marking the page dirty, and
        ' Finally clears it even when the read fails.
        Loading = True
        Try
            Dim L As Reference = Reference.Read(NewItem.ItemPath)
            ' The full path when the link has one, else its target.
            Target.Text = If(L Is Nothing, "",
                   If(L.Full <> "", L.Full, L.Target))
            ' This also clears a dirty flag left over from the item shown before.
            _IsDirty = False               ' Freshly read, nothing to write
            Tell()
            Return Task.FromResult(True)
        Catch ex As Exception
            SuperMessages.MsgBox("Could not read " & NewItem.Title & ":" &
                            vbCrLf & vbCrLf & ex.Message, "Link",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return Task.FromResult(False)
        Finally
            Loading = False
        End Try
    End Function

    ''' <summary>
    ''' The target changed since the last save.
    ''' </summary>
    Public Overrides ReadOnly Property IsDirty As Boolean
        Get
            Return _IsDirty
        End Get
    End Property

    ''' <summary>
    ''' I write the new target if it changed, and say whether I may be let go.
    ''' </summary>
    ''' <returns>True to let me go, False to keep me.</returns>
    Public Overrides Function SaveDocument() As Boolean
        If Item Is Nothing Then Return False
        ' An unchanged page lets go even when its target is missing.
        If Not _IsDirty Then Return True        ' Nothing to write
        ' Spaces around the path are never written, and the existence check uses the same trimmed
        ' text.
        Dim T As String = Target.Text.Trim()
        ' I never write a link to a place that is not there; the edit stays
        ' on the page instead.
        If Not Reach.FileExists(T) AndAlso Not Reach.FolderExists(T) Then
            SuperMessages.MsgBox("There is nothing at " & T & ", so the link was not changed.",
                            "Link", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        ' When the write fails the page stays dirty and is kept, so the edit is not lost.
        If Not Reference.Write(Item.ItemPath, T, "") Then
            SuperMessages.MsgBox("Could not write that into " & Item.Title & ".",
                            "Link", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        _IsDirty = False
        ' This refreshes the line without the "Not written yet" note.
        Tell()
        Return True
    End Function

    ''' <summary>
    ''' Says whether the target is there, and whether it is written yet.
    ''' </summary>
    Private Sub Tell()
        Dim T As String = Target.Text.Trim()
        If T = "" Then
            Says.ForeColor = Color.Firebrick
            Says.Text = "This link points at nothing. Drop the file on this page, or Browse, or look in OneDrive."
            Return
        End If
        Dim IsHere As Boolean = False
        Try
            ' A lookup that throws counts as nothing there.
            Dim Found = Reach.Look(T)
            IsHere = (Found = Reach.Found.AFile OrElse Found = Reach.Found.AFolder)
        Catch ex As Exception
        End Try
        If IsHere Then
            Says.ForeColor = Color.SeaGreen
            Says.Text = "Points at something that is there." &
                        If(_IsDirty, "  Not written yet -- close the page or switch away to write it.", "")
        Else
            Says.ForeColor = Color.Firebrick
            Says.Text = "There is nothing at that path. Drop the file on this page, or Browse, or look in OneDrive."
        End If
    End Sub

    ''' <summary>
    ''' The target was edited. Ignored while the page fills it itself.
    ''' </summary>
    Private Sub Changed(sender As Object, e As EventArgs) Handles Target.TextChanged
        If Loading Then Return
        _IsDirty = True
        Tell()
    End Sub

    ''' <summary>
    ''' Browse for the new target by hand.
    ''' </summary>
    Private Sub cmd_Browse_Click(sender As Object, e As EventArgs) Handles cmd_Browse.Click
        Using d As New OpenFileDialog()
            d.Title = "Link To"
            d.Filter = "All files (*.*)|*.*"
            d.CheckFileExists = True
            Try
                Dim Start As String = Target.Text.Trim()
                ' GetDirectoryName can throw on a malformed path. The dialog then opens at its
                ' default folder.
                If Start <> "" Then d.InitialDirectory = IO.Path.GetDirectoryName(Start)
            Catch ex As Exception
            End Try
            ' With no page on screen the owner is Nothing, and the dialog opens without an
            ' explicit owner.
            If d.ShowDialog(Onscreen?.FindForm()) <> DialogResult.OK Then Return
            Pointed(d.FileName)
        End Using
    End Sub

    ''' <summary>
    ''' Takes a path as the new target; a shortcut is followed to what it points at.
    ''' </summary>
    ''' <param name="Where">The new target</param>
    Private Sub Pointed(Where As String)
        ' A blank name from a drop or the dialog leaves the target as it was.
        If String.IsNullOrWhiteSpace(Where) Then Return
        Try
            If Shortcuts.IsShortcut(Where) Then
                Dim Real As String = Shortcuts.TargetOf(Where)
                ' A shortcut that can't be followed, or that yields "", is kept as the target
                ' itself.
                If Real <> "" Then Where = Real
            End If
        Catch ex As Exception
        End Try
        ' Loading is false here, so TextChanged counts this as an edit: the page goes dirty and
        ' Tell runs.
        Target.Text = Where
    End Sub

    ''' <summary>
    '''     Look for the link's lost target in OneDrive.
    ''' </summary>
    Private Async Sub cmd_Search_Click(sender As Object, e As EventArgs) Handles cmd_Search.Click
        ' Searching stops a second click from starting another search while this one awaits.
        If Item Is Nothing OrElse Searching Then Return
        Searching = True
        ' The path is taken before the await, so the search runs for the item that was open when
        ' it was clicked.
        Dim OldPath As String = Item.ItemPath
        Says.ForeColor = Color.DimGray
        Says.Text = "Looking in OneDrive..."
        Try
            Dim Res As Reference.Resolution = Await Reference.ResolveAsync(OldPath, True, True, Nothing)
            ' The page can be torn down during the await. Its controls must not be touched after
            ' that.
            If IsDisposed Then Return
            If Res.Found Then
                ' A found path does not count as an edit, so it leaves the page clean.
                Loading = True                          ' Filled in by the search, not typed
                Try
                    Target.Text = Res.Path
                    _IsDirty = False
                Finally
                    Loading = False
                End Try
            End If
            ' This runs whether or not anything was found, replacing "Looking in OneDrive...".
            Tell()
        Catch ex As Exception
            If Not IsDisposed Then
                Says.ForeColor = Color.Firebrick
                Says.Text = "Could not look in OneDrive: " & ex.Message
            End If
        Finally
            ' This also runs after the early return for a disposed page, so the button works
            ' again.
            Searching = False
        End Try
    End Sub

End Class
