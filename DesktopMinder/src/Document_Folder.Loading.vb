' Builds a folder document's controls and loads a folder into them. BuiltDisplay calls Furnish to
' create the bar, menu, buttons, list and empty-folder label, then adds the bulk-rename pullout.
' NavigateTo checks the path and hands it to Listed, which records the folder left and entered,
' sets mail state, rereads settings, picks sort, layout and icon sizes, starts watching, fills the
' list and then updates the back trail and raises events. Opened_ starts the mail timer and posts
' a mail check or spam purge for mailbox folders. Overridable hooks let a subclass change
' flattening, settings location, empty text and menus, and flat reads report progress through
' Gathers until Relisting moves on.
Imports System.Threading
Imports FenreVel
Imports System.IO

Partial Public Class Document_Folder
    Inherits Document_Base



    ''' <summary>
    ''' Creates every child control afresh and wires it up, so it has to run before anything reads
    ''' Bar, List, Body, Emptiness or the buttons; BuiltDisplay calls it first. Icons and Big are
    ''' configured here but not created, so they must already exist.
    ''' </summary>
    Private Sub Furnish()
        Bar = New Windows.Forms.Panel
        cmd_Up = New Windows.Forms.Button
        cmd_Refresh = New Windows.Forms.Button
        Choices = New Windows.Forms.MenuStrip
        Body = New Windows.Forms.Panel
        List = New NoticingList

        ' The 16-pixel size is only a start: Listed resizes Icons to the smaller of ExtraLargeSide
        ' and SmallSide.
        With Icons
            .ImageSize = New Size(16, 16)
            .ColorDepth = ColorDepth.Depth32Bit
        End With

        With cmd_Up
            .Dock = DockStyle.Left
            .Width = 30
            .Name = "Up"
            .AccessibleName = "Up"
            .Text = UpGlyph
            .Font = New Font(SettingsShortcuts.GlyphFace(), 10.0F, FontStyle.Regular, GraphicsUnit.Point)
            .TextAlign = ContentAlignment.MiddleCenter
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderSize = 0
            .UseVisualStyleBackColor = True
        End With
        ' The shortcut text comes from the key map, so the tip shows whatever key GoUp is
        ' currently bound to.
        Tips.SetToolTip(cmd_Up, "Up (" & KeyMap.TextOf(EditorKind.Folder, KeyVerb.GoUp) & "; Shift+click opens a launcher too)")
        GlyphButtons.Keep(cmd_Up)

        With Bar
            .Dock = DockStyle.Top
            .Height = 26
            .BackColor = Color.White
        End With

        With Choices
            .Dock = DockStyle.Left
            .GripStyle = ToolStripGripStyle.Hidden
            .BackColor = Color.Transparent
            .Font = New Font("Segoe UI", 8.25F)
            .AutoSize = True
            .LayoutStyle = ToolStripLayoutStyle.HorizontalStackWithOverflow
        End With
        Choices.Items.Add(Filing())
        Choices.Items.Add(Layouts())
        Choices.Items.Add(Sorting())

        With cmd_Refresh
            .Dock = DockStyle.Left
            .Width = 30
            .Name = "Refresh"
            .AccessibleName = "Check Mail"
            .Text = ChrW(&HE72C)
            .Font = New Font(SettingsShortcuts.GlyphFace(), 10.0F, FontStyle.Regular, GraphicsUnit.Point)
            .TextAlign = ContentAlignment.MiddleCenter
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderSize = 0
            .UseVisualStyleBackColor = True
            ' Hidden at first; Listed shows it only when the folder lies under a mailbox root.
            .Visible = False
        End With
        Tips.SetToolTip(cmd_Refresh, "Check Mail")
        GlyphButtons.Keep(cmd_Refresh)

        cmd_Delete = DeleteButton.Docked(Tips, "Delete the selected items", AddressOf DeleteClicked)

        ' Starts hidden and disabled; Listed shows it only for Inbox, Sent and Deleted baskets.
        cmd_Spam = New SpamCan With {
            .Name = "Spam",
            .AccessibleName = "Mark the selected message as spam",
            .Dock = DockStyle.Left,
            .Enabled = False,
            .Visible = False}
        Tips.SetToolTip(cmd_Spam, "Mark the selected message as spam...")
        AddHandler cmd_Spam.Click, AddressOf SpamClicked

        ' Left-docked controls are laid out from the last one added, so cmd_Up ends up leftmost,
        ' followed by Refresh, Delete, Spam and then the menu.
        Bar.Controls.Add(Choices)
        Bar.Controls.Add(cmd_Spam)
        Bar.Controls.Add(cmd_Delete)
        Bar.Controls.Add(cmd_Refresh)
        Bar.Controls.Add(cmd_Up)
        ' Runs after the standard buttons are in place, so a subclass can add its own controls to
        ' the bar.
        BarFurnished(Bar)

        With List
            .Dock = DockStyle.Fill
            .View = View.Details
            .FullRowSelect = True
            .MultiSelect = True
            .BorderStyle = BorderStyle.None
            .BackColor = SystemColors.Window
            .SmallImageList = Icons
            .LargeImageList = Big
            .Columns.Add("Name", 260)
            ' Lets the user rename items in place.
            .LabelEdit = True
        End With
        NameBand = ListBand.Attach(List)

        With Body
            .Dock = DockStyle.Fill
            .Padding = New Padding(8, 4, 8, 8)
            .BackColor = Color.Transparent
        End With
        ' List fills and Emptiness, added later, docks to the top, so the empty-folder label sits
        ' above the list when it is visible.
        Body.Controls.Add(List)

        Emptiness = New Windows.Forms.LinkLabel With {
            .Text = "This folder is empty.",
            .Dock = DockStyle.Top,
            .AutoSize = False,
            .Height = 26,
            .Padding = New Padding(4, 0, 0, 0),
            .TextAlign = ContentAlignment.MiddleLeft,
            .BackColor = Color.Transparent,
            .ForeColor = SystemColors.WindowText,
            .LinkColor = SystemColors.HotTrack,
            .ActiveLinkColor = SystemColors.HotTrack,
            .LinkBehavior = LinkBehavior.HoverUnderline,
            .TabStop = False,
            .Visible = False}
        ' No part of the text is a link until Spoken sets an area for an offer.
        Emptiness.LinkArea = New LinkArea(0, 0)
        AddHandler Emptiness.LinkClicked, AddressOf Emptiness_LinkClicked
        Body.Controls.Add(Emptiness)

        ' DropOwner lets a subclass replace the object that receives pastes and drops.
        Site = DropSite.Attach(List, DropOwner(New Thing_Listed(AddressOf PasteInto)), AddressOf ThingUnder, AddressOf Light, AddressOf RefreshView, AddressOf Rearranged)
    End Sub

    ''' <summary>
    ''' Furnish must come first, because the page and the bulk-rename wiring both use controls it
    ''' creates. The pullout reads the chosen paths through PathsChosen and calls RefreshView after
    ''' renaming, and the document's SelectionChanged keeps it in step with the list.
    ''' </summary>
    Protected Overrides Function BuiltDisplay() As Windows.Forms.Control
        Furnish()
        ' Body starts opaque; the Translucent setter switches it between Transparent and Window
        ' later.
        Body.BackColor = SystemColors.Window

        Dim Page As New FolderSurface(Me)
        Page.Controls.Add(Body)

        BulkPanel = New BulkRenamePanel
        BulkOut = BulkRenamePanel.Pullout(BulkPanel)
        BulkPanel.Attach(AddressOf PathsChosen, AddressOf Renumbered_, AddressOf RefreshView)
        AddHandler BulkPanel.RulesEdited, AddressOf BulkRulesEdited
        AddHandler BulkOut.SelectionChanged, AddressOf BulkToggled
        AddHandler SelectionChanged, AddressOf BulkSelectionChanged
        Page.Controls.Add(BulkOut)

        Return Page
    End Function

    ''' <summary>
    ''' Turns translucency off first, which also resets the back colors, and then hands
    ''' SeeThroughOpacity to the list.
    ''' </summary>
    Protected Overrides Sub Displayed()
        Me.Translucent = False
        Me.Opacity = SeeThroughOpacity
    End Sub


    ''' <summary>
    ''' The list's flag is the source of truth. The setter repaints Onscreen and Body to match,
    ''' choosing Transparent or Window, so the three never disagree. Onscreen may be Nothing before
    ''' display, so it is checked.
    ''' </summary>
    Public Property Translucent As Boolean
        Get
            Return List.Translucent
        End Get
        Set(Value As Boolean)

            List.Translucent = Value

            If Onscreen IsNot Nothing Then
                Onscreen.BackColor = If(Value, Color.Transparent, SystemColors.Window)
            End If

            Body.BackColor = If(Value, Color.Transparent, SystemColors.Window)

        End Set
    End Property

    ''' <summary>
    ''' A pass-through to the list's own opacity; nothing is stored here.
    ''' </summary>
    Public Property Opacity As Integer
        Get
            Return List.Opacity
        End Get
        Set(Value As Integer)

            List.Opacity = Value
        End Set
    End Property

    ''' <summary>
    ''' Navigation runs synchronously, and its result is wrapped in a completed task. A Nothing item
    ''' yields False without navigating.
    ''' </summary>
    Protected Overrides Function LoadDocument(NewItem As FileItem) As Threading.Tasks.Task(Of Boolean)
        If NewItem Is Nothing Then
            Return Task.FromResult(False)

        Else
            Return Task.FromResult(NavigateTo(NewItem.FullName))
        End If
    End Function


    ''' <summary>
    ''' Returns False without side effects when the mapped path is blank or does not exist.
    ''' Otherwise it returns what Listed returns. Announce records history and raises Navigated,
    ''' Launch asks for a launcher, and Coming marks the move as a return so Returning is kept.
    ''' </summary>
    Public Function NavigateTo(FolderPath As String,
                               Optional Announce As Boolean = False,
                               Optional Launch As Boolean = False,
                               Optional Coming As Boolean = False) As Boolean
        ' OnItsInbox may replace the path, so the checks below test the replaced path, not the
        ' caller's.
        FolderPath = OnItsInbox(FolderPath)

        If String.IsNullOrWhiteSpace(FolderPath) OrElse Not Reach.FolderExists(FolderPath) Then
            Return False
        End If

        ' The remembered up-step is kept only when the destination is UpTo itself, compared by
        ' Keyed form and ignoring case; any other destination clears both fields.
        If UpChild <> "" AndAlso Not String.Equals(Keyed(FolderPath), Keyed(UpTo), StringComparison.OrdinalIgnoreCase) Then
            UpChild = ""
            UpTo = ""
        End If

        ' The Using block disposes Busy even when Listed returns early or throws.
        Using New Busy(False)
            Return Listed(FolderPath, Announce, Launch, Coming)
        End Using
    End Function

    ''' <summary>
    ''' Steps run in a fixed order: close edits, set the folder, fire hooks, mail state, settings,
    ''' sort, flags, watching, layout, contents and then history. Any exception inside the Try shows
    ''' a message and returns False, leaving CurrentFolder possibly already changed.
    ''' </summary>
    Private Function Listed(FolderPath As String,
                            Announce As Boolean,
                            Launch As Boolean,
                            Coming As Boolean) As Boolean

        ' Empty on the first load; every "folder changed" test below compares against this.
        Dim Was = If(Me.CurrentFolder Is Nothing, "", Me.CurrentFolder.FullName)

        ' Commits an open cell edit and saves column widths while they still belong to the old
        ' folder.
        If CellBox IsNot Nothing Then EndCell(True)
        KeepWidths()

        Try
            Me.CurrentFolder = New DirectoryInfo(FolderPath)

            ' Only a real change of folder, ignoring case, stores the old folder's state and runs
            ' the Departed and Entered hooks. Each hook is wrapped on its own so one that throws
            ' cannot stop the navigation or the other hook.
            If Was = "" OrElse Not String.Equals(Was, CurrentFolder.FullName, StringComparison.OrdinalIgnoreCase) Then

                If Was <> "" Then Stored(Was)  'the folder we are leaving
                ' Returning holds the new folder's key on a first load or when coming, retreating
                ' or advancing, and is empty for ordinary moves.
                Me.Returning = If(Was = "" OrElse Coming OrElse Retreating OrElse Advancing,
                                    Keyed(CurrentFolder.FullName), "")

                Try
                    If Was <> "" Then Departed(Was)
                Catch Ex As Exception
                End Try

                Try
                    Entered(CurrentFolder.FullName)
                Catch Ex As Exception
                End Try
            End If

            ' An empty root means the folder is not under a mailbox. This one value drives the
            ' refresh button, the spam button, Prepare and Opened_.
            _MailRoot = Mailboxes.RootOf(FolderPath)
            BulkFit()
            If cmd_Refresh IsNot Nothing Then cmd_Refresh.Visible = _MailRoot <> ""
            MailShown()
            If cmd_Spam IsNot Nothing Then
                Dim Basket = If(_MailRoot = "", CType(Nothing, MailBasket?), Mailboxes.BasketOf(FolderPath))
                ' With no mail root, Basket stays Nothing, so HasValue is false and the spam
                ' button hides.
                _SpamShown = Basket.HasValue AndAlso (Basket.Value = MailBasket.Inbox OrElse Basket.Value = MailBasket.Sent OrElse Basket.Value = MailBasket.Deleted)
                cmd_Spam.Visible = _SpamShown
            End If
            If _MailRoot <> "" Then Mailboxes.Prepare(_MailRoot)
            Opened_(Was)

            ' Awaited survives a reload of the same folder and is cleared only on a move.
            If Not String.Equals(Was, CurrentFolder.FullName, StringComparison.OrdinalIgnoreCase) Then Awaited = ""

            ' A drive root has no Parent, so Up is disabled there.
            cmd_Up.Enabled = CurrentFolder.Parent IsNot Nothing

            'Read the settings again when the folder they belong to has changed
            If Settings Is Nothing OrElse Not String.Equals(Unwritten, SettingsFolder(), StringComparison.OrdinalIgnoreCase) OrElse Not _
               String.Equals(IO.Path.GetFullPath(Settings.FolderPath).TrimEnd(IO.Path.DirectorySeparatorChar),
                        IO.Path.GetFullPath(SettingsFolder()).TrimEnd(IO.Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase) Then
                ' Settings are rebuilt when there are none yet, when Unwritten names another
                ' folder, or when the loaded settings' full path differs from the current settings
                ' folder. The last test ignores case and trailing separators, so "C:\A\" and
                ' "c:\a" count as the same folder and nothing reloads.
                Settings = New Folder_Settings(SettingsHome(FolderPath))
            End If

            Details = ShellDetails.For_(FolderPath)

            'A mailbox hands over its own sort, below the saved sort and the look.
            'A folder off course goes back to names when its last sort came off the mail.
            Dim MailKey As String = ""
            Dim MailAsc As Boolean = True
            Dim Wears As FolderLook = Looks(FolderPath)
            ' Example: with no saved sort and no look, a mailbox supplies its key and sets
            ' _SortWasMail. The next folder, which offers none of these, falls to the last branch
            ' and gets Name ascending. When no branch applies and the flag is clear, the previous
            ' folder's sort simply carries over.
            If Settings.SortBy <> "" Then
                Me.SortKey = Settings.SortBy
                Me.SortAscending = Settings.SortAscending
                _SortWasMail = False
            ElseIf Wears IsNot Nothing AndAlso Wears.SortKey <> "" Then
                ' A sort taken from the look also sets _SortWasMail, so leaving that folder resets
                ' the sort in the same way as leaving a mailbox.
                Me.SortKey = Wears.SortKey
                Me.SortAscending = Wears.SortAscending
                _SortWasMail = True
            ElseIf Mailboxes.SortFor(FolderPath, MailKey, MailAsc) Then
                Me.SortKey = MailKey
                Me.SortAscending = MailAsc
                _SortWasMail = True  'a mailbox sort: the next folder over may lose it
            ElseIf _SortWasMail Then
                Me.SortKey = "Name"  'back to names: the folder off course gets the
                Me.SortAscending = True  'same sort the others fell back to
                _SortWasMail = False
            End If
            ' Applied after the sort key, so the saved order is arranged under the sort just
            ' chosen.
            Arrange(Settings.Order)

            _ShowHidden = Settings.ShowHidden
            _Flat = Settings.Flattened
            _Watched = ModeOf(Settings.WatchedMode)
            Dim Exts As Boolean? = Settings.ShowExtensions
            ' The saved value wins. Without one, ExtensionsFor takes the look's setting and then
            ' the global preference.
            _ShowExtensions = If(Exts.HasValue, Exts.Value, ExtensionsFor(Wears))
            Unforgotten()

            ' Flat view needs all three: the saved flag, the subclass allowing it, and FlatTree
            ' giving no reason to refuse (an empty string).
            _FlatOn = _Flat AndAlso Flattens() AndAlso
             FlatTree.WhyNotFlattened(FolderPath) = ""

            If Ears IsNot Nothing Then
                ' The filter applies only to flat views; otherwise every change counts. Stale is
                ' cleared because a fresh listing follows.
                Ears.Matters = If(_FlatOn, FlatMatter(CurrentFolder.FullName), Nothing)
                Ears.Watch(FolderPath, WatchesDeep())
                Ears.Stale = False
            End If
            'The list shows item tips only for a flattened read.
            If List.ShowItemToolTips <> _FlatOn Then List.ShowItemToolTips = _FlatOn

            ' Hearing makes the subscriptions and the entry in the shared Listing happen once per
            ' document, however often it navigates. Listing is locked because it is shared.
            If Not Hearing Then
                AddHandler Preferences.Changed, AddressOf PreferencesChanged
                AddHandler AppTheme.Changed, AddressOf ThemeChanged
                AddHandler DocumentFaces.Changed, AddressOf FacesChanged
                AddHandler DocumentFaces.PathRefreshed, AddressOf FaceOfPathChanged
                AddHandler MailChecks.Changed, AddressOf MailChanged
                Hearing = True
                SyncLock Listing
                    Listing.Add(Me)
                End SyncLock
            End If

            ' Layout precedence is saved, then look, then mailbox, and Opening may still adjust
            ' it. A name that fails to parse, or a view that Offered rejects, falls back to
            ' Details.
            Dim Lays As String = Settings.LaidOut
            If Lays = "" AndAlso Wears IsNot Nothing Then Lays = Wears.Layout
            If Lays = "" Then Lays = Mailboxes.LayoutFor(FolderPath)
            Lays = Opening(Lays)
            Dim Shape As View = View.Details
            If Not [Enum].TryParse(Lays, Shape) OrElse Not Offered(Shape) Then Shape = View.Details
            List.View = Shape
            ' Reading gets the layout string as chosen, not the parsed view, so it also sees names
            ' that fell back to Details.
            Reading(Lays)

            Big.ImageSize = New Size(BigSide, BigSide)
            ' Example: with ExtraLargeSide 48 and SmallSide 16 the side is 16. Zero or less leaves
            ' the size alone, and the size changes only when it differs, because changing an
            ' ImageList's size clears its images.
            Dim Side = Math.Min(ExtraLargeSide, SmallSide)
            If Side > 0 AndAlso Icons.ImageSize.Width <> Side Then Icons.ImageSize = New Size(Side, Side)

            ' Remote folders, filtered watching and flat views empty the list and go through
            ' Reread. Otherwise Relisting is bumped, so any flat read still running sees itself
            ' superseded through CausedBy, and the rows are gathered and shown at once.
            If Volumes.IsRemote(FolderPath) OrElse _Watched <> WatchedShows.All OrElse _FlatOn Then
                List.BeginUpdate()
                List.Items.Clear()
                List.EndUpdate()
                Emptiness.Visible = False
                Reread(True)
            Else
                Relisting += 1
                Waiting_(False)
                Shown_(Gathered(CurrentFolder))
            End If

            ' History grows only on announced forward moves that changed folder, and holds at most
            ' 24 entries, dropping the oldest first.
            If Announce AndAlso Not Retreating AndAlso Was <> "" AndAlso Not String.Equals(Was, CurrentFolder.FullName, StringComparison.OrdinalIgnoreCase) Then
                Trail.Add(Was)
                If Trail.Count > 24 Then Trail.RemoveAt(0)
            End If

            ' A fresh announced move, not back or forward, discards the forward list.
            If Announce AndAlso Not Retreating AndAlso Not Advancing Then Onward.Clear()
            RaiseBackChanged()
            If Announce Then RaiseNavigated(CurrentFolder.FullName)
            If Launch Then RaiseLauncherWanted(CurrentFolder.FullName)

            ' FacetsChanged fires only when the key differs from the last one raised; Retab
            ' applies the same test.
            Dim Faced = TabsKey()
            If Faced <> _FacetsWere Then
                _FacetsWere = Faced
                RaiseFacetsChanged()
            End If
            Return True

        Catch ex As Exception
            ' Closes the BeginUpdate that the clearing branch may have left open when something
            ' failed after it.
            List.EndUpdate()
            SuperMessages.MsgBox("Could not read that folder:" & vbCrLf & vbCrLf & ex.Message, "Folder", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Outside a mailbox the timer stops. Inside one it runs, and a change of folder posts one job:
    ''' a mail check at the mailbox root, or a spam purge anywhere else under it. BeginInvoke defers
    ''' the job until Listed has finished, and only when the window handle exists.
    ''' </summary>
    Private Sub Opened_(ByVal Was As String)

        If _MailRoot = "" Then
            MailHour.Stop()
            Exit Sub
        End If

        If Not MailHour.Enabled Then MailHour.Start()

        ' Trimmed so that "D:\Mail\" matches a root of "D:\Mail".
        Dim Here = Me.CurrentFolder.FullName.TrimEnd(IO.Path.DirectorySeparatorChar)

        If Not String.Equals(Was, Me.CurrentFolder.FullName, StringComparison.OrdinalIgnoreCase) Then

            Dim OnHome = String.Equals(Here, _MailRoot, StringComparison.OrdinalIgnoreCase)

            Dim R = _MailRoot

            Try
                If Me.Onscreen IsNot Nothing AndAlso Me.Onscreen.IsHandleCreated Then
                    If OnHome Then
                        Me.Onscreen.BeginInvoke(New Action(Sub() CheckMail_(R)))
                    Else
                        Me.Onscreen.BeginInvoke(New Action(Sub() PurgeSpam_(R)))
                    End If

                End If
            Catch ex As Exception
            End Try

        End If

    End Sub

    ''' <summary>
    ''' The posted call can run after the user has moved on, so it first checks that the same root
    ''' is still shown. Failures are swallowed.
    ''' </summary>
    Private Sub PurgeSpam_(Root As String)
        Try
            If IsDisposed OrElse _MailRoot = "" OrElse Not String.Equals(Root, _MailRoot, StringComparison.OrdinalIgnoreCase) Then Exit Sub
            MailChecks.PurgeSpam(Root, AddressOf RefreshView)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Checks mail only while the window is shown and still under a mailbox.
    ''' </summary>
    Private Sub MailHour_Tick(sender As Object, e As EventArgs) Handles MailHour.Tick
        If _MailRoot = "" OrElse Onscreen Is Nothing OrElse Not Onscreen.Visible Then Exit Sub
        CheckMail_(_MailRoot)
    End Sub


    ''' <summary>
    ''' Uses the same guard as PurgeSpam_, because CheckMail_ is also reached through a deferred
    ''' BeginInvoke.
    ''' </summary>
    Private Sub CheckMail_(Root As String)
        Try
            If IsDisposed OrElse _MailRoot = "" OrElse Not String.Equals(Root, _MailRoot, StringComparison.OrdinalIgnoreCase) Then Exit Sub
            MailChecks.CheckAutomatically(Root, Onscreen, AddressOf RefreshView)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing unless flat mode is on and Folder is the shown folder. The read's number and
    ''' context are captured up front, and LeftBehind is set in Finally, so callbacks that arrive
    ''' after Gather returns are ignored. _FlatTruncated is set only when Gather reports truncation
    ''' and the rows actually reached MostRows.
    ''' </summary>
    Protected Overridable Function Flattened(Folder As DirectoryInfo,
                                             ShowHidden As Boolean) As IEnumerable(Of FileSystemInfo)

        Dim Shown = Me.CurrentFolder   'the folder this window is showing
        If Not _FlatOn OrElse Folder Is Nothing OrElse Shown Is Nothing OrElse Not String.Equals(Folder.FullName,
                               Shown.FullName, StringComparison.OrdinalIgnoreCase) Then Return Nothing

        'Snapshot this read's identity and context for the callbacks.
        Dim Read = ReadingFor
        Dim ctx = FlatContext
        ' Falls back to the full path when the folder has no name of its own.
        Dim Named = If(Folder.Name <> "", Folder.Name, Folder.FullName)
        Dim LeftBehind = False

        Dim Haul As FlatTree.Gathering
        Try
            Haul = FlatTree.Gather(Folder, ShowHidden, FlatTree.MostRows,
                        Function() CausedBy(Read, LeftBehind, ctx),
                        Sub(Done, Place) Gathers(Done, Place, Read, LeftBehind, Named, ctx))
        Finally
            LeftBehind = True
        End Try

        _FlatTruncated = Haul.Truncated AndAlso Haul.Entries.Count >= FlatTree.MostRows
        Return Haul.Entries
    End Function

    Protected Overridable Function Flattens() As Boolean
        Return True
    End Function

    Protected Overridable Function Unlisted(Entry As FileSystemInfo) As Boolean
        Return Websites.IsUnlisted(Entry)
    End Function

    Protected Overridable Function Looks(Folder As String) As FolderLook
        Return Nothing
    End Function

    Protected Overridable Function SettingsHome(Folder As String) As String
        Return Folder
    End Function

    ''' <summary>
    ''' By default the watch goes into subfolders only in flat mode, where their changes can alter
    ''' the listing.
    ''' </summary>
    Protected Overridable Function WatchesDeep() As Boolean
        Return _FlatOn
    End Function

    Protected Overridable Function SmallSide() As Integer
        Return 16
    End Function

    ''' <summary>
    ''' Empty for folders outside a mailbox, and otherwise the mailbox joined to the current facet
    ''' with "|". Listed and Retab compare it with _FacetsWere.
    ''' </summary>
    Protected Overridable Function TabsKey() As String
        If MailboxHere() <> "" Then Return MailboxHere() & "|" & FacetNow
        Return ""
    End Function

    Protected Overridable Function UpTarget(Here As DirectoryInfo) As DirectoryInfo
        Return UpFrom(Here)
    End Function

    ''' <summary>
    ''' By default plain file rows are used only outside flat mode.
    ''' </summary>
    Protected Overridable Function PlainFiles() As Boolean
        Return Not _FlatOn
    End Function

    Protected Overridable Function NewItems(Where As String) As List(Of Windows.Forms.ToolStripItem)
        Return Nothing
    End Function

    Protected Overridable Function PlaceItems(Where As String) As List(Of Windows.Forms.ToolStripItem)
        Return Nothing
    End Function

    Protected Overridable Sub AfterListing()
    End Sub

    Protected Overridable Sub BarFurnished(Bar As Windows.Forms.Panel)
    End Sub

    Protected Overridable Function DropOwner(Ordinary As Thing_Base) As Thing_Base
        Return Ordinary
    End Function

    Protected Overridable Function EmptyText() As String
        Return "This folder is empty."
    End Function

    Protected Overridable Function EmptyOffer() As String
        Return ""
    End Function

    Protected Overridable Sub EmptyOffered()
    End Sub

    Protected Overridable Sub Entered(Folder As String)
    End Sub

    Protected Overridable Sub Departed(Folder As String)
    End Sub

    ''' <summary>
    ''' One gives "item"; zero, two or more give "items".
    ''' </summary>
    Protected Overridable Function ItemWord(Count As Integer) As String
        Return If(Count = 1, "item", "items")
    End Function

    Protected Overridable Function DocumentItems(Where As String) As List(Of Windows.Forms.ToolStripItem)
        Return Nothing
    End Function

    ''' <summary>
    ''' Example: the default text "This folder is empty." has 21 characters, so an offer of "Create
    ''' one" makes the text 32 characters long, with a link starting at 22 and 10 characters long.
    ''' If a hook throws, the text stays and no link is shown. The link area is reset before the
    ''' text changes, so the old area never applies to the new text.
    ''' </summary>
    Private Sub Spoken(Empty As Boolean)
        If Empty Then
            Dim Words = "This folder is empty."
            Dim Offers = ""
            Try
                Dim T = EmptyText()
                If Not String.IsNullOrEmpty(T) Then Words = T
                Offers = If(EmptyOffer(), "")
            Catch Ex As Exception
                Offers = ""
            End Try
            Emptiness.LinkArea = New LinkArea(0, 0)
            Emptiness.Text = If(Offers = "", Words, Words & " " & Offers)
            If Offers <> "" Then Emptiness.LinkArea = New LinkArea(Words.Length + 1, Offers.Length)
        End If

        Emptiness.Visible = Empty
    End Sub

    ''' <summary>
    ''' A hook that throws must not escape into the click handler.
    ''' </summary>
    Private Sub Emptiness_LinkClicked(sender As Object, e As Windows.Forms.LinkLabelLinkClickedEventArgs)
        Try
            EmptyOffered()
        Catch Ex As Exception
        End Try
    End Sub

    Protected ReadOnly Property FolderShown As IO.DirectoryInfo
        Get
            Return CurrentFolder
        End Get
    End Property

    Protected Function PathsChosen() As List(Of String)
        Return ChosenPaths()
    End Function

    ''' <summary>
    ''' Empty when no folder is shown, which Listed's settings test treats as a change of folder.
    ''' </summary>
    Private Function SettingsFolder() As String
        If CurrentFolder Is Nothing Then Return ""
        Return SettingsHome(CurrentFolder.FullName)
    End Function

    Private Function ExtensionsUnsaid() As Boolean   'this folder has not said, so follow
        Return ExtensionsFor(If(CurrentFolder Is Nothing, Nothing, Looks(CurrentFolder.FullName)))
    End Function

    ''' <summary>
    ''' A look's explicit choice beats the global preference; with no look or no choice, the
    ''' preference decides.
    ''' </summary>
    Private Shared Function ExtensionsFor(Wears As FolderLook) As Boolean
        Return If(Wears IsNot Nothing AndAlso Wears.Extensions.HasValue, Wears.Extensions.Value, Preferences.ShowExtensions)
    End Function

    ''' <summary>
    ''' Raises FacetsChanged only when the key has really changed. Failures are swallowed.
    ''' </summary>
    Private Sub Retab()
        Try
            Dim Faced = TabsKey()
            If Faced = _FacetsWere Then Exit Sub
            _FacetsWere = Faced
            RaiseFacetsChanged()
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Whether a flat read has been given up: the read itself returned, or a newer listing began.
    ''' </summary>
    Private Function CausedBy(Read As Integer, LeftBehind As Boolean, Ctx As Threading.SynchronizationContext) As Boolean
        ' Example: a read that captured Relisting 5 is dropped once a direct listing raises it to
        ' 6, even before Gather returns.
        Return LeftBehind OrElse Read <> Relisting
    End Function

    ''' <summary>
    ''' Says on the status line how far a flat read has got, on the window's thread, while the read
    ''' is still wanted. Calmed or FlatQuieted clear it again.
    ''' </summary>
    Private Sub Gathers(Done As Integer, Place As String, Read As Integer, LeftBehind As Boolean, Named As String, Ctx As Threading.SynchronizationContext)
        ' The check runs twice, before posting and again on the window's thread, because Relisting
        ' can move on between the two. N0 adds group separators from the current culture, for
        ' example 12,345.
        If Ctx Is Nothing OrElse CausedBy(Read, LeftBehind, Ctx) Then Return
        Dim Words As String = "Reading " & Named & ": " & Done.ToString("N0") & " items" & If(String.IsNullOrEmpty(Place), "", ", in " & Place)
        Ctx.Post(Sub(State)
                     If Read <> Relisting Then Return
                     _FlatSpoke = True
                     MailChecks.Working(Words)
                 End Sub, Nothing)
    End Sub

    ''' <summary>
    ''' What a flat view's ears care for: a change that a folder kept whole (not flattened) keeps
    ''' to itself is not the listing's.
    ''' </summary>
    Private Shared Function FlatMatter(Root As String) As Func(Of String, Boolean)
        ' The closure keeps Root, so the filter stays tied to the folder it was made for, even
        ' after navigation.
        Return Function(Changed) Not FlatTree.Ignorable(Root, Changed)
    End Function

    ''' <summary>
    ''' The face of something changed: its row here, if it has one, reads its face again.
    ''' </summary>
    Private Sub FaceOfPathChanged(FullPath As String)
        ' Only paths that have a row in Lines are handled. The path is dropped from Asked and
        ' Ahead, and restarting Sweep delays its tick, so changes close together share one sweep.
        Ashore(Sub()
                   If List Is Nothing OrElse List.IsDisposed OrElse String.IsNullOrEmpty(FullPath) OrElse Not Lines.ContainsKey(FullPath) Then Return
                   Asked.Remove(FullPath)
                   Ahead.Remove(FullPath)
                   Sweep.Stop()
                   Sweep.Start()
               End Sub)
    End Sub

End Class
