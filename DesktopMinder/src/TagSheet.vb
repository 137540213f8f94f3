Imports FenreVel

''' <summary>A page for the tags of one recording or many: a list of fields down the
''' left and the cover with the lyrics on the right. It shows one file's tags and fills
''' empty fields with guesses taken from the file name. Every field can be changed,
''' kept as it is or blanked, and new fields can be added. With many recordings the page
''' shows what they have in common and Apply writes one change into them all. The cover
''' accepts a dropped picture, and Apply writes the page back into the files; Matroska
''' files may need MKVToolNix for that.</summary>
Partial Public Class TagSheet
    Inherits UserControl

    ''' <summary>A field has changed on the page</summary>
    Public Event Edited()

    Private Const SideMargin = 12
    Private Const TopMargin = 8
    Private Const Between = 12
    Private Const Inset = 10
    Private Const NarrowestCover = 210
    ''' <summary>
    ''' 100 × 1024 × 1024 bytes. A file at least this size gets a "takes a while" message while it
    ''' is written.
    ''' </summary>
    Private Const LargeFileBytes As Long = 104857600   'a hundred MB a large file

    ''' <summary>The paths shown at the moment</summary>
    Private Paths As New List(Of String)
    ''' <summary>The fields in the order they are shown</summary>
    Private Fields_ As New List(Of TagFields.Field)
    ''' <summary>Where the tags this page works on come from and go to</summary>
    Private Source As TagSource = New FileTagSource(Nothing)

    ''' <summary>True when TagLib will not write the file at the path given.</summary>
    Public Shared TagLibRefuses As Func(Of String, Boolean) = AddressOf TagLibWillNotWrite

    ''' <summary>The field rows by name</summary>
    Private ReadOnly Rows As New Dictionary(Of String, Control)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>What is in each box when the page is filled. What differs from it,
    ''' or from the guess in Guesses, is a change</summary>
    Private ReadOnly Started As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>The guessed values shown in empty fields, by field name</summary>
    Private ReadOnly Guesses As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>The field that is shown in the lyrics box.</summary>
    Private Const LyricsName = "LYRICS-ENG"

    ''' <summary>The English lyrics in a box of their own, so the many lines
    ''' can be read and edited, never squeezed into a thin row.</summary>
    Private ReadOnly Lyrics As New TextBox With {
        .Multiline = True, .AcceptsReturn = True, .ScrollBars = ScrollBars.Vertical, .WordWrap = True}
    ''' <summary>The name above the lyrics box</summary>
    Private ReadOnly LyricsLabel As New Label With {.Text = LyricsName, .AutoSize = False}
    ''' <summary>Blanks the lyrics</summary>
    Private ReadOnly LyricsBlank As New Button With {
        .Text = "X", .ForeColor = Color.Firebrick, .UseVisualStyleBackColor = True}

    ''' <summary>The spare room under the cover for the lyrics</summary>
    Private Const LyricsRoom = 190

    ''' <summary>The cover to be written at Apply, Nothing when it is to be removed
    ''' or left alone.</summary>
    Private CoverData As Byte() = Nothing
    ''' <summary>The mime of the cover to be written</summary>
    Private CoverMime As String = ""
    ''' <summary>True when the cover was replaced or removed on the page</summary>
    Private CoverChanged As Boolean = False

    ''' <summary>
    ''' While True, text changes made by the code do not raise Edited.
    ''' </summary>
    Private Filling As Boolean = False

    ''' <summary>Why Matroska files here can not be written without MKVToolNix,
    ''' blank when there is nothing to say</summary>
    Private HelperWords As String = ""
    ''' <summary>Where that is shown, above the page</summary>
    Private ReadOnly HelperLine As New Label With {
        .AutoSize = False, .ForeColor = Color.Firebrick, .Font = New Font("Segoe UI", 8.5F),
        .TextAlign = ContentAlignment.MiddleLeft, .Visible = False}
    ''' <summary>Opens the settings from the helper line</summary>
    Private ReadOnly HelperSettings As New Button With {.Text = "Settings", .Size = New Size(84, 26), .UseVisualStyleBackColor = True, .Visible = False}

    ''' <summary>Why tags were not written at the last Apply</summary>
    Private ReadOnly KeptReasons As New List(Of String)

    Public Sub New()
        InitializeComponent()
        Controls.Add(HelperLine)
        Controls.Add(HelperSettings)
        AddHandler HelperSettings.Click, AddressOf HelperSettings_Click
        'The lyrics sit in the cover box, under the cover
        CoverBox.Controls.Add(LyricsLabel)
        CoverBox.Controls.Add(LyricsBlank)
        CoverBox.Controls.Add(Lyrics)
        FindKeys.Attach(Lyrics, True)
        'So an edit of the lyrics shows as an edit too
        AddHandler Lyrics.TextChanged, AddressOf Box_TextChanged
        ' "< blank >" in the lyrics box is written as an empty value at Apply.
        AddHandler LyricsBlank.Click, Sub() Choose(LyricsName, "< blank >")
        'The cover picture dropped on the page
        DropSite.Attach(Cover, New Thing_Taker(
            "The cover", Function(Load) If(Load.Files.Any(AddressOf IO.File.Exists),
                Landing.Yes(DragDropEffects.Copy, ""), Landing.No("The cover takes a picture file")),
            AddressOf Covered), Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>The page for the recordings at the paths given</summary>
    Public Sub New(NewPaths As IEnumerable(Of String))
        ' Me.New builds the controls and handlers before the tags are read.
        Me.New()
        Present(NewPaths)
    End Sub

    ''' <summary>Shows the page for the given recordings. Reads the tags and fills the page.</summary>
    Public Sub Present(NewPaths As IEnumerable(Of String))
        Present(New FileTagSource(NewPaths))
    End Sub

    ''' <summary>Shows the page for the recordings of a source. Reads the tags and fills the page.</summary>
    Public Sub Present(NewSource As TagSource)
        Source = NewSource
        Paths = Source.Keys.ToList
        ' Any cover taken for the previous recordings is dropped, so it is never written into the
        ' new ones.
        CoverData = Nothing
        CoverMime = ""
        CoverChanged = False
        Filled()
    End Sub

    ''' <summary>The keys of the recordings shown, in their order.</summary>
    <System.ComponentModel.Browsable(False),
        System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Recordings As IReadOnlyList(Of String)
        Get
            Return Paths
        End Get
    End Property

    ''' <summary>The caption of the source shown</summary>
    <System.ComponentModel.Browsable(False),
        System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Caption As String
        Get
            Return Source.Caption
        End Get
    End Property

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        Arranged()
    End Sub

    ''' <summary>Sets the things on the page so the metadata fields and the cover sit
    ''' side by side with the helper line above, the cover growing as big as it can.</summary>
    Private Sub Arranged()
        Dim Top = TopMargin
        'First the helper line, so the page below stands lower
        If Not HelperWords = "" AndAlso ClientSize.Width >
                SideMargin * 2 + HelperSettings.Width + 60 Then
            Dim LineWidth = ClientSize.Width - SideMargin * 2 -
                If(HelperSettings.Visible, HelperSettings.Width + Between, 0)
            ' The height follows the wrapped text and is never less than the button's.
            Dim TextHeight = TextRenderer.MeasureText(HelperWords, HelperLine.Font,
                New Size(LineWidth, 0), TextFormatFlags.WordBreak).Height + 4
            Dim LineHeight = Math.Max(HelperSettings.Height, TextHeight)
            HelperLine.SetBounds(SideMargin, TopMargin, LineWidth, LineHeight)
            HelperSettings.SetBounds(ClientSize.Width - SideMargin - HelperSettings.Width, TopMargin,
                HelperSettings.Width, HelperSettings.Height)
            Top = TopMargin + LineHeight + 4
        End If
        Dim AvailableWidth = ClientSize.Width - SideMargin * 2 - Between
        Dim Height = ClientSize.Height - Top - TopMargin
        ' A page that is too small keeps its last layout rather than giving the boxes negative
        ' sizes.
        If AvailableWidth <= NarrowestCover OrElse Height <= 60 Then Return
        'The cover box is never narrower than NarrowestCover
        Dim CoverWidth = Math.Max(NarrowestCover, AvailableWidth \ 2)
        Dim MetadataWidth = AvailableWidth - CoverWidth
        MetadataBox.SetBounds(SideMargin, Top, MetadataWidth, Height)
        CoverBox.SetBounds(SideMargin + MetadataWidth + Between, Top, CoverWidth, Height)
        'The bits inside them
        Dim RowsWidth = MetadataWidth - Inset * 2
        txt_NewField.SetBounds(Inset, Height - 36, RowsWidth - 6 - cmd_AddField.Width, txt_NewField.Height)
        cmd_AddField.SetBounds(MetadataWidth - Inset - cmd_AddField.Width, Height - 37,
            cmd_AddField.Width, cmd_AddField.Height)
        FieldRows.SetBounds(Inset, 22, RowsWidth, txt_NewField.Top - Inset - 22)
        'The cover stays square beside its buttons, as large as the picture and
        'the box allow while still leaving room for the lyrics
        Dim Shrink = Math.Min(CoverWidth - Inset * 2 - 6 - AddCover.Width,
            Height - Cover.Top - Inset - CoverInfo.Height - LyricsRoom)
        Dim PictureSize = If(Cover.Image Is Nothing, 0,
            Math.Max(Cover.Image.Width, Cover.Image.Height))
        ' The side is the picture's larger edge, but no less than 160, no more than Shrink and
        ' never under 48. A 600 px picture with Shrink 230 gets 230. No picture, or a 90 px one,
        ' gets the smaller of Shrink and 160. A Shrink of 20 still gets 48.
        Dim CoverSide = Math.Max(48, Math.Min(Shrink, Math.Max(160, PictureSize)))
        Cover.Size = New Size(CoverSide, CoverSide)
        AddCover.Left = Cover.Right + 6
        SaveCover.Left = Cover.Right + 6
        RemoveCover.Left = Cover.Right + 6
        CoverInfo.SetBounds(Inset, Cover.Bottom + Inset, CoverSide, CoverInfo.Height)
        'The lyrics take whatever room is left of the box
        Dim LyricsTop = CoverInfo.Bottom + 4
        LyricsLabel.SetBounds(Inset, LyricsTop + 3, CoverWidth - Inset * 2 - 30, 18)
        LyricsBlank.SetBounds(CoverWidth - Inset - 26, LyricsTop, 26, 22)
        ' The lyrics box is never shorter than 60, even if it then runs past the bottom of the
        ' box.
        Lyrics.SetBounds(Inset, LyricsTop + 26, CoverWidth - Inset * 2,
            Math.Max(60, Height - (LyricsTop + 26) - Inset))
    End Sub

    ''' <summary>Fills the page from the source: the fields, the guessed values and the cover.</summary>
    Private Sub Filled()
        Fields_ = Source.Merged
        'Filling the boxes is not an edit
        Filling = True
        FieldRows.SuspendLayout()
        Try
            ' A copy of the list, since removing controls changes the collection being walked. The
            ' removed controls are disposed because Remove alone does not.
            For Each Old In FieldRows.Controls.Cast(Of Control).ToList
                FieldRows.Controls.Remove(Old)
                Old.Dispose()
            Next
            FieldRows.RowStyles.Clear()
            FieldRows.RowCount = 0
            Rows.Clear()
            Started.Clear()
            Guesses.Clear()
            'Guesses from the file name, only for a single recording
            Dim Guessed = If(Paths.Count = 1 AndAlso Source.GuessesFromNames,
                Suggested(Paths(0)), Nothing)
            For Each Tag As TagFields.Field In Fields_
                ' Fields whose values differ across the recordings show "< keep >", which Apply
                ' leaves alone.
                Dim Shared_ = If(Tag.Common, Tag.Value, "< keep >")
                Dim Guess = ""
                If Shared_ = "" AndAlso Guessed IsNot Nothing AndAlso
                        Guessed.TryGetValue(Tag.Name, Guess) Then
                    'Empty in the file, so the guess is shown
                    AddRow(Tag.Name, Choices(Tag.Name), Guess)
                    ' AddRow recorded the guess as the start value. It is set back to "" here,
                    ' after AddRow, so Apply sees the guess as a change and writes it. IsChanged
                    ' compares against Guesses instead, so an untouched guess does not count.
                    Started(Tag.Name) = ""
                    Guesses(Tag.Name) = Guess
                Else
                    AddRow(Tag.Name, Choices(Tag.Name), Shared_)
                End If
            Next
            ' A page without lyrics shows the lyrics box empty and closed, so it never shows the
            ' previous page's lyrics nor takes typing that Apply would not write.
            Lyrics.Enabled = Rows.ContainsKey(LyricsName)
            LyricsBlank.Enabled = Lyrics.Enabled
            If Not Lyrics.Enabled Then Lyrics.Text = ""
            'The last row takes up the empty space below
            FieldRows.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            FieldRows.RowCount += 1
        Finally
            ' Always undone, even when a row fails, so later typing still raises Edited.
            FieldRows.ResumeLayout()
            Filling = False
        End Try
        Covered()
        HelperChecked()
    End Sub

    ''' <summary>True when TagLib will not write to that file. False when the file
    ''' can not be opened at all.</summary>
    Private Shared Function TagLibWillNotWrite(FullPath As String) As Boolean
        Try
            Using F = TagLib.File.Create(FullPath)
                Return Not F.Writeable
            End Using
        Catch ex As Exception
            ' A file that can not be opened counts as writeable, so it never brings up the helper
            ' message.
            Return False
        End Try
    End Function

    ''' <summary>Shows why Matroska files here can not be written, when MKVToolNix
    ''' is missing and TagLib refuses them. Blank otherwise</summary>
    Private Sub HelperChecked()
        Dim Words = ""
        Try
            'Only files need MKVToolNix
            If TypeOf Source Is FileTagSource Then
                ' A message is needed only when a Matroska file is shown and either MKVToolNix
                ' tool is not found.
                If Paths.Any(Function(P) MatroskaTags.IsMatroska(P)) AndAlso
                        (MkvToolNix.PropEdit = "" OrElse MkvToolNix.Extract = "") Then
                    Words = Helpers.WhyNoMkvToolNix
                End If
                ' The message is dropped again unless TagLib refuses at least one of those
                ' Matroska files.
                If Not Words = "" AndAlso
                        Not Paths.Any(Function(P) MatroskaTags.IsMatroska(P) AndAlso
                        TagLibRefuses(P)) Then
                    'TagLib writes them anyway
                    Words = ""
                End If
            End If
        Catch ex As Exception
            Words = ""
        End Try
        HelperWords = Words
        HelperLine.Text = Words
        ' In the tags dialog the settings button is hidden and the line is shown alone.
        Dim Small = FindForm() IsNot Nothing AndAlso TypeOf FindForm() Is TagsDialog   'The tags dialog does not show the settings button
        HelperLine.Visible = Not Words = ""
        HelperSettings.Visible = Not Words = "" AndAlso Not Small
        Arranged()
    End Sub

    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        MyBase.OnVisibleChanged(e)
        ' Only a page showing the message checks again, so the message goes once its conditions no
        ' longer hold.
        If Visible AndAlso Not HelperWords = "" Then HelperChecked()
    End Sub

    Private Sub HelperSettings_Click(sender As Object, e As EventArgs)
        Try
            ' Does nothing when Around gives Nothing, and errors are ignored.
            Desktop_General.Around(Me)?.OpenPreferences()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>The label of a field as the source names it</summary>
    Private Function LabelOf(Name As String) As String
        Dim Title = Source.Label(Name)
        ' RELEASE_YEAR gets a readable label only when the source has none of its own, that is
        ' when its label is the name itself.
        If Name.Equals("RELEASE_YEAR", StringComparison.OrdinalIgnoreCase) AndAlso
                Title.Equals(Name, StringComparison.OrdinalIgnoreCase) Then
            Return "Release Year"
        End If
        Return Title
    End Function

    ''' <summary>The values guessed from the name of a file, empty when nothing
    ''' can be guessed</summary>
    Private Shared Function Suggested(FullPath As String) As Dictionary(Of String, String)
        Dim Found As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Try
            For Each Twin In TrackNames.Twinned(FullPath)
                Found(Twin.Key) = Twin.Value
            Next
            Dim A_Guess = TrackNames.Parsed(FullPath)
            ' The parsed name fills TITLE and TRACK only where the twinned values left them out.
            If Not A_Guess.Title = "" AndAlso Not Found.ContainsKey("TITLE") Then
                Found("TITLE") = A_Guess.Title
            End If
            If A_Guess.Track > 0 AndAlso Not Found.ContainsKey("TRACK") Then
                Found("TRACK") = TrackNumbering.Formatted(A_Guess.Track, True, 0)
            End If
        Catch ex As Exception
        End Try
        ' On an error, whatever was found before it is still returned.
        Return Found
    End Function

    Private Sub AddRow(Name As String, Offered As IEnumerable(Of String), Shown As String)
        'The lyrics go into their own box
        If Name.Equals(LyricsName, StringComparison.OrdinalIgnoreCase) Then
            Lyrics.Text = ForBox(Shown)
            Rows(Name) = Lyrics
            ' The start value is taken after ForBox, so it is compared with the box text in its CR
            ' LF form.
            Started(Name) = Lyrics.Text
            Return
        End If
        Dim Row = FieldRows.RowStyles.Count
        FieldRows.RowStyles.Add(New RowStyle(SizeType.Absolute, 29))
        FieldRows.RowCount = Row + 1
        Dim Label As New Label With {
            .Text = LabelOf(Name), .AutoSize = True, .Anchor = AnchorStyles.Left,
            .TextAlign = ContentAlignment.MiddleLeft, .Margin = New Padding(0, 0, 8, 0)}
        ' Flag fields take two columns and get no X button.
        If TagFields.IsFlag(Name) Then
            'Yes or no fields get a flag box
            Dim Box As New TagFlagBox With {
                .Anchor = AnchorStyles.Left, .Margin = New Padding(0, 4, 2, 4), .Tag = Name,
                .AccessibleName = Name}
            Box.Text = If(Shown, "")
            ' The handler is added after the text is set, so the first value is never an edit.
            AddHandler Box.TextChanged, AddressOf Box_TextChanged
            FieldRows.Controls.Add(Label, 0, Row)
            FieldRows.Controls.Add(Box, 1, Row)
            Rows(Name) = Box
            Started(Name) = Box.Text
            Return
        End If
        'A box of values for the other fields, with the offered values as choices
        Dim Box_ As New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDown, .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 2, 2, 2), .Tag = Name}
        Box_.BeginUpdate()
        For Each Value In Offered
            Box_.Items.Add(Value)
        Next
        Box_.EndUpdate()
        Box_.Text = If(Shown, "")
        AddHandler Box_.TextChanged, AddressOf Box_TextChanged
        'A new box selects its text when its handle is made; the selection is
        'cleared once the box has settled
        AddHandler Box_.HandleCreated, Sub(sender As Object, e As EventArgs)
                                           Try
                                               ' BeginInvoke runs this after the handle's creation
                                               ' has finished and the box has made its own
                                               ' selection. A failure here only leaves the text
                                               ' selected.
                                               Box_.BeginInvoke(Sub() Box_.SelectionLength = 0)
                                           Catch ex As Exception
                                           End Try
                                       End Sub
        'X blanks the field in every recording
        Dim Kill As New Button With {
            .Text = "X", .ForeColor = Color.Firebrick, .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 2, 0, 2), .UseVisualStyleBackColor = True, .Tag = Name}
        AddHandler Kill.Click, Sub() Choose(Name, "< blank >")
        FieldRows.Controls.Add(Label, 0, Row)
        FieldRows.Controls.Add(Box_, 1, Row)
        FieldRows.Controls.Add(Kill, 2, Row)
        Rows(Name) = Box_
        Started(Name) = Box_.Text
    End Sub

    ''' <summary>Gives every line end as CR LF, as the Windows text box expects</summary>
    Private Shared Function ForBox(Text As String) As String
        ' CR LF is first turned into LF so it is not doubled, then lone CR, then every LF becomes
        ' CR LF. A text with "a" CR "b" LF "c" CR LF "d" becomes four lines, each break a CR LF.
        Return If(Text, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, vbCrLf)
    End Function

    ''' <summary>Turns the text box's CR LF line ends back into bare LF</summary>
    Private Shared Function FromBox(Text As String) As String
        ' Only CR LF is turned back. The box text went through ForBox, so Apply writes the lyrics
        ' with LF line ends.
        Return If(Text, "").Replace(vbCrLf, vbLf)
    End Function

    Private Sub Box_TextChanged(sender As Object, e As EventArgs)
        'Filling the page is not an edit
        If Filling Then Return
        RaiseEvent Edited()
    End Sub

    ''' <summary>The values offered for a field: keep, blank, the allowed values and
    ''' the values already in the files</summary>
    Public Function Choices(Name As String) As List(Of String)
        Dim What = Fields_.FirstOrDefault(Function(F) F.Name.Equals(Name, StringComparison.OrdinalIgnoreCase))
        ' A name not on the page offers nothing.
        If What Is Nothing Then Return New List(Of String)
        Dim Offered As New List(Of String)
        'Keep is only offered when the recordings differ
        If Not What.Common Then Offered.Add("< keep >")
        Offered.Add("< blank >")
        For Each Preset In TagFields.Allowed(Name)
            Offered.Add(Preset)
        Next
        'Then any other values already in the files
        For Each Found In What.Values
            If Not Found = "" AndAlso
                    Not Offered.Contains(Found, StringComparer.OrdinalIgnoreCase) Then
                Offered.Add(Found)
            End If
        Next
        Return Offered
    End Function

    ''' <summary>The text shown for the field given by name</summary>
    Public Function ShownValue(Name As String) As String
        Dim Chosen As Control = Nothing
        If Not Rows.TryGetValue(Name, Chosen) Then Return ""
        Return Chosen.Text
    End Function

    ''' <summary>The choices offered for the field given by name, joined by |</summary>
    Public Function Offers(Name As String) As String
        Dim Shared_ As ComboBox = Nothing
        Dim Row As Control = Nothing
        If Not Rows.TryGetValue(Name, Row) Then Return ""
        'Only the combo boxes offer choices
        Shared_ = TryCast(Row, ComboBox)
        ' Flag boxes and the lyrics box have no list and give "".
        If Shared_ Is Nothing Then Return ""
        Return String.Join("|", Shared_.Items.Cast(Of Object).Select(Function(O) O.ToString))
    End Function

    ''' <summary>The field names of the page</summary>
    Public Function FieldNames() As List(Of String)
        Return Fields_.Select(Function(F) F.Name).ToList
    End Function

    ''' <summary>Sets the field given by name to the value given, adding the field
    ''' when the page does not have it yet.</summary>
    Public Sub Choose(Name As String, Value As String)
        Dim Chosen = If(Value, "")
        ' Names are kept in capitals, and the dictionaries ignore case, so "mood" and "MOOD" are
        ' one field.
        Dim FieldName = Name.Trim.ToUpperInvariant
        If FieldName = "" Then Return
        Dim Row As Control = Nothing
        If Rows.TryGetValue(FieldName, Row) Then
            ' Setting the text raises TextChanged, so an existing field reports Edited through
            ' Box_TextChanged.
            Row.Text = If(Row Is Lyrics, ForBox(Chosen), Chosen)
            Dim Shared_ = TryCast(Row, ComboBox)
            'Setting the text selects it; clear the selection unless the box has the focus
            If Shared_ IsNot Nothing AndAlso Shared_.IsHandleCreated AndAlso Not Shared_.Focused Then
                Shared_.SelectionLength = 0
            End If
        Else
            'A field not in the files yet
            Dim Added As New TagFields.Field With {.Name = FieldName}
            Added.Values.Add("")
            ' Added to Fields_ before AddRow, so Choices finds the field and Apply goes over it.
            Fields_.Add(Added)
            'The filler row goes, the new row is added, and the filler row comes back
            FieldRows.SuspendLayout()
            Try
                If FieldRows.RowStyles.Count > 0 Then
                    ' The last row style is the 100 percent filler from Filled. It is taken off
                    ' first because AddRow puts the new row at RowStyles.Count, which would
                    ' otherwise land below the filler.
                    FieldRows.RowStyles.RemoveAt(FieldRows.RowStyles.Count - 1)
                    FieldRows.RowCount -= 1
                End If
                'Adding the box is not an edit
                Filling = True
                AddRow(FieldName, Choices(FieldName), "")
                Filling = False
                FieldRows.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
                FieldRows.RowCount += 1
            Finally
                FieldRows.ResumeLayout()
            End Try
            ' Set after Filling is cleared and after the start value "" is recorded, so the value
            ' counts as an edit and is written at Apply.
            If Not Chosen = "" Then Rows(FieldName).Text = Chosen
            FieldRows.ScrollControlIntoView(Rows(FieldName))
            RaiseEvent Edited()
        End If
    End Sub

    Private Sub cmd_AddField_Click(sender As Object, e As EventArgs) Handles cmd_AddField.Click
        Dim Wanted = txt_NewField.Text.Trim.ToUpperInvariant
        If Wanted = "" Then Return
        ' An existing field is only focused, never reset.
        If Not Rows.ContainsKey(Wanted) Then Choose(Wanted, "")
        txt_NewField.Text = ""
        Rows(Wanted).Focus()
    End Sub

    ''' <summary>True when something on the page was changed since it was filled.
    ''' Guessed values left as they are do not count.</summary>
    <System.ComponentModel.Browsable(False),
        System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property IsChanged As Boolean
        Get
            If CoverChanged Then Return True
            For Each Box In Rows
                Dim First = ""
                ' A box with no start value counts as changed.
                If Not Started.TryGetValue(Box.Key, First) Then Return True
                'A guessed value left as it is is no change
                Dim Guess As String = Nothing
                If Guesses.TryGetValue(Box.Key, Guess) Then First = Guess
                If Not Box.Value.Text = First Then Return True
            Next
            Return False
        End Get
    End Property

    ''' <summary>Shows the cover of the recordings, or how their covers differ</summary>
    Private Sub Covered()
        AddCover.Enabled = Source.HasCover
        If Paths.Count > 1 AndAlso Source.HasCover Then
            Using New Busy(False)
                'Counts the recordings with a cover and the different pictures among them
                Dim With_Cover = 0
                Dim Pictures As New List(Of Byte())
                For Each P In Paths
                    Dim Got = Source.CoverOf(P)
                    If Got IsNot Nothing AndAlso Got.Data IsNot Nothing AndAlso Got.Data.Length <> 0 Then
                        With_Cover += 1
                        If Not Pictures.Any(Function(D) D.AsSpan.SequenceEqual(Got.Data)) Then
                            Pictures.Add(Got.Data)
                        End If
                    End If
                Next
                'No covers at all means nothing differs
                If With_Cover > 0 AndAlso (With_Cover < Paths.Count OrElse Pictures.Count > 1) Then
                    ShowDiffering(With_Cover, Pictures.Count)
                    Return
                End If
                'Every cover the same, so it is shown as for one file
            End Using
        End If
        Dim Cover = If(Paths.Count > 0 AndAlso Source.HasCover, Source.CoverOf(Paths(0)), Nothing)
        ShowCover(Cover?.Data, If(Cover?.Mime, ""), If(Cover?.Description, ""))
    End Sub

    ''' <summary>When the files have different covers the picture is blanked and the
    ''' page tells how many have covers and how many differ. + puts one cover into them
    ''' all, X takes it off them all, doing nothing leaves them alone</summary>
    Private Sub ShowDiffering(WithCover As Integer, Different As Integer)
        Dim Old = Me.Cover.Image
        Me.Cover.Image = Nothing
        ' The image is detached from the picture box before it is disposed.
        If Old IsNot Nothing Then Old.Dispose()
        CoverInfo.Text = "Covers differ" & vbCrLf &
            WithCover & " of " & Paths.Count & " have one" &
            If(Different > 1, ", " & Different & " different", "") & vbCrLf &
            "+ replaces all, X removes all" & vbCrLf &
            "Or leave them alone"
        SaveCover.Enabled = False
        ' There is no single picture to save, but X can still take the covers off them all.
        RemoveCover.Enabled = True
        Arranged()
    End Sub

    ''' <summary>Shows a picture given as bytes; Nothing or no bytes shows no cover</summary>
    Private Sub ShowCover(Data As Byte(), Mime As String, Description As String)
        Dim Old = Cover.Image
        Cover.Image = Nothing
        If Old IsNot Nothing Then Old.Dispose()
        If Data Is Nothing OrElse Data.Length = 0 Then
            CoverInfo.Text = "No cover"
            SaveCover.Enabled = False
            RemoveCover.Enabled = False
            Arranged()
            Return
        End If
        Try
            'A copy of the picture, so the stream can be closed
            Using Pic As New IO.MemoryStream(Data), Img = Image.FromStream(Pic)
                ' Image.FromStream needs its stream open for as long as the image lives; the
                ' Bitmap copy lets the stream and the first image be closed here.
                Cover.Image = New Bitmap(Img)
                CoverInfo.Text = Mime & vbCrLf & Img.Width & "x" & Img.Height & vbCrLf &
                    (Data.Length \ 1024) & " KB" & vbCrLf & Description
            End Using
        Catch ex As Exception
            'Bytes that are not a picture
            CoverInfo.Text = "A picture that could not be read"
        End Try
        ' Unreadable bytes still count as a cover, so they can be saved or removed.
        SaveCover.Enabled = True
        RemoveCover.Enabled = True
        Arranged()
    End Sub

    ''' <summary>Takes a new cover, given as bytes, to be written at Apply.
    ''' Nothing happens when there are no bytes or the source has no covers</summary>
    Public Sub TakeCover(Data As Byte(), Mime As String)
        ' A source without covers ignores a new one, and AddCover is disabled for it too.
        If Data Is Nothing OrElse Data.Length = 0 OrElse Not Source.HasCover Then Return
        CoverData = Data
        CoverMime = If(Mime, "")
        CoverChanged = True
        ShowCover(CoverData, CoverMime, "Front Cover")
        RaiseEvent Edited()
    End Sub

    Private Sub AddCover_Click(sender As Object, e As EventArgs) Handles AddCover.Click
        'Starts in the folder of the first recording
        Dim Start = ""
        Try
            If Paths.Count > 0 Then Start = Source.FolderOf(Paths(0))
        Catch ex As Exception
        End Try
        Using Where As New OpenFileDialog With {
                .Title = "Cover picture", .Filter = "Pictures|*.jpg;*.jpeg;*.png;*.gif;*.bmp;*.webp|All files|*.*",
                .InitialDirectory = Start, .RestoreDirectory = True}
            If Not Where.ShowDialog(Me) = DialogResult.OK Then Return
            Try
                TakeCover(IO.File.ReadAllBytes(Where.FileName), TagFields.MimeOf(Where.FileName))
            Catch ex As Exception
                MessageBox.Show(Me, "That picture could not be read.",
                    "Cover", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ''' <summary>A picture dropped on the cover becomes the new cover.</summary>
    Private Sub Covered(Load As Handover)
        Try
            'The first dropped file that exists
            Dim Picture = Load.Files.FirstOrDefault(AddressOf IO.File.Exists)
            If Picture IsNot Nothing Then
                TakeCover(IO.File.ReadAllBytes(Picture), TagFields.MimeOf(Picture))
            End If
        Catch ex As Exception
            MessageBox.Show(Me, "That picture could not be read.",
                "Cover", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub SaveCover_Click(sender As Object, e As EventArgs) Handles SaveCover.Click
        Dim Data = CoverData
        Dim Mime = CoverMime
        If Data Is Nothing AndAlso Paths.Count > 0 Then
            'No new cover, so the cover of the first file
            Dim Kept = Source.CoverOf(Paths(0))
            ' Without a new cover, Save writes the first recording's cover.
            If Kept IsNot Nothing Then Data = Kept.Data : Mime = Kept.Mime
        End If
        If Data Is Nothing OrElse Data.Length = 0 Then Return
        ' png and gif keep their ending; any other mime is saved as .jpg.
        Dim Ending = If(Mime.Contains("png"), ".png",
            If(Mime.Contains("gif"), ".gif", ".jpg"))
        Using Where As New SaveFileDialog With {
                .Title = "Save the cover as", .FileName = "Cover" & Ending,
                .InitialDirectory = If(Paths.Count > 0, Source.FolderOf(Paths(0)), ""),
                .Filter = "Picture|*" & Ending}
            If Not Where.ShowDialog(Me) = DialogResult.OK Then Return
            Try
                IO.File.WriteAllBytes(Where.FileName, Data)
            Catch ex As Exception
                MessageBox.Show(Me, "The cover could not be saved there.",
                    "Cover", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ''' <summary>The cover is to be removed from the files at Apply; the X button
    ''' of the cover does this</summary>
    Public Sub DropCover()
        ' CoverData Nothing with CoverChanged True means remove at Apply. With CoverChanged False
        ' it means leave alone.
        CoverData = Nothing
        CoverMime = ""
        CoverChanged = True
        ShowCover(Nothing, "", "")
        RaiseEvent Edited()
    End Sub

    Private Sub RemoveCover_Click(sender As Object, e As EventArgs) Handles RemoveCover.Click
        DropCover()
    End Sub

    Private Shared Function IsLarge(FullPath As String) As Boolean
        Try
            ' False on any error, so such a file gets no message.
            Return IO.File.Exists(FullPath) AndAlso New IO.FileInfo(FullPath).Length >= LargeFileBytes
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Why tags were not written at the last Apply, one reason for each failure.</summary>
    <System.ComponentModel.Browsable(False),
        System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property LastReasons As List(Of String)
        Get
            ' A copy, so callers can not change the kept reasons.
            Return New List(Of String)(KeptReasons)
        End Get
    End Property

    ''' <summary>Writes the page back into the files and fills the page again.
    ''' Returns how many tags could not be written</summary>
    Public Function Apply() As Integer
        Dim NotWritten = 0
        KeptReasons.Clear()
        'Only the boxes that differ from what they started with are written
        Dim Wanted As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each Box In Rows
            Dim First = ""
            Started.TryGetValue(Box.Key, First)
            If Not Box.Value.Text = First Then Wanted(Box.Key) = Box.Value.Text
        Next
        ' With nothing to write, the page is not refilled and the reasons stay empty.
        If Wanted.Count = 0 AndAlso Not CoverChanged Then Return 0
        'True when a working message was shown, so it is cleared at the end
        Dim HasScore = False
        'What MKVToolNix said about the files it wrote
        Dim Told As New List(Of KeyValuePair(Of String, String))
        Dim Looked = 0
        Using New Busy(False)
            For Each Piece In Paths
                Looked += 1
                Dim Kept = Source.Read(Piece)
                Dim Wants As New List(Of KeyValuePair(Of String, String))
                For Each Field In Fields_
                    Dim Got As String = Nothing
                    ' "< keep >" leaves each file's own value, and a field not in Wanted was not
                    ' touched on the page.
                    If Not Wanted.TryGetValue(Field.Name, Got) OrElse Got = "< keep >" Then Continue For
                    If Got = "< blank >" Then Got = ""
                    'The lyrics go back with bare line ends
                    If Field.Name.Equals(LyricsName, StringComparison.OrdinalIgnoreCase) Then Got = FromBox(Got)
                    'Fields with allowed values are written in capitals
                    If TagFields.Allowed(Field.Name).Length > 0 Then Got = Got.Trim.ToUpperInvariant
                    Dim Already = ""
                    Kept.TryGetValue(Field.Name, Already)
                    ' A value equal to the file's current one, once trimmed, is left out, so each
                    ' file only gets the fields that really change in it. The untrimmed value is
                    ' what is written.
                    If Not Already = Got.Trim Then Wants.Add(New KeyValuePair(Of String, String)(Field.Name, Got))
                Next
                ' Matroska files with nothing to write get no message.
                Dim IsMatroskaThing = Wants.Count > 0 AndAlso TagFields.WritesAsMatroska(Piece)
                If IsMatroskaThing Then
                    HasScore = True
                    MailChecks.Working("Writing the tags into " & IO.Path.GetFileName(Piece) &
                        If(Paths.Count > 1, " (" & Looked & " of " & Paths.Count & ")", "") &
                        "...")
                ElseIf Wants.Count > 0 OrElse (CoverChanged AndAlso Source.HasCover) Then
                    'A large file takes a while to rewrite
                    If IsLarge(Piece) Then
                        HasScore = True
                        MailChecks.Working("Writing the tags into " & IO.Path.GetFileName(Piece) &
                            "... a large file is rewritten, so this takes a while")
                    End If
                End If
                If Wants.Count > 0 Then
                    If Source.Write(Piece, Wants) Then
                        ' MKVToolNix warnings are gathered only for Matroska files that were
                        ' written.
                        If IsMatroskaThing AndAlso
                                Not MatroskaWriter.LastWarning = "" Then
                            Told.Add(New KeyValuePair(Of String, String)(
                                IO.Path.GetFileName(Piece), MatroskaWriter.LastWarning))
                        End If
                    Else
                        ' A failed write counts every field meant for that file, not one per file.
                        NotWritten += Wants.Count
                        KeptReasons.Add(TagClipboard.ReasonOf(Source.LastFailure, Piece))
                    End If
                End If
                If CoverChanged AndAlso Source.HasCover Then
                    If Not If(CoverData Is Nothing, Source.RemoveCover(Piece),
                            Source.SetCover(Piece, CoverData, CoverMime)) Then
                        NotWritten += 1
                        ' A failed cover counts as one and adds a blank reason, so LastReasons
                        ' keeps one entry per failure.
                        KeptReasons.Add("")
                    End If
                End If
            Next
        End Using
        ' Clears the working message only if one was shown.
        If HasScore Then MailChecks.Working("")
        If Told.Count > 0 Then
            ' Only the first warning is shown in full. With three warnings, the others show as "(2
            ' other films had something to say too.)".
            MailChecks.Tell("The tags of " & Told(0).Key & " were written; MKVToolNix said: " & Told(0).Value.Trim &
                If(Told.Count > 1, " (" & (Told.Count - 1) & If(Told.Count = 2, " other film", " other films") & " had something to say too.)", ""))
        End If
        ' Cleared before Filled, so Covered shows the covers now in the files.
        CoverData = Nothing
        CoverMime = ""
        CoverChanged = False
        ' Filling again rereads the files, so the start values match what was written and the page
        ' shows no changes.
        Filled()
        Return NotWritten
    End Function

End Class
