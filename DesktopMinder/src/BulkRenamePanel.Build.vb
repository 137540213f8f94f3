Partial Public NotInheritable Class BulkRenamePanel

    ' ============================================================================
    ' The layout: one group of rules per numbered step of the renaming, with a group
    ' for the Filters.
    ' ============================================================================

    Private Sub BuildGroups()

        ' This is a Label, not a FlowLayoutPanel, so FitCards leaves its width alone.
        Dim Title As New Label With {.Text = "Bulk Rename", .AutoSize = True,
                                     .Font = New Font("Segoe UI Semibold", 10.0!),
                                     .Margin = New Padding(0, 0, 0, 4)}

        Stack.Controls.Add(Title)

        ' --- RegEx (1): it finds text (regular expression) and puts something in its place.
        Dim B As FlowLayoutPanel = Card("RegEx (1)", "RegExOn",
                                        "A regular expression to find in the name and what to put in its place ($1 for a group).")

        ' Each field name below must be a public field of BulkRules of the kind its control
        ' writes: String for Box, Integer for Number, Boolean for Check, and an enum for Choice.
        Line(B, L("Match"), Box("RegExMatch", 220,
                                "What to find: a .NET regular expression, case-sensitive unless it starts (?i)."))
        Line(B, L("Replace"), Box("RegExReplace", 220,
                                  "What to put there. $1, $2 or ${name} stand for what a group found."))
        Line(B, Check("RegExWithExtension", "Include the extension",
                      "Look in the whole name, the extension too."))

        ' --- Name (2): one of the four ways to handle the name as a whole: keep, remove, give a fixed name, or reverse it.
        B = Card("Name (2)", "NameOn", "Keep, remove, fix or reverse the name.")
        Line(B, L("Name"),
             Choice("NameMode", "What to do with the name (not the extension)."),
             Box("NameText", 150, "The new name, for Fixed."))

        ' --- Replace (3): finds text in the name and changes it into another text.
        B = Card("Replace (3)", "ReplaceOn", "Replace some text in the name with other text.")
        Line(B, L("Replace"), Box("ReplaceFind", 220, "The text to find."))
        Line(B, L("With"), Box("ReplaceWith", 220,
                               "The text to put in its place; leave it empty to remove."))
        Line(B, Check("ReplaceMatchCase", "Match case", "Only text in just this case."),
             Check("ReplaceFirstOnly", "First only", "Only the first place it is found."))

        ' --- Case (4): changes the case of the letters in the name.
        B = Card("Case (4)", "CaseOn", "Change the case of the name.")
        Line(B, L("Case"), Choice("CaseMode", "How the letters are written."))
        Line(B, L("Except"), Box("CaseExceptions", 220,
                                 "Words kept as written here, separated by ; (of; the; NASA)."))

        ' --- Remove (5): takes text away from the name, in various ways.
        B = Card("Remove (5)", "RemoveOn", "Take parts out of the name.")
        ' Each value is held in the range given. A saved value outside it is only shown clamped;
        ' see Number.
        Line(B, L("First"),
             Number("RemoveFirst", 0, 999, 56, "Take this many characters off the start."),
             L("Last"),
             Number("RemoveLast", 0, 999, 56, "Take this many off the end."))
        ' Negative positions are allowed so a character can be counted from the end.
        Line(B, L("From"),
             Number("RemoveFrom", -999, 999, 60,
                    "Take out from this character (1 is the first; -1 the last)."),
             L("to"),
             Number("RemoveTo", -999, 999, 60,
                    "to this one, inclusive. 0 and 0 does nothing."))
        Line(B, L("Chars"), Box("RemoveChars", 100, "Every one of these characters is removed."),
             L("Words"), Box("RemoveWords", 100, "These words, separated by ;, are removed."))
        Line(B, L("Crop"),
             Choice("CropMode", "Remove everything before, or after, the first time the text is found; the text stays."),
             Box("CropText", 110, "The text to crop at."))
        Line(B, Check("RemoveDigits", "Digits", "Remove 0 to 9."),
             Check("RemoveHigh", "High", "Remove characters above ASCII (accented letters, symbols from other alphabets)."),
             Check("RemoveDoubleSpaces", "Double spaces", "Make a run of spaces one space."))
        Line(B, Check("RemoveAccents", "Accents", "Make accented letters plain."),
             Check("RemoveSymbols", "Symbols", "Remove punctuation and symbols (not letters, digits or spaces)."),
             Check("RemoveTrim", "Trim", "Remove spaces from both ends."))
        Line(B, L("Lead dots"), Choice("LeadDots", "Remove the dots at the start of the name."))

        ' --- Move/Copy Parts (6): moves (or copies) the first or last characters of the name to another place in it.
        B = Card("Move/Copy Parts (6)", "MoveOn",
                 "Move or copy the first or last characters to another place in the name.")
        Line(B, Choice("MovePart", "Which characters, and move or copy."),
             Number("MoveCount", 1, 999, 56, "How many characters."))
        Line(B, L("to"), Choice("MoveTo", "Where they go."),
             Number("MovePosition", 0, 999, 56, "For Position: after this many characters."))
        Line(B, L("Sep."), Box("MoveSep", 60, "Text put between them and the rest of the name."))

        ' --- Insert (7): puts text in, at a place of choice, or at the front or back of the name.
        B = Card("Insert (7)", "InsertOn", "Put text in the name.")
        Line(B, L("Prefix"), Box("InsertPrefix", 220, "Text for the start of the name."))
        Line(B, L("Insert"), Box("InsertText", 130, "Text to put in at a place."),
             L("at"), Number("InsertAt", 0, 999, 56, "After this many characters."))
        Line(B, L("Suffix"), Box("InsertSuffix", 220, "Text for the end of the name, before the extension."))
        Line(B, Check("InsertWordSpace", "Word space",
                      "A space before each capital letter that follows a small letter or digit."))

        ' --- Auto Date (8): puts a date (and sometimes a time) in the name of the file.
        B = Card("Auto Date (8)", "DateOn", "Put a date in the name.")
        Line(B, L("Mode"), Choice("DateMode", "Where the date goes."),
             L("at"), Number("DateAt", 0, 999, 56, "For Insert: after this many characters."))
        Line(B, L("Type"), Choice("DateType", "Which date of the item."),
             L("Fmt"), Choice("DateFormat", "How it is written."))
        Line(B, L("Sep."), Box("DateSep", 40, "Between the day, month and year (and hour, minute, second)."),
             L("Seg."), Box("DateSeg", 40, "Between the date and the name, and between date and time."))
        Line(B, L("Custom"), Box("DateCustom", 200,
                                 "For Custom: YYYY YY MM DD hh mm ss stand for the parts; other text is kept."))
        Line(B, Check("DateCentury", "Century", "Write the year with four digits."),
             L("Off."), Number("DateOffsetDays", -99999, 99999, 70, "Add this many days (or take them off)."))

        ' --- Append Folder Name (9): puts in the name of the folder the item is in, for example in a flat list.
        B = Card("Append Folder Name (9)", "FolderOn",
                 "Put the name of the folder the item is in on its name. With Flatten, each item's own folder.")
        Line(B, L("Name"), Choice("FolderMode", "Where the folder's name goes."),
             L("Sep."), Box("FolderSep", 40, "Between it and the name."),
             L("Levels"), Number("FolderLevels", 1, 20, 48, "How many folders up: 2 is its folder and that one's folder."))

        ' --- Numbering (10): numbers the chosen items; can put the number before the name, in, after or at the end.
        B = Card("Numbering (10)", "NumberOn", "Number the items, in the order they are shown.")
        Line(B, L("Mode"), Choice("NumberMode", "Where the number goes."),
             L("at"), Number("NumberAt", 0, 999, 52, "For Insert: after this many characters."))
        ' The widest range of any field here. NumericUpDown holds a Decimal, and every bound fits
        ' in an Int32, so storing the value cannot overflow.
        Line(B, L("Start"), Number("NumberStart", -99999, 99999999, 70, "The first number."),
             L("Incr."), Number("NumberIncrement", -9999, 9999, 56, "Added for each next item (may be negative)."))
        Line(B, L("Pad"), Number("NumberPad", 0, 30, 48, "Write at least this many digits, with zeros in front."),
             L("Sep."), Box("NumberSep", 40, "Between the number and the name."),
             L("Break"), Number("NumberBreak", 0, 99999, 56, "Start again after this many items; 0 never."))
        Line(B, L("Type"), Choice("NumberBase", "The kind of number."),
             L("Case"), Choice("NumberCase", "For letters."))
        Line(B, Check("NumberPerFolder", "Start again in each folder",
                      "Number from the start in each folder the items are in (for a Flatten listing)."))

        ' --- Extension (11): either remove it, change or add to it, or replace it with something else.
        B = Card("Extension (11)", "ExtensionOn", "Change the extension.")
        Line(B, L("Ext."), Choice("ExtensionMode", "What to do with the extension."),
             Box("ExtensionText", 110, "The new extension, for Fixed and Extra."))

        ' --- Filters (12): which of the selected items the rules are for.
        B = Card("Filters (12)", "", "Which of the selected items the rules are for.")
        Line(B, L("Mask"), Box("FilterMask", 220,
                               "Names to take, with * and ?, separated by ;. * is everything."))
        Line(B, Check("FilterMatchCase", "Match case", "The mask is case-sensitive."),
             Check("FilterRegEx", "RegEx", "The mask is a regular expression."))
        Line(B, Check("FilterFolders", "Folders", "Rename folders."),
             Check("FilterFiles", "Files", "Rename files."),
             Check("FilterHidden", "Hidden", "Rename hidden items too."))
        Line(B, L("Name min"), Number("NameMin", 0, 999, 52, "Only names at least this long."),
             L("max"), Number("NameMax", 0, 999, 52, "and at most this long; 0 for no limit."))
        Line(B, L("Path min"), Number("PathMin", 0, 999, 52, "Only paths at least this long."),
             L("max"), Number("PathMax", 0, 999, 52, "and at most this long; 0 for no limit."))

        ' This runs after every card is added, because it sizes only the cards present.
        FitCards()
    End Sub

    ''' <summary>Makes every group card at least as wide as the stack, and lets the status
    ''' line wrap within the panel's width.</summary>
    Private Sub FitCards()

        ' The width is never below 240. For example, a stack 300 wide gives cards at least 292
        ' wide.
        Dim Needed As Integer = Math.Max(240, Stack.ClientSize.Width - 8)

        For Each Group As Control In Stack.Controls
            If TypeOf Group Is FlowLayoutPanel Then
                ' A height of 0 leaves each card's height to AutoSize.
                Group.MinimumSize = New Size(Needed, 0)
            End If
        Next
        ' A maximum height of 0 lets the label grow downwards as it wraps. For example, a panel
        ' 400 wide gives a width of 384.
        Said.MaximumSize = New Size(Math.Max(200, ClientSize.Width - 16), 0)
    End Sub

    ''' <summary>Starts a new group of rules: a heading with an arrow that collapses or
    ''' opens the group.  OnField, otherwise "", is the name of the check box that turns
    ''' the group's rule on; it stands in the heading in bold, and ticking it opens the
    ''' group.  Without it the heading is a bold caption that can be clicked.  Returns the
    ''' body the rows of the group go in.</summary>
    Private Function Card(Title As String, OnField As String, Tip As String) As FlowLayoutPanel

        ' The body starts hidden. It opens when clicked, when its tick is set, or when Reload
        ' finds its rule on.
        Dim Body As New FlowLayoutPanel With {.AutoSize = True, .FlowDirection = FlowDirection.TopDown,
                                              .WrapContents = False, .Visible = False,
                                              .Margin = New Padding(14, 0, 0, 2)}
        Dim Opener As New Label With {.Text = "▸", .AutoSize = True,
                                      .Margin = New Padding(0, 3, 2, 0),
                                      .Cursor = Cursors.Hand}

        Dim Heading As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False}
        If OnField <> "" Then
            ' The tick goes through Check, so it is a rule field like any other and is also in
            ' Fields.
            Dim [On] As CheckBox = Check(OnField, Title, Tip)
            [On].Font = New Font(Me.Font, FontStyle.Bold)
            [On].Margin = New Padding(0)
            Heading.Controls.AddRange(New Control() {Opener, [On]})
            ' Reload uses this to open the groups whose rule is on.
            Ons(OnField) = [On]
            AddHandler [On].CheckedChanged, Sub()
                                                ' Ticking only ever opens a group; unticking leaves
                                                ' it as it is. During Reload it is skipped, because
                                                ' Reload opens the groups itself.
                                                If [On].Checked AndAlso Not Loading Then
                                                    Open(Body, Opener, True)
                                                End If
                                            End Sub
        Else
            Dim Heading_ As New Label With {.Text = Title, .AutoSize = True,
                                                .Font = New Font(Me.Font, FontStyle.Bold),
                                                .Margin = New Padding(0, 3, 0, 0),
                                                .Cursor = Cursors.Hand}
            Heading.Controls.AddRange(New Control() {Opener, Heading_})
            Tips.SetToolTip(Heading_, Tip)
            AddHandler Heading_.Click, Sub() Open(Body, Opener, Not Body.Visible)
        End If
        ' The arrow toggles the body in both kinds of heading.
        AddHandler Opener.Click, Sub() Open(Body, Opener, Not Body.Visible)
        Bodies.Add(Body)
        Dim Group As New FlowLayoutPanel With {.AutoSize = True, .FlowDirection = FlowDirection.TopDown,
                                               .WrapContents = False, .Margin = New Padding(0, 0, 0, 4),
                                               .BorderStyle = BorderStyle.FixedSingle, .Padding = New Padding(2)}
        ' Reload gets from a tick to its body as tick → Heading → Group, then Tag. Changing this
        ' nesting breaks that lookup.
        Group.Tag = Body
        ' The Heading must come first in the Group, and the arrow first in the Heading: Reload
        ' takes the first Label of the Heading as the arrow.
        Group.Controls.Add(Heading)
        Group.Controls.Add(Body)
        Stack.Controls.Add(Group)
        Return Body
    End Function

    ' Shows (or hides) the body of a group and turns its arrow.
    Private Shared Sub Open(Body As Control, Opener As Label, Out As Boolean)

        Body.Visible = Out
        Opener.Text = If(Out, "▾"c, "▸"c)
    End Sub

    ' Adds a row of items (labels and fields of input) to a group.
    Private Sub Line(Body As FlowLayoutPanel, ParamArray Items() As Control)

        Dim Row As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = True,
                                             .Margin = New Padding(0, 1, 0, 1)}
        ' A row that does not fit in this width wraps onto a new line.
        Row.MaximumSize = New Size(330, 0)
        ' Items flow left to right in the order given, and wrap within the 330 width.
        Row.Controls.AddRange(Items)
        Body.Controls.Add(Row)
    End Sub

    Private Shared Function L(Text As String) As Label

        Return New Label With {.Text = Text, .AutoSize = True,
                               .Margin = New Padding(0, 6, 3, 0)}
    End Function

End Class
