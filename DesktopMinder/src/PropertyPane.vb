#Region " A property group "

' A named piece of a property sheet, holding its rows in the order they
' show in.
Public Class PropertyGroup

    Public Property Caption As String = ""
    Public Property StartsOpen As Boolean = False
    Public ReadOnly Property Rows As New List(Of PropertyRow)

    Public Sub New(NewCaption As String)
        Caption = NewCaption
    End Sub

    ' A plain row standing name to value
    Public Function Add(Label As String, Optional Value As String = "") As PropertyRow
        Dim Row As New PropertyRow(Label, Value)
        Rows.Add(Row)
        Return Row
    End Function

    ' A row whose value is still being worked out
    Public Function AddPending(Label As String) As PropertyRow
        ' The placeholder text stands until the row's value is replaced.
        Dim Row As New PropertyRow(Label, "Calculating...") With {.Pending = True}
        Rows.Add(Row)
        Return Row
    End Function

    ' A row with a button that does something when pressed
    Public Function AddPress(Label As String, Button As String, Doing As Action) As PropertyRow
        Dim Row As New PropertyRow(Label, "") With {.Kind = RowKind.Press, .PressLabel = Button, .Press = Doing}
        Rows.Add(Row)
        Return Row
    End Function

    ' A row drawn as a gauge between a least and a most reading
    Public Function AddGauge(Label As String, Least As Double, Most As Double, Reading As Double, Middle As String, Under As String) As PropertyRow
        Dim Row As New PropertyRow(Label, "") With {.Kind = RowKind.Gauge, .Least = Least, .Most = Most, .Reading = Reading, .Middle = Middle, .Under = Under}
        Rows.Add(Row)
        Return Row
    End Function

    ' A row showing a picture, optionally taking files dropped on it
    Public Function AddPicture(Label As String, FullPath As String, Optional OnDrop As Func(Of IReadOnlyList(Of String), String) = Nothing, Optional Hint As String = "") As PropertyRow
        Dim Row As New PropertyRow(Label, FullPath) With {.Kind = RowKind.Picture, .OnDrop = OnDrop, .Hint = Hint}
        Rows.Add(Row)
        Return Row
    End Function

    ' A row with a tick box, enabled only when something answers the tick
    Public Function AddTick(Label As String, State As Boolean?, Optional Doing As Action(Of Boolean) = Nothing) As PropertyRow
        ' A Nothing state is kept as it is rather than taken as unticked.
        Dim Row As New PropertyRow(Label, "") With {.Kind = RowKind.Tick, .Ticked = State, .OnTick = Doing, .Enabled = Doing IsNot Nothing}
        Rows.Add(Row)
        Return Row
    End Function

    ' An editable text row
    Public Function AddText(Label As String, Value As String, Commit As Func(Of String, String), Optional MayBeEmpty As Boolean = False) As PropertyRow
        Dim Row As New PropertyRow(Label, Value) With {.Kind = RowKind.EditText, .OnEdit = Commit, .MayBeEmpty = MayBeEmpty}
        Rows.Add(Row)
        Return Row
    End Function

    ' An editable number row, kept between a least and a most
    Public Function AddNumber(Label As String, Value As String, Least As Double, Most As Double, Commit As Func(Of String, String), Optional Whole As Boolean = True, Optional MayBeEmpty As Boolean = False) As PropertyRow
        Dim Row As New PropertyRow(Label, Value) With {.Kind = RowKind.EditNumber, .OnEdit = Commit, .Least = Least, .Most = Most, .Whole = Whole, .MayBeEmpty = MayBeEmpty}
        Rows.Add(Row)
        Return Row
    End Function

    ' An editable row picking from a list of choices
    Public Function AddChoice(Label As String, Value As String, Choices As IEnumerable(Of String), Commit As Func(Of String, String), Optional MayBeEmpty As Boolean = False) As PropertyRow
        Dim Row As New PropertyRow(Label, Value) With {.Kind = RowKind.EditChoice, .OnEdit = Commit, .MayBeEmpty = MayBeEmpty}
        ' The choices are copied once, so later changes to the given sequence do not reach the
        ' row.
        Row.Choices.AddRange(Choices)
        Rows.Add(Row)
        Return Row
    End Function

    ' An editable date row; an empty text commits no date
    Public Function AddDate(Label As String, Value As Date?, Commit As Func(Of Date?, String), Optional MayBeEmpty As Boolean = True) As PropertyRow
        ' Unlike the other editable rows, a date may be empty by default.
        Dim Row As New PropertyRow(Label, If(Value.HasValue, PropertyRow.DayText(Value.Value), "")) With {.Kind = RowKind.EditDate, .MayBeEmpty = MayBeEmpty}
        Row.OnEdit = Function(Text As String) As String
                         Dim Answer As String
                         Dim Day As Date
                         ' Empty text commits Nothing without parsing; MayBeEmpty is not
                         ' consulted here.
                         If Text = "" Then
                             Answer = Commit.Invoke(Nothing)
                         ElseIf Not PropertyRow.TryDay(Text, Day) Then
                             ' Text that will not parse never reaches Commit, and this message
                             ' is the answer instead.
                             Answer = "That is not a date."
                         Else
                             Answer = Commit.Invoke(Day)
                         End If
                         Return Answer
                     End Function
        Rows.Add(Row)
        Return Row
    End Function

    ' An editable color row
    Public Function AddColor(Label As String, Value As Color, Commit As Func(Of Color, String)) As PropertyRow
        Dim Row As New PropertyRow(Label, PropertyRow.ColorText(Value)) With {.Kind = RowKind.EditColor}
        Row.OnEdit = Function(Text As String) As String
                         Dim Answer As String
                         Dim Shade As Color
                         ' Text that will not parse never reaches Commit, and this message is
                         ' the answer instead.
                         If Not PropertyRow.TryColor(Text, Shade) Then
                             Answer = "That is not a color."
                         Else
                             Answer = Commit.Invoke(Shade)
                         End If
                         Return Answer
                     End Function
        Rows.Add(Row)
        Return Row
    End Function

End Class

#End Region

#Region " A property sheet "

' A property sheet is the answer a document gives to 'what is this
' about', and the quick-look pane is one way of showing it.  The order
' of the groups is the order they show in.
Public Class PropertySheet

    ' The names of the common groups
    Public Const StorageGroup As String = "Storage"
    Public Const HandlingGroup As String = "Handling"
    Public Const ContentGroup As String = "Content"

    ' The name the sheet is headed with
    Public Property Title As String = ""

    ' The line under the name, the size for a file or such
    Public Property Subtitle As String = ""

    ' The sheet's picture
    Public Property Icon As Image = Nothing

    ' True when the facts of the clicked files are to be added beneath
    ' what the owning document gave.
    Public Property FileFactsFollow As Boolean = False

    ' The groups, in the order they show in.
    Public ReadOnly Property Groups As New List(Of PropertyGroup)

    ' Bring a group to the front, a storage drive leading with its own
    ' space
    Public Sub Lead(Caption As String)
        Dim Found = Groups.FirstOrDefault(Function(g) String.Equals(g.Caption, Caption, StringComparison.CurrentCultureIgnoreCase))
        ' Groups(0) can only be read here when Found was found, so the list is not empty; a
        ' group already in front is left alone.
        If Found IsNot Nothing AndAlso Groups(0) IsNot Found Then
            Groups.Remove(Found)
            Groups.Insert(0, Found)
        End If
    End Sub

    ' Find a group by name, adding it at the end when it is not there
    Public Function GroupNamed(Caption As String) As PropertyGroup
        Dim Found = Groups.FirstOrDefault(Function(g) String.Equals(g.Caption, Caption, StringComparison.CurrentCultureIgnoreCase))
        If Found IsNot Nothing Then Return Found
        Found = New PropertyGroup(Caption)
        Groups.Add(Found)
        Return Found
    End Function

End Class

#End Region

#Region " Property subjects "

' Works out the property sheet for a click: the speaking document's own
' sheet if it has one, otherwise one put together from the clicked
' files; nothing for an empty selection.
Public NotInheritable Class PropertySubjects

    ''' <summary>
    ''' Only the shared members are used; no instance is ever made.
    ''' </summary>
    Private Sub New()
    End Sub

    ' The properties of a clicked selection - the speaker's own sheet,
    ' or failing that the storage and folder facts of the clicked files
    ' together with what the describing document adds.  Nothing for an
    ' empty selection.
    Public Shared Function SheetFor(Clicked As IList(Of FileItem), Speaker As Document_Base, Describer As Func(Of Document_Base)) As PropertySheet
        Dim PageMade As PropertySheet = Nothing
        If Speaker IsNot Nothing Then
            ' A speaker whose OwnSubject throws is treated as having no sheet, so the click
            ' falls back to a sheet built from the clicked files.
            Try
                PageMade = Speaker.OwnSubject()
            Catch ex As Exception
                PageMade = Nothing
            End Try
        End If

        ' This test comes before the empty-selection check, so a speaker's own sheet is
        ' returned even when nothing is clicked.
        If PageMade IsNot Nothing Then
            ' The speaker's own sheet stands, with the clicked files'
            ' facts beneath when it asks for them
            If PageMade.FileFactsFollow Then Beneath(PageMade, Clicked)
            Return PageMade
        End If
        ' Nothing is returned only when there is neither a speaker's sheet nor a clicked file.
        If Clicked Is Nothing OrElse Clicked.Count = 0 Then Return Nothing

        ' No speaker's sheet: build one from the clicked files
        Dim Taken As New PropertySheet
        StorageFacts.Describe(Taken, Clicked)
        FolderFacts.Describe(Taken, Clicked)
        ' The describing document runs last, so the storage and folder groups already stand in
        ' Taken when it adds its own.
        Describer.Invoke().Describing(Taken, Clicked)
        Return Taken
    End Function

    ' Add the storage and folder facts of the clicked files to the
    ' speaker's own sheet, filling a gap in its title, subtitle and
    ' picture.  Each group is added whole, or its rows are joined to the
    ' group of the same name that stands.
    Private Shared Sub Beneath(Own As PropertySheet, Clicked As IList(Of FileItem))
        ' With no clicked files the speaker's sheet is left exactly as it came.
        If Clicked Is Nothing OrElse Clicked.Count = 0 Then Exit Sub
        Dim Got As New PropertySheet
        StorageFacts.Describe(Got, Clicked)
        FolderFacts.Describe(Got, Clicked)
        ' Only blanks are filled; a title, subtitle or picture the speaker gave always wins.
        If Own.Title = "" Then Own.Title = Got.Title
        If Own.Subtitle = "" Then Own.Subtitle = Got.Subtitle
        If Own.Icon Is Nothing Then Own.Icon = Got.Icon
        For Each Group As PropertyGroup In Got.Groups
            ' Captions are matched ignoring case in the current culture, as in GroupNamed, and
            ' the speaker's own caption is kept.
            Dim Taken = Own.Groups.FirstOrDefault(Function(g) String.Equals(g.Caption, Group.Caption, StringComparison.CurrentCultureIgnoreCase))
            If Taken Is Nothing Then
                ' The group itself is handed over rather than copied; Got is dropped
                ' afterwards, so nothing else holds it.
                Own.Groups.Add(Group)
            Else
                ' Joined rows follow the speaker's rows, keeping the speaker's order first.
                Taken.Rows.AddRange(Group.Rows)
            End If
        Next
    End Sub

End Class

#End Region
