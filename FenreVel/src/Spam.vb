Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Holds only shared tables and functions, and the private constructor keeps it from being
''' instantiated.
''' </summary>
Public NotInheritable Class DomainFold
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Upper bound on the variants Variants returns and on those Spread produces for one seed,
    ''' because the swap combinations multiply with every ambiguous spot.
    ''' </summary>
    Private Const Ceiling As Integer = 512
    ''' <summary>
    ''' With more ambiguous spots than this, Spread stops listing every combination and yields only
    ''' the seed and two blanket readings. Six spots of a figure 1, each with three choices, would
    ''' already give 729.
    ''' </summary>
    Private Const Crowded As Integer = 6
    ''' <summary>
    ''' Second-level suffixes under which a registrable name takes three labels instead of two,
    ''' matched without regard to case.
    ''' </summary>
    Private Shared ReadOnly TwoPart As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "co.uk", "org.uk", "ac.uk", "gov.uk", "me.uk", "net.uk",
        "com.au", "net.au", "org.au", "edu.au", "gov.au",
        "co.nz", "net.nz", "org.nz",
        "co.jp", "ne.jp", "or.jp", "ac.jp", "go.jp", "lg.jp", "ed.jp",
        "gc.ca",
        "gov.cn", "gov.in", "g" & "ouv.fr", "g" & "ov.br", "g" & "ob.mx", "g" & "ov.sg",
        "g" & "ov.hk", "g" & "ov.tw", "g" & "ov.il", "g" & "ov.za", "g" & "o.kr",
        "com.br", "com.mx", "com.ar", "co.za", "org.za", "co.in", "net.in",
        "com.cn", "com.hk", "com.sg", "com.tw", "com.tr", "com.ua",
        "com.pl", "com.es", "com.pt", "com.gr", "co.il", "co.kr",
        "com.my", "com.ph"}

    ' ==============================================================================================
    ' A foreign letter that looks like a Latin one. Code and letter, separated by a colon: the
    ' Cyrillic look-alikes, the Greek too, and a few from other alphabets.
    ' ==============================================================================================
    Private Shared ReadOnly ForeignTable() As String = {
        "0430:" & ChrW(&H61), "0432:" & ChrW(&H62), "0435:" & ChrW(&H65), "0456:" & ChrW(&H69), "0458:" & ChrW(&H6A),
        "043A:" & ChrW(&H6B), "043C:" & ChrW(&H6D), "043D:" & ChrW(&H68), "043E:" & ChrW(&H6F), "0440:" & ChrW(&H70),
        "0441:" & ChrW(&H63), "0442:" & ChrW(&H74), "0443:" & ChrW(&H79), "0445:" & ChrW(&H78), "0455:" & ChrW(&H73),
        "0501:" & ChrW(&H64), "04BB:" & ChrW(&H68), "051B:" & ChrW(&H71), "04CF:" & ChrW(&H6C), "04C0:" & ChrW(&H6C),
        "051D:" & ChrW(&H77), "0475:" & ChrW(&H76),
        "03B1:" & ChrW(&H61), "03B5:" & ChrW(&H65), "03B9:" & ChrW(&H69), "03BA:" & ChrW(&H6B), "03BD:" & ChrW(&H76),
        "03BF:" & ChrW(&H6F), "03C1:" & ChrW(&H70), "03C4:" & ChrW(&H74), "03C5:" & ChrW(&H75), "03C7:" & ChrW(&H78),
        "0585:" & ChrW(&H6F), "0578:" & ChrW(&H6E), "057D:" & ChrW(&H75), "0131:" & ChrW(&H69), "0237:" & ChrW(&H6A),
        "0142:" & ChrW(&H6C), "00F8:" & ChrW(&H6F),
        "0111:" & ChrW(&H64), "0127:" & ChrW(&H68), "017F:" & ChrW(&H73), "0251:" & ChrW(&H61), "0261:" & ChrW(&H67),
        "0167:" & ChrW(&H74)}
    ''' <summary>
    ''' ForeignTable must stay declared above this field, because shared fields initialise in
    ''' declaration order and BuildForeign reads it.
    ''' </summary>
    Private Shared ReadOnly Foreign As Dictionary(Of Char, Char) = BuildForeign()

    ' ==============================================================================================
    ' Characters that can stand in for a small l.
    ' ==============================================================================================
    Private Shared ReadOnly TallL As New Dictionary(Of Char, Char) From {{"I"c, "l"c}, {ChrW(&H2113), "l"c}, {ChrW(&H217C), "l"c}}

    ' ==============================================================================================
    ' A letter that passes as another, and what it may stand for: a figure for its letter, and
    ' pairs such as rn for m.
    ' ==============================================================================================
    Private Shared ReadOnly Ambiguous As New Dictionary(Of String, String()) From {
        {"0", {"o"}},
        {"1", {"l", "i"}},
        {"3", {"e"}},
        {"4", {"a"}},
        {"5", {"s"}},
        {"8", {"b"}},
        {"rn", {"m"}},
        {"vv", {"w"}}}

    ' ==============================================================================================
    ' How each swap is written out.
    ' ==============================================================================================
    Private Shared ReadOnly Spoken As New Dictionary(Of String, String) From {
        {"0", "zero"}, {"1", "one"}, {"3", "three"}, {"4", "four"}, {"5", "five"},
        {"8", "eight"}, {"rn", "r-n"}, {"vv", "v-v"}}

    ''' <summary>
    ''' Scripts that commonly share a label with one another. IntruderScript does not treat a label
    ''' that mixes only these as intruded upon.
    ''' </summary>
    Private Shared ReadOnly Companionable As New HashSet(Of String)(StringComparer.Ordinal) From {
        "Latin", "Han", "Hiragana", "Katakana", "Hangul", "Bopomofo"}

    ''' <summary>
    ''' Keeps the last two labels, or the last three when the last two form a listed suffix:
    ''' mail.shop.co.uk gives shop.co.uk, and a.b.example.com gives example.com. A name of one or
    ''' two labels comes back whole, minus any trailing dot, and its case is left as given.
    ''' </summary>
    Public Shared Function Registrable(ByVal Host As String) As String
        If String.IsNullOrWhiteSpace(Host) Then Return ""
        Dim Name As String = Host.Trim().TrimEnd("."c)
        If Name = "" Then Return ""
        Dim Parts As String() = Name.Split("."c)
        If Parts.Length <= 2 Then Return Name
        Dim LastParts As String = Parts(Parts.Length - 2) & "." & Parts(Parts.Length - 1)
        If TwoPart.Contains(LastParts) Then Return Parts(Parts.Length - 3) & "." & LastParts
        Return LastParts
    End Function

    ''' <summary>
    ''' Returns the label before the first dot, so shop.co.uk yields shop; a name with no dot comes
    ''' back whole.
    ''' </summary>
    Public Shared Function FirstLabel(ByVal Registered As String) As String
        If String.IsNullOrWhiteSpace(Registered) Then Return ""
        Return Registered.Split("."c)(0)
    End Function

    ' ==============================================================================================
    ' Where a written address points: everything after the last @. With no at-sign there is no
    ' host at all.
    ' ==============================================================================================
    Public Shared Function HostOf(ByVal Address As String) As String
        If String.IsNullOrWhiteSpace(Address) Then Return ""
        Dim At As Integer = Address.LastIndexOf("@"c)
        If At < 0 OrElse At = Address.Length - 1 Then Return ""
        Return Address.Substring(At + 1).Trim().TrimEnd("."c)
    End Function

    Private Shared Function BuildForeign() As Dictionary(Of Char, Char)
        Dim NewLookup As New Dictionary(Of Char, Char)()
        For Each Pair As String In ForeignTable
            Dim Halves As String() = Pair.Split(":"c)
            NewLookup(ChrW(Convert.ToInt32(Halves(0), 16))) = Halves(1)(0)
        Next
        Return NewLookup
    End Function

    ' ==============================================================================================
    ' Run a name through the fold.
    ' ==============================================================================================
    Public Shared Function Canon(ByVal Domain As String, ByVal Marks As FoldFlags) As String
        ' Marks collects what each stage undid, so callers that want the flags pass their own
        ' instance; Nothing is replaced by a throwaway one.
        If Domain Is Nothing Then Return ""
        If Marks Is Nothing Then Marks = New FoldFlags()
        Dim Folded As String = Domain.Trim().TrimEnd("."c)
        If Folded = "" Then Return ""
        ' Decoding comes first so that characters revealed by a punycode label still pass through
        ' every later stage.
        Folded = Decoded(Folded, Marks)
        Folded = Visible(Folded, Marks)
        ' Compatibility normalisation folds forms such as full-width letters into their ordinary
        ' ones, and Compatible is set only when it changed something.
        Dim Normalised = Folded.Normalize(NormalizationForm.FormKC)
        If Normalised <> Folded Then Marks.Compatible = True
        Folded = Normalised
        ' Lowercasing comes before Latinised because the look-alike table lists lowercase letters,
        ' so an uppercase foreign letter is caught through its lowercase form.
        Folded = Folded.ToLowerInvariant()
        Folded = Plain(Folded, Marks)
        Folded = Latinised(Folded, Marks)
        Return Folded
    End Function

    ' ==============================================================================================
    ' Decode any punycode label; an ill-formed label is left alone rather than allowed to stop
    ' every other one being read.
    ' ==============================================================================================
    Private Shared Function Decoded(ByVal Domain As String, ByVal Marks As FoldFlags) As String
        ' A name without any punycode prefix skips the splitting and rejoining altogether.
        If Domain.IndexOf("xn--", StringComparison.OrdinalIgnoreCase) < 0 Then Return Domain
        Dim Mapping As New IdnMapping()
        Dim Labels As New List(Of String)()
        For Each Label As String In Domain.Split("."c)
            ' Puny is set only when a label actually decodes. IdnMapping.GetUnicode throws on an
            ' ill-formed label, which then passes through in its raw form.
            If Label.StartsWith("xn--", StringComparison.OrdinalIgnoreCase) Then
                Try
                    Labels.Add(Mapping.GetUnicode(Label))
                    Marks.Puny = True
                Catch ex As Exception
                    Labels.Add(Label)
                End Try
            Else
                Labels.Add(Label)
            End If
        Next
        Return String.Join(".", Labels)
    End Function

    ' ==============================================================================================
    ' Drop the characters that show nothing: format and control codes and the soft hyphen, noting
    ' the kind of each.
    ' ==============================================================================================
    Private Shared Function Visible(ByVal Domain As String, ByVal Marks As FoldFlags) As String
        Dim Result As New StringBuilder()
        For Each NewChar As Char In Domain
            Dim Category = CharUnicodeInfo.GetUnicodeCategory(NewChar)
            If Category = UnicodeCategory.Format OrElse Category = UnicodeCategory.Control OrElse NewChar = ChrW(&HAD) Then
                Marks.Invisible = True
                ' Hidden gathers one phrase per kind, so three zero-width spaces still add a
                ' single entry.
                If Not Marks.Hidden.Contains(Named(NewChar)) Then Marks.Hidden.Add(Named(NewChar))
            Else
                Result.Append(NewChar)
            End If
        Next
        Return Result.ToString()
    End Function

    ' ==============================================================================================
    ' The kind a hidden character falls under. Anything unknown is just an invisible character.
    ' ==============================================================================================
    Private Shared Function Named(ByVal Letter As Char) As String
        ' Several codes share one phrase, such as the two joiners and the run of direction marks
        ' in the To range, so Hidden reports kinds of character rather than exact characters.
        Select Case AscW(Letter)
            Case &H200B : Return "a zero-width space"
            Case &H200C, &H200D : Return "a zero-width joiner"
            Case &HAD : Return "a soft hyphen"
            Case &HFEFF : Return "a byte-order mark"
            Case &H200E, &H200F, &H202A To &H202E : Return "a text-direction mark"
            Case Else : Return "an invisible character"
        End Select
    End Function

    ' ==============================================================================================
    ' Take the marks off every letter.
    ' ==============================================================================================
    Private Shared Function Plain(ByVal Domain As String, ByVal Marks As FoldFlags) As String
        ' Canonical decomposition splits an accented letter into its base letter and combining
        ' marks, so dropping every non-spacing mark leaves the bare letter: é becomes e and Accent
        ' is set.
        Dim Decomposed = Domain.Normalize(NormalizationForm.FormD)
        Dim Result As New StringBuilder()
        For Each NewChar As Char In Decomposed
            If CharUnicodeInfo.GetUnicodeCategory(NewChar) = UnicodeCategory.NonSpacingMark Then
                Marks.Accent = True
            Else
                Result.Append(NewChar)
            End If
        Next
        ' Recomposition rejoins whatever decomposed pieces remain after the marks are gone.
        Return Result.ToString().Normalize(NormalizationForm.FormC)
    End Function

    ' ==============================================================================================
    ' Turn each foreign look-alike into its Latin letter, noting each swap once.
    ' ==============================================================================================
    Private Shared Function Latinised(ByVal Domain As String, ByVal Marks As FoldFlags) As String
        Dim Result As New StringBuilder()
        For Each NewChar As Char In Domain
            Dim Latin As Char
            ' Each phrase names the Latin letter and the script of the original, in the form "the
            ' <letter> is <script>", and a phrase is kept once however often that swap occurs.
            If Foreign.TryGetValue(NewChar, Latin) Then
                Marks.NonLatin = True
                Dim Swap As String = "the " & Latin & " is " & ScriptOf(NewChar)
                If Not Marks.Swaps.Contains(Swap) Then Marks.Swaps.Add(Swap)
                Result.Append(Latin)
            Else
                Result.Append(NewChar)
            End If
        Next
        Return Result.ToString()
    End Function

    ''' <summary>
    ''' Only the plain Canon reading writes to the caller's Marks. The capital-I seed is folded into
    ''' a separate FoldFlags that is then dropped, and it carries its own swap phrase instead.
    ''' </summary>
    Public Shared Function Variants(ByVal Domain As String, ByVal Marks As FoldFlags) As List(Of FoldVariant)
        Dim Result As New List(Of FoldVariant)()
        If String.IsNullOrWhiteSpace(Domain) Then Return Result
        If Marks Is Nothing Then Marks = New FoldFlags()
        Dim Seeds As New List(Of FoldVariant)()
        Seeds.Add(New FoldVariant(Canon(Domain, Marks)))
        Dim WithoutTallL As String = Heightened(Domain)
        If WithoutTallL <> Domain Then
            Dim Beliefs As New FoldFlags()
            Dim Letter As New FoldVariant(Canon(WithoutTallL, Beliefs))
            Letter.Swaps.Add("a capital I for an l")
            Seeds.Add(Letter)
        End If
        ' Found drops duplicate texts across both seeds; the first variant met is kept, along with
        ' its swaps.
        Dim Found As New HashSet(Of String)(StringComparer.Ordinal)
        For Each Seed In Seeds
            For Each [Variant] As FoldVariant In Spread(Seed)
                If Found.Add([Variant].Text) Then Result.Add([Variant])
                If Result.Count >= Ceiling Then Exit For
            Next
            If Result.Count >= Ceiling Then Exit For
        Next
        ' Sorting puts the fewest swaps first, so the closest readings lead. List.Sort is not
        ' stable, so variants with equal counts may come out in any order.
        Result.Sort(Function(A, B) A.Swaps.Count.CompareTo(B.Swaps.Count))
        Return Result
    End Function

    ' ==============================================================================================
    ' In every label with a lowercase letter, read a capital I and its look-alikes as an l. A
    ' label without lowercase letters stays as it is.
    ' ==============================================================================================
    Private Shared Function Heightened(ByVal Domain As String) As String
        Dim Labels As New List(Of String)()
        For Each Label As String In Domain.Split("."c)
            ' A label with no lowercase letter is left alone, so an all-capital label keeps its I.
            If Not Label.Any(AddressOf Char.IsLower) Then
                Labels.Add(Label)
                Continue For
            End If
            Dim Result As New StringBuilder()
            For Each NewChar As Char In Label
                Dim Letter As Char
                Result.Append(If(TallL.TryGetValue(NewChar, Letter), Letter, NewChar))
            Next
            Labels.Add(Result.ToString())
        Next
        Return String.Join(".", Labels)
    End Function

    ''' <summary>
    ''' The scan is greedy and runs left to right: at each position the two-letter pair is tried
    ''' before the single character, and a matched pair skips both characters. Spots therefore come
    ''' out ascending and never overlapping, which Woven relies on when it copies the text between
    ''' them.
    ''' </summary>
    Private Shared Function Spread(ByVal Seed As FoldVariant) As List(Of FoldVariant)
        Dim Domain As String = Seed.Text
        Dim Result As New List(Of FoldVariant)()
        Dim Spots As New List(Of Tuple(Of Integer, String))()
        Dim Index As Integer = 0
        While Index < Domain.Length
            Dim Pair As String = If(Index + 1 < Domain.Length, Domain.Substring(Index, 2), "")
            If Pair <> "" AndAlso Ambiguous.ContainsKey(Pair) Then
                Spots.Add(Tuple.Create(Index, Pair))
                Index += 2
            Else
                Dim [Single] As String = Domain.Substring(Index, 1)
                If Ambiguous.ContainsKey([Single]) Then Spots.Add(Tuple.Create(Index, [Single]))
                Index += 1
            End If
        End While
        ' With nothing ambiguous, the seed is the only reading.
        If Spots.Count = 0 Then
            Result.Add(Seed)
            Return Result
        End If
        ' Past the crowding limit, the pass with Counter 0 gives every spot its first option. The
        ' pass with Counter 1 gives each spot its second option where one exists, else its first:
        ' a 1 becomes l and then i, while a 0 becomes o both times. Picks start at 1 because 0
        ' means leaving the spot as written.
        If Spots.Count > Crowded Then
            Result.Add(Seed)
            For Counter As Integer = 0 To 1
                Dim Picks(Spots.Count - 1) As Integer
                For Number As Integer = 0 To Spots.Count - 1
                    Picks(Number) = Math.Min(Counter, Ambiguous(Spots(Number).Item2).Length - 1) + 1
                Next
                Result.Add(Woven(Seed, Spots, Picks))
            Next
            Return Result
        End If
        ' Each spot counts in its own base, one more than its number of options, with digit 0
        ' standing for the text as written; a 1 has base 3 and every other key base 2.
        Dim Bases(Spots.Count - 1) As Integer
        For Number As Integer = 0 To Spots.Count - 1
            Bases(Number) = Ambiguous(Spots(Number).Item2).Length + 1
        Next
        ' Code works as an odometer starting at all zeros, so the first variant is the seed's own
        ' text. For g00gle, with spots at 1 and 2, the codes run 00, 01, 10, 11 and give g00gle,
        ' g0ogle, go0gle and google.
        Dim Code(Spots.Count - 1) As Integer
        Dim Place As Integer
        Do
            Result.Add(Woven(Seed, Spots, Code))
            If Result.Count >= Ceiling Then Exit Do
            ' The last place is bumped first, and an overflow resets it and carries one place
            ' left. The outer loop ends once the carry runs past the first place, meaning every
            ' combination has been made, or when the ceiling is reached.
            Place = Spots.Count - 1
            Do While Place >= 0
                Code(Place) += 1
                If Code(Place) < Bases(Place) Then Exit Do
                Code(Place) = 0
                Place -= 1
            Loop
        Loop While Place >= 0
        Return Result
    End Function

    Private Shared Function Woven(ByVal Seed As FoldVariant, ByVal Spots As List(Of Tuple(Of Integer, String)), ByVal Picks As Integer()) As FoldVariant
        Dim Text As New StringBuilder()
        ' The seed's phrases are copied first, so a variant of the capital-I seed keeps that
        ' phrase ahead of the ones added here.
        Dim Swaps As New List(Of String)(Seed.Swaps)
        Dim From As Integer = 0
        For Number As Integer = 0 To Spots.Count - 1
            Dim At As Integer = Spots(Number).Item1
            Dim Letters As String = Spots(Number).Item2
            ' From marks where the previous spot ended, and the text between spots is copied
            ' unchanged.
            Text.Append(Seed.Text.Substring(From, At - From))
            If Picks(Number) = 0 Then
                Text.Append(Letters)
            Else
                ' Picks count from 1, so pick 2 on a spot of 1 takes i and records the phrase "one
                ' for i".
                Dim Pick As String = Ambiguous(Letters)(Picks(Number) - 1)
                Text.Append(Pick)
                Swaps.Add(Spoken(Letters) & " for " & Pick)
            End If
            From = At + Letters.Length
        Next
        ' The tail after the last spot is copied once the loop is done.
        Text.Append(Seed.Text.Substring(From))
        Dim NewVariant As New FoldVariant(Text.ToString())
        NewVariant.Swaps.AddRange(Swaps)
        Return NewVariant
    End Function

    ''' <summary>
    ''' Classifies a single UTF-16 code unit by fixed ranges. Digits, hyphens, dots and anything
    ''' outside the listed ranges give an empty string, which IntruderScript treats as belonging to
    ''' no script.
    ''' </summary>
    Public Shared Function ScriptOf(ByVal Letter As Char) As String
        Select Case AscW(Letter)
            Case &H41 To &H5A, &H61 To &H7A, &HC0 To &H24F, &H1E00 To &H1EFF : Return "Latin"
            Case &H370 To &H3FF, &H1F00 To &H1FFF : Return "Greek"
            Case &H400 To &H52F, &H2DE0 To &H2DFF, &HA640 To &HA69F : Return "Cyrillic"
            Case &H530 To &H58F : Return "Armenian"
            Case &H590 To &H5FF : Return "Hebrew"
            Case &H600 To &H6FF, &H750 To &H77F : Return "Arabic"
            Case &H900 To &H97F : Return "Devanagari"
            Case &HE00 To &HE7F : Return "Thai"
            Case &H10A0 To &H10FF : Return "Georgian"
            Case &H13A0 To &H13FF : Return "Cherokee"
            Case &H3040 To &H309F : Return "Hiragana"
            Case &H30A0 To &H30FF, &H31F0 To &H31FF : Return "Katakana"
            Case &H3100 To &H312F : Return "Bopomofo"
            Case &H1100 To &H11FF, &H3130 To &H318F, &HAC00 To &HD7AF : Return "Hangul"
            Case &H3400 To &H4DBF, &H4E00 To &H9FFF, &HF900 To &HFAFF : Return "Han"
            Case Else : Return ""
        End Select
    End Function

    ' ==============================================================================================
    ' The script that intrudes on a mostly Latin label, if any.
    ' ==============================================================================================
    Public Shared Function IntruderScript(ByVal Host As String) As String
        ' Labels are judged one at a time, and the first that qualifies decides the answer.
        If String.IsNullOrWhiteSpace(Host) Then Return ""
        For Each Label As String In Host.Split("."c)
            Dim Scripts As New HashSet(Of String)(StringComparer.Ordinal)
            Dim Placed As Integer = 0
            Dim Latin As Integer = 0
            For Each NewChar As Char In Label
                Dim Script As String = ScriptOf(NewChar)
                ' A character with no script, such as a digit or hyphen, counts neither towards
                ' Placed nor towards the Latin share.
                If Script = "" Then Continue For
                Placed += 1
                Scripts.Add(Script)
                If Script = "Latin" Then Latin += 1
            Next
            ' A label with a single script, or with a mix drawn only from the companionable set
            ' such as Latin with Han, is not an intrusion.
            If Scripts.Count < 2 OrElse Scripts.All(Function(S) Companionable.Contains(S)) Then Continue For
            ' Latin must hold a strict majority of the placed letters. Five Latin and one Cyrillic
            ' give 10 against 6 and are reported, while three and three give 6 against 6 and are
            ' passed over.
            If Latin * 2 <= Placed Then Continue For
            ' Returns one of the non-Latin scripts found in that label.
            Return If(Scripts.FirstOrDefault(Function(S) S <> "Latin"), "")
        Next
        Return ""
    End Function

End Class

' ==============================================================================================
' What had to be seen through before a name could be shown. Each kind of disguise gets its own
' yes or no.
' ==============================================================================================
Public Class FoldFlags
    ''' <summary>
    ''' Set when at least one punycode label was decoded.
    ''' </summary>
    Public Property Puny As Boolean = False

    ''' <summary>
    ''' Set when a format or control character, or a soft hyphen, was removed.
    ''' </summary>
    Public Property Invisible As Boolean = False

    ''' <summary>
    ''' Set when compatibility normalisation altered the name.
    ''' </summary>
    Public Property Compatible As Boolean = False

    ''' <summary>
    ''' Set when a combining mark was stripped; unlike the other flags, it does not count towards
    ''' Disguised.
    ''' </summary>
    Public Property Accent As Boolean = False

    ' A latin word is wearing foreign letters.
    Public Property NonLatin As Boolean = False

    ''' <summary>
    ''' Distinct phrases naming the kinds of invisible character that were removed.
    ''' </summary>
    Public ReadOnly Property Hidden As New List(Of String)()

    ' The swaps the fold made, one phrase for each.
    Public ReadOnly Property Swaps As New List(Of String)()

    ''' <summary>
    ''' True when any disguise other than accents was seen.
    ''' </summary>
    Public ReadOnly Property Disguised As Boolean
        Get
            Return Puny OrElse Invisible OrElse Compatible OrElse NonLatin
        End Get
    End Property
End Class

' ==============================================================================================
' One way a name might be read, and the swaps it took to come to be read that way.
' ==============================================================================================
Public Class FoldVariant
    ''' <summary>
    ''' The reading itself; Swaps holds one phrase per change that produced it, and Variants orders
    ''' readings by how many there are.
    ''' </summary>
    Public Property Text As String = ""

    Public ReadOnly Property Swaps As New List(Of String)()

    Public Sub New(ByVal NewText As String)
        Text = NewText
    End Sub

    Public Overrides Function ToString() As String
        Return Text
    End Function
End Class

' ==============================================================================================
' A mailing from a sender with no earlier message gets a minor mark.
' ==============================================================================================
Public Class FamiliarRule
    Implements ISpamRule

    ''' <summary>
    ''' Weight added when the rule fires.
    ''' </summary>
    Private Const Points As Double = 1.0

    ''' <summary>
    ''' Maps each source key to the days of every mail seen from it; Learn replaces the whole map.
    ''' </summary>
    Private _Earlier As New Dictionary(Of String, List(Of Date))(StringComparer.OrdinalIgnoreCase)

    Public ReadOnly Property Name As String Implements ISpamRule.Name
        Get
            Return "Heard from before"
        End Get
    End Property

    ' ==============================================================================================
    ' Every mail keeps a day against its source.
    ' ==============================================================================================
    Public Sub Learn(ByVal Rows As IEnumerable(Of MailRow))
        ' The new history is built aside and put in place only at the end, so Evaluate keeps using
        ' the old one until then. If reading the rows throws, whatever was gathered so far is
        ' still installed.
        Dim NewLookup As New Dictionary(Of String, List(Of Date))(StringComparer.OrdinalIgnoreCase)
        Try
            ' A Nothing sequence is read as empty, which leaves an empty history.
            For Each NewRow In If(Rows, Array.Empty(Of MailRow)())
                ' A row with neither address nor name has no source to file it under.
                If String.IsNullOrWhiteSpace(NewRow.FromAddress) AndAlso String.IsNullOrWhiteSpace(NewRow.FromName) Then Continue For
                Dim Key As String = MailTidy.SourceKey(NewRow.FromAddress, NewRow.FromName)
                ' The received day is preferred; Sent stands in when Received was left at its
                ' minimum value.
                Dim Day As Date = If(NewRow.Received > Date.MinValue, NewRow.Received, NewRow.Sent)
                If Not NewLookup.ContainsKey(Key) Then NewLookup(Key) = New List(Of Date)()
                NewLookup(Key).Add(Day)
            Next
        Catch ex As Exception
        End Try
        _Earlier = NewLookup
    End Sub

    ' ==============================================================================================
    ' Look through the history for another mail which is earlier.
    ' ==============================================================================================
    Public Function Evaluate(ByVal Summary As MailSummary) As SpamRuleResult Implements ISpamRule.Evaluate
        ' Transactional mail is never judged here, and only bulk mail or mail carrying a list
        ' identifier is. In Visual Basic a ListId of Nothing compares equal to the empty string.
        If Summary Is Nothing OrElse Summary.Transactional Then Return SpamRuleResult.Neutral
        If Not Summary.Bulk AndAlso Summary.ListId = "" Then Return SpamRuleResult.Neutral
        If String.IsNullOrWhiteSpace(Summary.FromAddress) AndAlso String.IsNullOrWhiteSpace(Summary.FromName) Then Return SpamRuleResult.Neutral
        Dim Key As String = MailTidy.SourceKey(Summary.FromAddress, Summary.FromName)
        ' Uses the same choice of day as Learn, with Date standing in for the send time, so keys
        ' and days line up with the history.
        Dim Day As Date = If(Summary.Received > Date.MinValue, Summary.Received, Summary.Date)
        Dim Prior As List(Of Date) = Nothing
        ' The comparison is strictly earlier: if this very mail was learned, its own day equals
        ' Day and does not count, so a first-ever mailing still scores.
        If _Earlier.TryGetValue(Key, Prior) AndAlso Prior.Any(Function(D) D < Day) Then Return SpamRuleResult.Neutral
        Return SpamRuleResult.Spam(Points, "a mailing from a sender with no earlier message among the newsletters")
    End Function
End Class

' ==============================================================================================
' An order or a payment out of a free mailbox, with a code to quote.
' ==============================================================================================
Public Class FreeMailOrderRule
    Implements ISpamRule

    ''' <summary>
    ''' Weight added when the rule fires.
    ''' </summary>
    Private Const Points As Double = 4.0

    ''' <summary>
    ''' Matched against the result of Registrable, so entries must be registrable names.
    ''' </summary>
    Private Shared ReadOnly Free As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "gmail.com", "googlemail.com", "outlook.com", "hotmail.com", "live.com", "msn.com",
        "yahoo.com", "ymail.com", "aol.com", "icloud.com", "me.com", "mac.com", "proton.me",
        "protonmail.com", "pm.me", "mail.com", "gmx.com", "gmx.net", "zoho.com", "yandex.com",
        "mail.ru", "qq.com", "yahoo.co.uk", "hotmail.co.uk", "live.co.uk"}
    ''' <summary>
    ''' Matches whole words only, singular or with a plural s, in any case. The timeout bounds
    ''' matching on a long subject, and a timeout exception lands in the catch of Evaluate as
    ''' Neutral.
    ''' </summary>
    Private Shared ReadOnly Commerce As New Regex("\b(order|invoice|payment|purchase|receipt|transaction|refund|shipment|subscription|billing|renewal)s?\b",
        RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(200))

    Public ReadOnly Property Name As String Implements ISpamRule.Name
        Get
            Return "An order from a free mailbox"
        End Get
    End Property

    ' ==============================================================================================
    ' Whether the host belongs to a free mailbox provider.
    ' ==============================================================================================
    Public Shared Function IsFree(ByVal Host As String) As Boolean
        ' Going through Registrable lets a subdomain count: mail.yahoo.co.uk reduces to
        ' yahoo.co.uk, which is listed.
        Return Not String.IsNullOrWhiteSpace(Host) AndAlso Free.Contains(DomainFold.Registrable(Host))
    End Function

    Public Function Evaluate(ByVal Summary As MailSummary) As SpamRuleResult Implements ISpamRule.Evaluate
        Try
            ' Each check returns Neutral as soon as it fails, so the rule fires only when a free
            ' host, a commerce word and a code are all present.
            If Summary Is Nothing OrElse String.IsNullOrWhiteSpace(Summary.FromAddress) OrElse String.IsNullOrWhiteSpace(Summary.Subject) Then Return SpamRuleResult.Neutral
            Dim Host As String = DomainFold.HostOf(Summary.FromAddress)
            If Not IsFree(Host) Then Return SpamRuleResult.Neutral
            If Not Commerce.IsMatch(Summary.Subject) Then Return SpamRuleResult.Neutral
            ' The subject as returned by SpamMarks.Coded must contain the {code} token for the
            ' rule to fire.
            If Not SpamMarks.Coded(Summary.Subject).Contains("{code}") Then Return SpamRuleResult.Neutral
            Return SpamRuleResult.Spam(Points, "it is about an order or a payment, with a code to quote, from a free mailbox (" & DomainFold.Registrable(Host) & "), where a company writes from its own domain")
        Catch ex As Exception
            Return SpamRuleResult.Neutral
        End Try
    End Function
End Class
