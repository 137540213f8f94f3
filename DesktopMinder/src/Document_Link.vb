' Edits a .lnk shortcut's target, arguments and start-in folder through a two-column form of
' captioned text boxes, with a status label beneath it. BuiltDisplay must run first, because
' Furnish creates every control that the other methods read and write. LoadDocument fills the
' boxes while Loading is set, so the TextChanged handler does not mark the page dirty. Typing,
' dropping and Browse all end in Changed, which sets the dirty flag and refreshes the status
' through Tell. SaveDocument writes the trimmed fields back only when dirty, and the folder last
' chosen in Browse is kept in the registry under one fixed key.
Imports FenreVel
Imports System.Windows.Forms

<Opens(".lnk")>
Public Class Document_Link
    Inherits Document_Base

    ''' <summary>
    ''' Registry value name for the last folder picked in Browse; Kept reads it and Remember writes
    ''' it.
    ''' </summary>
    Private Const KeyFolder As String = "LinkBrowseFolder"

    ''' <summary>
    ''' Column 0 sizes to the captions and column 1 takes the rest; Row adds a caption and then a
    ''' field, so each pair fills one row.
    ''' </summary>
    Private Sheet As TableLayoutPanel
    ''' <summary>
    ''' Holds Target and the Browse button so that both share the single field cell of the first
    ''' row.
    ''' </summary>
    Private Beside As Panel
    Private WithEvents Target As TextBox
    Private WithEvents cmd_Browse As Button
    Private WithEvents Arguments As TextBox
    Private WithEvents StartIn As TextBox
    Private Says As Label

    ''' <summary>
    ''' True only while LoadDocument writes the boxes, so Changed ignores the TextChanged events
    ''' that causes.
    ''' </summary>
    Private Loading As Boolean = False
    Private _IsDirty As Boolean = False

    Private Sub Furnish()
        Sheet = New TableLayoutPanel
        Beside = New Panel
        Target = New TextBox
        cmd_Browse = New Button
        Arguments = New TextBox
        StartIn = New TextBox
        Says = New Label

        With Sheet
            .Dock = DockStyle.Top
            .AutoSize = True
            .AutoSizeMode = AutoSizeMode.GrowAndShrink
            .ColumnCount = 2
            .ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            .BackColor = Color.Transparent
        End With

        With Beside
            .Dock = DockStyle.Fill
            .Height = 26
            .Margin = New Padding(0, 0, 0, 6)
            .BackColor = Color.Transparent
        End With
        With Target
            .Dock = DockStyle.Fill
            .BorderStyle = BorderStyle.FixedSingle
            .Font = New Font("Segoe UI", 9.0F)
        End With
        With cmd_Browse
            .Dock = DockStyle.Right
            .Width = 84
            .Text = "Browse..."
            .FlatStyle = FlatStyle.System
        End With
        ' Target goes in before the button: docking lays out the later-added button on the right
        ' first, and Target fills what is left.
        Beside.Controls.Add(Target)
        Beside.Controls.Add(cmd_Browse)
        Row("Points at", Beside)

        Row("Arguments", Dressed(Arguments))
        Row("Starts in", Dressed(StartIn))

        With Says
            .Dock = DockStyle.Top
            .AutoSize = False
            .Height = 34
            .Padding = New Padding(0, 8, 0, 0)
            .Font = New Font("Segoe UI", 8.5F)
            .BackColor = Color.Transparent
        End With
    End Sub

    Protected Overrides Function BuiltDisplay() As Control
        Furnish()

        Dim Surface As DocumentSurface = New DocumentSurface() With {
            .Padding = New Padding(16, 14, 16, 14)
        }
        ' Says is added before Sheet, and both dock to the top; the later-added Sheet is docked
        ' first, so it sits above the status label.
        Surface.Controls.Add(Says)
        Surface.Controls.Add(Sheet)

        ' A drop is accepted, as a link, only when it carries at least one file; Pointed then
        ' takes just the first file.
        DropSite.Attach(Surface, New Thing_Taker("The shortcut's target", Function(Load) If(Load.Files().Count > 0, Landing.Yes(DragDropEffects.Link, ""), Landing.No("A shortcut points at a file or a folder")),
            Sub(Load)
                Pointed(Load.Files()(0))
            End Sub), Nothing, Nothing, Nothing, Nothing)

        Return Surface
    End Function

    Private Function Dressed(Box As TextBox) As TextBox
        With Box
            .Dock = DockStyle.Fill
            .BorderStyle = BorderStyle.FixedSingle
            .Font = New Font("Segoe UI", 9.0F)
            .Margin = New Padding(0, 0, 0, 6)
        End With
        Return Box
    End Function

    Private Sub Row(Caption As String, Field As Control)
        ' This local label shadows the Says field, so captions never touch the status label.
        Dim Says As Label = New Label() With {
            .Text = Caption,
            .AutoSize = True,
            .Margin = New Padding(0, 5, 10, 6),
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
            .BackColor = Color.Transparent
        }
        Sheet.Controls.Add(Says)
        Sheet.Controls.Add(Field)
    End Sub

    Protected Overrides Function LoadDocument(NewItem As FileItem) As Task(Of Boolean)
        ' A missing item or a shell item fails the load and leaves the boxes untouched.
        If NewItem Is Nothing OrElse NewItem.IsShellItem Then Return Task.FromResult(False)

        Loading = True
        Try
            Dim Read As Shortcuts.Link = Shortcuts.Details(NewItem.ItemPath)
            ' If Details returns Nothing, all three boxes are emptied and the load still succeeds.
            Target.Text = If(Read Is Nothing, "", Read.Target)
            Arguments.Text = If(Read Is Nothing, "", Read.Arguments)
            StartIn.Text = If(Read Is Nothing, "", Read.WorkingDirectory)

            ' Loading is not an edit, so the flag is cleared, and Tell shows the status of the
            ' loaded target.
            _IsDirty = False
            Tell()
            Return Task.FromResult(True)
        Catch Problem As Exception
            ' A read failure is reported and the load fails; Finally clears Loading on every path.
            SuperMessages.MsgBox("Could not read " & NewItem.Title & ":" & vbCrLf & vbCrLf & Problem.Message, "Shortcut", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return Task.FromResult(False)
        Finally
            Loading = False
        End Try
    End Function

    Public Overrides ReadOnly Property IsDirty() As Boolean
        Get
            Return _IsDirty
        End Get
    End Property

    Public Overrides Function SaveDocument() As Boolean
        If Item Is Nothing Then Return False
        ' With nothing changed there is nothing to write, and that counts as success.
        If Not _IsDirty Then Return True

        Dim Here As String = Item.ItemPath
        If String.IsNullOrEmpty(Here) Then Return False

        ' Only the written values are trimmed; the boxes keep whatever spaces were typed.
        Dim Wanted As Shortcuts.Link = New Shortcuts.Link() With {
            .Target = Target.Text.Trim,
            .Arguments = Arguments.Text.Trim,
            .WorkingDirectory = StartIn.Text.Trim
        }

        If Not Shortcuts.Write(Here, Wanted) Then
            SuperMessages.MsgBox("Could not write that into " & Item.Title & ".", "Shortcut", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        ' Cleared only after Write succeeds, so Tell drops the "Not written yet" note.
        _IsDirty = False
        Tell()
        Return True
    End Function

    ''' <summary>
    ''' Three outcomes: a blank target gives a red prompt; an existing file or folder gives green
    ''' text, with a note while unsaved; anything else, including Reach.Look throwing, gives red
    ''' because Ok stays False.
    ''' </summary>
    Private Sub Tell()
        Dim Here As String = Target.Text.Trim
        If Here = "" Then
            Says.ForeColor = Color.Firebrick
            Says.Text = "This shortcut points at nothing. Drop something on this page, or type a path, or Browse."
            Return
        End If
        Dim Ok As Boolean = False
        Try
            Dim Found As Reach.Found = Reach.Look(Here)
            Ok = (Found = Reach.Found.AFile OrElse Found = Reach.Found.AFolder)
        Catch
        End Try

        If Ok Then
            Says.ForeColor = Color.SeaGreen
            Says.Text = "Points at something that is there." & If(_IsDirty, "  Not written yet -- close the page or switch away to write it.", "")
        Else
            Says.ForeColor = Color.Firebrick
            Says.Text = "There is nothing at that path. It may be on a drive that is not mounted just now."
        End If
    End Sub

    ''' <summary>
    ''' Every edit to any of the three boxes marks the page dirty, unless LoadDocument is filling
    ''' them.
    ''' </summary>
    Private Sub Changed(sender As Object, e As EventArgs) Handles Target.TextChanged, Arguments.TextChanged, StartIn.TextChanged
        If Loading Then Return
        _IsDirty = True
        Tell()
    End Sub

    Private Sub cmd_Browse_Click(sender As Object, e As EventArgs) Handles cmd_Browse.Click
        Using Browser As OpenFileDialog = New OpenFileDialog()
            Browser.Title = "Link To"
            Browser.Filter = "All files (*.*)|*.*"
            Browser.CheckFileExists = True
            Browser.InitialDirectory = Starting()

            ' Owned by the hosting form; when Onscreen is Nothing, the ?. passes Nothing and the
            ' dialog has no owner.
            If Browser.ShowDialog(Onscreen?.FindForm()) <> DialogResult.OK Then Return

            Pointed(Browser.FileName)
            ' Remember stores the folder only if it still exists.
            Remember(IO.Path.GetDirectoryName(Browser.FileName))
        End Using
    End Sub

    ''' <summary>
    ''' Tries, in order, the remembered folder, the desktop folder of an enclosing Desktop_General,
    ''' and the shortcut's own folder; "" leaves the choice to the dialog.
    ''' </summary>
    Private Function Starting() As String
        Dim Remembered As String = Kept()
        If Remembered <> "" AndAlso SafelyThere(Remembered) Then Return Remembered

        Dim Desktop As Desktop_General = OnDesktop()
        If Desktop IsNot Nothing AndAlso SafelyThere(Desktop.DesktopFolderPath) Then Return Desktop.DesktopFolderPath

        Try
            If Item IsNot Nothing Then
                Dim Home As String = IO.Path.GetDirectoryName(Item.ItemPath)
                If SafelyThere(Home) Then Return Home
            End If
        Catch
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Blank or whitespace input, and any exception from the check, both count as absent.
    ''' </summary>
    Private Shared Function SafelyThere(Folder As String) As Boolean
        Try
            Return Not String.IsNullOrWhiteSpace(Folder) AndAlso Reach.FolderExists(Folder)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A missing value or a registry failure both give "", so Starting moves on to its next choice.
    ''' </summary>
    Private Shared Function Kept() As String
        Try
            Using Filer As SystemRegistry = New SystemRegistry("", Nothing)
                Return If(Filer.Value(KeyFolder), "")
            End Using
        Catch
            Return ""
        End Try
    End Function

    Private Shared Sub Remember(Folder As String)
        If Not SafelyThere(Folder) Then Return
        Try
            Using Filer As SystemRegistry = New SystemRegistry("", Nothing)
                Filer.Value(KeyFolder) = Folder
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Walks up the Parent chain from Onscreen and returns Nothing when no Desktop_General encloses
    ''' this page.
    ''' </summary>
    Private Function OnDesktop() As Desktop_General
        Dim Ancestor As Control = Onscreen
        Do Until Ancestor Is Nothing
            If TypeOf Ancestor Is Desktop_General Then Return DirectCast(Ancestor, Desktop_General)
            Ancestor = Ancestor.Parent
        Loop
        Return Nothing
    End Function

    ''' <summary>
    ''' Follows one level of shortcut: dropping a.lnk that points at C:\Tools\x.exe sets Target to
    ''' C:\Tools\x.exe, while a blank TargetOf keeps a.lnk itself.
    ''' </summary>
    Private Sub Pointed(Where As String)
        If String.IsNullOrWhiteSpace(Where) Then Return

        Try
            If Shortcuts.IsShortcut(Where) Then
                Dim Beyond As String = Shortcuts.TargetOf(Where)
                If Beyond <> "" Then Where = Beyond
            End If
        Catch
        End Try

        ' Setting the text fires Changed, which marks the page dirty and refreshes the status.
        Target.Text = Where

        Try
            ' Start-in is filled only when it is blank and the target is an existing file, so
            ' C:\Tools\x.exe gives C:\Tools; a folder target leaves it blank.
            If StartIn.Text.Trim = "" AndAlso Reach.FileExists(Where) Then StartIn.Text = IO.Path.GetDirectoryName(Where)
        Catch
        End Try
    End Sub

End Class
