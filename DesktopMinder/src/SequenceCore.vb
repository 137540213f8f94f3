Option Strict On
Option Infer On

Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' What a number written in front of a name looks like: what comes before and
''' after it, whether it is digits or letters, and how many digits it is filled
''' out to at the least, so that the names sort in the right order.
''' </summary>
Public NotInheritable Class SequenceStyle

    ''' <summary>
    ''' What goes in front of the number, for example a bracket.
    ''' </summary>
    Public ReadOnly Before As String

    ''' <summary>
    ''' What comes after the number, for example a closed parenthesis.
    ''' </summary>
    Public ReadOnly After As String

    ''' <summary>
    ''' Whether the number is written as letters instead, A to Z then AA and on.
    ''' </summary>
    Public ReadOnly Letters As Boolean

    ''' <summary>
    ''' Whether the letters are small rather than capitals; only meaningful when
    ''' Letters is set.
    ''' </summary>
    Public ReadOnly Lower As Boolean

    ''' <summary>
    ''' The fewest digits the number is written with; it is filled out to it
    ''' when it is smaller. Nothing for letters.
    ''' </summary>
    Public ReadOnly MinWidth As Integer

    ''' <summary>
    ''' The styles that can be chosen, and how many digits each takes at the least.
    ''' </summary>
    Public Shared ReadOnly Standard As IReadOnlyList(Of SequenceStyle) =
        {New SequenceStyle("", ".", False, 1),
         New SequenceStyle("", ".", False, 2),
         New SequenceStyle("", ")", False, 1),
         New SequenceStyle("", ")", False, 2),
         New SequenceStyle("", ")", True, 0),
         New SequenceStyle("[", "]", False, 2)}

    ''' <summary>
    ''' The style used when no other is given.
    ''' </summary>
    Public Shared ReadOnly Usual As SequenceStyle = Standard(5)

    Public Sub New(Before As String, After As String, Letters As Boolean, MinWidth As Integer, Optional Lower As Boolean = False)
        Me.Before = Before
        Me.After = After
        Me.Letters = Letters
        Me.MinWidth = MinWidth
        Me.Lower = Lower
    End Sub

    ''' <summary>
    ''' What a number looks like in this style.
    ''' </summary>
    Public Function Wording(Number As Integer, Width As Integer) As String
        Dim inside As String
        If Letters Then
            ' Letters take no width. A number below one gives no letters, leaving only Before
            ' and After, so ")".
            inside = LetterOf(Number, Lower)
        Else
            ' A number below zero is written as 0, and padding only ever adds zeros.
            ' Wording(7, 3) in the [01] style gives "[007]", but 1234 at width 2 stays "1234".
            inside = Math.Max(0, Number).ToString(Globalization.CultureInfo.InvariantCulture).PadLeft(Math.Max(MinWidth, Width), "0"c)
        End If
        Return Before & inside & After
    End Function

    ''' <summary>
    ''' How this style reads back to the user: the number one in it, as a short
    ''' label like "[01]" or "1.".
    ''' </summary>
    Public Function Label() As String
        ' The standard styles read "1.", "01.", "1)", "01)", "A)" and "[01]". FromLabel
        ' matches on these, so each standard style needs a label of its own.
        Return Wording(1, MinWidth)
    End Function

    ''' <summary>
    ''' True when another style writes numbers in the same shape, apart from how
    ''' many digits; for knowing when a file is already numbered in this style
    ''' even if it is not wide enough.
    ''' </summary>
    Public Function SameFamily(Other As SequenceStyle) As Boolean
        If Other Is Nothing Then Return False
        ' MinWidth is left out, so "7." read from a name and the "01." style are one family.
        ' Small and capital letters are only told apart when the style is letters.
        Return Before = Other.Before AndAlso After = Other.After AndAlso Letters = Other.Letters AndAlso (Not Letters OrElse Lower = Other.Lower)
    End Function

    ''' <summary>
    ''' The style for the label it was shown by, used to read back what was
    ''' picked.
    ''' </summary>
    Public Shared Function FromLabel(Said As String) As SequenceStyle
        Dim Shown As String = If(Said, "").Trim()
        ' The match is exact, case and all, after trimming. A label not in Standard gives
        ' Nothing.
        Return Standard.FirstOrDefault(Function(One) String.Equals(One.Label(), Shown, StringComparison.Ordinal))
    End Function

    ''' <summary>
    ''' The letters written as they are written in a spreadsheet: A to Z, then AA,
    ''' AB and on.
    ''' </summary>
    Public Shared Function LetterOf(Number As Integer, Lower As Boolean) As String
        ' Zero and below have no letters.
        If Number < 1 Then Return ""
        Dim Built As New Text.StringBuilder()
        Dim n As Integer = Number
        Dim first As Integer = If(Lower, Asc("a"), Asc("A"))
        Do While n > 0
            n -= 1
            ' Taking one off before Mod makes A one and Z twenty six, with no zero letter. For
            ' 28: 27 Mod 26 is 1, which is B, and 27 \ 26 is 1; then 0 Mod 26 is A, so the
            ' result is "AB".
            Built.Insert(0, ChrW(first + n Mod 26))
            n \= 26
        Loop
        Return Built.ToString()
    End Function

    ''' <summary>
    ''' The number that letters stand for: A is one, Z is twenty six,
    ''' AB is twenty eight.
    ''' </summary>
    Public Shared Function CountOf(Letters As String) As Integer
        If String.IsNullOrEmpty(Letters) Then Return 0
        Dim Value As Integer = 0
        For Each one In Letters.ToUpperInvariant()
            ' Anything outside A to Z, after upper-casing, makes the whole value 0, which Read
            ' takes as not numbered.
            If one < "A"c OrElse one > "Z"c Then Return 0
            ' Read passes at most three letters, so the most this gives there is ZZZ, 18278.
            Value = Value * 26 + (AscW(one) - Asc("A"c) + 1)
        Next
        Return Value
    End Function

    ''' <summary>
    ''' How many digits the number takes without it being filled out.
    ''' </summary>
    Public Shared Function DigitsIn(Number As Integer) As Integer
        ' A number below zero counts as 0, which is one digit.
        Return Math.Max(0, Number).ToString(Globalization.CultureInfo.InvariantCulture).Length
    End Function

End Class

''' <summary>
''' What a file is already numbered with: the style of it, the number, how many
''' digits that part of the name has, and the rest of the name.
''' </summary>
Public NotInheritable Class SequencePrefix

    ''' <summary>
    ''' The style of this number in front.
    ''' </summary>
    Public ReadOnly Style As SequenceStyle

    ''' <summary>
    ''' The number, or the place in the alphabet for the letters.
    ''' </summary>
    Public ReadOnly Number As Integer

    ''' <summary>
    ''' How many digits it is written with.
    ''' </summary>
    Public ReadOnly Written As Integer

    ''' <summary>
    ''' What comes after the number and the spaces behind it.
    ''' </summary>
    Public ReadOnly Rest As String

    ''' <summary>
    ''' At most six digits, so the value fits an Integer and no more than 999999 is read back.
    ''' At least one space and some text after it are needed, so "[01]" alone is not numbered.
    ''' </summary>
    Private Shared ReadOnly Bracketed As New Regex("^\[(?<n>[0-9]{1,6})\] +(?<rest>.+)$", RegexOptions.CultureInvariant)
    Private Shared ReadOnly Dotted As New Regex("^(?<n>[0-9]{1,6})\. +(?<rest>.+)$", RegexOptions.CultureInvariant)
    Private Shared ReadOnly Closed As New Regex("^(?<n>[0-9]{1,6})\) +(?<rest>.+)$", RegexOptions.CultureInvariant)
    ''' <summary>
    ''' Letters are all capitals or all small, at most three, and only with a closed
    ''' parenthesis.
    ''' </summary>
    Private Shared ReadOnly Lettered As New Regex("^(?<l>[A-Z]{1,3}|[a-z]{1,3})\) +(?<rest>.+)$", RegexOptions.CultureInvariant)

    Private Sub New(Style As SequenceStyle, Number As Integer, Written As Integer, Rest As String)
        Me.Style = Style
        Me.Number = Number
        Me.Written = Written
        Me.Rest = Rest
    End Sub

    ''' <summary>
    ''' The number, if any, a name is already numbered with; nothing when it is
    ''' not.
    ''' </summary>
    Public Shared Function Read(Name As String) As SequencePrefix
        If String.IsNullOrEmpty(Name) Then Return Nothing
        Dim hit As Match = Bracketed.Match(Name)
        If hit.Success Then Return Numbered(hit, "[", "]")
        hit = Dotted.Match(Name)
        If hit.Success Then Return Numbered(hit, "", ".")
        hit = Closed.Match(Name)
        If hit.Success Then Return Numbered(hit, "", ")")
        hit = Lettered.Match(Name)
        If hit.Success Then
            Dim Marks As String = hit.Groups("l").Value
            ' The pattern allows one case only, so the first letter tells which.
            Dim Lower As Boolean = Marks(0) >= "a"c
            Dim Value As Integer = SequenceStyle.CountOf(Marks)
            If Value < 1 Then Return Nothing
            ' Letters are written with no width, hence 0.
            Return New SequencePrefix(New SequenceStyle("", ")", True, 0, Lower), Value, 0, hit.Groups("rest").Value)
        End If
        Return Nothing
    End Function

    Private Shared Function Numbered(Hit As Match, Before As String, After As String) As SequencePrefix
        Dim Digits As String = Hit.Groups("n").Value
        ' MinWidth and Written are the digits as written, leading zeros and all: "007. x"
        ' reads as 7 written with 3.
        Return New SequencePrefix(New SequenceStyle(Before, After, False, Digits.Length), Integer.Parse(Digits, Globalization.CultureInfo.InvariantCulture), Digits.Length, Hit.Groups("rest").Value)
    End Function

End Class

''' <summary>
''' A file that will be renamed, and what it will be called instead. It is extra
''' when it was not picked and is only renamed so that its number has the same
''' width of digits as the rest.
''' </summary>
Public NotInheritable Class SequenceChange

    ''' <summary>
    ''' The full path of the file now.
    ''' </summary>
    Public ReadOnly Source As String

    ''' <summary>
    ''' The full path of the file as it will be.
    ''' </summary>
    Public ReadOnly Target As String

    ''' <summary>
    ''' True for a file brought to the same width of digits as the rest that are
    ''' numbered, not asked to be numbered itself.
    ''' </summary>
    Public ReadOnly Extra As Boolean

    Public Sub New(Source As String, Target As String, Extra As Boolean)
        Me.Source = Source
        Me.Target = Target
        Me.Extra = Extra
    End Sub

    ''' <summary>
    ''' The name as it is now.
    ''' </summary>
    Public ReadOnly Property Was As String
        Get
            Return SequencePlan.LastName(Source)
        End Get
    End Property

    ''' <summary>
    ''' The name as it will be.
    ''' </summary>
    Public ReadOnly Property Becomes As String
        Get
            Return SequencePlan.LastName(Target)
        End Get
    End Property

End Class

''' <summary>
''' One rename, in the order it must be done.
''' </summary>
Public NotInheritable Class SequenceStep

    ''' <summary>
    ''' The name it has now.
    ''' </summary>
    Public ReadOnly From_ As String

    ''' <summary>
    ''' The name it becomes.
    ''' </summary>
    Public ReadOnly To_ As String

    Public Sub New(From_ As String, To_ As String)
        Me.From_ = From_
        Me.To_ = To_
    End Sub

End Class

''' <summary>
''' What a Normalize Filename run will do, worked out in full: which files get
''' which numbers, where the numbers carry on from, and any reason there is not
''' to go ahead. Nothing here touches the disk or the form.
''' </summary>
Public NotInheritable Class SequencePlan

    ''' <summary>
    ''' The renames, in the order to be made and shown.
    ''' </summary>
    Public ReadOnly Changes As New List(Of SequenceChange)

    ''' <summary>
    ''' How many of the files picked are in the listing.
    ''' </summary>
    Public Picked As Integer

    ''' <summary>
    ''' How many of the picked files already have the name they would get.
    ''' </summary>
    Public Unchanged As Integer

    ''' <summary>
    ''' The style all of the numbers are written in.
    ''' </summary>
    Public Style As SequenceStyle

    ''' <summary>
    ''' How many digits each of the numbers is written with.
    ''' </summary>
    Public Width As Integer

    ''' <summary>
    ''' The first number given, and the last.
    ''' </summary>
    Public First As Integer, Last As Integer

    ''' <summary>
    ''' The name of the file right ahead of the first one, where the run
    ''' picked up from; empty when it starts from one.
    ''' </summary>
    Public ContinuedFrom As String = ""

    ''' <summary>
    ''' True when everything is already numbered 1 to how many there are,
    ''' so that it is only written again in the usual style.
    ''' </summary>
    Public Reformatted As Boolean

    ''' <summary>
    ''' Anything worth saying that does not stop it, for example a number that
    ''' will be used twice.
    ''' </summary>
    Public ReadOnly Notes As New List(Of String)

    ''' <summary>
    ''' Why the files cannot be renamed as asked; empty when they can.
    ''' </summary>
    Public Problem As String = ""

    ''' <summary>
    ''' The longest a name is allowed to be.
    ''' </summary>
    Private Const LongestName As Integer = 255

    ''' <summary>
    ''' The file's name without the folder.
    ''' </summary>
    Public Shared Function LastName(FullPath As String) As String
        ' Trailing separators are cut, so a folder given as "C:\a\b\" gives "b" and not an
        ' empty name.
        Return IO.Path.GetFileName(If(FullPath, "").TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar))
    End Function

    ''' <summary>
    ''' Works out what the run will do: the files picked get numbers, carrying on
    ''' from the number the one ahead of them may already have, and files already
    ''' numbered in the same style get brought to the same width of digits.
    ''' Exists tells whether a file or folder is already there; by default it
    ''' looks on the disk.
    ''' </summary>
    Public Shared Function Make(Rows As IList(Of String), Picked As IEnumerable(Of String),
                                Usual As SequenceStyle, Optional Exists As Func(Of String, Boolean) = Nothing) As SequencePlan
        Dim Plan As New SequencePlan()
        If Usual Is Nothing Then Usual = SequenceStyle.Usual
        If Exists Is Nothing Then Exists = Function(One) IO.File.Exists(One) OrElse IO.Directory.Exists(One)
        ' Empty rows are dropped first, so the indexes used below are places in this list.
        Dim Listing As List(Of String) = (If(Rows, New List(Of String))).Where(Function(One) Not String.IsNullOrEmpty(One)).ToList()
        ' Paths are matched ignoring case. A picked path not in the listing is left out, and a
        ' path picked twice counts once.
        Dim Picking As New HashSet(Of String)(If(Picked, Array.Empty(Of String)()), StringComparer.OrdinalIgnoreCase)

        Dim At As New List(Of Integer)
        Dim Chosen As New HashSet(Of Integer)
        For Now As Integer = 0 To Listing.Count - 1
            If Picking.Contains(Listing(Now)) Then
                At.Add(Now)
                Chosen.Add(Now)
            End If
        Next
        Plan.Picked = At.Count
        ' Nothing else is filled in then, and Changes stays empty.
        If At.Count = 0 Then
            Plan.Problem = "Nothing to number: none of what is picked is in the listing."
            Return Plan
        End If

        Dim Names As List(Of String) = Listing.Select(AddressOf LastName).ToList()
        Dim Read As List(Of SequencePrefix) = Names.Select(AddressOf SequencePrefix.Read).ToList()

        'The style of the first name in the listing, or the usual one when it has
        'none. A whole listing already numbered from one in order is written
        'again in the usual style.
        Dim StyleNow As SequenceStyle = If(Read(0) Is Nothing, Usual, Read(0).Style)
        ' Only when every row is picked. Otherwise the first row's style is kept even when
        ' that row is not picked, with the width it was written in, so "[001] a" first means
        ' at least 3 digits.
        If At.Count = Listing.Count AndAlso AlreadyRight(Read) Then
            StyleNow = Usual
            Plan.Reformatted = True
        End If

        'The run carries on from the number of the one ahead of the first file
        'picked, when that one is numbered.
        Dim Start As Integer = 1
        Dim Top As Integer = At(0)
        ' Only the row right above the first pick counts, in any style. Its number goes on by
        ' one, so "[07] x" above makes the run start at 8, and "C) x" above makes it start at
        ' 4.
        If Top > 0 AndAlso Read(Top - 1) IsNot Nothing Then
            Start = Read(Top - 1).Number + 1
            Plan.ContinuedFrom = Names(Top - 1)
        End If
        ' Start 8 with 5 picked ends at 12.
        Dim Final As Integer = Start + At.Count - 1

        Plan.Style = StyleNow
        Plan.First = Start
        Plan.Last = Final

        If StyleNow.Letters Then
            If Final > 18278 Then
                'ZZZ) is the end of the letters: 26 + 676 + 17576
                Plan.Problem = "There are not enough letters for that many: A) runs to ZZZ), which is 18278."
                Return Plan
            End If
            If Final > 26 Then Plan.Notes.Add("Past Z the letters go on AA, AB, AC ... as a spreadsheet's columns do. Those do not sort by name after Z, only A to Z do.")
        Else
            ' Six digits is also the most Read takes back.
            If Final > 999999 Then
                Plan.Problem = "There are too many to number: 999999 is the most."
                Return Plan
            End If
        End If

        'The width is the most of what the style asks for, what the last number
        'needs, and what any other name already numbered in this style has, so
        'that numbers don't go from 0008 to 11 within one series.
        Dim Digits As Integer = If(StyleNow.Letters, 0, Math.Max(StyleNow.MinWidth, SequenceStyle.DigitsIn(Final)))
        ' With the [01] style and 12 as the last number the width is 2, but an unpicked
        ' "[0008] x" in the same family makes it 4.
        If Not StyleNow.Letters Then
            For Now As Integer = 0 To Listing.Count - 1
                ' Picked rows are left out here, since they are numbered again anyway.
                If Not Chosen.Contains(Now) AndAlso Read(Now) IsNot Nothing AndAlso Read(Now).Style.SameFamily(StyleNow) Then
                    Digits = Math.Max(Digits, Read(Now).Written)
                End If
            Next
        End If
        Plan.Width = Digits

        Dim Coming As Integer = Start
        For Now As Integer = 0 To Listing.Count - 1
            Dim Folder As String = FolderOf(Listing(Now))
            If Chosen.Contains(Now) Then
                ' A picked row loses its old number, whatever style it was in, and keeps the
                ' rest. In a run of the [01] style, "b) Notes.txt" numbered 1 becomes "[01]
                ' Notes.txt".
                Dim What As String = If(Read(Now) Is Nothing, Names(Now), Read(Now).Rest)
                ' Always one space, though Read takes any number of them, so "[01]   x"
                ' numbered 1 becomes "[01] x".
                Dim Becomes As String = StyleNow.Wording(Coming, Digits) & " " & What
                ' This counts on for unchanged rows too, so the numbers follow the listing
                ' order.
                Coming += 1
                ' Compared with case, so a name different only in case is still a change.
                If String.Equals(Becomes, Names(Now), StringComparison.Ordinal) Then
                    Plan.Unchanged += 1
                Else
                    Plan.Changes.Add(New SequenceChange(Listing(Now), IO.Path.Combine(Folder, Becomes), False))
                End If
            ElseIf Not StyleNow.Letters AndAlso Read(Now) IsNot Nothing AndAlso
                   Read(Now).Style.SameFamily(StyleNow) AndAlso Read(Now).Written < Digits Then
                ' Only an unpicked row in the same family that is narrower than the width gets
                ' here. It keeps its own number and only gains zeros. Letters are never
                ' widened.
                Dim Becomes As String = StyleNow.Wording(Read(Now).Number, Digits) & " " & Read(Now).Rest
                If Not String.Equals(Becomes, Names(Now), StringComparison.Ordinal) Then
                    Plan.Changes.Add(New SequenceChange(Listing(Now), IO.Path.Combine(Folder, Becomes), True))
                End If
            End If
        Next

        Dim Skipped As Integer = 0
        For Now As Integer = 0 To Listing.Count - 1
            ' Any unpicked row with a number in the range counts, whatever its style.
            If Not Chosen.Contains(Now) AndAlso Read(Now) IsNot Nothing AndAlso Read(Now).Number >= Start AndAlso Read(Now).Number <= Final Then Skipped += 1
        Next
        If Skipped > 0 Then Plan.Notes.Add(If(Skipped = 1, "One other item is already numbered", CStr(Skipped) & " other items are already numbered") & " from " & StyleNow.Wording(Start, Digits) & " to " & StyleNow.Wording(Final, Digits) & ", so some numbers will be used twice.")

        ' Done last, once Changes is complete; it only sets Problem.
        Plan.Check(Listing, Exists)
        Return Plan
    End Function

    ''' <summary>
    ''' True when the series is already numbered from one, in order, in one style.
    ''' </summary>
    Private Shared Function AlreadyRight(Read As IList(Of SequencePrefix)) As Boolean
        If Read.Count = 0 OrElse Read(0) Is Nothing Then Return False
        For Now As Integer = 0 To Read.Count - 1
            If Read(Now) Is Nothing OrElse Read(Now).Number <> Now + 1 OrElse Not Read(Now).Style.SameFamily(Read(0).Style) Then Return False
        Next
        Return True
    End Function

    Private Shared Function FolderOf(FullPath As String) As String
        Return IO.Path.GetDirectoryName(FullPath.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar))
    End Function

    ''' <summary>
    ''' Makes sure the renames can be made at all: no two files called the same,
    ''' no file already called that, no name too long for the disk to hold.
    ''' </summary>
    Private Sub Check(Rows As IList(Of String), Exists As Func(Of String, Boolean))
        If Changes.Count = 0 Then Return
        ' A target that is another change's source is let through, since Steps moves that file
        ' away first.
        Dim Leaving As New HashSet(Of String)(Changes.Select(Function(One) One.Source), StringComparer.OrdinalIgnoreCase)
        Dim Listing As New HashSet(Of String)(Rows, StringComparer.OrdinalIgnoreCase)
        Dim Made As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim Reasons As New List(Of String)
        For Each Change In Changes
            ' Cutting at 40 characters is within the name, since it is over 255 long.
            If Change.Becomes.Length > LongestName Then
                Reasons.Add(Change.Becomes.Substring(0, 40) & "... would be too long a name.")
            ElseIf Not Made.Add(Change.Target) Then
                Reasons.Add("Two items would both be called " & Change.Becomes & ".")
            ElseIf Not Leaving.Contains(Change.Target) Then
                Dim AlreadyThere As Boolean = False
                ' An error from Exists counts as not there, and the listing is still checked.
                Try
                    AlreadyThere = Exists(Change.Target)
                Catch ex As Exception
                End Try
                If Listing.Contains(Change.Target) OrElse AlreadyThere Then
                    Reasons.Add("Something is already called " & Change.Becomes & " (and " & Change.Was & " would have been renamed to it).")
                End If
            End If
        Next
        ' At most eight reasons are shown: eleven give eight lines and "and 3 more.".
        If Reasons.Count > 0 Then Problem = String.Join(vbCrLf, Reasons.Take(8)) & If(Reasons.Count > 8, vbCrLf & "and " & CStr(Reasons.Count - 8) & " more.", "")
    End Sub

    ''' <summary>
    ''' What the run will do, said once in a label at the top of the dialog.
    ''' </summary>
    Public Function Summary() As String
        ' With no renames the summary is Nothing and the label shows nothing.
        If Changes.Count = 0 Then Return Nothing
        Dim Words As New Text.StringBuilder()
        Dim Numbered As Integer = Changes.Where(Function(One) Not One.Extra).Count()
        If Reformatted Then
            ' Here Picked is the whole listing, since Reformatted needs every row picked.
            Words.Append("All ").Append(Picked).Append(If(Picked = 1, " item is", " items are")).Append(" numbered 1 to ").Append(Picked).Append(" already. ")
            Words.Append(If(Picked = 1, "It", "They")).Append(" will be written in the style set in Settings, ").Append(Style.Label()).Append(".")
        Else
            Words.Append(If(Picked = 1, "1 item", CStr(Picked) & " items")).Append(" will be numbered ").Append(Style.Wording(First, Width))
            If Last <> First Then Words.Append(" to ").Append(Style.Wording(Last, Width))
            Words.Append(" in the order shown, in the style ").Append(Style.Label()).Append(".")
            If ContinuedFrom <> "" Then Words.Append(" The numbers carry on from ").Append(ContinuedFrom).Append(".")
            If Unchanged > 0 Then Words.Append(" ").Append(Unchanged).Append(If(Unchanged = 1, " is", " are")).Append(" already named as it would be.")
        End If
        ' This counts the renames made only to widen a number.
        Dim Extra As Integer = Changes.Count - Numbered
        If Extra > 0 Then
            Words.Append(" ").Append(Extra).Append(If(Extra = 1, " other item", " other items")).Append(" numbered in the same style ")
            Words.Append(If(Extra = 1, "is", "are")).Append(" renamed too, to the same number of digits, so that the names still sort in order.")
        End If
        Return Words.ToString()
    End Function

    ''' <summary>
    ''' The renames in the order they have to be made so that no file meets one
    ''' already there: a file goes to its name once nothing waiting holds it, and
    ''' where the files hold each other's names in a ring, one steps aside into a
    ''' temporary name first. Temporary gives that temporary name.
    ''' </summary>
    Public Function Steps(Optional Temporary As Func(Of String, String) = Nothing) As List(Of SequenceStep)
        If Temporary Is Nothing Then Temporary = AddressOf TemporaryName
        Dim Order As New List(Of SequenceStep)
        Dim Waiting As New List(Of Moving)
        ' Holder maps each current name to the move that holds it, ignoring case. It is kept
        ' up to date as files move, so IsFree sees which names are still taken.
        Dim Holder As New Dictionary(Of String, Moving)(StringComparer.OrdinalIgnoreCase)
        For Each One In Changes
            Dim Waits As New Moving With {.Now = One.Source, .Goal = One.Target}
            Waiting.Add(Waits)
            Holder(One.Source) = Waits
        Next

        Do While Waiting.Count > 0
            'A file whose new name nothing waiting holds gets there; a rename that
            'only changes case goes through a temporary name.
            Dim Free As Moving = Waiting.FirstOrDefault(Function(One) IsFree(One, Holder))
            If Free IsNot Nothing Then
                ' A case-only change has its own name as its goal under this comparison, so it
                ' is done in two steps through a temporary name.
                If String.Equals(Free.Now, Free.Goal, StringComparison.OrdinalIgnoreCase) Then
                    Dim Away As String = Temporary(Free.Now)
                    Order.Add(New SequenceStep(Free.Now, Away))
                    Order.Add(New SequenceStep(Away, Free.Goal))
                Else
                    Order.Add(New SequenceStep(Free.Now, Free.Goal))
                End If
                ' Taking the old name out of Holder frees it for whichever move wants it.
                Holder.Remove(Free.Now)
                Waiting.Remove(Free)
            Else
                'All of them go round a ring; one steps aside into a temporary
                'name first, then the others fall into place.
                Dim Closed As Moving = OnARing(Waiting, Holder)
                ' Here every goal is held by another waiting file, so the walk in OnARing must
                ' come back round.
                Dim Away As String = Temporary(Closed.Now)
                Order.Add(New SequenceStep(Closed.Now, Away))
                Holder.Remove(Closed.Now)
                ' The file stays waiting under its temporary name, and the one that wanted its
                ' old name is free next. For a to b and b to a: a goes to a temporary name, b
                ' goes to a, then the temporary name goes to b, which is three steps.
                Closed.Now = Away
                Holder(Away) = Closed
            End If
        Loop
        Return Order
    End Function

    ''' <summary>
    ''' True when no other file still waiting to be renamed holds the name a file
    ''' asks for.
    ''' </summary>
    Private Shared Function IsFree(Item As Moving, Holder As Dictionary(Of String, Moving)) As Boolean
        Dim Holding As Moving = Nothing
        ' A file holding its own goal counts as free, which is how a case-only change gets
        ' through.
        Return Not Holder.TryGetValue(Item.Goal, Holding) OrElse Holding Is Item
    End Function

    ''' <summary>
    ''' Where every file waiting to move is going round a ring, one of them on
    ''' the ring, found by following each to the one holding the name it wants.
    ''' </summary>
    Private Shared Function OnARing(Waiting As List(Of Moving), Holder As Dictionary(Of String, Moving)) As Moving
        Dim Seen As New HashSet(Of Moving)
        Dim Now As Moving = Waiting(0)
        ' Steps calls this only when no goal is free, so every goal has a holder. The walk
        ' then ends on the first file met twice, which lies on the ring.
        Do While Seen.Add(Now)
            Dim Next_ As Moving = Nothing
            If Not Holder.TryGetValue(Now.Goal, Next_) Then Exit Do
            Now = Next_
        Loop
        Return Now
    End Function

    ''' <summary>
    ''' The name a renamed file steps into, in the same folder, with a random
    ''' part so that nothing there is called that too.
    ''' </summary>
    Private Shared Function TemporaryName(FullPath As String) As String
        Dim Name As String = LastName(FullPath)
        ' 200 plus "~$", eight characters of the Guid, a space and ".tmp" makes 215, within
        ' the 255 a name may be.
        If Name.Length > 200 Then Name = Name.Substring(0, 200)
        Return IO.Path.Combine(FolderOf(FullPath), "~$" & Guid.NewGuid().ToString("N").Substring(0, 8) & " " & Name & ".tmp")
    End Function

    ''' <summary>
    ''' Now changes when the file steps into a temporary name; Goal stays the same.
    ''' </summary>
    Private NotInheritable Class Moving

        Public Now As String

        Public Goal As String

    End Class

End Class
