Imports System.ComponentModel
Imports System.Threading
Imports FenreVel

Partial Public Class Document_Host
    Inherits Panel
    Implements IHelpTopic

#Region "Fields"

    Public Const BackGlyph As String = ChrW(&HE72B)
    Public Const BackDocumentGlyph As String = ChrW(&HE74A)
    Public Const AheadGlyph As String = ChrW(&HE72A)

    'Per-document toolbar control currently in Verbs, null when none.
    Private Tool As Control
    'The live Document_Base, null when the host is empty.
    Private Current As Document_Base
    'The document back trail, most recent last, document-level rather than page-level.
    'The forward trail, the documents backed off, most recent last, emptied when the user works away
    'How many documents host back through, a few documents.
    Private Const Remembered As Integer = 12
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Document As Document_Base
        Get
            Return Current
        End Get
    End Property
    'The folder's document files the current document lists in, null when off that frame
    Private Siblings As List(Of String)
    'The folder a listing was got for
    'Suppresses the ups rearm once a sibling step is under way.
    'The page heading each document was last seen with
    'True while the back command is erasing a page.
    'True while the forward command is erasing a page.
    'Like word processors, documents get notmally keep in Memory
    Private Const Kept As Integer = 4
    'The last document file a document host work with
    Private Const UpToPreviousName As String = "Up to the previous document"
    Private Const UpToPreviousTip As String = "Up to the previous document (not back through this one's pages)"
    Private Const UpToFolderName As String = "Up to the folder"
    Private Const UpToFolderTip As String = "Up to the folder"

    Public Event ItemActivated As ItemActivatedEventHandler
    Public Event LauncherWanted As LauncherWantedEventHandler
    Public Event SubjectChanged As SubjectChangedEventHandler

    Public ReadOnly Property HelpTopic As String Implements IHelpTopic.HelpTopic
        Get
            If Current IsNot Nothing Then
                ' The help topic follows the current mode of the live document. An empty host
                ' gives "".
                Return Current.HelpTopic(CurrentMode)
            End If
            Return ""
        End Get
    End Property

    'Asks a butterfly's owner which reading the document takes.
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Asking As Func(Of Document_Base, ButterflyAnswer)
    'Asks which ready butterfly passing occurs
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Choosing As Func(Of Document_Base, String)
    'The currently shown butterfly passing ready, or nothing.
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property ShowingButterfly As Document_Base
        Get
            If Current IsNot Nothing AndAlso Current.IsButterfly Then
                Return Current
            End If
            Return Nothing
        End Get
    End Property
    'How many butterflies host actually holds.
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property ButterflyCount As Integer
        Get
            Return Store.Count
        End Get
    End Property
    'Records a given file after it is moved or redirected.
    Friend Sub Remembering(Where As String)
        ' A null or empty path leaves the remembered file unchanged.
        If String.IsNullOrEmpty(Where) = False Then
            LastFile = Where
        End If
    End Sub
    'The file that the document host recall latest
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property RememberedFile As String
        Get
            Return LastFile
        End Get
    End Property
    'A file the main window trust jump to.
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Opener As Func(Of FileItem, Task(Of Boolean))
    'True is a document actually fall back turn back from present.
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property CanGoBack As Boolean
        Get
            If Current IsNot Nothing AndAlso Current.CanGoBack Then Return True
            ' Paging back inside the current document comes before stepping back through the
            ' trail.
            Return Trail.Count > 0
        End Get
    End Property
    'True is a past document stand back at bottom.
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property CanGoBackDocument As Boolean
        Get
            Return Trail.Count > 0
        End Get
    End Property
    'TRUE is going onward be possible. 
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property CanGoAhead As Boolean
        Get
            If Current IsNot Nothing AndAlso Current.CanGoAhead Then Return True
            If Onward.Count > 0 Then Return True
            Return NextItem() <> ""
        End Get
    End Property
    'The sibling document file after the current one
    Public Function NextItem() As String
        Try
            ' Butterflies and documents without a listing never have a next sibling.
            If Current Is Nothing OrElse Siblings Is Nothing _
                OrElse Current.IsButterfly Then Return ""
            Dim Where As String = Current.Whereabouts
            If Where = "" Then Return ""
            Dim Pos As Integer = Siblings.FindIndex(
                Function(Item As String) Item.Equals(Where, StringComparison.OrdinalIgnoreCase))
            If Pos < 0 Then Return ""
            ' Siblings that are no longer files, or that nothing can show, are skipped, so the
            ' step lands on the next usable file.
            For I As Integer = Pos + 1 To Siblings.Count - 1
                Dim Item As String = Siblings(I)
                If Reach.Look(Item) = Reach.Found.AFile AndAlso Showable(Item) Then Return Item
            Next
        Catch ex As Exception
        End Try
        Return ""
    End Function
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property IsListed As Boolean
        Get
            Try
                If Current Is Nothing OrElse Siblings Is Nothing OrElse ListedIn = "" _
                    OrElse Current.IsButterfly Then Return False
                Dim Where As String = Current.Whereabouts
                If Where = "" Then Return False
                Return Siblings.Any(Function(Item As String) Item.Equals(Where,
                    StringComparison.OrdinalIgnoreCase))
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
    'True is gointg up be possible
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property CanGoUp As Boolean
        Get
            ' A paged document goes up to the previous document. Any other document goes up to its
            ' folder, and only when it is listed.
            If Current IsNot Nothing AndAlso Current.HasPages Then
                Return CanGoBackDocument
            End If
            Return IsListed
        End Get
    End Property
    'The parked generation each host comes with.
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property ParkedCount As Integer
        Get
            Return Parked.Count
        End Get
    End Property
    'Tests whether a Where can be shown
    Private Function Showable(Where As String) As Boolean
        Try
            If String.IsNullOrEmpty(Where) Then Return False
            Dim View As Document_Base = Nothing
            ' A stored view counts only while it is not disposed.
            If Store.TryGetValue(Where, View) Then Return Not View.IsDisposed
            If ParkedAt(Where) IsNot Nothing Then Return True
            Dim Where_ As Reach.Found = Reach.Look(Where)
            ' Only existing files or folders go on to the owner lookup.
            If Where_ <> Reach.Found.AFile AndAlso Where_ <> Reach.Found.AFolder Then Return False
            Dim F As New FileItem(Where)
            Return Has(F) OrElse Document_Type_Registry.OwnerFor(F) IsNot Nothing
        Catch ex As Exception
            Return False
        End Try
    End Function
    'Gets the sibling document files about folder location relative to current
    Private Sub Listing(Item As FileItem)
        Try
            ' Moving back, forward or to a sibling must not rebuild the listing, so the folder
            ' list being walked stays as it was.
            If Retreating OrElse Advancing OrElse Stepping Then Return
            Dim Shown As IReadOnlyList(Of String) = Current?.ShownPaths()
            If Shown Is Nothing Then Return
            ' A sibling list is kept only for a real file path (not a shell item) that appears
            ' among the current document's shown paths. Otherwise it is cleared, and NextItem and
            ' IsListed report nothing.
            If Item IsNot Nothing AndAlso Item.IsShellItem = False AndAlso
                Shown.Any(Function(Where As String) Where.Equals(Item.FullName,
                StringComparison.OrdinalIgnoreCase)) Then
                ' ToList keeps a separate snapshot of the shown paths.
                Siblings = Shown.ToList
                ListedIn = Current.Whereabouts
            Else
                Siblings = Nothing
                ListedIn = ""
            End If
        Catch ex As Exception
            Siblings = Nothing
            ListedIn = ""
        End Try
    End Sub
    'Puts the current document at the tail of the trail
    Private Sub Leaving()
        Try
            If Current Is Nothing Then Return
            Dim Where As String = Current.Whereabouts
            If Where = "" Then Return
            ' Only consecutive duplicates are refused, compared without case. A path can still
            ' appear more than once further back.
            If Trail.Count > 0 AndAlso String.Equals(Trail(Trail.Count - 1), Where,
                StringComparison.OrdinalIgnoreCase) Then Return
            Trail.Add(Where)
            ' The heading is captured while Strip still shows the document being left.
            Noted(Where, Strip.Title)
            ' The trail holds at most Remembered (12) entries. The 13th add drops the oldest at
            ' index 0.
            If Trail.Count > Remembered Then Trail.RemoveAt(0)
            PruneStore()
        Catch ex As Exception
        End Try
    End Sub
    'The passing label for the Item for the current document location
    Friend Shared Function Named(FullPath As String) As String
        Try
            ' Drives use their drive title. Otherwise trailing separators are trimmed, so
            ' "C:\Docs\" gives "Docs". When no leaf remains, the trimmed path is returned.
            If Volumes.IsDrive(FullPath) Then Return FileItem.DriveTitle(FullPath)
            Dim Trimmed As String = FullPath.TrimEnd(
                System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar)
            Dim Leaf As String = System.IO.Path.GetFileName(Trimmed)
            Return If(Leaf = "", Trimmed, Leaf)
        Catch ex As Exception
            ' A null path yields "".
            Return If(FullPath, "")
        End Try
    End Function
    'Lets the toolbaar or Tooltip provide current location
    Private Sub Tipped(FullPath As String)
        Try
            Strip.Tip = If(FullPath, "")
        Catch ex As Exception
        End Try
    End Sub
    'The toolbar buttons enabled state
    Private Sub Refit()
        Try
            Dim Pages As Boolean = Current IsNot Nothing AndAlso Current.HasPages
            cmd_Back.Enabled = CanGoBack
            Dim Visible_ As Boolean = Pages OrElse IsListed
            cmd_BackDocument.Visible = Visible_
            Try
                ' Layout failures are caught here so the remaining enabled states are still
                ' applied.
                Tool?.BringToFront()
                Verbs.PerformLayout()
            Catch ex As Exception
            End Try
            If Current IsNot Nothing Then Current.HostShowsUp(Visible_)
            ' For a document without pages, the button also works when only the folder listing
            ' allows going up.
            cmd_BackDocument.Enabled = CanGoBackDocument OrElse (Pages = False AndAlso IsListed)
            cmd_Ahead.Enabled = CanGoAhead
            ' Paged or unlisted documents go up to the previous document. A listed document
            ' without pages goes up to its folder.
            Dim Tip As String = If(Pages OrElse IsListed = False, UpToPreviousTip, UpToFolderTip)
            ' The tooltip is set only when its text changes.
            If Tips.GetToolTip(cmd_BackDocument) <> Tip Then Tips.SetToolTip(cmd_BackDocument, Tip)
            cmd_BackDocument.AccessibleName = If(Pages OrElse IsListed = False, UpToPreviousName, UpToFolderName)
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Back/Ahead momentum"

    Private Pressing As Button
    Private Const Farthest As Integer = 24

    'Records the pressed arrow and starts the hold timer.
    Private Sub Arrow_MouseDown(_sender As Object, _e As MouseEventArgs) Handles cmd_Back.MouseDown,
        cmd_Ahead.MouseDown
        ' Each press starts from a clean state, so a hold left over from an earlier press cannot
        ' open a list.
        Unfolded = False
        Holding.Stop()
        If _e.Button = MouseButtons.Left Then
            Pressing = TryCast(_sender, Button)
            Holding.Start()
        End If
    End Sub
    'Break off hold timer 
    Private Sub Arrow_MouseUp(_sender As Object, _e As MouseEventArgs) Handles cmd_Back.MouseUp,
            cmd_Ahead.MouseUp
        Holding.Stop()
        Pressing = Nothing
        ' A right-button release opens the list straight away, with no hold needed.
        If _e.Button = MouseButtons.Right Then Unfold(TryCast(_sender, Button))
    End Sub
    'Handles hold timer Complete 
    Private Sub Holding_Tick(_sender As Object, _e As EventArgs) Handles Holding.Tick
        Holding.Stop()
        Dim b As Button = Pressing
        Pressing = Nothing
        ' The list opens only if the arrow is still enabled and the left button is still down when
        ' the timer fires. Releasing capture lets the menu that opens take the mouse.
        If b IsNot Nothing AndAlso b.Enabled AndAlso (Control.MouseButtons And
            MouseButtons.Left) = MouseButtons.Left Then
            Unfolded = True
            b.Capture = False
            Unfold(b)
        End If
    End Sub
    'The trail walked is turned into the wayPoints placed back
    Private Function Documented(Backward As Boolean) As List(Of Waypoint)
        Dim Spots As New List(Of Waypoint)
        Dim Trail_ As List(Of String) = If(Backward, Trail, Onward)
        ' The trails keep the most recent entry last, so walking them backwards lists the nearest
        ' place first.
        For I As Integer = Trail_.Count - 1 To 0 Step -1
            Dim Where As String = Trail_(I)
            Dim Go As Func(Of Task(Of Boolean))
            Dim At As Integer = I
            If Backward Then
                ' Where is declared inside the loop, so each lambda captures its own path rather
                ' than the last one.
                Go = Function() BackTo(At, Where)
            Else
                Go = Function() AheadTo(At, Where)
            End If
            Spots.Add(New Waypoint(Called(Where), Where, Where, Go))
        Next
        Return Spots
    End Function
    'The hyperlink place located at the end of the back link or Waypoint
    Private Function Entry(Place As Waypoint,
                           Faces As List(Of KeyValuePair(Of ToolStripMenuItem, String))) As ToolStripMenuItem
        ' Labels longer than 64 characters are cut to 61 plus "...". A 100-character heading shows
        ' as 64 characters.
        Dim Label As String = If(Place.Label.Length > 64, Place.Label.Substring(0, 61).TrimEnd() & "...",
                                 Place.Label)
        ' Ampersands are doubled so they show as text instead of marking a mnemonic.
        Dim E As New ToolStripMenuItem(Label.Replace("&", "&&")) With {
                .ToolTipText = Place.Where
            }
        AddHandler E.Click, Sub(Sender As Object, Args As EventArgs) Travel(Place)
        If Place.Face <> "" Then Faces.Add(New KeyValuePair(Of ToolStripMenuItem, String)(E, Place.Face))
        Return E
    End Function
    'Later place each way station or Waypoint at the back menu. 
    Private Shared Sub Dress(Menu As ContextMenuStrip,
                             Faces As List(Of KeyValuePair(Of ToolStripMenuItem, String)))
        If Faces.Count = 0 Then Return
        ' Icons are fetched on a background STA thread so the menu opens at once, and each image
        ' is handed back through BeginInvoke because the menu items belong to the UI thread.
        Dim Worker As New Thread(
            Sub()
                For Each Face As KeyValuePair(Of ToolStripMenuItem, String) In Faces
                    ' Each icon is copied to a fresh 16x16 bitmap. A null icon makes Copied return
                    ' Nothing, so that entry stays without a picture.
                    Dim Picture As Image = Copied(Faced(Face.Value))
                    If Picture IsNot Nothing Then
                        Menu.BeginInvoke(
                            CType(
                                Sub()
                                    Face.Key.Image = Picture
                                End Sub, MethodInvoker))
                    End If
                Next
            End Sub) With {
                .IsBackground = True, .Name = "Way pictures"
            }
        ' STA is set before Start, since the apartment cannot be changed once the thread runs.
        Worker.SetApartmentState(ApartmentState.STA)
        Worker.Start()
    End Sub
    'Get The picture From a way thats to get back later.
    Private Shared Function Faced(Face As String) As Image
        Try
            If Face.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse
                Face.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then Return FenreVel.Favicons.For_(Face)
            ' A file: URI is turned into a local path before its icon is read. http and https
            ' addresses get a favicon instead.
            If Face.StartsWith("file:", StringComparison.OrdinalIgnoreCase) Then Face = New Uri(Face).LocalPath
            Return FileItem.RealIcon(Face, 16)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    'Try To get the copy of a picture
    Private Shared Function Copied(Picture As Image) As Image
        ' A busy GDI+ image throws InvalidOperationException, so the copy is retried up to 3
        ' times, 25 ms apart. Any other failure gives Nothing at once.
        For Tried As Integer = 1 To 3
            Try
                Return New Bitmap(Picture, 16, 16)
            Catch ex As InvalidOperationException
                Threading.Thread.Sleep(25)
            Catch ex As Exception
                Return Nothing
            End Try
        Next
        Return Nothing
    End Function
    'Picks the meaning for each document to store later
    Private Sub Noted(Where As String, Heading As String)
        If String.IsNullOrEmpty(Where) OrElse String.IsNullOrWhiteSpace(Heading) Then Return
        Headings(Where) = Heading
        ' Past 48 headings, only those still named in either trail are kept. The count can stay
        ' above 48 when both trails reference them all.
        If Headings.Count > 48 Then
            For Each Key As String In Headings.Keys.ToList
                If Trail.Contains(Key, StringComparer.OrdinalIgnoreCase) = False AndAlso
                    Onward.Contains(Key, StringComparer.OrdinalIgnoreCase) = False Then Headings.Remove(Key)
            Next
        End If
    End Sub
    'Shows the document saved as shown earlier.
    Private Function Called(Where As String) As String
        Dim Heading As String = Nothing
        ' A null path is looked up as "", because a Dictionary throws on a null key.
        If Headings.TryGetValue(If(Where, ""), Heading) AndAlso
            Not String.IsNullOrWhiteSpace(Heading) Then Return Heading
        Return Named(
            Where)
    End Function

#End Region

#Region "Toolbar"

    'Puts The document tools at the document toolset
    Private Sub Wielded(View As Document_Base)
        ' Any previous toolbar is removed first, so Verbs holds at most one document toolbar.
        Unwielded()
        Try
            Dim Toolset As Control = View.Toolbar
            If Toolset Is Nothing Then Return
            Toolset.Dock = DockStyle.Fill
            Verbs.Controls.Add(Toolset)
            ' Docked controls are laid out from the back, so bringing the filled toolbar to the
            ' front lets it take the space the other docked controls leave.
            Toolset.BringToFront()
            Tool = Toolset
        Catch ex As Exception
        End Try
    End Sub
    'Removes the document tools' from the document toolset
    Private Sub Unwielded()
        Try
            ' Remove only detaches the toolbar. It is not disposed here and stays with its
            ' document.
            If Tool IsNot Nothing Then Verbs.Controls.Remove(Tool)
        Catch ex As Exception
        End Try
        Tool = Nothing
    End Sub

#End Region

End Class
