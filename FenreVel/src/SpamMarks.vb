Imports System.Text.RegularExpressions

''' <summary>Your personal spam marks - which senders and subject words you want called spam - saved in the settings file in a group called Spam. Each class saves as its own entry that lists everything in that class separated by semicolons.</summary>
Public Class SpamMarks

    Private Const SectionName As String = "Spam"

    Private ReadOnly Store As Settings

    ''' <summary>
    ''' Every set compares ignoring case, so marks that differ only in case count as one entry.
    ''' </summary>
    Private ReadOnly Senders As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Places As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Words As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Lists As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Texts As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>The fewest characters a body phrase must have to be taken as a spam mark.</summary>
    Public Const LeastBodyPhrase As Integer = 4

    ''' <summary>Compiled matching shapes, one for each phrase, built once so checking a message stays fast; guarded by a lock on the cache itself.</summary>
    Private ReadOnly Patterns As New Dictionary(Of String, Regex)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>The spam rules shipped inside the library, one set for each class, read once when the marks load; the program's own save never touches them, so a personal mark always leaves the shipped set alone.</summary>
    Private ReadOnly Official As New Dictionary(Of SpamMark, HashSet(Of String))

    ''' <summary>
    ''' With no Marks settings, your marks start empty and changes are never saved. With no
    ''' Shipped settings, every class gets an empty shipped set.
    ''' </summary>
    Public Sub New(Marks As Settings, Optional Shipped As Settings = Nothing)
        Store = Marks
        Recall()
        Receive(Shipped)
    End Sub

    ''' <summary>The shipped rules file Official Spam Rules.dmini read from the directory of the running program; none when the file is not there or cannot be read.</summary>
    Public Shared Function Shipped() As Settings
        Try
            Dim Path As String = IO.Path.Combine(AppContext.BaseDirectory, ShippedName)
            ' A missing file gives Nothing, and any failure opening it also gives Nothing.
            If Not IO.File.Exists(Path) Then Return Nothing
            Return New Settings(Path)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>The version number the shipped rules file carries in its Version entry; 0 when the file is not there or the entry is missing.</summary>
    Public Shared Function ShippedVersion(Rules As Settings) As Integer
        Try
            If Rules Is Nothing Then Return 0
            Dim Version As Integer = 0
            ' A value that is not a whole number gives 0.
            Integer.TryParse(Rules.GetValue("Official", "Version", "0"), Version)
            Return Version
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>Read the shipped rules for each class out of the file, replacing whatever this object held before; none gives each class nothing.</summary>
    Private Sub Receive(Rules As Settings)
        ' Every class gets a fresh set even when Rules is Nothing, so the Official(Kind)
        ' lookups elsewhere always find an entry.
        For Each Kind As SpamMark In {SpamMark.Address, SpamMark.Domain, SpamMark.Subject, SpamMark.List, SpamMark.Body}
            Dim [Set] As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Official(Kind) = [Set]
            If Rules Is Nothing Then Continue For
            Try
                ' Should reading one class fail, that class keeps whatever pieces were added
                ' before the failure, and the other classes still load.
                Dim Pieces() As String = Rules.GetValue(SectionName, KeyFor(Kind), "").Split(";"c)
                For Each Piece In Pieces
                    Dim Text As String = Piece.Trim()
                    If Text.Length > 0 Then [Set].Add(Text)
                Next
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>What a class's checks work from - the marks you keep first, then the shipped ones.</summary>
    Private Function Both(Kind As SpamMark) As IEnumerable(Of String)
        ' Your marks come first, so when a mark is in both sets the hit names your copy. That
        ' is the only copy Excuse can remove.
        Return Kept(Kind).Concat(Official(Kind))
    End Function

    ''' <summary>Whether the mark shows in your spam marks or in the shipped set.</summary>
    Private Function Has(Kind As SpamMark, What As String) As Boolean
        ' What is compared as given, so callers trim it first.
        Return Kept(Kind).Contains(What) OrElse Official(Kind).Contains(What)
    End Function

    ''' <summary>Whether the mark sits in the shipped set.</summary>
    Public Function IsShipped(Kind As SpamMark, What As String) As Boolean
        If String.IsNullOrWhiteSpace(What) Then Return False
        Return Official(Kind).Contains(What.Trim())
    End Function

    ''' <summary>Whether there are no spam marks at all, from you or the shipped rules.</summary>
    Public ReadOnly Property Empty As Boolean
        Get
            ' The shipped sets count too, so a library with shipped rules is never Empty.
            Dim Total As Integer = Senders.Count + Places.Count + Words.Count + Lists.Count + Texts.Count + Official.Values.Sum(Function(Set_) Set_.Count)
            Return Total = 0
        End Get
    End Property

    ''' <summary>Whether there is at least one body phrase to scan for - so a message is only turned back into characters when a phrase can match.</summary>
    Public ReadOnly Property HasBodyPhrases As Boolean
        Get
            Return Texts.Count > 0 OrElse Official(SpamMark.Body).Count > 0
        End Get
    End Property

    ''' <summary>First body phrase Text contains, and nothing when it contains none.</summary>
    Public Function InText(Text As String) As SpamMarkHit
        If String.IsNullOrEmpty(Text) OrElse Not HasBodyPhrases Then Return Nothing
        ' Phrases are copied to a list first, so the loop works on a snapshot.
        For Each Phrase As String In Both(SpamMark.Body).ToList()
            If HasPhrase(Text, Phrase) Then Return New SpamMarkHit With {.Kind = SpamMark.Body, .What = Phrase}
        Next
        Return Nothing
    End Function

    ''' <summary>Whether Text contains Phrase - ignoring case and how the words are spaced, with a phrase that begins or ends in a letter or digit held to whole words.</summary>
    Public Function HasPhrase(Text As String, Phrase As String) As Boolean
        Try
            If String.IsNullOrEmpty(Text) OrElse String.IsNullOrWhiteSpace(Phrase) Then Return False
            Dim Pattern As Regex = Nothing
            ' The cache is shared by every caller, so lookup and insert happen under one lock.
            ' A phrase differing only in case reuses the same pattern, which matches ignoring
            ' case anyway.
            SyncLock Patterns
                If Not Patterns.TryGetValue(Phrase, Pattern) Then
                    Pattern = PatternFor(Phrase)
                    Patterns(Phrase) = Pattern
                End If
            End SyncLock
            ' A match running past the 300 ms timeout throws and is caught below, so a slow
            ' match counts as no match.
            Return Pattern.IsMatch(Text)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>The matching shape of a phrase - treating spacing as a run of any white space - with the ends held to whole words.</summary>
    Private Shared Function PatternFor(Phrase As String) As Regex
        ' The phrase is split on space, tab, CR and LF, and each word is escaped. "free
        ' money" becomes free\s+money, which matches any run of white space in the text.
        Dim Shape As String = String.Join("\s+", Phrase.Trim().Split({" "c, ChrW(9), ChrW(10), ChrW(13)}, StringSplitOptions.RemoveEmptyEntries).Select(Function(P) Regex.Escape(P)))
        Dim Trimmed As String = Phrase.Trim()
        ' Trimmed(0) needs a non-blank phrase; both callers rule out blank input. A guard is
        ' added only at an end that is a letter or digit: "win" will not hit "winner", while
        ' "$5" gets no head guard.
        Dim HeadGuard As String = If(Char.IsLetterOrDigit(Trimmed(0)), "(?<![\p{L}\p{N}])", "")
        Dim TailGuard As String = If(Char.IsLetterOrDigit(Trimmed(Trimmed.Length - 1)), "(?![\p{L}\p{N}])", "")
        Return New Regex(HeadGuard & Shape & TailGuard, RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(300))
    End Function

    ''' <summary>Whether a run of letters and digits is code - five or more digits standing together, or eight or more characters mixing digits among letters.</summary>
    Private Shared Function IsCode(Run As String) As Boolean
        ' "12345" is code and "1234" is not. "abc12345" (8 characters, mixed) is code, and
        ' "A1B2C3" (6 characters) is not.
        If Run.Length >= 5 AndAlso Run.All(Function(C) Char.IsDigit(C)) Then Return True
        Return Run.Length >= 8 AndAlso Run.Any(Function(C) Char.IsDigit(C)) AndAlso Run.Any(Function(C) Char.IsLetter(C))
    End Function

    ''' <summary>The same text with each run of letters and digits that is code replaced by the mark for code, so texts that differ only in their codes look the same.</summary>
    Public Shared Function Coded(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return Text
        Try
            ' If the run pattern times out, the text comes back uncoded.
            Return Runs.Replace(Text, Function(M) If(IsCode(M.Value), CodeMark, M.Value))
        Catch ex As Exception
            Return Text
        End Try
    End Function

    ''' <summary>The catch shape kept for a phrase - the phrase as it shows once the code in it is marked - with nothing for a phrase that carries no code of its own.</summary>
    Private Function ShapeOf(Phrase As String) As Regex
        Dim Shape As Regex = Nothing
        SyncLock Shapes
            If Not Shapes.TryGetValue(Phrase, Shape) Then
                Dim Marked As String = Coded(Phrase)
                ' A phrase with no code gets Nothing, and that Nothing is cached too, so
                ' TryGetValue can succeed and hand back Nothing.
                If Not Marked.Contains(CodeMark) Then
                    Shape = Nothing
                ElseIf Marked.Replace(CodeMark, "").Count(Function(C) Char.IsLetterOrDigit(C)) < LeastAroundCode Then
                    Shape = New Regex("(?!)")
                Else
                    Shape = PatternFor(Marked)
                End If
                Shapes(Phrase) = Shape
            End If
        End SyncLock
        Return Shape
    End Function

    ''' <summary>Whether the coded form of a phrase shows in an already coded text, whatever codes stand in either.</summary>
    Private Function HasCodedPhrase(CodedText As String, Phrase As String) As Boolean
        Try
            If String.IsNullOrEmpty(CodedText) OrElse String.IsNullOrWhiteSpace(Phrase) Then Return False
            Dim Shape As Regex = ShapeOf(Phrase)
            ' Nothing means the phrase has no coded form, so only the plain match in HasPhrase
            ' can hit.
            Return Not Shape Is Nothing AndAlso Shape.IsMatch(CodedText)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Const CodeMark As String = "{code}"
    Private Const LeastAroundCode As Integer = 4

    ''' <summary>The coded shape kept for each phrase, made once.</summary>
    Private ReadOnly Shapes As New Dictionary(Of String, Regex)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Shared by all instances. It has a 200 ms timeout, and a timeout makes Coded return its
    ''' input unchanged.
    ''' </summary>
    Private Shared ReadOnly Runs As New Regex("[\p{L}\p{N}]+", RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(200))

    ''' <summary>What a subject line says once its codes are marked - the reply and forward markers taken off, the spacing made plain - with nothing for a subject line that carries no code or too little text around it.</summary>
    Public Shared Function Stable(Subject As String) As String
        Try
            If String.IsNullOrWhiteSpace(Subject) Then Return ""
            ' Leading "re", "fw" or "fwd" markers are stripped, repeatedly, whether followed
            ' by a colon or only by white space: "Re: Fwd: Order 12345 shipped" becomes "Order
            ' {code} shipped".
            Dim Shape As String = Coded(Regex.Replace(Subject.Trim(), "^(\s*(re|fwd?)(\s*:\s*|\s+))+", "", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(200)))
            If Not Shape.Contains(CodeMark) Then Return ""
            Shape = Regex.Replace(Shape, "\s+", " ").Trim()
            ' Codes are blanked so only the surrounding words are counted.
            Dim Stands As String = Shape.Replace(CodeMark, " ")
            Dim Words() As String = Stands.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim Solid As Integer = Words.Count(Function(W) W.Any(Function(C) Char.IsLetterOrDigit(C)))
            Dim LetterCount As Integer = Stands.Count(Function(C) Char.IsLetterOrDigit(C))
            ' The result needs at least 2 words holding a letter or digit and 8 letters or
            ' digits in all. "Order {code} shipped" has 2 words and 12 characters, so it is
            ' kept. "Code {code}" has one word and gives "".
            Return If(Solid >= 2 AndAlso LetterCount >= 8, Shape, "")
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>Take back the first body phrase Text contains, and give what it hit when there was one.</summary>
    Public Function PardonText(Text As String) As SpamMarkHit
        Dim Hit As SpamMarkHit = InText(Text)
        If Hit Is Nothing Then Return Nothing
        ' When the phrase sits only in the shipped set, Excuse removes and saves nothing, yet
        ' the hit is still returned.
        Excuse(SpamMark.Body, Hit.What)
        Return Hit
    End Function

    ''' <summary>The spam marks of one kind, as you keep them, in order - none when you keep none.</summary>
    Public Function Listed(Kind As SpamMark) As IEnumerable(Of String)
        ' Listed shows only your marks; the shipped set is never part of it.
        Return Kept(Kind).OrderBy(Function(S) S)
    End Function

    ''' <summary>The set of your own marks for a class.</summary>
    Private Function Kept(Kind As SpamMark) As HashSet(Of String)
        Select Case Kind
            Case SpamMark.Domain
                Return Places
            Case SpamMark.Subject
                Return Words
            Case SpamMark.List
                Return Lists
            Case SpamMark.Body
                Return Texts
            Case Else
                Return Senders
        End Select
    End Function

    ''' <summary>The name a class keeps its items under in the settings file.</summary>
    Private Shared Function KeyFor(Kind As SpamMark) As String
        Select Case Kind
            Case SpamMark.Domain
                Return "Domains"
            Case SpamMark.Subject
                Return "Subjects"
            Case SpamMark.List
                Return "Lists"
            Case SpamMark.Body
                Return "Bodies"
            Case Else
                Return "Addresses"
        End Select
    End Function

    ''' <summary>Add a mark of class Kind and save the settings file; False when there is nothing to mark, the marks already hold it or the settings file cannot be saved. A domain given as a sender address is cut to its host first.</summary>
    Public Function Accuse(Kind As SpamMark, What As String) As Boolean
        If String.IsNullOrWhiteSpace(What) Then Return False
        Dim Text As String = What.Trim()
        ' A domain mark given as a full address keeps only its host. An empty host refuses the
        ' mark.
        If Kind = SpamMark.Domain AndAlso Text.Contains("@") Then Text = DomainFold.HostOf(Text)
        If Text = "" Then Return False
        ' Semicolons separate items on the saved line, so they become spaces. A mark made only
        ' of semicolons ends empty and is refused.
        Text = Text.Replace(";", " ").Trim()
        If Text = "" Then Return False
        If Kind = SpamMark.Body Then
            ' White space runs collapse before the length test: "a  b" becomes "a b", 3
            ' characters, under LeastBodyPhrase, and is refused.
            Text = String.Join(" ", Text.Split({" "c, ChrW(9), ChrW(10), ChrW(13)}, StringSplitOptions.RemoveEmptyEntries))
            If Text.Length < LeastBodyPhrase Then Return False
        End If
        ' Only your set is checked, so a mark already shipped can still be added. A case-only
        ' duplicate returns False without saving.
        If Not Kept(Kind).Add(Text) Then Return False
        If Persist(Kind) Then Return True
        Kept(Kind).Remove(Text)
        Return False
    End Function

    ''' <summary>Take a mark of class Kind back off the marks when it is there, and save the settings file.</summary>
    Public Function Excuse(Kind As SpamMark, What As String) As Boolean
        ' Only your set is touched. A shipped mark cannot be taken back and gives False.
        If String.IsNullOrWhiteSpace(What) Then Return False
        Dim Held As String = Nothing
        If Not Kept(Kind).TryGetValue(What.Trim(), Held) OrElse Not Kept(Kind).Remove(Held) Then Return False
        If Persist(Kind) Then Return True
        Kept(Kind).Add(Held)
        Return False
    End Function

    ''' <summary>Take back whatever mark hits a message - matched the way Matched finds it. Returns what was hit, or none when nothing hit.</summary>
    Public Function Pardon(FromAddress As String, Subject As String, Optional ListId As String = "", Optional FromName As String = "") As SpamMarkHit
        Dim Hit As SpamMarkHit = Matched(FromAddress, Subject, ListId, FromName)
        If Hit Is Nothing Then Return Nothing
        Excuse(Hit.Kind, Hit.What)
        Return Hit
    End Function

    ''' <summary>The first mark that hits a message - checking the mailing list, the sender, the sender's domain, the subject line and then the sender's display name against subject words - or none. The message's parts are passed in, so this class does not depend on the type holding the mail.</summary>
    Public Function Matched(FromAddress As String, Subject As String, Optional ListId As String = "", Optional FromName As String = "") As SpamMarkHit
        Dim Who As String = If(FromAddress, "").Trim()
        Dim List As String = If(ListId, "").Trim()
        ' The checks run in a fixed order and the first hit wins. Pardon therefore removes
        ' only that one mark, and other marks may still hit the message.
        If List <> "" AndAlso Has(SpamMark.List, List) Then Return New SpamMarkHit With {.Kind = SpamMark.List, .What = List}
        If Who <> "" AndAlso Has(SpamMark.Address, Who) Then Return New SpamMarkHit With {.Kind = SpamMark.Address, .What = Who}
        ' The host is only worked out when some domain mark exists.
        If Who <> "" AndAlso (Places.Count > 0 OrElse Official(SpamMark.Domain).Count > 0) Then
            Dim Host As String = DomainFold.HostOf(Who)
            If Host <> "" Then
                For Each Place In Both(SpamMark.Domain)
                    ' A mark hits its own host and any host under it after a dot:
                    ' "example.com" hits "mail.example.com" but not "badexample.com".
                    If String.Equals(Host, Place, StringComparison.OrdinalIgnoreCase) OrElse Host.EndsWith("." & Place, StringComparison.OrdinalIgnoreCase) Then Return New SpamMarkHit With {.Kind = SpamMark.Domain, .What = Place}
                Next
            End If
        End If
        Dim Topic As String = If(Subject, "")
        If Topic <> "" Then
            Dim TopicCoded As String = Coded(Topic)
            For Each Word In Both(SpamMark.Subject)
                ' A plain match is tried first, then the coded form. A mark "Order 12345" hits
                ' the subject "Order 98765" because both code to "Order {code}".
                If HasPhrase(Topic, Word) OrElse HasCodedPhrase(TopicCoded, Word) Then Return New SpamMarkHit With {.Kind = SpamMark.Subject, .What = Word}
            Next
        End If
        Dim SenderName As String = If(FromName, "").Trim()
        ' A display name that just repeats the address is not checked against subject words.
        If SenderName <> "" AndAlso Not String.Equals(SenderName, Who, StringComparison.OrdinalIgnoreCase) Then
            Dim NameCoded As String = Coded(SenderName)
            For Each Word In Both(SpamMark.Subject)
                If HasPhrase(SenderName, Word) OrElse HasCodedPhrase(NameCoded, Word) Then Return New SpamMarkHit With {.Kind = SpamMark.Subject, .What = Word, .InName = True}
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>The sender address, trimmed, as a sender mark.</summary>
    Public Shared Function Suggested(FromAddress As String) As String
        Return If(FromAddress, "").Trim()
    End Function

    ''' <summary>The registrable domain of a sender's host, so one mark serves every host on a domain.</summary>
    Public Shared Function SuggestedDomain(FromAddress As String) As String
        Dim Host As String = DomainFold.HostOf(If(FromAddress, ""))
        If Host = "" Then Return ""
        Return DomainFold.Registrable(Host)
    End Function

#Region "save file"

    ''' <summary>The file name of the shipped rules.</summary>
    Public Const ShippedName As String = "Official Spam Rules.dmini"

    ''' <summary>Read the spam marks of each class out of the settings file.</summary>
    Private Sub Recall()
        For Each Kind As SpamMark In {SpamMark.Address, SpamMark.Domain, SpamMark.Subject, SpamMark.List, SpamMark.Body}
            Kept(Kind).Clear()
            If Store Is Nothing Then Continue For
            Try
                Dim Pieces() As String = Store.GetValue(SectionName, KeyFor(Kind), "").Split(";"c)
                For Each Piece In Pieces
                    Dim Text As String = Piece.Trim()
                    If Text.Length > 0 Then Kept(Kind).Add(Text)
                Next
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>Save one class's list as a line separated by semicolons and save the settings file; False when it cannot be saved, and the line is then put back as it was.</summary>
    Private Function Persist(Kind As SpamMark) As Boolean
        ' Without a settings store, changes live only in memory.
        If Store Is Nothing Then Return True
        Dim Before As String = Nothing
        Try
            Before = Store.GetValue(SectionName, KeyFor(Kind), "")
            ' Only this class's line is rewritten, in sorted order.
            Store.SetValue(SectionName, KeyFor(Kind), String.Join(";", Kept(Kind).OrderBy(Function(S) S)))
            If Store.Save(False) Then Return True
        Catch ex As Exception
        End Try
        If Before IsNot Nothing Then Store.SetValue(SectionName, KeyFor(Kind), Before)
        Return False
    End Function

#End Region

End Class
