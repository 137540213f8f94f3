Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

''' <summary>
''' A Visual Studio 2022 website project, updated item by item.
''' </summary>
''' <remarks>
''' The project file is plain text MSBuild. It is read straight from disk and
''' rewritten one line at a time, so everything but the items being changed is
''' left exactly as it was found. The byte order mark and the line break are
''' written back as they were found. A file name is written with <c>%XX</c>
''' escapes and read back with those escapes undone. What is added carries the
''' indentation of the items around it, either within an existing
''' <c>ItemGroup</c> or in an <c>ItemGroup</c> of its own before the project
''' closes.
''' </remarks>
Public NotInheritable Class WebSite_VisualStudio2022 : Inherits WebSite_Basic

  ''' <summary>
  ''' The kinds of item which point to files of the site.
  ''' </summary>
  Private Shared ReadOnly FileKinds() As String = {"Content", "Compile", "None", "EmbeddedResource"}

  ''' <summary>
  ''' The project file, line by line, in order.
  ''' </summary>
  Private Lines As New List(Of String)

  ''' <summary>
  ''' The line break the file is written with, taken from the file itself.
  ''' </summary>
  Private Newline As String = vbCrLf

  ''' <summary>
  ''' The byte order mark the file starts with, if any - written back only as it
  ''' was found.
  ''' </summary>
  Private Preamble() As Byte = Array.Empty(Of Byte)

  ''' <summary>
  ''' The lines which hold the items pointing to files.
  ''' </summary>
  Private ReadOnly Spans As New List(Of ItemSpan)

  ''' <summary>
  ''' The lines which hold an <c>ItemGroup</c> - so that an item can be placed
  ''' within one which is already there.
  ''' </summary>
  Private ReadOnly Groups As New List(Of GroupSpan)

  ''' <summary>
  ''' The line which closes the project - before which a group is made for a file
  ''' which has no item to join. -1 until the file is read.
  ''' </summary>
  Private ProjectCloseLine As Integer = -1

  Friend Sub New(NewRoot As String, NewProjectFile As String)
    MyBase.New(NewRoot, NewProjectFile)
  End Sub

  ''' <summary>
  ''' Reads the project file into <see cref="Lines"/>, noting where each item
  ''' and group stands.
  ''' </summary>
  Protected Overrides Sub LoadItems()

    ' A second read starts afresh. Otherwise the spans of the last read would stay and point at
    ' lines that may have moved.
    Lines.Clear()
    Spans.Clear()
    Groups.Clear()
    ProjectCloseLine = -1

    ' The project file is read as bytes, so that its byte order mark can be seen.
    Dim Bytes() As Byte = IO.File.ReadAllBytes(ProjectFile)

    ' The byte order mark - written back only as it was found.
    Dim Mark() As Byte = New UTF8Encoding(True).GetPreamble()
    ' Only the three bytes of the UTF-8 mark are looked for. A file shorter than three bytes is
    ' taken as unmarked.
    Dim Marked As Boolean = Bytes.Length >= 3 AndAlso
                            Bytes(0) = Mark(0) AndAlso Bytes(1) = Mark(1) AndAlso Bytes(2) = Mark(2)

    Preamble = If(Marked, Mark, Array.Empty(Of Byte))

    ' The mark is skipped in decoding, so the text does not begin with it and the first element's
    ' line matches the first entry of Lines.
    Dim Said As String = New UTF8Encoding(False).GetString(Bytes, Preamble.Length, Bytes.Length - Preamble.Length)

    ' The line breaks it is written back with - CR LF unless the file breaks with
    ' LF alone - and the file split to the lines it is worked on by.
    Newline = If(Said.Contains(vbCrLf) OrElse Not Said.Contains(ControlChars.Lf), vbCrLf, ControlChars.Lf)

    ' Every span indexes into Lines by the line number the XML reader gives, so this split must
    ' yield the same lines. A trailing break leaves an empty last entry, and the join on writing
    ' puts it back, so "a" CR LF becomes {"a", ""} and is written as "a" CR LF again.
    Lines.AddRange(Said.Split(New String() {Newline}, StringSplitOptions.None))

    ' The file read a second time as an XML document, for the structure, with
    ' the line of each element.
    Dim Root As XElement = XDocument.Parse(Said, LoadOptions.SetLineInfo).Root
    If Root Is Nothing Then Throw New FormatException("The project file has no root element.")

    ' Items are looked up in the namespace of the root, so a project that declares the MSBuild
    ' namespace is still read.
    Dim NS As XNamespace = Root.Name.Namespace

    ' With no closing tag found, this is the line the root opens on.
    ProjectCloseLine = LastLineOf(LineOf(Root), "Project")

    For Each Group As XElement In Root.Elements(NS + "ItemGroup")

      ' Every group is noted, even one with no file in it. Its kinds then stay empty and the
      ' search for a place passes it over.
      Dim Found As New GroupSpan With {.FirstLine = LineOf(Group)}
      Found.LastLine = LastLineOf(Found.FirstLine, "ItemGroup")
      Groups.Add(Found)

      For Each Item As XElement In Group.Elements()

        Dim Kind As String = Item.Name.LocalName
        ' Folder items are noted and spanned too. They are not file kinds, though, so a group
        ' holding only folders is never chosen as the fallback home of a new file.
        If Not FileKinds.Contains(Kind, StringComparer.OrdinalIgnoreCase) AndAlso
           Not String.Equals(Kind, "Folder", StringComparison.OrdinalIgnoreCase) Then Continue For

        Dim Include As XAttribute = Item.Attribute("Include")
        If Include Is Nothing OrElse String.IsNullOrWhiteSpace(Include.Value) Then Continue For

        ' A kind counts for the group only when its item names a path.
        Found.Kinds.Add(Kind)

        ' For example "Images%20Old/" becomes "Images Old\", and its relative path "Images Old"
        ' once the end slash is trimmed.
        Dim Written As String = Unescaped(Include.Value).Replace("/"c, "\"c)

        Dim Span As New ItemSpan With {.Kind = Kind,
                                       .RelativePath = Written.TrimEnd("\"c),
                                       .FirstLine = LineOf(Item)}

        Span.LastLine = LastLineOf(Span.FirstLine, Kind)

        ' A wildcard is an instruction rather than a file, and so stands for the
        ' files it spells out.
        Span.IsWildcard = (Written.IndexOfAny({"*"c, "?"c}) >= 0)

        Spans.Add(Span)

        ' The empty string when the item has no DependentUpon.
        Dim Code As String = If(Item.Element(NS + "DependentUpon")?.Value, "").Trim()

        ' The expanded files are noted, but the wildcard item itself is never struck out when
        ' written back.
        If Span.IsWildcard Then
          For Each File As String In Expanded(Written)
            Noted(Kind, File, True, "")
          Next

        Else
          Noted(Kind, Span.RelativePath, False, Code)
        End If

      Next Item

    Next Group

  End Sub

  ''' <summary>
  ''' The zero-based line an element is written on - zero, when the library gave
  ''' no line for it.
  ''' </summary>
  Private Shared Function LineOf(At As XElement) As Integer

    ' The reader counts lines from one, and Lines counts from zero.
    Dim LineInfo As IXmlLineInfo = At

    Return If(LineInfo.HasLineInfo(), LineInfo.LineNumber - 1, 0)

  End Function

  ''' <summary>
  ''' The last line of an element - the line its closing tag stands on, or the
  ''' line it opens on when it is closed there.
  ''' </summary>
  Private Function LastLineOf(FirstLine As Integer, Name As String) As Integer

    ' A line outside the file is handed back as it is.
    If FirstLine < 0 OrElse FirstLine >= Lines.Count Then Return FirstLine

    Dim Closing As String = "</" & Name

    Dim Opened As String = Lines(FirstLine)

    ' Closed on the same line, as these short items are.
    If Opened.Contains(Closing) OrElse Opened.TrimEnd.EndsWith("/>", StringComparison.Ordinal) Then Return FirstLine

    For Line As Integer = FirstLine + 1 To Lines.Count - 1
      ' The first closing tag of that name beneath the opening line ends the element.
      If Regex.IsMatch(Lines(Line), "^\s*" & Regex.Escape(Closing) & "\s*>") Then Return Line
    Next

    ' With no closing tag found, the element is taken to stand on its opening line alone.
    Return FirstLine

  End Function

  ''' <summary>
  ''' Undoes the <c>%XX</c> escapes of a file name as the project file writes it.
  ''' </summary>
  Public Shared Function Unescaped(Said As String) As String
    If String.IsNullOrEmpty(Said) OrElse Not Said.Contains("%"c) Then Return Said
    ' Only a % followed by two hex digits is undone, so "%28" gives "(" and a lone "%" stays as it
    ' is.
    Return Regex.Replace(Said, "%([0-9A-Fa-f]{2})",
                         Function(Hit As Match) ChrW(Convert.ToInt32(Hit.Groups(1).Value, 16)).ToString)
  End Function

  ''' <summary>
  ''' Escapes a file name before it is written into the project file - the
  ''' characters MSBuild treats as special become <c>%XX</c>.
  ''' </summary>
  Public Shared Function Escaped(Name As String) As String
    If String.IsNullOrEmpty(Name) Then Return ""
    Dim Out As New StringBuilder(Name.Length + 8)
    For Each Ch As Char In Name
      Select Case Ch
        ' The % sign is escaped too, so that undoing the escapes gives back the same name. For
        ' example "a(1).png" becomes "a%281%29.png". Every listed character is below 0x100, so two
        ' hex digits are enough.
        Case "$"c, "%"c, "@"c, "'"c, "("c, ")"c, ";"c, "*"c, "?"c
          Out.Append("%"c & AscW(Ch).ToString("x2"))
        Case Else
          Out.Append(Ch)
      End Select
    Next
    Return Out.ToString
  End Function

  ''' <summary>
  ''' Every file of the site spelt out by a wildcard expression such as
  ''' <c>Images\**\*.png</c>.
  ''' </summary>
  Private Function Expanded(Pattern As String) As IEnumerable(Of String)

    Dim Found As New List(Of String)

    Try

      ' For "Images\**\*.png" the folder is "Images\**" and the name "*.png".
      Dim Folder As String = FolderOf(Pattern)
      Dim Name As String = IO.Path.GetFileName(Pattern)

      Dim Descend As Boolean = Folder.Contains("**") OrElse Name = "**"
      If Name = "**" Then Name = "*"
      ' Everything from the "**" on is dropped, and the search then runs through every folder
      ' beneath. Here that leaves "Images".
      If Folder.Contains("**") Then Folder = Folder.Substring(0, Folder.IndexOf("**", StringComparison.Ordinal)).TrimEnd("\"c)

      ' A wildcard left in the folder part spells out no files here.
      If Folder.IndexOfAny({"*"c, "?"c}) >= 0 Then Return Found

      Dim Full As String = FullPathOf(Folder)
      If Not IO.Directory.Exists(Full) Then Return Found

      For Each File As String In IO.Directory.EnumerateFiles(Full, Name,
                                                             If(Descend, IO.SearchOption.AllDirectories, IO.SearchOption.TopDirectoryOnly))

        Dim Relative As String = RelativeTo(File)
        ' A file for which no relative path is given is left out.
        If Relative <> "" Then Found.Add(Relative)
      Next

    Catch ex As Exception
      ' Any failure gives the files found up to that point.
      Return Found
    End Try

    Return Found

  End Function

  ''' <summary>
  ''' What Visual Studio names an item of a given file - <c>Compile</c> for code,
  ''' <c>EmbeddedResource</c> for a resources file, <c>None</c> for a publish
  ''' profile, a settings file or <c>packages.config</c>, and <c>Content</c> for
  ''' everything else. Code behind a page is dependent upon that page when the
  ''' page is beside it.
  ''' </summary>
  Protected Overrides Function KindFor(RelativePath As String, ByRef DependentUpon As String) As String

    ' Cleared first, since it is handed back by reference whatever kind is returned.
    DependentUpon = ""

    Dim Name As String = IO.Path.GetFileName(RelativePath)
    Dim Extension As String = IO.Path.GetExtension(Name).ToLowerInvariant

    Select Case Extension

      Case ".vb", ".cs"
        ' A code behind was written to go with a page: dependent upon it, when it
        ' is beside it on disk.
        Dim Page As String = PageOf(Name)
        ' For example "Default.aspx.vb" depends upon "Default.aspx" only when that file is in the
        ' same folder on disk.
        If Page <> "" AndAlso IO.File.Exists(IO.Path.Combine(FullPathOf(FolderOf(RelativePath)), Page)) Then
          DependentUpon = Page
        End If
        Return "Compile"

      Case ".resx"
        Return "EmbeddedResource"

      Case ".pubxml", ".settings", ".myapp"
        Return "None"

    End Select

    ' Checked after the extensions, since ".config" matches none of them.
    If String.Equals(Name, "packages.config", StringComparison.OrdinalIgnoreCase) Then Return "None"

    Return "Content"

  End Function

  ''' <summary>
  ''' The page a code behind - a <c>...Designer.vb</c> or a plain code behind -
  ''' was written for, or the empty string when the file is not one.
  ''' </summary>
  Private Shared Function PageOf(CodeName As String) As String
    ' "Site.master.designer.vb" gives "Site.master", "Default.aspx.cs" gives "Default.aspx", and
    ' "Module.vb" gives "".
    Dim Hit As Match = Regex.Match(CodeName, "^(.+\.(aspx|ascx|master|ashx|asax))(\.designer)?\.(vb|cs)$", RegexOptions.IgnoreCase)
    Return If(Hit.Success, Hit.Groups(1).Value, "")
  End Function

  ''' <summary>
  ''' Where the publish profiles of the site are kept.
  ''' </summary>
  Protected Overrides Function ProfileFolders() As IEnumerable(Of String)
    Return {"My Project\PublishProfiles", "Properties\PublishProfiles"}
  End Function

  ''' <summary>
  ''' Writes the pending changes back to the project file. An item that is
  ''' dropped is struck out from its first line to its last, and one that is added
  ''' is written after the item which sits most like it, or in an
  ''' <c>ItemGroup</c> of its own before the project closes when there is no
  ''' group to put it in.
  ''' </summary>
  Protected Overrides Function WriteItems() As String

    If Lines.Count = 0 Then Return "The project file was not read."

    ' Removed holds line numbers. Added holds the lines to go in, keyed by the line they follow.
    Dim Removed As New HashSet(Of Integer)
    Dim Added As New Dictionary(Of Integer, List(Of String))

    ' What is struck out - the matching item of a file, from its first line to its
    ' last.
    For Each Change As ItemChange In Pending
      If Change.Added Then Continue For
      For Each Span As ItemSpan In Spans
        ' Every matching span is struck, so an item written twice goes in both places. Wildcard
        ' items are never struck.
        If Not Span.IsWildcard AndAlso
           String.Equals(Span.Kind, Change.Kind, StringComparison.OrdinalIgnoreCase) AndAlso
           String.Equals(Span.RelativePath, Change.RelativePath, StringComparison.OrdinalIgnoreCase) Then
          For Line As Integer = Span.FirstLine To Span.LastLine
            Removed.Add(Line)
          Next
        End If
      Next
    Next

    ' What is made - the lines a file comes in on, placed after the line which is
    ' to go before them.
    For Each Change As ItemChange In Pending
      If Not Change.Added Then Continue For

      ' Spans being struck are passed over, so a new item does not take its place from an item
      ' that is going.
      Dim After As Integer = AnchorFor(Change, Removed)
      Dim Indent As String = IndentAt(After)
      Dim Drawn As List(Of String) = ElementLines(Change, Indent)

      ' No fitting group - the file gets one of its own before the project
      ' closes.
      If After < 0 Then
        ' Placed just before the closing line. The group sits two spaces inside the project's
        ' indentation and the item two more.
        After = ProjectCloseLine - 1
        Dim GroupIndent As String = IndentOf(Lines(ProjectCloseLine)) & "  "
        Drawn = ElementLines(Change, GroupIndent & "  ")
        ' Each change with no fitting group gets a group of its own, even when several fall back
        ' in one write.
        Drawn.Insert(0, GroupIndent & "<ItemGroup>")
        Drawn.Add(GroupIndent & "</ItemGroup>")
      End If

      Dim Joining As List(Of String) = Nothing
      If Not Added.TryGetValue(After, Joining) Then
        Joining = New List(Of String)
        Added(After) = Joining
      End If
      ' Changes sharing an anchor go in the order they were pending.
      Joining.AddRange(Drawn)

    Next

    Dim Written As New List(Of String)(Lines.Count + 8)

    For Line As Integer = 0 To Lines.Count - 1
      If Not Removed.Contains(Line) Then Written.Add(Lines(Line))
      Dim Made As List(Of String) = Nothing
      ' Added lines go in even when the anchor line itself was struck, since this lookup runs
      ' either way.
      If Added.TryGetValue(Line, Made) Then Written.AddRange(Made)
    Next

    ' The body is encoded without a mark, and the mark is put in front only when the file had one.
    Dim NewBody() As Byte = New UTF8Encoding(False).GetBytes(String.Join(Newline, Written))

    Dim NewBytes(Preamble.Length + NewBody.Length - 1) As Byte
    Preamble.CopyTo(NewBytes, 0)
    NewBody.CopyTo(NewBytes, Preamble.Length)

    Dim Temporary As String = ProjectFile & ".part"
    Dim Complaint As String = SideFile.Written(Temporary, NewBytes)
    ' When the side file could not be written, nothing is swapped and the project file stays as it
    ' was.
    If Complaint <> "" Then Return "The project file could not be written: " & Complaint

    Return SideFile.Swapped(Temporary, ProjectFile, "The project file")

  End Function

  ''' <summary>
  ''' The line an added file ought to come in straight beneath: the last line of
  ''' the item of the same kind whose folder holds the file most closely. With no
  ''' such item, the line before the end of a group holding that kind, or failing
  ''' that of a group holding any file. Negative when the project file names no
  ''' place for it.
  ''' </summary>
  Private Function AnchorFor(Change As ItemChange, Removed As HashSet(Of Integer)) As Integer

    Dim Folder As String = FolderOf(Change.RelativePath)

    Dim Best As ItemSpan = Nothing
    Dim BestDepth As Integer = -1

    For Each Span As ItemSpan In Spans
      ' A span being struck is known by its first line.
      If Not String.Equals(Span.Kind, Change.Kind, StringComparison.OrdinalIgnoreCase) OrElse Removed.Contains(Span.FirstLine) Then Continue For

      Dim Pointed As String = FolderOf(Span.RelativePath)

      ' A file in a folder does not sit with an item in the project root.
      If Pointed = "" AndAlso Folder <> "" Then Continue For

      If Not Beneath(Folder, Pointed) Then Continue For

      ' For example "" gives 0, "Images" gives 1 and "Images\Icons" gives 2.
      Dim Depth As Integer = If(Pointed <> "", Pointed.Count(Function(C As Char) C = "\"c) + 1, 0)
      ' Between equally deep items the later one wins, so the new item lands beneath the last of
      ' them.
      If Depth > BestDepth OrElse (Depth = BestDepth AndAlso Best IsNot Nothing AndAlso Span.LastLine > Best.LastLine) Then
        Best = Span
        BestDepth = Depth
      End If
    Next

    If Best IsNot Nothing Then Return Best.LastLine

    ' No item to sit with - the end of the right kind's group, or failing that the
    ' end of the first group which holds any file of the site.
    For Each Group As GroupSpan In Groups
      ' A group closed on its opening line has no inside to write into. The line before its
      ' closing tag is the last line within it.
      If Group.Kinds.Contains(Change.Kind) AndAlso Group.LastLine > Group.FirstLine Then Return Group.LastLine - 1
    Next

    For Each Group As GroupSpan In Groups
      ' The kinds of a group are compared without regard to case.
      If Group.Kinds.Overlaps(FileKinds) AndAlso Group.LastLine > Group.FirstLine Then Return Group.LastLine - 1
    Next

    Return -1

  End Function

  ''' <summary>
  ''' The indentation of an item written after the given line - that of the line
  ''' itself, one step further in when the line is empty or opens an
  ''' <c>ItemGroup</c>.
  ''' </summary>
  Private Function IndentAt(Anchor As Integer) As String

    ' Four spaces when there is no line to follow.
    If Anchor < 0 OrElse Anchor >= Lines.Count Then Return "    "

    Dim Line As String = Lines(Anchor)

    If Line.Trim = "" OrElse Line.TrimStart.StartsWith("<ItemGroup", StringComparison.Ordinal) Then
      Return IndentOf(Line) & "  "
    End If

    Return IndentOf(Line)

  End Function

  ''' <summary>
  ''' The tabs and spaces which stand before the first word of a line.
  ''' </summary>
  Private Shared Function IndentOf(Line As String) As String
    ' For example "    <Content" gives "    ".
    Return Line.Substring(0, Line.Length - Line.TrimStart.Length)
  End Function

  ''' <summary>
  ''' The lines an item is written with: an "Include" with the escaped relative
  ''' path, and, when the file depends upon another, its
  ''' <c>DependentUpon</c> and, for the code behind of a page, its
  ''' <c>SubType</c>.
  ''' </summary>
  Private Shared Function ElementLines(Change As ItemChange, Indent As String) As List(Of String)

    ' The MSBuild escapes must come first. Escaping for XML first would turn the ";" of "&amp;"
    ' into "%3b".
    Dim Written As String = XmlText(Escaped(Change.RelativePath))

    Dim Drawn As New List(Of String)

    If Change.DependentUpon = "" Then
      Drawn.Add(Indent & "<" & Change.Kind & " Include=""" & Written & """ />")
      Return Drawn
    End If

    Drawn.Add(Indent & "<" & Change.Kind & " Include=""" & Written & """>")
    ' DependentUpon is escaped for XML only, not for MSBuild.
    Drawn.Add(Indent & "  <DependentUpon>" & XmlText(Change.DependentUpon) & "</DependentUpon>")

    ' A code behind of an Active Server Page names what kind of file it is.
    If Regex.IsMatch(Change.RelativePath, "\.(aspx|ascx|master)\.(vb|cs)$", RegexOptions.IgnoreCase) Then
      Drawn.Add(Indent & "  <SubType>ASPXCodeBehind</SubType>")
    End If

    Drawn.Add(Indent & "</" & Change.Kind & ">")

    Return Drawn

  End Function

  ''' <summary>
  ''' Text made safe to stand in XML - <c>&amp;</c>, <c>&lt;</c>, <c>&gt;</c> and
  ''' quotes escaped.
  ''' </summary>
  Private Shared Function XmlText(Words As String) As String
    ' The ampersand goes first, so the entities made after it are not escaped a second time.
    Return Words.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;")
  End Function

  ''' <summary>
  ''' One item of the project file - what was written and the lines it stands on.
  ''' </summary>
  Private NotInheritable Class ItemSpan

    Public Kind As String
    Public RelativePath As String

    ''' <summary>
    ''' It writes a wildcard - an instruction rather than a file.
    ''' </summary>
    Public IsWildcard As Boolean

    ''' <summary>
    ''' Indexes into Lines from zero, and the last line is included.
    ''' </summary>
    Public FirstLine As Integer
    Public LastLine As Integer

  End Class

  ''' <summary>
  ''' One <c>ItemGroup</c> of the project file - the lines it stands on, and the
  ''' kinds of item it holds.
  ''' </summary>
  Private NotInheritable Class GroupSpan

    Public FirstLine As Integer
    Public LastLine As Integer

    ''' <summary>
    ''' Kinds are compared without regard to case.
    ''' </summary>
    Public ReadOnly Kinds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

  End Class

End Class
