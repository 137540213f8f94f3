' Saves the header or body picture into a folder's Customize.css while keeping the file's byte
' layout. Read loads the file into a SheetText along with its leading mark, newline style and
' indent unit. Apply hands that to Put or Taken, then writes the result back behind the same mark,
' deletes the file when nothing is left, or returns a message when it will not change it. Raw and
' Plain carry picture names between ordinary strings and the form the Latin1 helper gives the
' sheet text.
Imports System.IO
Imports System.Text

Partial Public NotInheritable Class CustomizeCss

    ''' <summary>
    ''' Returns an empty string on success or when there is nothing to change, otherwise a message
    ''' for the user; an empty or blank FileName removes the picture.
    ''' </summary>
    Public Shared Function Apply(Folder As String, Which As Look, FileName As String) As String
        FileName = If(FileName, "").Trim()

        ' The name goes into url('...') unescaped, and Resolved later cuts at ? or # and unescapes
        ' %, so names holding these characters could not be written and read back as the same
        ' file.
        If FileName <> "" AndAlso FileName.IndexOfAny({"'"c, """"c, "\"c, "("c, ")"c,
                                                       "#"c, "%"c, "?"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
            Return "The picture's name cannot be written into Customize.css: " & FileName &
                ". Rename the picture without ' "" \ ( ) # % ? in its name."
        End If
        If String.IsNullOrEmpty(Folder) OrElse Not Directory.Exists(Folder) Then
            Return "The page's folder is not there: " & Folder
        End If

        Try
            Dim Sheet = Read(Folder)
            If Sheet.NotUtf8 Then _
                Return "Customize.css is not saved as UTF-8 (it is UTF-16), which this editor does not change: save it as UTF-8 first."

            Dim Note As String = ""
            Dim Text = If(FileName = "",
                          Taken(Sheet, Which, Note),
                          Put(Sheet, Which, "url('" & Raw(FileName) & "')", Raw(FileName), Note))

            If Note <> "" Then
                Return "Customize.css already sets the " & WordFor(Which) &
                    " in a way this editor leaves alone: " & Note & "."
            End If
            ' Nothing here with an empty Note means there is no edit to make, so the file is left
            ' untouched.
            If Text Is Nothing OrElse (Sheet.Exists AndAlso Text = Sheet.Text) Then Return ""

            ' Removing the only rule can leave a blank sheet, which is deleted rather than saved
            ' empty.
            If Text.Trim() = "" Then
                If Sheet.Exists Then File.Delete(Sheet.Path)
                SiteStyles.Forget()
                Return ""
            End If

            ' The bytes kept in Mark go back in front of the new body, so a file that started with
            ' them still does.
            Dim Body = FenreVel.Net48.Latin1.GetBytes(Text)
            Dim Whole(0 To Sheet.Mark.Length + Body.Length - 1) As Byte
            Sheet.Mark.CopyTo(Whole, 0)
            Body.CopyTo(Whole, Sheet.Mark.Length)
            File.WriteAllBytes(Sheet.Path, Whole)
            SiteStyles.Forget()
            Return ""
        Catch ex As Exception
            Return "Customize.css could not be changed: " & ex.Message
        End Try
    End Function

    Private Shared Function Read(Folder As String) As SheetText
        Dim Sheet As New SheetText With {.Path = Path.Combine(Folder, SheetName)}
        If File.Exists(Sheet.Path) Then
            Dim All = File.ReadAllBytes(Sheet.Path)
            ' Three particular leading bytes are skipped and kept in Mark; the text starts after
            ' them.
            Dim Skip = If(All.Length >= 3 AndAlso All(0) = 239 AndAlso All(1) = 187 AndAlso All(2) = 191, 3, 0)
            Sheet.Exists = True
            ' NotUtf8 is set when the file opens with either of the two checked byte pairs or
            ' holds any zero byte, and Apply then refuses to edit.
            Sheet.NotUtf8 = (All.Length >= 2 AndAlso
                             ((All(0) = 255 AndAlso All(1) = 254) OrElse
                              (All(0) = 254 AndAlso All(1) = 255))) _
                            OrElse Array.IndexOf(All, CByte(0)) >= 0
            Sheet.Mark = All.Take(Skip).ToArray()
            Sheet.Text = FenreVel.Net48.Latin1.GetString(All, Skip, All.Length - Skip)
        End If
        If Sheet.Text.Trim() <> "" Then
            ' CRLF is chosen when the text holds any CRLF or no LF at all; a blank or missing
            ' sheet takes the newline style of the folder's page instead.
            Sheet.Newline = If(Sheet.Text.Contains(vbCrLf) OrElse Not Sheet.Text.Contains(vbLf),
                               vbCrLf, vbLf)
        Else
            Sheet.Newline = PageNewline(Folder)
        End If
        Sheet.Unit = IndentUnit(Sheet.Text)
        Return Sheet
    End Function

    ''' <summary>
    ''' Uses Default.aspx, or else the first .aspx file in the folder, with the same rule; the
    ''' result is CRLF when there is no page or it cannot be read.
    ''' </summary>
    Private Shared Function PageNewline(Folder As String) As String
        Try
            Dim Page As String = Path.Combine(Folder, "Default.aspx")
            If Not File.Exists(Page) Then Page = Directory.EnumerateFiles(Folder, "*.aspx").FirstOrDefault()
            If Page Is Nothing Then Return vbCrLf

            Dim Text = File.ReadAllText(Page)
            Return If(Text.Contains(vbCrLf) OrElse Not Text.Contains(vbLf), vbCrLf, vbLf)
        Catch
            Return vbCrLf
        End Try
    End Function

    ''' <summary>
    ''' Takes the indent step from the first declaration that starts its own line and is indented:
    ''' the part beyond the rule's own indent, or the whole indent when it doesn't extend the
    ''' rule's. A rule at two spaces with declarations at six gives four spaces; with no such
    ''' declaration the step is four spaces.
    ''' </summary>
    Private Shared Function IndentUnit(Text As String) As String
        If Text.Trim() = "" Then Return "    "
        For Each One As Rule In Scan(Text)
            Dim Depth = IndentOn(Text, One.Start)
            For Each Decl As Declaration In One.Declarations
                If Not StartsLine(Text, Decl.Start) Then Continue For
                Dim Shown = IndentOn(Text, Decl.Start)
                If Shown.Length > Depth.Length AndAlso Shown.StartsWith(Depth) Then _
                    Return Shown.Substring(Depth.Length)
                If Shown <> "" Then Return Shown
            Next
        Next
        Return "    "
    End Function

    ''' <summary>
    ''' Puts the name's UTF-8 bytes into the same form as Sheet.Text, so it can be compared with and
    ''' spliced into the sheet and is saved as UTF-8 by Apply; Plain reverses the two steps.
    ''' </summary>
    Private Shared Function Raw(Words As String) As String
        Return FenreVel.Net48.Latin1.GetString(Encoding.UTF8.GetBytes(Words))
    End Function

    Private Shared Function Plain(Bytes As String) As String
        Return Encoding.UTF8.GetString(FenreVel.Net48.Latin1.GetBytes(Bytes))
    End Function

    ''' <summary>
    ''' Only rules whose whole selector equals header or body, ignoring case, count, so a grouped
    ''' selector such as body, html is not matched; declarations come in text order.
    ''' </summary>
    Private Shared Function Images(Rules As List(Of Rule), Which As Look) As List(Of Declaration)
        Return Mine(Rules, Which).SelectMany(Function(One) One.Declarations).
            Where(Function(D) D.Name = "background-image").ToList()
    End Function

    Private Shared Function Shorthands(Rules As List(Of Rule), Which As Look) As List(Of Declaration)
        Return Mine(Rules, Which).SelectMany(Function(One) One.Declarations).
            Where(Function(D) D.Name = "background").ToList()
    End Function

    Private Shared Function Mine(Rules As List(Of Rule), Which As Look) As List(Of Rule)
        Dim Selector = SelectorOf(Which)
        Return Rules.Where(Function(One) String.Equals(One.Selector, Selector,
                                                       StringComparison.OrdinalIgnoreCase)).ToList()
    End Function

    ''' <summary>
    ''' Applies edits from the highest offset down, so each one's At still points into unchanged
    ''' text; the edits must not overlap.
    ''' </summary>
    Private Shared Function Changed(Text As String, Edits As List(Of Change)) As String
        For Each Edit As Change In Edits.OrderByDescending(Function(E) E.At)
            Text = Text.Remove(Edit.At, Edit.Length).Insert(Edit.At, Edit.Words)
        Next
        Return Text
    End Function

End Class
