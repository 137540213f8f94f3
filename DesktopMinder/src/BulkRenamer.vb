Option Strict On

Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
'''     Works out the new name of each thing by the rules of a bulk
'''     renaming, in the order of the numbered groups (1 to 11), for the
'''     things the filters (12) let through, and says what stands in the
'''     way: a name no file can have, or two things coming to one name.
'''     Nothing on the disk is touched.
''' </summary>
Public NotInheritable Class BulkRenamer

    ''' <summary>
    ''' The class only holds shared members, so the constructor is private and nothing makes an
    ''' instance of it.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    '''     A folder and a name within it, joined, whatever the name
    '''     holds.
    ''' </summary>
    Public Shared Function Join(Parent As String, Name As String) As String
        ' Joined by hand, as Path.Combine refuses a name with characters no path may hold, and
        ' such a name must still be shown and reported.
        If String.IsNullOrEmpty(Parent) Then Return If(Name, "")
        ' A parent that already ends in either separator is joined without adding another, so
        ' "C:\" and "a.jpg" give "C:\a.jpg", while "C:\Pics" and "a.jpg" give "C:\Pics\a.jpg".
        If Parent.EndsWith(IO.Path.DirectorySeparatorChar) OrElse Parent.EndsWith(IO.Path.AltDirectorySeparatorChar) Then Return Parent & Name
        Return Parent & IO.Path.DirectorySeparatorChar & Name
    End Function

    ''' <summary>
    '''     The new name of every thing, in the order given.
    ''' </summary>
    ''' <param name="Items">The things, in the order they are shown.</param>
    ''' <param name="Rules">The rules.</param>
    ''' <param name="Now_">The time taken as now, for Today's date.</param>
    ''' <param name="NamesIn">The names already in a folder.</param>
    Public Shared Function Plan(Items As IList(Of BulkItem), Rules As BulkRules, Now_ As Date,
                                NamesIn As Func(Of String, IEnumerable(Of String))) As BulkPlan
        ' Every item gets a BulkChange in the plan, in the order given, even one the filters turn
        ' away. Only the items that pass are named by NameFor. Settle then checks the whole plan
        ' and gathers each item's problem into Problems.
        Dim Made As New BulkPlan
        Dim Found As Regex = Nothing
        Dim Mask As Regex = Nothing
        Try
            ' Rule 1 runs only when it is on and has a pattern. The pattern is built without
            ' options, so it matches case as written.
            If Rules.RegExOn AndAlso Rules.RegExMatch <> "" Then Found = New Regex(Rules.RegExMatch)
        Catch Bad As ArgumentException
            Made.Problems.Add("The regular expression cannot be read: " & Bad.Message)
        End Try
        Try
            Mask = MaskOf(Rules)
        Catch Bad As ArgumentException
            Made.Problems.Add("The filter's regular expression cannot be read: " & Bad.Message)
        End Try

        Dim Counted As Integer = 0
        ' This holds the next place in each folder's count. Folders are keyed without regard to
        ' case, and a Nothing parent counts as "".
        Dim CountedIn As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        For Each Item As BulkItem In Items
            Dim Change As New BulkChange(Item)
            Made.Changes.Add(Change)
            ' Once either expression cannot be read, no item is considered. The plan still lists
            ' every item, but nothing is renamed and only the expression's problem is reported.
            If Made.Problems.Count > 0 OrElse Not Passes(Item, Rules, Mask) Then Continue For
            Change.Considered = True
            ' The place in the count: from the start, or from the start of this folder.
            Dim Place As Integer = Counted
            ' TryGetValue sets Place to 0 for a folder not seen yet, so each folder's numbering
            ' starts again from 0. The shared count Counted is ignored in that case.
            If Rules.NumberPerFolder Then
                CountedIn.TryGetValue(If(Item.Parent, ""), Place)
                CountedIn(If(Item.Parent, "")) = Place + 1
            End If
            ' Only items that pass the filters are counted, so an item left out takes no number.
            ' With three files and the middle one filtered out, the other two get places 0 and 1.
            Counted += 1
            Try
                ' A rule that throws on one item, such as a custom date that cannot be formatted,
                ' marks only that item. The other items are still named.
                Change.NewName = NameFor(Item, Rules, Found, Place, Now_)
            Catch Bad As Exception
                Change.Problem = """" & Item.Name & """ cannot be renamed by these rules: " & Bad.Message
            End Try
        Next

        ' Settle runs even when an expression could not be read, so the problems of single items
        ' follow the expression's problem in the list.
        Settle(Made, NamesIn)
        Return Made
    End Function

#Region "The filters (12)"

    ' The mask as one expression, or Nothing when it lets every name through.
    Private Shared Function MaskOf(Rules As BulkRules) As Regex
        ' Several masks can be given, split by ";". For example, "*.jpg; *.png" becomes
        ' ^(?:.*\.jpg|.*\.png)$. Escaping first turns every character into a literal, and then the
        ' escaped * and ? are turned back into wildcards.
        Dim Given As String = If(Rules.FilterMask, "").Trim()
        Dim Options As RegexOptions = If(Rules.FilterMatchCase, RegexOptions.None, RegexOptions.IgnoreCase)
        If Rules.FilterRegEx Then Return If(Given = "", Nothing, New Regex(Given, Options))
        Dim Parts As List(Of String) = Given.Split(";"c).Select(Function(P) P.Trim()).Where(Function(P) P <> "").ToList()
        ' An empty mask, or one that holds a bare "*", lets every name through, so no expression
        ' is built for it.
        If Parts.Count = 0 OrElse Parts.Contains("*") Then Return Nothing
        Return New Regex("^(?:" & String.Join("|", Parts.Select(Function(P) Regex.Escape(P).Replace("\*", ".*").Replace("\?", "."))) & ")$", Options)
    End Function

    Private Shared Function Passes(Item As BulkItem, Rules As BulkRules, Mask As Regex) As Boolean
        ' A folder passes only when folders are allowed, a file only when files are allowed, and a
        ' hidden item only when hidden items are allowed.
        If Item.IsFolder AndAlso Not Rules.FilterFolders Then Return False
        If Not Item.IsFolder AndAlso Not Rules.FilterFiles Then Return False
        If Item.Hidden AndAlso Not Rules.FilterHidden Then Return False
        Dim Name As String = If(Item.Name, "")
        If Mask IsNot Nothing AndAlso Not Mask.IsMatch(Name) Then Return False
        ' The bounds are inclusive. A maximum of 0 means there is no upper bound, while a minimum
        ' of 0 lets any length through.
        If Name.Length < Rules.NameMin OrElse (Rules.NameMax > 0 AndAlso Name.Length > Rules.NameMax) Then Return False
        ' The path bounds are tested against the length of the whole path, not of the name.
        Dim Full As Integer = Item.FullPath.Length
        If Full < Rules.PathMin OrElse (Rules.PathMax > 0 AndAlso Full > Rules.PathMax) Then Return False
        Return True
    End Function

#End Region

#Region "The rules (1 to 11)"

    ''' <summary>
    ''' The name is built as Stem, Ext and Tail, and the rules change them in their numbered order.
    ''' For example, "photo.tar.gz" starts as the stem "photo.tar" and the extension ".gz". A folder
    ''' "my.dir" is all stem.
    ''' </summary>
    Private Shared Function NameFor(Item As BulkItem, Rules As BulkRules, Found As Regex, Place As Integer, Now_ As Date) As String
        ' A folder's name is all name; a file's ends in its extension, dot included.
        Dim Whole As String = If(Item.Name, "")
        Dim Ext As String = If(Item.IsFolder, "", IO.Path.GetExtension(Whole))
        Dim Stem As String = Whole.Substring(0, Whole.Length - Ext.Length)
        Dim Tail As String = ""

        ' (1) RegEx
        If Found IsNot Nothing Then
            If Rules.RegExWithExtension Then
                ' With the extension included, the whole name is replaced and then split again. A
                ' replacement can therefore change or remove the extension that later rules work
                ' on.
                Dim Replaced As String = Found.Replace(Stem & Ext, If(Rules.RegExReplace, ""))
                Ext = If(Item.IsFolder, "", IO.Path.GetExtension(Replaced))
                Stem = Replaced.Substring(0, Replaced.Length - Ext.Length)
            Else
                Stem = Found.Replace(Stem, If(Rules.RegExReplace, ""))
            End If
        End If

        ' (2) Name
        If Rules.NameOn Then
            Select Case Rules.NameMode
                Case BulkNameMode.Remove : Stem = ""
                Case BulkNameMode.Fixed : Stem = If(Rules.NameText, "")
                Case BulkNameMode.Reverse : Stem = New String(Stem.Reverse().ToArray())
            End Select
        End If

        ' (3) Replace
        If Rules.ReplaceOn AndAlso Rules.ReplaceFind <> "" Then
            ' The find text is escaped, so it is matched literally. Passing an evaluator means
            ' that a "$" in the replacement text is put in as written, not read as a group
            ' reference. The count 1 replaces only the first match, and -1 replaces all of them.
            Dim Finding As New Regex(Regex.Escape(Rules.ReplaceFind), If(Rules.ReplaceMatchCase, RegexOptions.None, RegexOptions.IgnoreCase))
            Dim Putting As String = If(Rules.ReplaceWith, "")
            Stem = Finding.Replace(Stem, Function(M) Putting, If(Rules.ReplaceFirstOnly, 1, -1))
        End If

        ' (4) Case
        If Rules.CaseOn Then Stem = Excepted(Cased(Stem, Rules.CaseMode), Rules.CaseExceptions)

        ' (5) Remove
        If Rules.RemoveOn Then Stem = Removed(Stem, Rules)

        ' (6) Move or copy parts
        If Rules.MoveOn Then Stem = Moved(Stem, Rules)

        ' (7) Insert
        If Rules.InsertOn Then
            If Rules.InsertText <> "" Then
                ' The position is clamped to the stem, so a negative position inserts at the front
                ' and one past the end appends.
                Dim At As Integer = Math.Max(0, Math.Min(Stem.Length, Rules.InsertAt))
                Stem = Stem.Insert(At, Rules.InsertText)
            End If
            Stem = If(Rules.InsertPrefix, "") & Stem & If(Rules.InsertSuffix, "")
            ' A space goes between a small letter or digit and the capital after it. For example,
            ' "MyHolidayPhoto2" becomes "My Holiday Photo2".
            If Rules.InsertWordSpace Then Stem = Regex.Replace(Stem, "(?<=[\p{Ll}\d])(?=\p{Lu})", " ")
        End If

        ' (8) Auto date
        If Rules.DateOn AndAlso Rules.DateMode <> BulkPlace.None Then
            ' The date is placed by the same helper as the numbers, with the date segment
            ' separator between the date and the stem.
            Stem = Placed(Stem, DateText(Item, Rules, Now_), Rules.DateMode, Rules.DateAt, If(Rules.DateSeg, ""))
        End If

        ' (9) Append folder name
        If Rules.FolderOn AndAlso Rules.FolderMode <> BulkFolderPlace.None Then
            ' For example, with the parent "C:\A\B\C", 2 levels and the separator "-", the folders
            ' read "B-C".
            Dim Folders As String = FolderNames(Item.Parent, Rules.FolderLevels, If(Rules.FolderSep, ""))
            If Folders <> "" Then
                Stem = If(Rules.FolderMode = BulkFolderPlace.Prefix, Folders & Rules.FolderSep & Stem, Stem & Rules.FolderSep & Folders)
            End If
        End If

        ' (10) Numbering
        If Rules.NumberOn AndAlso Rules.NumberMode <> BulkNumberPlace.None Then
            ' NumberBreak restarts the sequence. With start 1, increment 2 and break 3, places 0
            ' to 4 give the steps 0, 1, 2, 0, 1 and so the numbers 1, 3, 5, 1, 3.
            Dim Step_ As Integer = If(Rules.NumberBreak > 0, Place Mod Rules.NumberBreak, Place)
            ' The number is worked out in Long, so a large place times a large increment does not
            ' overflow Integer.
            Dim Said As String = Numbered(CLng(Rules.NumberStart) + CLng(Step_) * Rules.NumberIncrement, Rules)
            Dim Sep As String = If(Rules.NumberSep, "")
            Select Case Rules.NumberMode
                Case BulkNumberPlace.Prefix : Stem = Said & Sep & Stem
                Case BulkNumberPlace.Suffix : Stem = Stem & Sep & Said
                Case BulkNumberPlace.Insert : Stem = Placed(Stem, Said, BulkPlace.Insert, Rules.NumberAt, Sep)
                ' End puts the number after the extension. For example, "a.jpg" with separator "_"
                ' and number 1 becomes "a.jpg_1".
                Case BulkNumberPlace.End : Tail = Sep & Said
            End Select
        End If

        ' (11) Extension
        If Rules.ExtensionOn AndAlso Not Item.IsFolder Then
            ' Spaces and leading dots are stripped from the given extension, so " ..txt" is read
            ' as "txt".
            Dim Given As String = If(Rules.ExtensionText, "").Trim().TrimStart("."c)
            Select Case Rules.ExtensionMode
                Case BulkExtensionMode.Lower : Ext = Ext.ToLower(CultureInfo.CurrentCulture)
                Case BulkExtensionMode.Upper : Ext = Ext.ToUpper(CultureInfo.CurrentCulture)
                ' Title case capitalises the first letter after the dot, so ".JPG" becomes ".Jpg".
                Case BulkExtensionMode.Title : Ext = Cased(Ext, BulkCaseMode.Title)
                Case BulkExtensionMode.Remove : Ext = ""
                Case BulkExtensionMode.Fixed : Ext = If(Given = "", "", "." & Given)
                ' Extra keeps the old extension and adds the new one. For example, ".jpg" with
                ' "bak" becomes ".jpg.bak".
                Case BulkExtensionMode.Extra : If Given <> "" Then Ext &= "." & Given
            End Select
        End If

        ' Tail is empty unless numbering is placed at the End.
        Return Stem & Ext & Tail
    End Function

    Private Shared Function Cased(Text As String, Mode As BulkCaseMode) As String
        Dim Culture As CultureInfo = CultureInfo.CurrentCulture
        Select Case Mode
            Case BulkCaseMode.Lower : Return Text.ToLower(Culture)
            Case BulkCaseMode.Upper : Return Text.ToUpper(Culture)
            Case BulkCaseMode.Title
                ' Every word starts with a capital, and the rest is small.
                Return Regex.Replace(Text.ToLower(Culture), "(?<![\p{L}\p{N}'])\p{L}", Function(M) M.Value.ToUpper(Culture))
            Case BulkCaseMode.Sentence
                Dim Low As String = Text.ToLower(Culture)
                Dim First As Match = Regex.Match(Low, "\p{L}")
                ' Only the first letter is raised, wherever it stands, so "  hello WORLD" becomes
                ' "  Hello world". Text with no letter at all is returned all in lower case.
                Return If(First.Success, Low.Substring(0, First.Index) & First.Value.ToUpper(Culture) & Low.Substring(First.Index + 1), Low)
            Case Else : Return Text
        End Select
    End Function

    ' The words kept as written, wherever they stand as whole words whatever their case.
    Private Shared Function Excepted(Text As String, Exceptions As String) As String
        For Each Word As String In If(Exceptions, "").Split(";"c).Select(Function(W) W.Trim()).Where(Function(W) W <> "")
            Dim Kept As String = Word
            ' Each match, in any case, is replaced by the word as it was typed. For example, with
            ' the exceptions "USA;of", Title case gives "Trip To The Usa Of" and this turns it
            ' into "Trip To The USA of".
            Text = Regex.Replace(Text, "(?<![\p{L}\p{N}])" & Regex.Escape(Word) & "(?![\p{L}\p{N}])", Function(M) Kept, RegexOptions.IgnoreCase)
        Next
        Return Text
    End Function

    Private Shared Function Removed(Text As String, Rules As BulkRules) As String
        ' A count past the length leaves nothing, and it does not throw.
        If Rules.RemoveFirst > 0 Then Text = Text.Substring(Math.Min(Text.Length, Rules.RemoveFirst))
        If Rules.RemoveLast > 0 Then Text = Text.Substring(0, Math.Max(0, Text.Length - Rules.RemoveLast))
        If Rules.RemoveFrom <> 0 OrElse Rules.RemoveTo <> 0 Then
            ' 1 is the first character and -1 the last; both ends are taken out.
            Dim From As Integer = If(Rules.RemoveFrom < 0, Text.Length + Rules.RemoveFrom, Rules.RemoveFrom - 1)
            ' Here is an example for "abcdef". From 2 to -2 removes indices 1 to 4, leaving "af".
            ' A To of 0 removes the single character at From. From 0 with To 3 is clamped to
            ' remove "abc".
            Dim Upto As Integer = If(Rules.RemoveTo < 0, Text.Length + Rules.RemoveTo, If(Rules.RemoveTo = 0, From, Rules.RemoveTo - 1))
            From = Math.Max(0, From)
            Upto = Math.Min(Text.Length - 1, Upto)
            If Upto >= From AndAlso From < Text.Length Then Text = Text.Remove(From, Upto - From + 1)
        End If
        ' Every character listed in RemoveChars is dropped wherever it stands, one character at a
        ' time.
        If Rules.RemoveChars <> "" Then Text = String.Concat(Text.Where(Function(C) Rules.RemoveChars.IndexOf(C) < 0))
        For Each Word As String In If(Rules.RemoveWords, "").Split(";"c).Select(Function(W) W.Trim()).Where(Function(W) W <> "")
            ' Only whole words are removed, without regard to case. The spaces around them are
            ' left for the double-space and trim steps below.
            Text = Regex.Replace(Text, "(?<![\p{L}\p{N}])" & Regex.Escape(Word) & "(?![\p{L}\p{N}])", "", RegexOptions.IgnoreCase)
        Next
        If Rules.CropMode <> BulkCrop.None AndAlso Rules.CropText <> "" Then
            Dim At As Integer = Text.IndexOf(Rules.CropText, StringComparison.CurrentCultureIgnoreCase)
            If At >= 0 Then
                ' Before cuts away what precedes the first match, and After cuts away what follows
                ' it. The match itself is kept either way. For example, "IMG_1234 x" with "_"
                ' gives "_1234 x" under Before and "IMG_" under After.
                Text = If(Rules.CropMode = BulkCrop.Before, Text.Substring(At), Text.Substring(0, At + Rules.CropText.Length))
            End If
        End If
        If Rules.RemoveDigits Then Text = String.Concat(Text.Where(Function(C) Not Char.IsDigit(C)))
        ' Any character outside the 0 to 127 range is dropped.
        If Rules.RemoveHigh Then Text = String.Concat(Text.Where(Function(C) AscW(C) < 128))
        If Rules.RemoveAccents Then
            ' The text is decomposed so that accents become separate marks, the marks are dropped,
            ' and the rest is composed again. For example, "café" becomes "cafe".
            Text = String.Concat(Text.Normalize(NormalizationForm.FormD).
                Where(Function(C) CharUnicodeInfo.GetUnicodeCategory(C) <> UnicodeCategory.NonSpacingMark)).Normalize(NormalizationForm.FormC)
        End If
        ' Only letters, digits and whitespace survive, so dots, dashes and underscores inside the
        ' stem are removed too.
        If Rules.RemoveSymbols Then Text = String.Concat(Text.Where(Function(C) Char.IsLetterOrDigit(C) OrElse Char.IsWhiteSpace(C)))
        If Rules.RemoveDoubleSpaces Then Text = Regex.Replace(Text, " {2,}", " ")
        If Rules.LeadDots = BulkLeadDots.Remove Then Text = Text.TrimStart("."c)
        ' Trimming comes last, so the spaces that earlier removals leave at either end go as well.
        If Rules.RemoveTrim Then Text = Text.Trim()
        Return Text
    End Function

    Private Shared Function Moved(Text As String, Rules As BulkRules) As String
        If Rules.MovePart = BulkMovePart.None OrElse Rules.MoveTo = BulkMoveTo.None OrElse Text = "" Then Return Text
        ' The part is at least one character and at most the whole stem.
        Dim Count As Integer = Math.Min(Text.Length, Math.Max(1, Rules.MoveCount))
        Dim First As Boolean = Rules.MovePart = BulkMovePart.CopyFirst OrElse Rules.MovePart = BulkMovePart.MoveFirst
        Dim Part As String = If(First, Text.Substring(0, Count), Text.Substring(Text.Length - Count))
        Dim Rest As String = Text
        ' The Copy choices leave the stem whole and only repeat the part, while the Move choices
        ' cut it out. For example, "abcdef" with MoveFirst, a count of 2, End and "_" gives
        ' "cdef_ab".
        If Rules.MovePart = BulkMovePart.MoveFirst Then Rest = Text.Substring(Count)
        If Rules.MovePart = BulkMovePart.MoveLast Then Rest = Text.Substring(0, Text.Length - Count)
        Dim Sep As String = If(Rules.MoveSep, "")
        Select Case Rules.MoveTo
            Case BulkMoveTo.Start : Return Part & Sep & Rest
            Case BulkMoveTo.End : Return Rest & Sep & Part
            Case Else : Return Placed(Rest, Part, BulkPlace.Insert, Rules.MovePosition, Sep)
        End Select
    End Function

    ' Puts a piece at the front, at the end, or after so many characters, with the separator
    ' between it and what is beside it.
    Private Shared Function Placed(Text As String, Piece As String, Where As BulkPlace, At As Integer, Sep As String) As String
        Select Case Where
            Case BulkPlace.Prefix : Return Piece & Sep & Text
            Case BulkPlace.Suffix : Return Text & Sep & Piece
            Case BulkPlace.Insert
                ' The cut is clamped to the text, so any position gives a valid split.
                Dim Cut As Integer = Math.Max(0, Math.Min(Text.Length, At))
                Dim Before As String = Text.Substring(0, Cut), After As String = Text.Substring(Cut)
                ' The separator is put in only next to text that is there. For example, "abcd"
                ' with "X" and "-" gives "ab-X-cd" at 2 and "X-abcd" at 0.
                Return If(Before = "", "", Before & Sep) & Piece & If(After = "", "", Sep & After)
            Case Else : Return Text
        End Select
    End Function

    Private Shared Function DateText(Item As BulkItem, Rules As BulkRules, Now_ As Date) As String
        ' Created is used for any date type not named here.
        Dim Taken As Date
        Select Case Rules.DateType
            Case BulkDateType.Modified : Taken = Item.Modified
            Case BulkDateType.Accessed : Taken = Item.Accessed
            Case BulkDateType.Today : Taken = Now_
            Case Else : Taken = Item.Created
        End Select
        ' The offset moves the date before it is formatted, so a time near midnight can also
        ' change the day.
        If Rules.DateOffsetDays <> 0 Then Taken = Taken.AddDays(Rules.DateOffsetDays)
        Dim Year As String = If(Rules.DateCentury, Taken.ToString("yyyy", CultureInfo.InvariantCulture), Taken.ToString("yy", CultureInfo.InvariantCulture))
        Dim Month As String = Taken.ToString("MM", CultureInfo.InvariantCulture)
        Dim Day As String = Taken.ToString("dd", CultureInfo.InvariantCulture)
        Dim Sep As String = If(Rules.DateSep, "")
        ' The time parts share the date separator, and DateSeg goes between the date and the time.
        Dim Time As String = String.Join(Sep, Taken.ToString("HH", CultureInfo.InvariantCulture), Taken.ToString("mm", CultureInfo.InvariantCulture), Taken.ToString("ss", CultureInfo.InvariantCulture))
        Dim Seg As String = If(Rules.DateSeg, "")
        Select Case Rules.DateFormat
            Case BulkDateFormat.MDY : Return String.Join(Sep, Month, Day, Year)
            Case BulkDateFormat.YMD : Return String.Join(Sep, Year, Month, Day)
            Case BulkDateFormat.DMYHMS : Return String.Join(Sep, Day, Month, Year) & Seg & Time
            Case BulkDateFormat.MDYHMS : Return String.Join(Sep, Month, Day, Year) & Seg & Time
            Case BulkDateFormat.YMDHMS : Return String.Join(Sep, Year, Month, Day) & Seg & Time
            Case BulkDateFormat.Custom
                ' The longest token is read first, so YYYY is not taken as YY twice.
                Return Regex.Replace(If(Rules.DateCustom, ""), "YYYY|YY|MM|DD|hh|mm|ss",
                    Function(M)
                        Select Case M.Value
                            Case "YYYY" : Return Taken.ToString("yyyy", CultureInfo.InvariantCulture)
                            Case "YY" : Return Taken.ToString("yy", CultureInfo.InvariantCulture)
                            Case "MM" : Return Month
                            Case "DD" : Return Day
                            Case "hh" : Return Taken.ToString("HH", CultureInfo.InvariantCulture)
                            Case "mm" : Return Taken.ToString("mm", CultureInfo.InvariantCulture)
                            Case Else : Return Taken.ToString("ss", CultureInfo.InvariantCulture)
                        End Select
                    End Function)
            ' Any other format, DMY among them, gives day, month and year.
            Case Else : Return String.Join(Sep, Day, Month, Year)
        End Select
    End Function

    ' The names of the folders above, the farthest first.
    Private Shared Function FolderNames(Parent As String, Levels As Integer, Sep As String) As String
        Dim Names As New List(Of String)
        Dim Here As String = If(Parent, "")
        ' At least one folder level is taken. The loop stops early when it runs out of folder
        ' names or parents.
        For Level As Integer = 1 To Math.Max(1, Levels)
            Dim Name As String = IO.Path.GetFileName(Here.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar))
            If Name = "" Then Exit For
            Names.Insert(0, Name)
            ' Trailing separators are trimmed, so a parent ending in one still yields its own name
            ' first.
            Here = IO.Path.GetDirectoryName(Here.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar))
            If String.IsNullOrEmpty(Here) Then Exit For
        Next
        Return String.Join(Sep, Names)
    End Function

    Private Shared Function Numbered(Value As Long, Rules As BulkRules) As String
        ' The sign is kept apart, so the padding and letters apply to the size. For example, -5
        ' with a pad of 3 gives "-005".
        Dim Sign As String = If(Value < 0, "-", "")
        Dim Size As Long = Math.Abs(Value)
        Dim Said As String
        Select Case Rules.NumberBase
            Case BulkBase.Binary : Said = Convert.ToString(Size, 2)
            Case BulkBase.Octal : Said = Convert.ToString(Size, 8)
            Case BulkBase.Hexadecimal : Said = Convert.ToString(Size, 16).ToUpperInvariant()
            Case BulkBase.Alpha26 : Said = Lettered(Size, "abcdefghijklmnopqrstuvwxyz")
            Case BulkBase.Alpha52 : Said = Lettered(Size, "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ")
            Case Else : Said = Size.ToString(CultureInfo.InvariantCulture)
        End Select
        ' Letters are never padded with zeros.
        If Rules.NumberBase <> BulkBase.Alpha26 AndAlso Rules.NumberBase <> BulkBase.Alpha52 Then Said = Said.PadLeft(Rules.NumberPad, "0"c)
        ' The case choice also applies to hexadecimal and to Alpha26. Alpha52 is left alone,
        ' because there a letter's case is part of its value.
        If Rules.NumberBase <> BulkBase.Alpha52 Then Said = Cased(Said, Rules.NumberCase)
        Return Sign & Said
    End Function

    ' 0 is a, 25 is z, 26 is aa: a count in letters, as columns are.
    Private Shared Function Lettered(Value As Long, Letters As String) As String
        Dim Made As New StringBuilder
        Dim Left As Long = Value
        Do
            Made.Insert(0, Letters(CInt(Left Mod Letters.Length)))
            ' Subtracting 1 makes the letters run on without a zero digit. For example, 27 gives
            ' "b" and then 0 gives "a", so "ab". And 701 gives "zz".
            Left = Left \ Letters.Length - 1
        Loop While Left >= 0
        Return Made.ToString()
    End Function

#End Region

#Region "What stands in the way"

    ' Marks names no file can have, and names two things would share or something already has.
    Private Shared Sub Settle(Made As BulkPlan, NamesIn As Func(Of String, IEnumerable(Of String)))
        ' The listed characters are added to the platform's own list, so the same characters are
        ' refused on every platform.
        Dim Bad As Char() = IO.Path.GetInvalidFileNameChars().Concat({"\"c, "/"c, ":"c, "*"c, "?"c, """"c, "<"c, ">"c, "|"c}).ToArray()
        ' This maps each landing path to the first change that claims it. Paths are compared
        ' without regard to case, so "A.jpg" and "a.jpg" clash.
        Dim Taken As New Dictionary(Of String, BulkChange)(StringComparer.OrdinalIgnoreCase)
        Dim Present As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
        ' Names the things being renamed now have are free for one another.
        Dim Leaving As New HashSet(Of String)(Made.Changes.Where(Function(C) C.Changes).Select(Function(C) C.Item.FullPath), StringComparer.OrdinalIgnoreCase)
        For Each Change As BulkChange In Made.Changes
            ' Items that were filtered out are skipped. An item that already failed in NameFor
            ' only has its problem reported.
            If Not Change.Considered OrElse Change.Problem <> "" Then
                If Change.Problem <> "" Then Made.Problems.Add(Change.Problem)
                Continue For
            End If
            Dim Was As String = """" & Change.Item.Name & """"
            Dim Becomes As String = """" & Change.NewName & """"
            ' A name made only of spaces, or only of dots, counts as no name.
            If Change.NewName.Trim() = "" OrElse Change.NewName.Trim("."c) = "" Then
                Change.Problem = Was & " would have no name."
            ElseIf Change.NewName.IndexOfAny(Bad) >= 0 Then
                Change.Problem = Was & " would be called " & Becomes & ", but a name cannot have any of these in it: \ / : * ? "" < > |"
            ElseIf Change.NewName.EndsWith(".") OrElse Change.NewName.EndsWith(" ") Then
                Change.Problem = Was & " would be called " & Becomes & ", but a name cannot end with a dot or a space."
            ElseIf Change.NewName.Length > 255 Then
                Change.Problem = Was & " would have a name longer than 255 characters."
            Else
                Dim Landing As String = Change.NewPath
                Dim Other As BulkChange = Nothing
                ' The first item in order keeps the landing path, and each later item aiming at it
                ' gets the problem.
                If Taken.TryGetValue(Landing, Other) Then
                    Change.Problem = """" & Other.Item.Name & """ and " & Was & " would both end up as " & Becomes & "."
                ElseIf Change.Changes AndAlso Not String.Equals(Change.NewName, Change.Item.Name, StringComparison.OrdinalIgnoreCase) AndAlso
                        Not Leaving.Contains(Landing) AndAlso NamesOf(Change.Item.Parent, Present, NamesIn).Contains(Change.NewName) Then
                    Change.Problem = Was & " would be called " & Becomes & ", but there is already something called that."
                Else
                    Taken(Landing) = Change
                End If
            End If
            If Change.Problem <> "" Then Made.Problems.Add(Change.Problem)
        Next
    End Sub

    Private Shared Function NamesOf(Folder As String, Present As Dictionary(Of String, HashSet(Of String)),
                                    NamesIn As Func(Of String, IEnumerable(Of String))) As HashSet(Of String)
        Dim Found As HashSet(Of String) = Nothing
        ' Each folder is listed once per plan and then reused from the Present cache.
        If Present.TryGetValue(If(Folder, ""), Found) Then Return Found
        Found = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Try
            ' When there is no lister or no folder, or the lister throws, the folder is taken as
            ' empty, so no name there counts as taken.
            If NamesIn IsNot Nothing AndAlso Not String.IsNullOrEmpty(Folder) Then Found.UnionWith(NamesIn(Folder))
        Catch ex As Exception
        End Try
        Present(If(Folder, "")) = Found
        Return Found
    End Function

#End Region

End Class
