' Shows and edits the colour scheme and colour roles of one site colours file, and keeps that file
' in step with the disk. Open reads the raw bytes as Baseline, records the write time and length
' as a stamp, and loads the model. Every edit goes through Edit, which first re-reads the file if
' the disk changed while no edit was pending, then applies the change and refreshes the views.
' Edit then either saves at once or marks the edit Pending and restarts the Settle timer, so that
' a later Flush saves it. A successful save, a re-read of a change made elsewhere and a Revert
' each raise FileKept and announce the file through ColorsNews. The Watch timer and each time the
' panel is shown call Resync, which only acts when nothing is pending.
Imports FenreVel

Friend NotInheritable Class ColorPanel

    'The one place the colour scheme of the site is shown and worked on: the
    'chooser of the scheme's kind, hue, angle, saturation and lightness at the
    'top, the palette, the list of the roles, the controls that work on the
    'whole scheme and the preview of how it looks. An edit is saved at once or
    'after a short pause, a file another program saved underneath is read
    'again rather than spoken for, and Revert puts the file back exactly as it
    'was when this panel opened it.

    Private ReadOnly Heading As Font

    ''' <summary>
    ''' Empty when no file is open; Open turns a Nothing path into an empty one, and FileInfo throws
    ''' on an empty path, which RecordStamp and DiskChanged catch.
    ''' </summary>
    Private _file As String = ""
    ''' <summary>
    ''' Nothing while no readable file is open; most members return early or do nothing in that
    ''' state.
    ''' </summary>
    Private Colors As SiteColors
    ''' <summary>
    ''' The scheme shown until a file supplies one; Open falls back to the same Triadic 210 default
    ''' when the file has none.
    ''' </summary>
    Private _scheme As New ColorScheme(SchemeKind.Triadic, 210)
    ''' <summary>
    ''' The file's bytes as read by Open or by a re-read of a change made elsewhere; Revert writes
    ''' them back, and UpdateRevert compares the disk against them.
    ''' </summary>
    Private Baseline As Byte() = Nothing
    ''' <summary>
    ''' Together with StampLength, this is the write time in UTC and the length as of this panel's
    ''' last read or save, which DiskChanged compares against.
    ''' </summary>
    Private StampTime As Date
    Private StampLength As Long
    ''' <summary>
    ''' True when the model holds an edit not yet written; while it is set, Edit and Resync skip the
    ''' disk check, so a re-read cannot throw the unsaved edit away.
    ''' </summary>
    Private Pending As Boolean = False
    ''' <summary>
    ''' Set only for the span of RefreshAll, while the model is being pushed into the views.
    ''' </summary>
    Private Reflecting As Boolean = False
    ''' <summary>
    ''' Name of the chosen role, or empty for none.
    ''' </summary>
    Private _selected As String = ""

    'Everything the panel keeps for the site - the palette at the top, and
    'the controls and the roles at the bottom - in one stack, narrowing with
    'the panel, so that the panel keeps one scroll.

    Public Sub New()
        AutoScaleMode = AutoScaleMode.None
        BackColor = SystemColors.Control
        AutoScroll = True
        Padding = New Padding(8, 4, 8, 6)
        ' A bold copy of the panel's font, shared by the Palette label and the roles heading.
        Heading = New Font(Me.Font, FontStyle.Bold)

        BuildTop()
        BuildBottom()
        RolesBox.Controls.Add(RoleList)
        RolesBox.Controls.Add(RolesHeading)
        RolesHeading.Font = Heading
        Me.Controls.Add(RolesBox)
        Me.Controls.Add(BottomStack)
        Me.Controls.Add(TopStack)

        ' The palette asks back through PaletteColor, so a swatch shows the file's own shade role
        ' where there is one and the computed shade where there is not.
        Palette.ColorOf = AddressOf PaletteColor
        Palette.IsOwn = Function(Slot As SchemeSlot) _scheme.IsOwn(Slot)

        ' The preview looks up each role by name, and gets Nothing for an unknown or unresolved
        ' role.
        Preview.Lookup = AddressOf RoleColor

        Chooser.PictureHint.Text = "or drop a picture here"
        Chooser.Tips.SetToolTip(Chooser.PictureButton, "Make the scheme from the colors a picture is mostly made of. A picture can also be dropped on this panel.")
        Tips.SetToolTip(MapButton, "Give the site's standard colors their shades, and move any text that would be hard to read to a shade that is not.")
        Tips.SetToolTip(RevertButton, "Put the colors file back exactly as it was when this panel was opened.")

        AddHandler ColorsNews.Changed, AddressOf ColorsChangedByAnother
        ' The chooser decides through its Immediate argument whether a scheme change is saved now
        ' or deferred; Settled flushes whatever is deferred.
        AddHandler Chooser.Wanted, AddressOf ApplyScheme
        AddHandler Chooser.Settled, Sub() Flush()
        AddHandler Chooser.Said, AddressOf Say
        AddHandler Palette.SwatchClicked, AddressOf FollowSelected
        AddHandler RoleList.RoleChosen, Sub(Chosen As ColorRole) SelectRole(Chosen.Name)
        AddHandler RoleList.RoleMenuWanted, AddressOf RoleMenu
        AddHandler MapButton.Click, Sub() MapAutomatically()
        AddHandler RevertButton.Click, Sub() Revert()
        AddHandler Settle.Tick, Sub() Flush()
        AddHandler Watch.Tick, AddressOf Watch_Tick

        ' Either stack changing height changes the scroll height that Remeasure sets.
        AddHandler TopStack.SizeChanged, Sub() Remeasure()
        AddHandler BottomStack.SizeChanged, Sub() Remeasure()

        ' Accepting walks only the controls present at this moment, so it has to run after every
        ' control above has been added.
        Accepting(Me)
        ' Stays disabled until UpdateRevert finds a pending edit or a file that differs from
        ' Baseline.
        RevertButton.Enabled = False
    End Sub

    Private Sub BuildTop()
        Place(TopStack, Chooser)
        Place(TopStack, New Label With {.Text = "Palette", .AutoSize = True, .Font = Heading, .Padding = New Padding(0, 4, 0, 2)})
        Place(TopStack, Palette)
    End Sub

    Private Sub BuildBottom()
        Dim Buttons As New FlowLayoutPanel With {.AutoSize = True, .Dock = DockStyle.Fill, .WrapContents = True, .Margin = New Padding(0, 4, 0, 0)}
        Buttons.Controls.Add(MapButton)
        Buttons.Controls.Add(RevertButton)
        Place(BottomStack, Buttons)
        Place(BottomStack, StatusLine)
        Place(BottomStack, Preview)
    End Sub

    ''' <summary>
    ''' Each call appends an AutoSize row and puts the item in column 0 of it; with RowCount
    ''' starting at 0, the third call puts its item in row 2. Undocked items are anchored left and
    ''' right, so they stretch to the column's width.
    ''' </summary>
    Private Shared Sub Place(Into As TableLayoutPanel, Item As Control)
        Into.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Into.RowCount += 1
        Into.Controls.Add(Item, 0, Into.RowCount - 1)
        If Item.Dock = DockStyle.None Then Item.Anchor = AnchorStyles.Left Or AnchorStyles.Right
    End Sub

    Public ReadOnly Property FilePath As String
        Get
            Return _file
        End Get
    End Property

    Public ReadOnly Property Model As SiteColors
        Get
            Return Colors
        End Get
    End Property

    Public ReadOnly Property Scheme As ColorScheme
        Get
            ' A clone, so a caller cannot change the panel's scheme without going through Edit.
            Return _scheme.Clone
        End Get
    End Property

    Public ReadOnly Property Status As String
        Get
            Return StatusLine.Text
        End Get
    End Property

    Public ReadOnly Property SelectedRole As String
        Get
            Return _selected
        End Get
    End Property

    Public ReadOnly Property DominantColors As IReadOnlyList(Of Color)
        Get
            Return Chooser.DominantColors
        End Get
    End Property

    Public Function Open(ColorsFile As String) As Boolean
        ' The state of the previous file is reset first; a deferred edit of that file is dropped
        ' here, not saved.
        Settle.Stop()
        Pending = False
        _file = If(ColorsFile, "")
        Colors = Nothing
        Baseline = Nothing
        Chooser.ClearDominants()
        _selected = ""
        StatusLine.Text = ""
        Try
            ' The bytes are read before the model is opened, so a file whose bytes cannot be read
            ' is not opened at all, and any open model here has a Baseline.
            If _file <> "" Then Baseline = IO.File.ReadAllBytes(_file)
        Catch ex As Exception
            Baseline = Nothing
        End Try
        If Baseline IsNot Nothing Then Colors = SiteColors.Open(_file)
        ' On failure the panel is disabled, and RefreshAll with no model empties the role list.
        If Colors Is Nothing Then
            Say("The colors file could not be read.")
            Me.Enabled = False
            RefreshAll(Nothing)
            Return False
        End If
        Me.Enabled = True
        ' The watch runs only while the panel is visible; OnVisibleChanged keeps this in step
        ' later.
        Watch.Enabled = Me.Visible
        RecordStamp()
        _scheme = If(Colors.Scheme, New ColorScheme(SchemeKind.Triadic, 210))
        RefreshAll(Nothing)
        Return True
    End Function

    Public Sub ChooseKind(Kind As SchemeKind)
        Chooser.ChooseKind(Kind)
    End Sub

    Public Sub SetHue(Hue As Double, Optional Saturation As Double = -1)
        Chooser.SetHue(Hue, Saturation)
    End Sub

    Public Sub SetAngle(Degrees As Double)
        Chooser.SetAngle(Degrees)
    End Sub

    Public Sub SetSaturation(Fraction As Double)
        Chooser.SetSaturation(Fraction)
    End Sub

    Public Sub SetLightness(Fraction As Double)
        Chooser.SetLightness(Fraction)
    End Sub

    Public Sub FromPicture(Picture As Bitmap)
        ' The drop handlers check for an open file themselves before calling FromPictureFile.
        If Picture Is Nothing OrElse Colors Is Nothing Then Return
        Chooser.FromPicture(Picture)
    End Sub

    Public Function FromPictureFile(PicturePath As String) As Boolean
        Return Chooser.FromPictureFile(PicturePath)
    End Function

    Public Sub UseDominant(Index As Integer)
        Chooser.UseDominant(Index)
    End Sub

    Private Sub ApplyScheme(Wanted As ColorScheme, Immediate As Boolean, Skip As Control)
        ' DropIfRead is True here, so if the file changed on disk and was re-read, the wanted
        ' scheme is discarded instead of being laid over the new contents. Skip is handed on to
        ' Chooser.Show.
        Edit(Sub()
                 _scheme = Wanted
                 Colors.SetScheme(Wanted)
             End Sub, Immediate, Skip, True)
    End Sub

    Public Sub SelectRole(RoleName As String)
        _selected = If(RoleName, "")
        RoleList.SelectByName(_selected)
        MarkPalette()
    End Sub

    Public Sub FollowSelected(Slot As SchemeSlot, Shade As Integer)
        ' Called when a palette swatch is clicked; it needs a role chosen in the list first.
        If _selected = "" Then
            Say("Choose a role in the list first, then a swatch of the palette.")
            Return
        End If
        Follow(_selected, Slot, Shade)
    End Sub

    Public Function Follow(RoleName As String, Slot As SchemeSlot, Shade As Integer) As Boolean
        ' Unlike a scheme change, a role change is applied to the fresh model when Edit has just
        ' re-read the file, and it is saved at once.
        If Not Changeable(RoleName) Then Return False
        Edit(Sub()
                 Colors.EnsurePalette(_scheme)
                 Colors.Assign(RoleName, Slot, Shade)
             End Sub, True, Nothing)
        Return True
    End Function

    Public Function PinColor(RoleName As String, Picked As Color) As Boolean
        If Not Changeable(RoleName) Then Return False
        Edit(Sub() Colors.Pin(RoleName, Picked), True, Nothing)
        Return True
    End Function

    ''' <summary>
    ''' Rejects an unknown name or a role of kind Other, and says why; every other kind may be
    ''' changed.
    ''' </summary>
    Private Function Changeable(RoleName As String) As Boolean
        Dim Item As ColorRole = If(Colors Is Nothing, Nothing, Colors.Role(RoleName))
        If Item Is Nothing Then
            Say("This file has no color of that name.")
            Return False
        ElseIf Item.Kind = ColorRoleKind.Other Then
            Say("That color is a gradient, a reference to another color or something else the scheme cannot change.")
            Return False
        End If
        Return True
    End Function

    Public Function MapAutomatically() As Integer
        If Colors Is Nothing Then Return 0
        Dim Mapped As Integer = 0
        ' Mapped is set inside the change, which Edit runs whenever Colors exists. The message
        ' then reads, for example, "Nothing needed mapping." for 0 and "3 colors were mapped." for
        ' 3.
        Edit(Sub()
                 Colors.EnsurePalette(_scheme)
                 Mapped = Colors.MapAutomatically()
             End Sub, True, Nothing)
        Say(If(Mapped = 0, "Nothing needed mapping.", If(Mapped = 1, "1 color was mapped.", Mapped & " colors were mapped.")))
        Return Mapped
    End Function

    Public Sub Revert()
        ' Baseline is Nothing when the bytes could not be read, and then Revert does nothing.
        If Colors Is Nothing OrElse Baseline Is Nothing Then Return
        'Don't overwrite a file that was changed somewhere else without
        'reading it again first.
        If DiskChanged() Then
            ' Reread(True) also replaces Baseline with the newly read bytes, so a later Revert
            ' goes back to this newer version.
            Reread(True)
            Return
        End If
        Settle.Stop()
        Pending = False
        Try
            IO.File.WriteAllBytes(_file, Baseline)
        Catch ex As Exception
            Say("The colors file could not be put back: " & ex.Message)
            Return
        End Try
        ' Reread(False) keeps Baseline and announces nothing, which is why Kept follows it.
        Reread(False)
        'Tell the windows that are watching, but not this one, which re-read
        'the file a moment ago.
        Kept()
        Say("The colors are as they were when this panel was opened.")
    End Sub

    Private Sub RoleMenu(Target As ColorRole, At As Point)
        If Target.Kind = ColorRoleKind.Other Then
            Say("That color is a gradient, a reference to another color or something else the scheme cannot change.")
            Return
        End If
        Dim RoleName As String = Target.Name
        Dim Menu As New ContextMenuStrip
        Menu.Items.Add(ItemMenu.Verb("Pin a Color...", Sub() PinWithBox(RoleName), True, "Give this role a color of its own, which stays when the scheme changes."))
        ' Only a pinned role gets the Follow a Shade submenu: one column for each SchemeSlot
        ' value, with shades 0 to 4, each shown on a 16 by 16 swatch drawn from PaletteColor.
        If Target.IsPinned Then
            Dim Back As New ToolStripMenuItem("Follow a Shade") With {.ToolTipText = "Make this role follow a shade of the scheme again."}
            For Each Slot As SchemeSlot In [Enum].GetValues(GetType(SchemeSlot))
                Dim Column As New ToolStripMenuItem(Slot.ToString)
                For Shade As Integer = 0 To 4
                    ' A For loop's variable is shared by every lambda made in it, so without these
                    ' copies every item would follow the loop's final values; the copies give each
                    ' item its own slot and shade.
                    Dim LocalSlot As SchemeSlot = Slot
                    Dim LocalShade As Integer = Shade
                    Dim Swatch As New Bitmap(16, 16)
                    Using Painter As Graphics = Graphics.FromImage(Swatch)
                        Painter.Clear(PaletteColor(LocalSlot, LocalShade))
                        Painter.DrawRectangle(Pens.Gray, 0, 0, 15, 15)
                    End Using
                    Dim Item As New ToolStripMenuItem(LocalSlot.ToString & " " & LocalShade, Swatch)
                    AddHandler Item.Click, Sub() Follow(RoleName, LocalSlot, LocalShade)
                    Column.DropDownItems.Add(Item)
                Next
                Back.DropDownItems.Add(Column)
            Next
            Menu.Items.Add(Back)
        End If
        ' The disposal is posted to run after the Closed handler returns, not inside it. It frees
        ' the swatch bitmaps the items own, and then the menu.
        AddHandler Menu.Closed, Sub() BeginInvoke(New Action(Sub()
                                                                 For Each Entry As ToolStripItem In Menu.Items.Cast(Of ToolStripItem)().ToList()
                                                                     DisposeImages(Entry)
                                                                 Next
                                                                 Menu.Dispose()
                                                             End Sub))
        Menu.Show(RoleList, At)
    End Sub

    Private Shared Sub DisposeImages(Item As ToolStripItem)
        ' Works depth first, disposing the images of the children before the item's own; an item
        ' that is not a menu item is left alone.
        Dim Menu As ToolStripMenuItem = TryCast(Item, ToolStripMenuItem)
        If Menu Is Nothing Then Return
        For Each Column As ToolStripItem In Menu.DropDownItems.Cast(Of ToolStripItem)().ToList()
            DisposeImages(Column)
        Next
        If Item.Image IsNot Nothing Then Item.Image.Dispose()
    End Sub

    Private Sub PinWithBox(RoleName As String)
        Dim Item As ColorRole = If(Colors Is Nothing, Nothing, Colors.Role(RoleName))
        If Item Is Nothing Then Return
        Dim Now As Color? = Item.Resolved
        Using Box As New ColorDialog With {.FullOpen = True, .AnyColor = True}
            ' The dialog starts at the role's current colour with full alpha; with no resolved
            ' colour, it keeps its default.
            If Now IsNot Nothing Then Box.Color = Color.FromArgb(255, Now.Value.R, Now.Value.G, Now.Value.B)
            If Box.ShowDialog(FindForm) = DialogResult.OK Then PinColor(RoleName, Box.Color)
        End Using
    End Sub

    Private Function Edit(Change As Action, Immediate As Boolean, Skip As Control, Optional DropIfRead As Boolean = False) As Boolean
        If Colors Is Nothing Then Return False
        ' The disk is checked only when nothing is pending, since a pending edit means the model
        ' is ahead of the file. It returns False when there is no model or the change was dropped.
        If Not Pending AndAlso DiskChanged() Then
            Reread(True)
            If DropIfRead Then Return False
        End If
        Change()
        RefreshAll(Skip)
        If Immediate Then
            Save()
        Else
            ' Restarting Settle on each deferred edit means that quick edits in a row lead to one
            ' save, a Settle interval after the last of them.
            Pending = True
            Settle.Stop()
            Settle.Start()
        End If
        Return True
    End Function

    Public Sub Flush()
        ' Does nothing when no edit is waiting.
        If Pending Then Save()
    End Sub

    Public Event FileKept()

    ''' <summary>
    ''' The panel passes itself as the source, so ColorsChangedByAnother ignores its own
    ''' announcement.
    ''' </summary>
    Private Sub Kept()
        RaiseEvent FileKept()
        ColorsNews.Announce(_file, Me)
    End Sub

    Private Sub ColorsChangedByAnother(ColorsFile As String, Source As Object)
        Try
            ' Any failure here is swallowed, since the panel may be closing as the news arrives.
            ' Resync re-reads only if the disk really changed and nothing is pending.
            If ReferenceEquals(Source, Me) OrElse Colors Is Nothing OrElse IsDisposed Then Return
            If Not ColorsNews.Same(ColorsFile, _file) Then Return
            Resync()
        Catch
        End Try
    End Sub

    Private Sub Save()
        Settle.Stop()
        ' Pending is cleared before saving; an error that is not a change made elsewhere sets it
        ' back, so the next Flush or edit tries again.
        Pending = False
        If Colors Is Nothing Then Return
        Dim Msg As String = Colors.Save()
        If Msg = "" Then
            ' The stamp is taken before the announcement, so this panel's own write is not seen
            ' later as a change from elsewhere.
            RecordStamp()
            Kept()
        ElseIf Msg.Contains("changed since") Then
            'Another program saved it underneath. Re-seeing it is a better
            'answer than losing whatever it is that is in the file; re-reading
            'also tells the other windows that it has changed.
            Reread(True)
            Say("The colors file was changed somewhere else while this was being done, so it was read again and that last change was not kept.")
        Else
            Say(Msg)
            Pending = True
        End If
        UpdateRevert()
    End Sub

    ''' <summary>
    ''' When the file cannot be examined, the old stamp stays.
    ''' </summary>
    Private Sub RecordStamp()
        Try
            Dim Info As New IO.FileInfo(_file)
            StampTime = Info.LastWriteTimeUtc
            StampLength = Info.Length
        Catch
        End Try
    End Sub

    Private Function DiskChanged() As Boolean
        Try
            Dim Info As New IO.FileInfo(_file)
            ' A missing file counts as changed. Same write time but length 1180 against a recorded
            ' 1200 also counts. An error counts as unchanged, so a file that cannot be checked
            ' never forces a re-read.
            Return Not Info.Exists OrElse Info.LastWriteTimeUtc <> StampTime OrElse Info.Length <> StampLength
        Catch
            Return False
        End Try
    End Function

    Public Function Resync() As Boolean
        ' Returns True only when it re-read the file.
        If Colors Is Nothing OrElse Pending OrElse Not DiskChanged() Then Return False
        Reread(True)
        Return True
    End Function

    Private Sub Watch_Tick(sender As Object, e As EventArgs)
        If Me.Visible AndAlso Colors IsNot Nothing Then Resync()
    End Sub

    Private Sub Reread(Elsewhere As Boolean)
        Settle.Stop()
        Pending = False
        Dim Fresh As SiteColors = SiteColors.Open(_file)
        ' On failure the current model stays and only the message changes; Pending has already
        ' been cleared.
        If Fresh Is Nothing Then
            Say("The colors file could not be read.")
            Return
        End If
        Colors = Fresh
        ' A file without a scheme keeps the scheme in use.
        _scheme = If(Colors.Scheme, _scheme)
        RecordStamp()
        If Elsewhere Then
            Try
                Baseline = IO.File.ReadAllBytes(_file)
            Catch ex As Exception
                Baseline = Nothing
            End Try
            Say("The colors file was changed somewhere else, so it was read again.")
        End If
        RefreshAll(Nothing)
        If Elsewhere Then Kept()
    End Sub

    Private Sub Say(Words As String)
        StatusLine.Text = Words
    End Sub

    Public ReadOnly Property AngleEnabled As Boolean
        Get
            Return Chooser.AngleEnabled
        End Get
    End Property

    Public ReadOnly Property WheelMarkers As Integer
        Get
            Return Chooser.WheelMarkers
        End Get
    End Property

    Public Function IsDimmed(Slot As SchemeSlot) As Boolean
        Return Not _scheme.IsOwn(Slot)
    End Function

    Public Function RoleGroups() As List(Of String)
        Return RoleList.Groups()
    End Function

    Public Function TroubledRoles() As List(Of String)
        Return RoleList.Troubled()
    End Function

    Public Function PaletteColor(Slot As SchemeSlot, Shade As Integer) As Color
        ' The file's own role named by ColorScheme.ShadeName wins when it resolves; otherwise the
        ' colour is computed from the scheme.
        Dim It As ColorRole = If(Colors Is Nothing, Nothing, Colors.Role(ColorScheme.ShadeName(Slot, Shade)))
        Dim Shown As Color? = If(It IsNot Nothing, It.Resolved, CType(Nothing, Color?))
        Return If(Shown, _scheme.Shade(Slot, Shade))
    End Function

    Private Function RoleColor(Name As String) As Color?
        Dim It As ColorRole = If(Colors Is Nothing, Nothing, Colors.Role(Name))
        Return If(It IsNot Nothing, It.Resolved, CType(Nothing, Color?))
    End Function

    Private Sub RefreshAll(Skip As Control)
        Reflecting = True
        Try
            Chooser.Show(_scheme, Skip)
            Dim Rows As New List(Of ColorRoleList.Row)
            If Colors IsNot Nothing Then
                ' Keyed by variable name; where two troubles name the same variable, the later one
                ' is kept.
                Dim Troubles As New Dictionary(Of String, ColorTrouble)(StringComparer.Ordinal)
                For Each Trouble As ColorTrouble In Colors.Trouble()
                    Troubles(Trouble.Role.VariableName) = Trouble
                Next
                Dim LastGroup As String = Nothing
                For Each Item As ColorRole In Colors.Roles
                    Dim Group As String = SentenceCase(Item.Heading)
                    ' A heading row is added each time the heading differs from the role before
                    ' it, so a heading that comes back after another one gets a second heading
                    ' row. An empty heading is shown as "Colors".
                    If LastGroup Is Nothing OrElse Not String.Equals(LastGroup, Group, StringComparison.Ordinal) Then
                        Rows.Add(New ColorRoleList.Row With {.Heading = If(Group = "", "Colors", Group)})
                        LastGroup = Group
                    End If
                    Dim Trouble As ColorTrouble = Nothing
                    Troubles.TryGetValue(Item.VariableName, Trouble)
                    Rows.Add(New ColorRoleList.Row With {.Role = Item, .Trouble = Trouble})
                Next
            End If
            RoleList.SetRows(Rows, _selected)
            Palette.Invalidate()
            MarkPalette()
            Preview.Invalidate()
            UpdateRevert()
        Finally
            Reflecting = False
        End Try
        ' Runs after Reflecting is reset, outside the Try.
        Remeasure()
    End Sub

    Private Shared Function SentenceCase(Words As String) As String
        Dim Text As String = If(Words, "").Trim()
        ' Only text that is all upper case is changed: "BUTTON TEXT" becomes "Button text", while
        ' "Button Text" is returned as it stands.
        If Text.Length = 0 OrElse Text <> Text.ToUpperInvariant() Then Return Text
        Return Char.ToUpperInvariant(Text(0)) & Text.Substring(1).ToLowerInvariant()
    End Function

    Private Sub MarkPalette()
        Dim Item As ColorRole = If(Colors Is Nothing OrElse _selected = "", Nothing, Colors.Role(_selected))
        ' Only a Managed role marks a swatch; pinned, neutral and other roles clear the mark.
        If Item IsNot Nothing AndAlso Item.Kind = ColorRoleKind.Managed Then
            Palette.Marked = (Item.Slot, Item.Shade)
        Else
            Palette.Marked = Nothing
        End If
        Palette.Invalidate()
    End Sub

    Private Sub UpdateRevert()
        ' A pending edit counts as a change without reading the disk; otherwise the whole file is
        ' read and compared with Baseline, and a read error leaves Revert disabled.
        Dim Changed As Boolean = Pending
        If Not Changed AndAlso Colors IsNot Nothing AndAlso Baseline IsNot Nothing Then
            Try
                Changed = Not IO.File.ReadAllBytes(_file).SequenceEqual(Baseline)
            Catch
                Changed = False
            End Try
        End If
        RevertButton.Enabled = Changed
    End Sub

    Friend Shared Function Describe(Item As ColorRole) As String
        Select Case Item.Kind
            ' A Managed role on a slot with shade 2 reads as that slot's name followed by " 2".
            Case ColorRoleKind.Managed : Return Item.Slot.ToString & " " & Item.Shade
            Case ColorRoleKind.Pinned : Return "pinned"
            Case ColorRoleKind.Neutral : Return "neutral"
            Case Else : Return "other"
        End Select
    End Function

    'Everything the panel keeps for the site stacks to whatever height it
    'needs, narrowing as the panel does. The panel keeps one scroll, and the
    'part beyond the bottom shows when the panel is too short to keep it all.

    Private Sub Remeasure()
        ' Widths under 60 pixels are ignored. The height is the preferred heights of both stacks
        ' and the roles heading, plus seven lines of text for the list, plus the vertical padding.
        ' For example, 400 + 220 + 18 + 7 × 15 + 10 gives 753. A width of 0 leaves only vertical
        ' scrolling.
        Dim Width As Integer = ClientSize.Width - Padding.Horizontal
        If Width < 60 Then Return
        StatusLine.MaximumSize = New Size(Width, 0)
        Chooser.FitWheel(Width)
        Dim Total As Integer = TopStack.GetPreferredSize(New Size(Width, 0)).Height + BottomStack.GetPreferredSize(New Size(Width, 0)).Height +
            RolesHeading.GetPreferredSize(New Size(Width, 0)).Height + Me.Font.Height * 7 + Padding.Vertical
        AutoScrollMinSize = New Size(0, Total)
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        Remeasure()
    End Sub

    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        MyBase.OnVisibleChanged(e)
        ' Becoming visible also re-reads a file changed while the panel was hidden and the watch
        ' was off.
        Watch.Enabled = Me.Visible AndAlso Colors IsNot Nothing
        If Me.Visible AndAlso Colors IsNot Nothing Then Resync()
    End Sub

    'A picture file may be dropped anywhere on the panel.

    Private Sub Accepting(Item As Control)
        ' Recurses, so every control inside the panel passes drags to the same handlers.
        Item.AllowDrop = True
        AddHandler Item.DragEnter, AddressOf Panel_DragOver
        AddHandler Item.DragOver, AddressOf Panel_DragOver
        AddHandler Item.DragDrop, AddressOf Panel_DragDrop
        For Each Inside As Control In Item.Controls
            Accepting(Inside)
        Next
    End Sub

    Private Shared Function PictureIn(Data As IDataObject) As String
        Try
            ' Returns the first dropped path that FileKinds calls a picture and that exists;
            ' anything that is not a file drop, or any error, gives an empty string.
            Dim Dropped As String() = TryCast(Data.GetData(DataFormats.FileDrop), String())
            If Dropped Is Nothing Then Return ""
            For Each Path As String In Dropped
                If FileKinds.KindOf(Path, False) = FileKind.Picture AndAlso IO.File.Exists(Path) Then Return Path
            Next
        Catch
        End Try
        Return ""
    End Function

    Private Sub Panel_DragOver(sender As Object, e As DragEventArgs)
        ' DragEnter shares this handler. A copy is offered only while a file is open and the drop
        ' holds a picture.
        e.Effect = If(Colors IsNot Nothing AndAlso PictureIn(e.Data) <> "", DragDropEffects.Copy, DragDropEffects.None)
    End Sub

    Private Sub Panel_DragDrop(sender As Object, e As DragEventArgs)
        Dim Path As String = PictureIn(e.Data)
        If Path <> "" AndAlso Colors IsNot Nothing Then FromPictureFile(Path)
    End Sub

End Class
