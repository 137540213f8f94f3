Imports System.Text

''' <summary>
''' ScriptWatch notices what alphabet a stretch of text is written in — and holds one house rule built on that.
''' </summary>
''' <remarks>
''' Latin and all its diacritics are one Script, so a message can carry French accents, German umlauts or Turkish
''' letters and still read as ordinary text. What counts as foreign is a script that nothing you have written or
''' received uses, and that you have not said you read: Japanese, Chinese, Arabic, Russian or Thai in your mail, say.
'''
''' A script earns a place in the mailbox when it is meaningfully present: found by Learn at least twice in each of
''' at least two texts of a corpus, or at least twice in a text the user cleared. Even a corpus that shows none gets Latin.
'''
''' Judge turns this into a score: a subject, a whole paragraph or a whole message written mostly in a foreign script
''' leans toward spam, with the reason given in words.
''' </remarks>
Public Class ScriptWatch

#Region "The house rule, when a caller wants to watch for foreign text"
    Private _Known As New HashSet(Of Script) From {Script.Latin}
    Private _Spoken As New HashSet(Of Script)
    Private _Learned As New HashSet(Of Script) From {Script.Latin}

    Public Sub New()
    End Sub
    Public Sub New(Spoken As IEnumerable(Of Script))
        Reads(Spoken)
    End Sub

    ''' <summary>The scripts this mailbox reads. Latin is always here: it is how code and brand names are written.</summary>
    Public Sub Reads(Spoken As IEnumerable(Of Script))
        ' Null reads as no spoken scripts. The list replaces the old one and does not extend it.
        ' Known is rebuilt so learned scripts stay.
        _Spoken = New HashSet(Of Script)(If(Spoken, {}))
        _Known = Joined(_Learned)
    End Sub
    Private Function Joined(Learned As HashSet(Of Script)) As HashSet(Of Script)
        ' A new set each time, so Known never shares storage with _Learned.
        Dim All As New HashSet(Of Script)(Learned)
        All.UnionWith(_Spoken)
        All.Add(Script.Latin)
        Return All
    End Function

    ''' <summary>The script a language tag is written in, by its primary subtag; a tag not listed answers to nothing.</summary>
    Public Shared Function ScriptOfLanguage(Tag As String) As Script?
        If String.IsNullOrWhiteSpace(Tag) Then Return Nothing
        Dim Primary = Tag.Trim().ToLowerInvariant()
        ' "zh-Hant-TW" and "sr_Latn" cut to "zh" and "sr", and only the primary subtag decides:
        ' "sr_Latn" still answers Cyrillic. A tag that begins with a separator is kept whole and
        ' so matches nothing.
        Dim Cut = Primary.IndexOfAny({"-"c, "_"c})
        If Cut > 0 Then Primary = Primary.Substring(0, Cut)
        Select Case Primary
            Case "ja", "zh", "yue" : Return Script.Cjk
            Case "ko" : Return Script.Korean
            Case "ru", "uk", "be", "bg", "sr", "mk", "kk", "ky", "tg", "mn", "tt", "ba", "cv", "os" : Return Script.Cyrillic
            Case "el" : Return Script.Greek
            Case "he", "yi" : Return Script.Hebrew
            Case "ar", "fa", "ur", "ps", "sd", "ug", "ckb", "ku" : Return Script.Arabic
            Case "hi", "mr", "ne", "sa", "bn", "as", "gu", "pa", "or", "ta", "te", "kn", "ml", "si" : Return Script.Indic
            Case "th" : Return Script.Thai
            Case Else : Return Nothing
        End Select
    End Function

    ''' <summary>The languages the system says it speaks, by tag: the cultures first, then the user's language list from the registry.</summary>
    Public Shared Function WindowsLanguages() As List(Of String)
        Dim Tags As New List(Of String)
        Try
            ' The invariant culture's name is "", which ScriptOfLanguage answers with Nothing.
            Tags.Add(Globalization.CultureInfo.CurrentCulture.Name)
            Tags.Add(Globalization.CultureInfo.CurrentUICulture.Name)
            Tags.Add(Globalization.CultureInfo.InstalledUICulture.Name)
        Catch ex As Exception
            ' Go with the registry alone
        End Try
        Try
            Using Key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Control Panel\International\User Profile")
                ' Only a multi-string value comes through; any other kind of value is ignored.
                Dim Listed = TryCast(Key?.GetValue("Languages"), String())
                If Listed IsNot Nothing Then Tags.AddRange(Listed)
            End Using
        Catch ex As Exception
            ' No registry, no names beyond the ones carried before
        End Try
        Return Tags
    End Function

    ''' <summary>A starting house rule, read from this Windows login: the languages it speaks, as Scripts.</summary>
    Public Shared Function WindowsScripts() As List(Of Script)
        Dim Scripts As New List(Of Script)
        For Each Tag In WindowsLanguages()
            Dim One = ScriptOfLanguage(Tag)
            ' Tags repeat across cultures and registry, so each script is kept once, in the order
            ' first met.
            If One IsNot Nothing AndAlso Not Scripts.Contains(One.Value) Then Scripts.Add(One.Value)
        Next
        Return Scripts
    End Function

    ''' <summary>The script a letter belongs to; Nothing if the character is not a letter.</summary>
    Public Shared Function ScriptOf(One As Char) As Script?
        ' Char is one UTF-16 unit, so a character outside the Basic Multilingual Plane arrives as
        ' surrogates, which are not letters and are skipped.
        If Not Char.IsLetter(One) Then Return Nothing
        Select Case AscW(One)
            Case Is < 688, 7680 To 7935 : Return Script.Latin
            Case 880 To 1023, 7936 To 8191 : Return Script.Greek
            Case 1024 To 1327 : Return Script.Cyrillic
            Case 1424 To 1535 : Return Script.Hebrew
            Case 1536 To 1791, 1872 To 1919, 64336 To 65023, 65136 To 65279 : Return Script.Arabic
            Case 2304 To 3583 : Return Script.Indic
            Case 3584 To 3711 : Return Script.Thai
            Case 12352 To 12543, 12784 To 12799, 65382 To 65439, 13312 To 19903, 19968 To 40959, 63744 To 64255
                Return Script.Cjk
            Case 4352 To 4607, 12592 To 12687, 44032 To 55215 : Return Script.Korean
            ' Letters outside every listed range fall here, and Other can itself be learned or
            ' spoken like any script.
            Case Else : Return Script.Other
        End Select
    End Function
    Public Shared Function Counted(Text As String) As Dictionary(Of Script, Integer)
        Dim Counts As New Dictionary(Of Script, Integer)
        If String.IsNullOrEmpty(Text) Then Return Counts
        Dim Seen As Integer
        For Each One In Text
            Dim Of_ = ScriptOf(One)
            If Of_ Is Nothing Then Continue For
            Counts(Of_.Value) = If(Counts.ContainsKey(Of_.Value), Counts(Of_.Value), 0) + 1
            Seen += 1
            ' Only the first 4000 letters of a long text are counted, so the judgment rests on its
            ' start.
            If Seen >= MostLetters Then Exit For
        Next
        Return Counts
    End Function

    ''' <summary>The scripts this mailbox is familiar with; any other is read as foreign.</summary>
    Public ReadOnly Property Known As IReadOnlyCollection(Of Script)
        Get
            Return _Known
        End Get
    End Property

    ''' <summary>Learns the scripts meaningfully present in a corpus: twice in each of two texts, or twice in any cleared text. Latin is always learned.</summary>
    Public Sub Learn(Texts As IEnumerable(Of String), Optional Cleared As IEnumerable(Of String) = Nothing)
        Dim Mail As New Dictionary(Of Script, Integer)
        Try
            For Each One In If(Texts, {})
                For Each Has In Counted(One)
                    ' A text counts toward a script only when it has at least two of its letters.
                    ' One with 3 and another with 1 gives one text, not two, so nothing is
                    ' learned.
                    If Has.Value >= 2 Then Mail(Has.Key) = If(Mail.ContainsKey(Has.Key), Mail(Has.Key), 0) + 1
                Next
            Next
        Catch ex As Exception
        End Try
        Dim Learned As New HashSet(Of Script) From {Script.Latin}
        For Each Has In Mail
            If Has.Value >= LeastMessages Then Learned.Add(Has.Key)
        Next
        Try
            For Each One In If(Cleared, {})
                For Each Has In Counted(One)
                    If Has.Value >= 2 Then Learned.Add(Has.Key)
                Next
            Next
        Catch ex As Exception
        End Try
        ' This replaces everything learned before. The spoken scripts survive because Joined adds
        ' them back.
        _Learned = Learned
        _Known = Joined(Learned)
    End Sub

    ''' <summary>The unfamiliar script a whole text is mostly written in; Nothing if there is too little text or no such script.</summary>
    Public Function Foreign(Text As String) As Script?
        Try
            Dim Counts = Counted(Text)
            Dim All = Counts.Values.Sum()
            If All < LeastLetters Then Return Nothing
            ' Learn and Reads replace _Known rather than change it, so this reference stays the
            ' same set for the whole loop.
            Dim Known_ = _Known
            Dim There = CType(Nothing, Script?), Biggest = 0
            For Each Has In Counts
                If Known_.Contains(Has.Key) Then Continue For
                ' A tie keeps the script met first, since only a strictly larger count takes over.
                If Has.Value > Biggest Then Biggest = Has.Value : There = Has.Key
            Next
            ' Both bars must hold. With 100 letters, 30 unfamiliar Cyrillic letters clear 8 and
            ' 25, but 20 would not. A subject of fewer than 8 letters never counts on its own.
            If There IsNot Nothing AndAlso Biggest >= LeastLetters AndAlso Biggest >= LeastShare * All Then Return There
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>The first unfamiliar script that holds a paragraph's worth of the text's letters and enough of their share; Nothing otherwise.</summary>
    Public Function Paragraph(Text As String) As Script?
        Try
            Dim Counts = Counted(Text)
            Dim All = Counts.Values.Sum()
            Dim Known_ = _Known
            For Each Has In Counts
                ' The first qualifying script is returned, not the largest. 40 letters is the
                ' floor whatever the share: 400 Thai letters among 4000 pass at exactly 10%, 39
                ' never do.
                If Known_.Contains(Has.Key) OrElse Has.Value < ParagraphLetters OrElse Has.Value < ParagraphShare * All Then Continue For
                Return Has.Key
            Next
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>The name of a script, as a reader would say it.</summary>
    Public Shared Function Called(Which As Script) As String
        Select Case Which
            Case Script.Cjk : Return "Japanese or Chinese"
            Case Script.Korean : Return "Korean"
            Case Script.Cyrillic : Return "Cyrillic"
            Case Script.Arabic : Return "Arabic"
            Case Script.Hebrew : Return "Hebrew"
            Case Script.Greek : Return "Greek"
            Case Script.Indic : Return "an Indian script"
            Case Script.Thai : Return "Thai"
            Case Else : Return "a script you do not use"
        End Select
    End Function

    ''' <summary>The points toward spam a message earns for being written in a foreign script, and why; zero and "" if it earns none.</summary>
    Public Function Judge(Subject As String, FromName As String, Words As String) As (Double, String)
        ' The checks run in order and the first hit returns, so points never add up: a foreign
        ' subject scores 5, a foreign paragraph 5, and only then the whole message 2.5.
        Try
            Dim InSubject = Foreign(If(Subject, ""))
            If InSubject IsNot Nothing Then Return (5.0, "its subject is written in " & Called(InSubject.Value) & ", and nothing you have been sent or have written is")
            Dim InParagraph = Paragraph(If(Words, ""))
            If InParagraph IsNot Nothing Then Return (5.0, "it has a whole paragraph in " & Called(InParagraph.Value) & ", and nothing you have been sent or have written is")
            Dim Whole As New StringBuilder
            ' A null subject or sender name appends nothing. The sender name is only weighed here,
            ' never by the two checks above.
            Whole.Append(Subject).Append(" ").Append(FromName).Append(" ").Append(If(Words, ""))
            Dim InWhole = Foreign(Whole.ToString())
            If InWhole IsNot Nothing Then Return (2.5, "it is written in " & Called(InWhole.Value) & ", and nothing you have been sent or have written is")
        Catch ex As Exception
        End Try
        Return (0.0, "")
    End Function
#End Region

    Public Enum Script
        Latin
        Greek
        Cyrillic
        Hebrew
        Arabic
        Indic
        Thai
        Cjk
        Korean
        Other
    End Enum

    Private Const MostLetters = 4000 ' letters read at most; more are not needed to tell one script from another
    Private Const LeastLetters = 8 ' below which a writing has not enough in it to rest a judgment on
    Private Const LeastShare = 0.25 ' the share of a writing's letters a single script must hold, to be its script
    Private Const LeastMessages = 2 ' the texts of a corpus a script must show up in, to be learned
    Private Const ParagraphLetters = 40 ' enough of a writing to have written a paragraph, not a heading or a word
    Private Const ParagraphShare = 0.1 ' the share of a text's letters such a paragraph must hold
End Class

''' <summary>
''' ServerNameRule scores a message whose sender's host carries a name a server generated rather than one a person chose:
''' labels such as vps-1a2b3c or ip-10-0-0-1.
''' </summary>
''' <remarks>
''' It looks at the sender's host name alone, and the same host always gets the same answer.
''' This rule is delicate rather than decisive: plenty of honest mail comes from servers, but most of them carry a chosen name,
''' so a generated one moves the score only a little toward spam.
''' </remarks>
Public Class ServerNameRule : Implements ISpamRule

    Private Const Points = 2.0

    ''' <summary>
    ''' A label matches whole or not at all. The first form needs one of the listed words, an
    ''' optional dash or underscore, then at least four hex characters with at least one digit among
    ''' them: "srv-00ab" matches, "server-cafe" (no digit) and "node12" (too short) do not. The
    ''' second form takes four groups of one to three digits without checking their range, so
    ''' "ip-999-0-0-1" matches too.
    ''' </summary>
    Private Shared ReadOnly Machine As New Text.RegularExpressions.Regex(
        "^(?:(?:vps|vm|srv|server|node|host|dedicated|static|dyn|dynamic|cloud|ec2)[-_]?(?=[0-9a-f]*\d)[0-9a-f]{4,}|ip[-_]\d{1,3}[-_]\d{1,3}[-_]\d{1,3}[-_]\d{1,3})$",
        Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.CultureInvariant,
        TimeSpan.FromMilliseconds(200))

    ''' <summary>The first label of a sending host's name that a server generated; the empty string if there is none.</summary>
    ''' <remarks>The label is also what the verdict quotes to explain itself in a reader's words.</remarks>
    Public Shared Function MachineLabel(Host As String) As String
        Try
            If String.IsNullOrWhiteSpace(Host) Then Return ""
            ' A trailing dot is dropped first. Labels are tried left to right and the first match
            ' wins: "mail.vps-1a2b3c.example.net" yields "vps-1a2b3c". Empty labels from ".."
            ' never match.
            For Each Label In Host.Trim().TrimEnd("."c).Split("."c)
                If Machine.IsMatch(Label) Then Return Label
            Next
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public ReadOnly Property Name As String Implements ISpamRule.Name
        Get
            Return "Sent from a server's own name"
        End Get
    End Property
    Public Function Evaluate(Summary As MailSummary) As SpamRuleResult Implements ISpamRule.Evaluate
        ' With no summary or no sender address there is nothing to judge.
        If Summary Is Nothing OrElse String.IsNullOrWhiteSpace(Summary.FromAddress) Then Return SpamRuleResult.Neutral
        Dim Label = MachineLabel(DomainFold.HostOf(Summary.FromAddress))
        If Label = "" Then Return SpamRuleResult.Neutral
        Return SpamRuleResult.Spam(Points, "it was sent from a server's own name (" & Label & "), not from a name anybody chose")
    End Function
End Class

''' <summary>
''' A rule's verdict: a message a little more or less likely to be spam, or nothing to say, and why.
''' </summary>
''' <remarks>
''' Score moves the total toward spam when positive and toward ham when negative; Reason explains it to a reader.
''' A Decisive verdict carries a score large enough to settle the outcome on its own.
''' </remarks>
Public Class SpamRuleResult

    ''' <summary>Nothing to say: Neutral.</summary>
    Public Shared ReadOnly Neutral As New SpamRuleResult

    ''' <summary>Toward spam by Points, explained by Why.</summary>
    Public Shared Function Spam(Points As Double, Why As String) As SpamRuleResult
        Return New SpamRuleResult With {.Score = Points, .Reason = Why}
    End Function

    ''' <summary>Toward ham by Points, explained by Why.</summary>
    Public Shared Function Ham(Points As Double, Why As String) As SpamRuleResult
        ' Points is negated here, so callers pass a positive amount for ham.
        Return New SpamRuleResult With {.Score = -Points, .Reason = Why}
    End Function

    ''' <summary>Ham that settles the outcome on its own.</summary>
    Public Shared Function DecisiveHam(Why As String) As SpamRuleResult
        ' 1000 either way is meant to outweigh any sum of ordinary rule scores.
        Return New SpamRuleResult With {.Score = -1000, .Reason = Why, .Decisive = True}
    End Function

    ''' <summary>Spam that settles the outcome on its own.</summary>
    Public Shared Function DecisiveSpam(Why As String) As SpamRuleResult
        Return New SpamRuleResult With {.Score = 1000, .Reason = Why, .Decisive = True}
    End Function

    ''' <summary>Toward spam by Score: positive raises spam, negative raises ham. Zero says nothing.</summary>
    Public Property Score As Double = 0.0
    ''' <summary>Why the score was given, in a reader's words. "" leaves it unexplained.</summary>
    Public Property Reason As String = ""
    ''' <summary>Whether the verdict settles the outcome on its own.</summary>
    Public Property Decisive As Boolean = False

End Class
