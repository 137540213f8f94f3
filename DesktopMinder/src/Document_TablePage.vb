Imports FenreVel

''' <summary>The document view of a <c>.table</c> file — a page whose body is a table, edited in place.</summary>
<Opens(FileKind.TablePage)>
Public Class Document_TablePage
    Inherits Document_Html

    '''<summary>True when the file held no table at all, so an empty two-by-two one was put on the page and it opens for editing.</summary>
    Private OpenedEmpty As Boolean = False

    '''<summary>The whole page holding a table — the framing around the table part.</summary>
    Public Shared Function PageOf(Title As String, TableMarkup As String) As String
        ' The table markup goes into the body exactly as given, with no escaping; only the title
        ' is escaped, and a null title gives an empty title element.
        Dim H As New System.Text.StringBuilder

        H.Append("<!DOCTYPE html>").Append(vbLf)
        H.Append("<html>").Append(vbLf).Append("<head>").Append(vbLf)
        H.Append("<meta charset=""utf-8"">").Append(vbLf)
        H.Append("<title>").Append(HtmlEntities.Text(If(Title, ""))).Append("</title>").Append(vbLf)
        H.Append("<style>").Append(vbLf)
        H.Append("table { border-collapse: collapse; }").Append(vbLf)
        H.Append("td, th { border: 1px solid #999999; padding: 4px 8px; vertical-align: top; }").Append(vbLf)
        H.Append("</style>").Append(vbLf)
        H.Append("</head>").Append(vbLf).Append("<body>").Append(vbLf)
        H.Append(TableMarkup).Append(vbLf)
        H.Append("</body>").Append(vbLf).Append("</html>").Append(vbLf)

        Return H.ToString
    End Function

    '''<summary>A brand-new page with an empty two-by-two table in it ready to fill.</summary>
    Public Shared Function EmptyPage(Title As String) As String
        Return PageOf(Title, New Table_Basic(2, 2).ToHtml)
    End Function

    '''<summary>Read this page — a table in the file goes through as it is, and a file held with no table is given an empty two-by-two.</summary>
    Protected Overrides Function ReadPage(NewItem As FileItem) As String
        Dim Text As String = System.IO.File.ReadAllText(NewItem.FullName)
        ' This is a plain, case-insensitive text search for "<table" anywhere in the file. The
        ' zero-byte file that Blank writes has none, so it opens as the empty two-by-two page.
        OpenedEmpty = (Text.IndexOf("<table", StringComparison.OrdinalIgnoreCase) < 0)
        If OpenedEmpty Then Return EmptyPage(System.IO.Path.GetFileNameWithoutExtension(NewItem.FullName))
        Return Text
    End Function

    '''<summary>A page opened on a file that held no table starts in editing, for there is nothing on it to view; anything else
    ''' opens as it always does.</summary>
    Public Overrides ReadOnly Property DefaultMode As DocumentMode
        Get
            ' The empty-table flag is consulted only once an item is loaded; until then the base
            ' mode applies.
            If OpenedEmpty AndAlso Item IsNot Nothing Then Return DocumentMode.Edit
            Return MyBase.DefaultMode
        End Get
    End Property

    '''<summary>A page holding a table is opened in the box, where the table is edited in place.</summary>
    Protected Overrides ReadOnly Property ReadsInBox As Boolean
        Get
            Return True
        End Get
    End Property

    '''<summary>The box shows the table on its own.</summary>
    Protected Overrides Function BuiltDisplay() As Control
        Dim Display As Control = MyBase.BuiltDisplay()

        ' This is set after the base display is built, so it acts on the box that the base call
        ' made.
        Box.TableOnly = True

        Return Display
    End Function

    '''<summary>This page is not kept in step with the file name, or it would keep changing the name under the person as they type.</summary>
    Protected Overrides Function KeepsNameFromTitle() As Boolean
        Return False
    End Function

    '''<summary>A fresh table page — named "Table" and written as an empty file.</summary>
    Public Overrides Function Blank() As NewFile
        ' The file is written with zero bytes. ReadPage then turns it into an empty two-by-two
        ' page, which opens in editing.
        Return New NewFile("Table", ".table", Sub(FullPath) System.IO.File.WriteAllBytes(FullPath, Array.Empty(Of Byte)), "Text", 3, "Table")
    End Function

    '''<summary>The table-page badge.</summary>
    Public Overrides Function Badge(Side As Integer) As System.Drawing.Image
        Return TableFaces.TablePage(Side)
    End Function

    '''<summary>A table page can be made into a delimited file — comma-separated or tab-separated — written out next to it.</summary>
    Protected Overrides Sub Declare_Commands(Declared As Menu_Commands)
        MyBase.Declare_Commands(Declared)

        Dim Convert As Menu_Item = Declared.Document_Commands.Submenu("Convert to")
        For Each Comma As Boolean In {True, False}
            ' Each item's handlers hold their own copy of the flag, so the comma item always makes
            ' CSV and the tab item TSV.
            Dim TheComma As Boolean = Comma
            Convert.Submenus.Add_With(If(TheComma, "Comma-Separated (.csv)", "Tab-Separated (.tsv)"),
                Sub(S) FileConversions.Convert(DelimitedEntry(TheComma), S.First, S.Owner),
                Function(S) S.Single_ AndAlso CanMakeDelimited(S.First))
        Next
    End Sub

    '''<summary>A table page can be made into a delimited file exactly when it is one — a <c>.table</c> that is really there.</summary>
    Public Shared Function CanMakeDelimited(FullPath As String) As Boolean
        ' Any exception from a path that cannot be handled gives False, so the menu check never
        ' throws.
        Try
            Return String.Equals(System.IO.Path.GetExtension(FullPath), ".table", StringComparison.OrdinalIgnoreCase) AndAlso
            System.IO.File.Exists(FullPath)
        Catch Ex As Exception
            Return False
        End Try
    End Function

    '''<summary>The entry that turns a table page into a delimited file of one kind or the other.</summary>
    Public Shared Function DelimitedEntry(Comma As Boolean) As FileConversions.Entry
        Return New FileConversions.Entry(
            If(Comma, "Comma-Separated (.csv)", "Tab-Separated (.tsv)"),
            AddressOf CanMakeDelimited,
            Function(P) MakeDelimited(P, Comma))
    End Function

    '''<summary>Write this table page out as a delimited file of this kind, named after the page with the new suffix and a
    '''counter added if that name is taken, the table's headings, if it has any, recorded in the folder's settings,
    '''and hand back the new file's full path.</summary>
    Public Shared Function MakeDelimited(FullPath As String, Comma As Boolean) As String
        Dim Table As Table_Basic = Table_Basic.FromHtml(System.IO.File.ReadAllText(FullPath))
        ' Nothing has been written yet when this throws, so a file with no table leaves no partial
        ' output.
        If Table Is Nothing Then Throw New InvalidOperationException("There is no table in this file.")
        Dim Suffix As String = If(Comma, ".csv", ".tsv")

        Dim Folder As String = System.IO.Path.GetDirectoryName(FullPath)
        Dim Name As String = System.IO.Path.GetFileNameWithoutExtension(FullPath)
        Dim Target As String = System.IO.Path.Combine(Folder, Name & Suffix)
        ' Numbering starts at 2. With "Sheet.csv" taken the next try is "Sheet (2).csv", then
        ' "Sheet (3).csv". A folder of that name counts as taken too.
        Dim Number As Integer = 2
        Do While System.IO.File.Exists(Target) OrElse System.IO.Directory.Exists(Target)
            Target = System.IO.Path.Combine(Folder, Name & " (" & Number & ")" & Suffix)
            Number += 1
        Loop

        ' The format comes from the target's suffix, so Suffix alone decides between comma and
        ' tab.
        Table_Basic.WriteFile(Target, Table, TableFileFormat.ForPath(Target))

        ' The delimited file is already written, so a failure in the folder settings is swallowed
        ' and Target is still returned.
        Try
            ' This gives "Row,Column", "Row", "Column" or "". Settings are touched only when the
            ' table has headings.
            Dim Saying As String = String.Join(",", {If(Table.HeadingRow, "Row", ""), If(Table.HeadingColumn, "Column", "")}.Where(Function(W) W <> ""))
            If Saying <> "" Then
                Dim F As New Folder_Settings(Folder)
                F.SetTableHeadings(System.IO.Path.GetFileName(Target), Saying)
                F.Save()
            End If
        Catch Ex As Exception
            ' folder settings that will not take the headings do not fail the file
        End Try

        Return Target
    End Function
End Class
