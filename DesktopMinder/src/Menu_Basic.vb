Imports System.Windows.Forms.Layout

''' <summary>
''' The groups of commands on a menu, a toolbar, or the menu of a title bar: the four fixed lists,
''' the escape command, and a title. This is the part shared by the context menu and the bar panel.
''' </summary>
Public MustInherit Class Menu_Basic

#Region "Private Shared Fields"

    ''' <summary>
    ''' Which command comes first when several open commands are combined under one Open entry.
    ''' Captions not listed here come after these.
    ''' </summary>
    Private Shared ReadOnly Open_Order As String() = {"Launcher", "View", "Website"}

#End Region


#Region "Public Shared Readonly Properties"

    ''' <summary>
    ''' Use a new instance's Strict as it's initial value.
    ''' </summary>
    Public Shared Property Default_Strict As Boolean = False

#End Region

#Region "Public Shared Properties"

    ''' <summary>
    ''' Receives the description of each problem found while building a menu, instead of an exception.
    ''' </summary>
    Public Shared Property Report As Action(Of String) = Nothing

#End Region

#Region "Public Readonly Properties"

    Public MustOverride ReadOnly Property Is_Bar As Boolean

    Public ReadOnly Property Open_Commands As New Menu_List()

    Public ReadOnly Property Document_Commands As New Menu_List()

    Public ReadOnly Property Clipboard_Commands As New Menu_List()

    Public ReadOnly Property File_Commands As New Menu_List()

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' With no Action, this entry is left out by Escape_Offered unless it gains an Action or
    ''' submenus.
    ''' </summary>
    Public Property Escape_Command As Menu_Item = New Menu_Item("Show in File Explorer", CType(Nothing, Action))

    ''' <summary>
    ''' Shown across the top of the menu, empty for none.
    ''' </summary>
    Public Property Title() As String = ""

    ''' <summary>
    ''' The image shown with the title heading.
    ''' </summary>
    Public Property Title_Image() As Func(Of Image)

    ''' <summary>
    ''' In the strict mode, a problem with the menu throws an exception when its items are built.
    ''' Default is the Default_Strict.
    ''' </summary>
    Public Property Strict As Boolean = Default_Strict

    ''' <summary>
    ''' The descriptions of the items left out while the menu was last built.
    ''' </summary>
    Public ReadOnly Property Skipped As New List(Of String)

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Return the command of this menu that has this caption, Nothing when none. This includes
    ''' its Escape_Command.
    ''' </summary>
    Public Function Find(Caption As String) As Menu_Item

        ' Lists are searched in this order and the first match wins. The escape command is checked
        ' last.
        Dim The_One = Open_Commands.Named(Caption)

        The_One = If(The_One, Document_Commands.Named(Caption))
        The_One = If(The_One, Clipboard_Commands.Named(Caption))
        The_One = If(The_One, File_Commands.Named(Caption))

        If The_One IsNot Nothing Then

            Return The_One

        ElseIf Escape_Command IsNot Nothing _
        AndAlso Escape_Command.Caption = Caption Then

            Return Escape_Command

        Else

            Return Nothing

        End If

    End Function

    ''' <summary>
    ''' True if there is no usable command in any list and no usable escape command.
    ''' </summary>
    Public ReadOnly Property Is_Empty As Boolean
        Get
            Dim Something_Works As Func(Of Menu_List, Boolean) = Function(Block As Menu_List) _
                Block.Any(Function(One As Menu_Item) _
                    One IsNot Nothing AndAlso Not One.Is_Separator AndAlso One.Own_Problem() = "")

            ' An escape command counts only when offered and free of its own problem.
            Return Not Lists().Any(Something_Works) AndAlso
                   (Not Escape_Offered() OrElse Escape_Command.Own_Problem() <> "")
        End Get
    End Property

    Public Function Problem() As String

        Return Problem_(With_Escape:=True)

    End Function

    ''' <summary>
    ''' The first problem of any command, or a problem when more than one entry is the default.
    ''' Empty when there is none.
    ''' </summary>
    Private Function Problem_(With_Escape As Boolean) As String

        For Each Block In Me.Lists()

            For Each One In Block
                If One Is Nothing Then Continue For
                Dim Problem = One.Problem()
                If Problem <> "" Then Return Problem
            Next

        Next

        Dim Offered As Boolean = With_Escape AndAlso Escape_Offered()

        If Offered Then

            Dim Problem = Escape_Command.Problem()
            If Problem <> "" Then Return Problem

        End If

        ' Defaults are counted in all four lists, including Open commands that Open_Entry later
        ' merges.
        Dim Defaults As Integer = Lists().Sum(Function(Block As Menu_List) Block.Where(Function(One As Menu_Item) One IsNot Nothing AndAlso One.Is_Default).Count())

        ' The escape command counts only when it would be shown.
        If Offered AndAlso Escape_Command.Is_Default Then Defaults += 1

        If Defaults > 1 Then
            Return "More than one entry is the default; a double-click does only one thing."
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' A ready list, to be made the contents of the context menu or the bar panel's.
    ''' </summary>
    Public Function As_Items(Optional With_Escape As Boolean = True) As Menu_List

        ' Cleared first so that Skipped describes only this build.
        Skipped.Clear()

        If Strict Then

            ' Under Strict, the check runs before anything is built, so a failing menu produces no
            ' items and no report.
            Dim Problem = Problem_(With_Escape)
            If Problem <> "" Then Throw New InvalidOperationException(Problem)

        End If

        Dim Lists_ As New List(Of List(Of Menu_Item))

        Dim Top As New List(Of Menu_Item)
        Dim The_Open = Open_Entry()

        If The_Open IsNot Nothing Then Top.Add(The_Open)

        Top.AddRange(Usable(Document_Commands))

        Lists_.Add(Tidy(Top))
        Lists_.Add(Tidy(Usable(Clipboard_Commands)))
        Lists_.Add(Tidy(Usable(File_Commands)))

        ' The escape group is a single item and needs no Tidy.
        If With_Escape AndAlso Escape_Offered() Then Lists_.Add(Usable({Escape_Command}))

        Dim The_Items As New Menu_List
        Dim Begun = False

        For Each List_ In Lists_
            ' Only groups with a real entry are kept, so two separators never meet and no
            ' separator leads.
            If List_.Any(Function(One) Not One.Is_Separator) Then 'Empty groups are left out.

                If Begun Then The_Items.Add_Separator(Nothing)
                The_Items.AddRange(List_)

                Begun = True

            End If

        Next

        Dim Heading As Menu_Item

        ' A title is added only above real items, so a menu never consists of a heading alone.
        If Not String.IsNullOrWhiteSpace(Title) AndAlso The_Items.Count > 0 Then

            Heading = Menu_Item.Heading(Title)
            Heading.Image = Title_Image

            The_Items.Insert(0, Menu_Item.Separator())
            The_Items.Insert(0, Heading)

        End If

        ' Reports go out after building. A failing Report subscriber cannot stop the menu.
        For Each [Each] In Skipped
            Say("Left out of a menu: " & [Each])
        Next

        Return The_Items

    End Function

    ''' <summary>
    ''' Add the items of this menu to the collection, after a separator where it has items already.
    ''' </summary>
    Public Sub Populate(Into As ToolStripItemCollection)

        If Into Is Nothing Then Exit Sub

        ' As_Items clears Skipped, and under Strict it may throw.
        Dim Items As List(Of ToolStripItem) = Menu_Render.Items(As_Items(True))

        If Items.Count = 0 Then Exit Sub

        ' No separator is added to an empty collection or after an existing separator.
        If Into.Count > 0 AndAlso TypeOf Into.Item(Into.Count - 1) IsNot ToolStripSeparator Then _
            Into.Add(New ToolStripSeparator())

        Into.AddRange(Items.ToArray())

    End Sub

    ''' <summary>
    ''' Remove the document commands not common to each
    ''' </summary>
    Public Sub Keep_Common(Others As IEnumerable(Of Menu_Basic))

        If Others Is Nothing Then Exit Sub

        ' This stays Nothing when Others is empty, and then nothing is removed.
        Dim In_All As HashSet(Of String) = Nothing

        For Each One In Others

            ' A Nothing entry in Others contributes no captions, so intersecting with it removes
            ' every document command.
            Dim Captions As IEnumerable(Of String) = If(One IsNot Nothing,
                           One.Document_Commands.
                           Where(Function(One_ As Menu_Item) One_ IsNot Nothing AndAlso
                                                             One_.Is_Separator = False).
                           Select(Function(One_) One_.Caption),
                           Enumerable.Empty(Of String)())

            Dim Common As New HashSet(Of String)(Captions) 'Removes duplicates only.


            If In_All Is Nothing Then

                In_All = Common

            Else

                ' The HashSet uses its default comparer, so captions must match in case.
                In_All.IntersectWith(Common)

            End If

        Next

        If In_All IsNot Nothing Then

            ' Separators are never removed here, and this menu's own captions are not part of the
            ' intersection.
            Document_Commands.RemoveAll(
            Function(One As Menu_Item) One IsNot Nothing AndAlso
                                       One.Is_Separator = False AndAlso
                                       In_All.Contains(One.Caption) = False
            )

        End If

    End Sub

#End Region

#Region "Friend Shared Methods"

    ''' <summary>
    ''' Push a description out to the subscriber assigned to Report. A failing subscriber is ignored.
    ''' </summary>
    Friend Shared Sub Say(Text As String)

        Try

            Report?.Invoke(Text)

        Catch Ignore_ As Exception

        End Try

    End Sub

#End Region

#Region "Private Methods"

    Private Function Lists() As Menu_List()

        Return {Open_Commands, Document_Commands, Clipboard_Commands, File_Commands}

    End Function

    Private Function Escape_Offered() As Boolean

        ' An entry with neither an Action nor submenus would do nothing when chosen.
        Return Escape_Command IsNot Nothing AndAlso
               Escape_Command.Is_Separator = False AndAlso
               (Escape_Command.Action IsNot Nothing OrElse Escape_Command.Has_Submenus)

    End Function

    ''' <summary>
    ''' The entries of a list that can be shown, each pruned of what cannot.
    ''' </summary>
    Private Function Usable(Source As IEnumerable(Of Menu_Item)) As List(Of Menu_Item)

        Dim Result As New List(Of Menu_Item)

        For Each One In Source

            If One Is Nothing Then Continue For

            Dim Kept As Menu_Item = Pruned(One, 0)

            If Kept IsNot Nothing Then Result.Add(Kept)

        Next

        Return Result

    End Function

    ''' <summary>
    ''' One entry, or Nothing when nothing in it can be shown. An entry without problems is kept
    ''' whole; otherwise a copy of it keeps only the submenus that can be shown, checked the same
    ''' way at every depth.
    ''' </summary>
    Private Function Pruned(One As Menu_Item, Depth As Integer) As Menu_Item

        ' The depth check comes before anything else, so an entry that lists itself among its
        ' submenus stops here instead of recursing forever. Depths 0 to 12 are examined, and the
        ' 14th level is cut.
        If Depth > 12 Then

            Skipped.Add("'" & One.Caption & "' is nested more than 12 levels deep, or opens itself.")

            Return Nothing

        ElseIf One.Problem() = "" Then

            ' An entry with no problem at any depth is returned as the same object, not a copy.
            Return One 'Kept as a whole.

        End If

        Dim Own As String = One.Own_Problem()

        ' A problem of the entry itself cannot be cured by its submenus, so the whole entry goes.
        If Own <> "" Then

            Skipped.Add(Own)

            Return Nothing

        End If

        Dim Kept As New List(Of Menu_Item)

        For Each [Each] In One.Submenus

            If [Each] Is Nothing Then Continue For

            Dim Pruned_ As Menu_Item = Pruned([Each], Depth + 1)

            If Pruned_ IsNot Nothing Then Kept.Add(Pruned_)

        Next

        ' Keeping only separators counts as keeping nothing.
        If Kept.Any(Function(Kept_) Kept_.Is_Separator = False) = False Then

            Skipped.Add("'" & One.Caption & "' was left with nothing to open.")

            Return Nothing

        End If

        Dim Copy = One.Looking_Like(One.Caption)
        ' The returned entry opens only the submenus that survived pruning.
        Copy.Action = Nothing
        Copy.Submenus.AddRange(Kept)
        Return Copy

    End Function

    ''' <summary>
    ''' Drops leading and trailing separators and turns each run of separators into one new
    ''' separator. For example, {sep, A, sep, sep, B, sep} becomes {A, sep, B}.
    ''' </summary>
    Private Shared Function Tidy(Block As List(Of Menu_Item)) As List(Of Menu_Item)

        Dim Tidied As New List(Of Menu_Item)
        Dim Needs_Separator = False

        For Each One In Block

            If One.Is_Separator Then

                ' A separator seen before any item is dropped, because nothing precedes it.
                Needs_Separator = Tidied.Count > 0

            Else

                If Needs_Separator Then Tidied.Add(Menu_Item.Separator())

                Needs_Separator = False
                Tidied.Add(One)

            End If

        Next

        Return Tidied

    End Function

    Private Function Open_Entry() As Menu_Item

        Dim The_Candidates As New List(Of Menu_Item)

        ' Entries sharing a caption, compared by ordinal case, count as one candidate. The
        ' candidate is the first default among them, or otherwise the last one added.
        For Each [Each] In Usable(Open_Commands). _
            Where(Function(One As Menu_Item) One.Is_Separator = False). _
            GroupBy(Function(One As Menu_Item) One.Caption, StringComparer.Ordinal)

            Dim Chosen As Menu_Item = [Each].FirstOrDefault(Function(One) One.Is_Default)
            Chosen = If(Chosen, [Each].Last())
            The_Candidates.Add(Chosen)

        Next

        ' OrderBy keeps the order of equal ranks, so unlisted captions stay in the order they
        ' first appeared.
        The_Candidates = The_Candidates.OrderBy(Function(One As Menu_Item) Rank(One.Caption)).ToList

        If The_Candidates.Count = 0 Then

            Return Nothing

        ElseIf The_Candidates.Count > 1 Then

            ' With several candidates, each keeps its own caption under a single Open submenu.
            Return New Menu_Item("Open", The_Candidates)

        End If

        Dim Open_ = The_Candidates(0)

        ' A lone entry with submenus keeps its caption. Its submenus would otherwise sit under a
        ' plain Open.
        If Open_.Caption = "Open" OrElse Open_.Has_Submenus Then Return Open_

        Return Open_.Looking_Like("Open")

    End Function

    Private Shared Function Rank(Caption As String) As Integer

        ' For example, "View" ranks 1, and any unlisted caption ranks 3, after all listed ones.
        Dim Position = Array.IndexOf(Open_Order, Caption)

        If Position >= 0 Then Return Position Else Return Open_Order.Length

    End Function

#End Region

End Class
