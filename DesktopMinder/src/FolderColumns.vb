Imports System.Collections.Concurrent
Imports FenreVel

''' <summary>
''' One column of a folder window's file list: its key and caption, where
''' its value comes from (the shell, or a reader that opens the file),
''' whether the value can be changed, and how it is shown.
''' </summary>
Public Class FolderColumn
    ''' <summary>The column's stable identity.</summary>
    Public ReadOnly Key As String
    Public ReadOnly Caption As String

    ''' <summary>
    ''' The name the shell gives the column; empty when the column is read
    ''' by opening the file.
    ''' </summary>
    Public ReadOnly ShellName As String

    Public ReadOnly Alignment As HorizontalAlignment
    Public ReadOnly Width As Integer

    ''' <summary>The kinds of file the column belongs to.</summary>
    Public ReadOnly Kinds As FileKind()

    ''' <summary>Where the column sits among the others; lower ranks come first.</summary>
    Public ReadOnly Rank As Integer

    ''' <summary>Whether the column is shown until the user chooses otherwise.</summary>
    Public ReadOnly ByDefault As Boolean

    ''' <summary>
    ''' How to get the column's value from a file. Nothing for a column
    ''' the shell declares.
    ''' </summary>
    Public ReadOnly Reader As Func(Of String, String)

    ''' <summary>How to set the column's value on a file; nothing for a column that cannot be changed.</summary>
    Public Property Writer As Func(Of String, String, Boolean)

    Public Sub New(ByVal NewKey As String,
                   ByVal NewCaption As String,
                   ByVal NewShellName As String,
                   ByVal NewAlignment As HorizontalAlignment,
                   ByVal NewWidth As Integer,
                   ByVal ParamArray AppliesTo As FileKind())
        ' The short form gives rank 500, the same as RankRemarks, hidden by default and no reader.
        Me.New(NewKey, NewCaption, NewShellName, NewAlignment, NewWidth, 500, False, Nothing, AppliesTo)
    End Sub

    Public Sub New(ByVal NewKey As String,
                   ByVal NewCaption As String,
                   ByVal NewShellName As String,
                   ByVal NewAlignment As HorizontalAlignment,
                   ByVal NewWidth As Integer,
                   ByVal NewRank As Integer,
                   ByVal NewByDefault As Boolean,
                   ByVal NewReader As Func(Of String, String),
                   ByVal ParamArray AppliesTo As FileKind())
        Key = NewKey
        Caption = NewCaption
        ShellName = NewShellName
        Alignment = NewAlignment
        Width = NewWidth
        Rank = NewRank
        ByDefault = NewByDefault
        Reader = NewReader
        ' If no kinds are given, or Nothing is passed, the list is empty, so the column applies to
        ' every kind.
        Kinds = If(AppliesTo, Array.Empty(Of FileKind)())
    End Sub

    ''' <summary>A column read by opening the file with the given reader.</summary>
    Public Shared Function Read(ByVal Key As String,
                                ByVal Caption As String,
                                ByVal Rank As Integer,
                                ByVal Alignment As HorizontalAlignment,
                                ByVal Width As Integer,
                                ByVal ByDefault As Boolean,
                                ByVal Reader As Func(Of String, String),
                                ByVal ParamArray AppliesTo As FileKind()) As FolderColumn
        Return New FolderColumn(Key, Caption, "", Alignment, Width, Rank, ByDefault, Reader, AppliesTo)
    End Function

    ''' <summary>A column the shell itself declares, never read by opening the file.</summary>
    Public Shared Function Shell(ByVal Key As String,
                                 ByVal Caption As String,
                                 ByVal ShellName As String,
                                 ByVal Rank As Integer,
                                 ByVal Alignment As HorizontalAlignment,
                                 ByVal Width As Integer,
                                 ByVal ByDefault As Boolean,
                                 ByVal ParamArray AppliesTo As FileKind()) As FolderColumn
        Return New FolderColumn(Key, Caption, ShellName, Alignment, Width, Rank, ByDefault, Nothing, AppliesTo)
    End Function

    ''' <summary>How to decide whether this particular file's value can be changed.</summary>
    Public Property Editable As Func(Of String, Boolean)

    ''' <summary>The column's number, read from its text so sorting it orders by value rather than alphabetically; nothing when this column sorts as text.</summary>
    Public Property Measure As Func(Of String, Double?)

    ''' <summary>
    ''' How to tidy the column's value for its cell. Nothing when the value
    ''' shows as it is.
    ''' </summary>
    Public Property Tidy As Func(Of String, String)

    ''' <summary>The cell for the column's Said value, tidied if it must be.</summary>
    Public Function Shown(ByVal Said As String) As String
        ' Null and empty values are returned as they are, without calling Tidy.
        If Tidy Is Nothing OrElse String.IsNullOrEmpty(Said) Then Return Said
        Try
            Return Tidy(Said)
        Catch ex As Exception
            ' If tidying throws, the cell shows the raw value.
            Return Said
        End Try
    End Function

    ''' <summary>Whether this column's value can be changed on this file.</summary>
    Public Function WritableFor(ByVal FullPath As String) As Boolean
        ' Without a writer the column is never writable, whatever Editable says.
        If Writer Is Nothing Then Return False
        ' Without an Editable test, every file is writable.
        If Editable Is Nothing Then Return True
        Try
            Return Editable(FullPath)
        Catch ex As Exception
            ' If the test throws, the file counts as not writable.
            Return False
        End Try
    End Function

    ''' <summary>Whether the column belongs to the kind, an empty list of kinds belonging to every file.</summary>
    Public Function AppliesToKind(ByVal Kind As FileKind) As Boolean
        ' An empty kinds list means the column applies to every kind.
        If Kinds Is Nothing OrElse Kinds.Length = 0 Then Return True
        Return Kinds.Contains(Kind)
    End Function

    ''' <summary>Whether the shell itself declares the column.</summary>
    Public ReadOnly Property FromShell As Boolean
        Get
            ' A column with a reader is never counted as the shell's, even with a shell name.
            ' Type, Size and the other universal columns built with neither are neither FromShell
            ' nor Deferred.
            Return ShellName <> "" AndAlso Reader Is Nothing
        End Get
    End Property

    ''' <summary>Whether the column is read by opening the file.</summary>
    Public ReadOnly Property Deferred As Boolean
        Get
            Return Not Reader Is Nothing
        End Get
    End Property

End Class

''' <summary>
''' The columns of a folder window's file list: the universal ones every
''' file has and those each kind of file declares, in rank order.
''' </summary>
Public NotInheritable Class FolderColumns

    ''' <summary>
    ''' This class only holds shared members and cannot be created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>The key of the name column.</summary>
    Public Const NameKey As String = "Name"

    ' The ranks the columns are ordered by.
    Public Const RankTitle As Integer = 10
    Public Const RankAuthor As Integer = 20

    Public Const RankGenre As Integer = 30

    Public Const RankYear As Integer = 32

    Public Const RankRating As Integer = 40

    ''' <summary>
    ''' Ranks below 100 put a kind's columns ahead of the universal ones. The folder's rank of 5
    ''' puts it before all of them.
    ''' </summary>
    Public Const RankType As Integer = 100
    Public Const RankSize As Integer = 110
    Public Const RankModified As Integer = 120

    Public Const RankCreated As Integer = 122

    Public Const RankTaken As Integer = 124

    Public Const RankAttributes As Integer = 130

    Public Const RankOwner As Integer = 132

    Public Const RankLength As Integer = 200
    Public Const RankRate As Integer = 210
    Public Const RankFrequency As Integer = 220
    ''' <summary>
    ''' The executable's file and product version columns sit at 240 and 242.
    ''' </summary>
    Public Const RankVersion As Integer = 240

    Public Const RankWidth As Integer = 300
    Public Const RankHeight As Integer = 310
    Public Const RankCamera As Integer = 400
    Public Const RankRemarks As Integer = 500

    ''' <summary>The key of the folder column.</summary>
    Public Const FolderKey As String = "Folder"

    ''' <summary>The folder column's rank.</summary>
    Public Const RankFolder As Integer = 5

    ''' <summary>The flat listing's folder column.</summary>
    Public Shared ReadOnly FlatFolder As FolderColumn =
        New FolderColumn(FolderKey, "Folder", "", HorizontalAlignment.Left, 320, RankFolder, True, Nothing)

    ''' <summary>The columns every file has, whatever its kind.</summary>
    Public Shared ReadOnly Universal As New List(Of FolderColumn) From {
            New FolderColumn("Type", "Type", "", HorizontalAlignment.Left, 110, RankType, True, Nothing),
            New FolderColumn("Size", "Size", "", HorizontalAlignment.Right, 90, RankSize, True, Nothing),
            New FolderColumn("Modified", "Modified", "", HorizontalAlignment.Left, 140, RankModified, True, Nothing),
            New FolderColumn("Created", "Created", "", HorizontalAlignment.Left, 140, RankCreated, False, Nothing),
            New FolderColumn("Attributes", "Attributes", "", HorizontalAlignment.Left, 70, RankAttributes, False, Nothing),
            FolderColumn.Shell("Owner", "Owner", "Owner", RankOwner, HorizontalAlignment.Left, 130, False)}

    ''' <summary>The columns declared for each kind of file, remembered once found.</summary>
    Private Shared ReadOnly Declared As New ConcurrentDictionary(Of FileKind, FolderColumn())

    ''' <summary>The columns a kind of file offers without a viewer to open it: an application's version details.</summary>
    Private Shared ReadOnly Unopened As New Dictionary(Of FileKind, FolderColumn()) From {
        {FileKind.Application, {
            FolderColumn.Shell("FileDescription", "Description", "File description", 12, HorizontalAlignment.Left, 200, False, FileKind.Application),
            FolderColumn.Shell("ProductName", "Product", "Product name", 14, HorizontalAlignment.Left, 160, False, FileKind.Application),
            FolderColumn.Shell("Company", "Company", "Company", 20, HorizontalAlignment.Left, 150, False, FileKind.Application),
            FolderColumn.Shell("FileVersion", "File version", "File version", RankVersion, HorizontalAlignment.Left, 100, False, FileKind.Application),
            FolderColumn.Shell("ProductVersion", "Product version", "Product version", 242, HorizontalAlignment.Left, 100, False, FileKind.Application)}}}

    ''' <summary>The universal columns and those each present kind declares, each key once (a shown column taking the place of a hidden one), ordered by rank.</summary>
    Public Shared Function RelevantFor(ByVal Present As IEnumerable(Of FileKind)) As List(Of FolderColumn)
        ' The copy keeps the shared Universal list unchanged when seats are added or replaced.
        Dim Relevant As New List(Of FolderColumn)(Universal)
        ' The set drops kinds listed more than once. Present must not be Nothing, or the set
        ' constructor throws.
        For Each Kind As FileKind In New HashSet(Of FileKind)(Present)
            For Each Predeclared As FolderColumn In DeclaredFor(Kind)
                ' Keys match ignoring case. A default-shown column replaces a hidden one with the
                ' same key, universal ones included, such as Created. Otherwise the first column
                ' gathered keeps the seat.
                Dim Seat As Integer = Relevant.FindIndex(Function(C As FolderColumn) C.Key.Equals(Predeclared.Key, StringComparison.OrdinalIgnoreCase))
                If Seat < 0 Then
                    Relevant.Add(Predeclared)
                ElseIf Predeclared.ByDefault AndAlso Not Relevant(Seat).ByDefault Then
                    Relevant(Seat) = Predeclared
                End If
            Next
        Next
        ' The sort is stable, so columns of equal rank keep the order they were gathered in.
        Return Relevant.OrderBy(Function(C As FolderColumn) C.Rank).ToList()
    End Function

    ''' <summary>The keys of the relevant columns shown by default, in order.</summary>
    Public Shared Function DefaultsFor(ByVal Present As IEnumerable(Of FileKind)) As List(Of String)
        ' The keys come in rank order, because RelevantFor has already sorted them.
        Return RelevantFor(Present).Where(Function(C As FolderColumn) C.ByDefault).Select(Function(C As FolderColumn) C.Key).ToList()
    End Function

    ''' <summary>The column a key names for a file of the kind; nothing when no column carries the key.</summary>
    Public Shared Function Resolve(ByVal Key As String, ByVal Kind As FileKind) As FolderColumn
        If String.IsNullOrEmpty(Key) Then Return Nothing
        ' The universal columns first.
        Dim Column As FolderColumn = Universal.FirstOrDefault(Function(C As FolderColumn) C.Key.Equals(Key, StringComparison.OrdinalIgnoreCase))
        If Not Column Is Nothing Then Return Column
        ' A kind's column with the same key as a universal one is never returned here, even where
        ' RelevantFor would use it. The kind check drops a declared column whose kinds list leaves
        ' this kind out.
        Return DeclaredFor(Kind).FirstOrDefault(Function(C As FolderColumn) C.Key.Equals(Key, StringComparison.OrdinalIgnoreCase) AndAlso C.AppliesToKind(Kind))
    End Function

    ''' <summary>The columns a kind of file declares that apply to it, ordered by rank.</summary>
    Public Shared Function OfKind(ByVal Kind As FileKind) As List(Of FolderColumn)
        ' The result is a new list in rank order. Callers may change it without affecting the
        ' remembered columns.
        Return DeclaredFor(Kind).Where(Function(C As FolderColumn) C.AppliesToKind(Kind)).OrderBy(Function(C As FolderColumn) C.Rank).ToList()
    End Function


    ''' <summary>The first run of figures in a value; the value itself when it carries no figure.</summary>
    Public Shared Function Number(ByVal Said As String) As String
        If String.IsNullOrEmpty(Said) Then Return Said

        Dim I As Integer = 0
        Do While I < Said.Length AndAlso Not Char.IsDigit(Said(I))
            I += 1
        Loop

        ' A value with no digit comes back whole, not empty.
        If I >= Said.Length Then Return Said

        Dim S As Integer = I
        ' A point or comma counts only when a digit follows it. "Version 1.2.3 beta" gives
        ' "1.2.3", and "v2." gives "2".
        Do While I < Said.Length AndAlso (Char.IsDigit(Said(I)) OrElse ((Said(I) = "."c OrElse Said(I) = ","c) AndAlso I + 1 < Said.Length AndAlso Char.IsDigit(Said(I + 1))))
            I += 1
        Loop

        Return Said.Substring(S, I - S)
    End Function

    ''' <summary>The first figure in a value, divided by a second one after a slash; nothing when the value carries no figure.</summary>
    Public Shared Function Figure(ByVal Said As String) As Double?
        If String.IsNullOrEmpty(Said) Then Return Nothing

        Dim I As Integer = 0
        Do While I < Said.Length AndAlso Not Char.IsDigit(Said(I))
            I += 1
        Loop

        If I >= Said.Length Then Return Nothing

        Dim First As Double = Digits(Said, I)

        ' The slash must follow the first run directly and be followed by a digit. "1/250 sec"
        ' gives 0.004, but "1 / 250" gives 1.
        If I + 1 < Said.Length AndAlso Said(I) = "/"c AndAlso Char.IsDigit(Said(I + 1)) Then
            I += 1
            Dim Second As Double = Digits(Said, I)
            ' A zero divisor keeps the first figure, so "5/0" gives 5.
            If Second > 0 Then Return First / Second
        End If

        Return First
    End Function

    Private Shared Function Digits(ByVal Said As String, ByRef At As Integer) As Double
        Dim S As Integer = At
        Do While At < Said.Length AndAlso (Char.IsDigit(Said(At)) OrElse ((Said(At) = "."c OrElse Said(At) = ","c) AndAlso At + 1 < Said.Length AndAlso Char.IsDigit(Said(At + 1))))
            At += 1
        Loop

        Dim V As Double
        ' A comma is read as a decimal point, so "1,5" gives 1.5. A run that does not parse, such
        ' as "1.2.3", gives 0.
        Double.TryParse(Said.Substring(S, At - S).Replace(","c, "."c), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, V)
        Return V
    End Function

    ''' <summary>The text the type column shows for a kind of file.</summary>
    Public Shared Function TypeText(ByVal Kind As FileKind) As String
        Select Case Kind
            Case FileKind.Videos
                Return "Video"
            Case FileKind.Picture
                Return "Picture"
            Case FileKind.Web
                Return "Web Page"
            Case FileKind.Table
                Return "Table"
            Case Else
                Return Kind.ToString()
        End Select
    End Function

    ''' <summary>The plural name of a kind of file.</summary>
    Public Shared Function KindName(ByVal Kind As FileKind) As String
        Select Case Kind
            Case FileKind.Application
                Return "Applications"
            Case FileKind.PlainText
                Return "Text"
            Case FileKind.RichText
                Return "Rich Text"
            Case FileKind.Markup, FileKind.Web
                Return "Web Pages"
            Case FileKind.TablePage, FileKind.Table
                Return "Tables"
            Case FileKind.Spreadsheet
                Return "Spreadsheets"
            Case Else
                Return Kind.ToString()
        End Select
    End Function

    ''' <summary>The columns a kind of file declares, found once and remembered when there are any.</summary>
    Private Shared Function DeclaredFor(ByVal Kind As FileKind) As IEnumerable(Of FolderColumn)
        Dim Known As FolderColumn() = Nothing
        If Declared.TryGetValue(Kind, Known) Then Return Known

        Dim Fresh As FolderColumn() = Array.Empty(Of FolderColumn)()
        Try
            ' A kind with a viewer never falls back to the unopened columns, even when its
            ' describer gives none.
            If Document_Type_Registry.HasViewerFor(Kind) Then
                Dim Describer As Document_Base = Document_Type_Registry.DescriberFor(Kind)
                ' A describer that returns Nothing counts as declaring no columns.
                If Not Describer Is Nothing Then Fresh = If(Describer.Columns(), Array.Empty(Of FolderColumn)()).ToArray()
            ElseIf Unopened.ContainsKey(Kind) Then
                Fresh = Unopened(Kind)
            End If
        Catch ex As Exception
            ' A failed lookup gives no columns for this call only.
            Return Array.Empty(Of FolderColumn)()
        End Try

        ' Only a non-empty result is remembered, so a kind with no columns, or whose lookup threw,
        ' is looked up again on every call. Two threads may both compute a kind's columns; the
        ' last one stored wins.
        If Fresh.Length > 0 Then Declared(Kind) = Fresh
        Return Fresh
    End Function

End Class
