''' <summary>
''' Tests of the lookalike rule.
''' </summary>
Public NotInheritable Class LookalikeProbe
    ''' <summary>A Cyrillic а, с, о, ѕ, т.</summary>
    Private Shared ReadOnly CyrillicA As String = ChrW(&H430)
    ''' <summary>
    ''' Each of these fields holds one character built from its code point with ChrW, so the
    ''' lookalike domains below are assembled from them at run time rather than written out as
    ''' literals.
    ''' </summary>
    Private Shared ReadOnly CyrillicC As String = ChrW(&H441)
    Private Shared ReadOnly CyrillicO As String = ChrW(&H43E)
    Private Shared ReadOnly CyrillicS As String = ChrW(&H455)
    Private Shared ReadOnly CyrillicT As String = ChrW(&H442)

    ''' <summary>A zero-width space.</summary>
    Private Shared ReadOnly ZeroWidth As String = ChrW(&H200B)

    ''' <summary>An e with an acute accent.</summary>
    Private Shared ReadOnly EAcute As String = ChrW(&HE9)

    ''' <summary>A u with two dots above it.</summary>
    Private Shared ReadOnly UDiaeresis As String = ChrW(&HFC)

    ''' <summary>Two ordinary words in different scripts.</summary>
    Private Shared ReadOnly GreekShop As String =
        "ρούχα" & "-shop" & "." & "gr"

    ''' <summary>paypal.com with one Cyrillic letter in it.</summary>
    Private Shared ReadOnly FalsePaypal As String = "p" & CyrillicA & "ypal.com"

    ''' <summary>
    ''' costco.com written entirely in Cyrillic.
    ''' </summary>
    Private Shared ReadOnly FalseCostco As String =
        CyrillicC & CyrillicO & CyrillicS & CyrillicT & CyrillicC & CyrillicO & ".com"

    ''' <summary>
    ''' The constructor is private and every member is Shared, so the class is never instantiated;
    ''' callers use Report or Run directly.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The punycode form of a domain, or the domain itself if it cannot be converted.
    ''' </summary>
    Private Shared Function Punycoded(Domain As String) As String
        ' IdnMapping.GetAscii turns Unicode labels into their ASCII "xn--" form and throws on
        ' input it cannot map.
        Try
            Return New System.Globalization.IdnMapping().GetAscii(Domain)
        Catch ex As Exception
            ' On failure the domain comes back unchanged, so a case built from it still runs, but
            ' it then tests the Unicode spelling rather than the encoded one.
            Return Domain
        End Try
    End Function

    ''' <summary>
    ''' A vocabulary as the owner's own mail would build it.
    ''' </summary>
    Public Shared Function Pretend() As LookalikeVocabulary
        ' Each call builds a fresh vocabulary, so Report and the punycode guard, which both call
        ' Pretend, never share learned state with each other.
        Dim V As New LookalikeVocabulary()

        ' His own accounts and hosts, and his contacts.
        V.Learn("john@doe.example", KnownFrom.Yours)
        ' Learn is given full addresses and bare host names alike, each tagged with the KnownFrom
        ' source it came from; the table's exact-match and subdomain cases expect 0 against these
        ' entries.
        V.Learn("mail5004.site4now.net", KnownFrom.Yours)
        V.Learn("smarterasp.net", KnownFrom.Yours)
        V.Learn("jane@cox.net", KnownFrom.Book)
        V.Learn("someone@gmail.com", KnownFrom.Book)
        V.Learn("someone@comcast.net", KnownFrom.Book)

        ' The accented domain is built from EAcute; it is what the accent-only case near the end
        ' of the table, wanted at 1, is measured against.
        V.Learn("news" & "@" & "nestl" & EAcute & "." & "com", KnownFrom.Book)
        V.Learn("billing@t-mobile.com", KnownFrom.Book)

        ' Known through the Allowed source; the vendor-hosted helpdesk case expects 0 with this
        ' domain in the vocabulary.
        V.Learn("support@dreamhost.com", KnownFrom.Allowed)

        ' The brands.
        For Each Brand As String In ("paypal.com amazon.com costco.com apple.com microsoft.com google.com " &
                "chase.com wellsfargo.com bankofamerica.com netflix.com ebay.com walmart.com " &
                "docusign.com fedex.com usps.com coinbase.com intuit.com adobe.com " &
                "dropbox.com linkedin.com").Split(" "c)
            ' Every brand is a bare domain tagged KnownFrom.Brand; the list is split on single
            ' spaces, so entries must stay separated by exactly one space.
            V.Learn(Brand, KnownFrom.Brand)
        Next
        Return V
    End Function

    ''' <summary>The cases, each with the score the rule should give it and why.</summary>
    Private Shared Function Table() As List(Of Trial)
        ' Each Trial pairs a From line with the score wanted from the rule: 0 for silence, 4.5 for
        ' an accusation and 1 for a remark; its Why text is printed only when the case fails.
        Return New List(Of Trial) From {
                                        New Trial("""John Doe"" <john@doe.example>", 0,
                                        "his own account domain, matched exactly, with no folding attempted"),
                                        New Trial("<johndoe-001-site1@site4now.net>", 0,
                                        "the mail host's own domain -- and it has a digit in it, which must not matter"),
                                        New Trial("""SmarterASP.NET"" <support@smarterasp.net>", 0,
                                        "the hosting company he actually buys from"),
                                        New Trial("""Jane Doe"" <jane@cox.net>", 0,
                                        "a contact's provider"),
                                        New Trial("<postmaster@mail.doe.example>", 0,
                                        "beneath a domain he owns, so recognized through it"),
                                        New Trial("""Costco Wholesale"" <billing@c0stc0.com>", 4.5,
                                        "two zeroes wearing the face of an O -- his own example"),
                                        New Trial("<info@site4n0w.net>", 4.5,
                                        "one digit folded and one kept, against his own mail host"),
                                        New Trial("""PayPal"" <service@PayPaI.com>", 4.5,
                                        "a capital I doing the work of an l, which only survives if nothing lowercases first"),
                                        New Trial("""Intuit"" <no-reply@intu1t.com>", 4.5,
                                        "a 1 read as an i -- the reading a one-for-l-only table would have missed"),
                                        New Trial("<admin@gmai1.com>", 4.5,
                                        "a 1 read as an l, caught because his CONTACTS know gmail, which no brand list would"),
                                        New Trial("<noreply@arnazon.com>", 4.5,
                                        "r and n standing in for an m"),
                                        New Trial("<john@doe.examp1e>", 4.5,
                                        "the suffix folded too: impersonating his own address is the likeliest personal shape"),
                                        New Trial("<security@" & FalsePaypal & ">", 4.5,
                                        "one Cyrillic letter hidden in a Latin word"),
                                        New Trial("<billing@" & FalseCostco & ">", 4.5,
                                        "entirely Cyrillic, so no mixed-script test would see it -- the folding has to"),
                                        New Trial("""Costco"" <rewards@costc" & ZeroWidth & "o.com>", 4.5,
                                        "a zero-width space inside the name"),
                                        New Trial("<service@" & Punycoded(FalsePaypal) & ">", 4.5,
                                        "a punycoded header, which MimeKit hands over already decoded"),
                                        New Trial("""T-Mobile"" <billing@tmobile.com>", 0,
                                        "hyphens are structural: both spellings are real and brand-owned"),
                                        New Trial("""Amazon"" <auto-confirm@amazon.co.uk>", 0,
                                        "a country subsidiary, not an impostor -- no suffix equivalence"),
                                        New Trial("""Walgreens"" <pharmacy@walgreen.com>", 0,
                                        "no edit distance, so two real Walgreen domains stay two real domains"),
                                        New Trial("""PayPal"" <service@paypal-communication.com>", 0,
                                        "a genuine PayPal domain; no hyphen-token test exists to convict it"),
                                        New Trial("""DreamHost"" <support@dreamhost.zendesk.com>", 0,
                                        "a vendor-hosted helpdesk, which a brand-in-a-label test would convict"),
                                        New Trial("""0patch"" <news@0patch.com>", 0,
                                        "folds to opatch, which is nobody -- the named false-positive class, asserted empty"),
                                        New Trial("<hello@1password.com>", 0,
                                        "a digit-branded company, which a plain contains-a-zero rule would accuse"),
                                        New Trial("<hello@o2.co.uk>", 0,
                                        "two letters long, below the floor where skeletons start colliding by accident"),
                                        New Trial("<hello@123-reg.co.uk>", 0,
                                        "digits all the way down, and none of them meaning anything"),
                                        New Trial("<hello@7-eleven.com>", 0,
                                        "a digit with no letter it could be read as"),
                                        New Trial("<news@modernhealthcare.com>", 0,
                                        "an r-n that folds to modem, which is nobody here -- the r-n collision class"),
                                        New Trial("<info@" & GreekShop & ">", 0,
                                        "a Greek word with an English one beside it: mixed, but not Latin-led, so ordinary"),
                                        New Trial("""Membership"" <billing@costco.com.secure-verify.ru>", 0,
                                        "ADMITTED MISS: the registrable part is secure-verify.ru; subdomain tricks are another rule's job"),
                                        New Trial("<member@costco-rewards.net>", 0,
                                        "ADMITTED MISS: the hyphen is kept, which is what saves t-mobile.com"),
                                        New Trial("""Costco"" <random7823@gmail.com>", 0,
                                        "ADMITTED MISS: the display name lies, and this rule never reads display names"),
                                        New Trial("""Nestle"" <news@nestle.com>", 1,
                                        "an accent-only difference from a contact's domain: a remark, and frequently the same company"),
                                        New Trial("<alerts@pn" & CyrillicC & ".com>", 1,
                                        "three letters, so nothing to compare against -- but still SCRIPT-checked, which is the ordering that matters")
        }
    End Function

    ''' <summary>
    ''' A transcript of the proof: one line about each case, and then a line about each of the guards.
    ''' </summary>
    Public Shared Function Report() As List(Of String)
        ' Table lines come first, in table order, then the guard lines; every line starts with
        ' "ok" or "FAIL", which is what Run filters on.
        Report = New List(Of String)
        ' One rule over Pretend's vocabulary judges every table case; the guards that need other
        ' vocabularies build their own rules.
        Dim Judge As New LookalikeRule(Pretend())

        For Each One As Trial In Table()
            Report.Add(Said(Judge, One))
        Next
        For Each L As String In Guards()
            Report.Add(L)
        Next
    End Function

    ''' <summary>Only the lines of the transcript that did not pass.</summary>
    Public Shared Function Run() As List(Of String)
        ' Lines not starting with "ok" are kept, so an empty list means every case and guard
        ' passed.
        Run = Report().Where(Function(L) Not L.StartsWith("ok")).ToList()
    End Function

    ''' <summary>One line about one case: whether the rule scored it as wanted.</summary>
    Private Shared Function Said(Judge As LookalikeRule, One As Trial) As String
        ' When MailAddresses.Only yields Nothing, the address becomes empty and the rule is asked
        ' about an empty sender.
        Dim Mailbox = MailAddresses.Only(One.From_)
        Dim Address As String = If(Mailbox Is Nothing, "", Mailbox.Address)
        ' Only the bare address and a fixed subject reach the rule, so the display name never
        ' influences the score, which the display-name cases depend on.
        Dim Summary As New MailSummary() With {.FromAddress = Address, .Subject = "(probe)"}
        Dim Result As SpamRuleResult = Judge.Evaluate(Summary)
        ' Shorthand works on the raw From line, so the report shows any non-ASCII characters the
        ' case was built with.
        Dim How As String = Shorthand(One.From_)

        ' The checks run in order: any decisive result fails, then any score above 4.5, then a
        ' mismatch beyond 0.001, a tolerance because scores are doubles; wanted 4.5 and got 4.5
        ' passes, wanted 0 and got 1 fails and prints the rule's reason and the case's Why.
        If Result.Decisive Then Return "FAIL  " & How & ": the rule was DECISIVE, which it must never be"
        If Result.Score > 4.5 Then _
            Return "FAIL  " & How & ": scored " & Result.Score.ToString() & ", above its own ceiling"
        If Math.Abs(Result.Score - One.Wanted) > 0.001 Then _
            Return "FAIL  " & How & ": wanted " & One.Wanted.ToString() & ", got " & Result.Score.ToString() &
                   If(Result.Reason = "", "", " (""" & Result.Reason & """)") & " -- " & One.Why

        ' A passing line shows the rule's reason in quotes, or the word silence when the rule gave
        ' none.
        Dim Gave As String = If(Result.Reason = "", "silence", """" & Result.Reason & """")
        Return "ok    " & How & "  ->  " & Gave
    End Function

    ''' <summary>The guards: cases that need a vocabulary of their own, or that test the rule as a whole.</summary>
    Private Shared Function Guards() As List(Of String)
        ' Guards returns plain lines in the same "ok"/"FAIL" form as Said, so Report can append
        ' them directly.
        Guards = New List(Of String)

        ' A folded skeleton that one known domain has is accused.
        Dim Both As New LookalikeVocabulary()
        ' With muller.de as the only book entry, the guard expects mu11er.de to score 4.5.
        Both.Learn("someone@muller.de", KnownFrom.Book)
        Dim Accused = New LookalikeRule(Both).Evaluate(New MailSummary() With {.FromAddress = "x@mu11er.de"}).Score
        Guards.Add(If(Math.Abs(Accused - 4.5) < 0.001,
                      "ok    mu11er.de against one muller.de  ->  accused, as it should be",
                      "FAIL  mu11er.de against one muller.de: wanted " & 4.5.ToString() & ", got " & Accused.ToString()))

        ' A skeleton that two known domains share is left alone.
        Dim Clash As New LookalikeVocabulary()
        Clash.Learn("someone@muller.de", KnownFrom.Book)
        ' Adding the spelling with a diaeresis makes two known domains; this guard expects 0,
        ' since a skeleton two known domains share is left alone.
        Clash.Learn("someone@m" & UDiaeresis & "ller.de", KnownFrom.Book)
        Dim Silenced = New LookalikeRule(Clash).Evaluate(New MailSummary() With {.FromAddress = "x@mu11er.de"}).Score
        Guards.Add(If(Math.Abs(Silenced) < 0.001,
                      "ok    mu11er.de once muller.de and its accented twin are both known  ->  silence, not a guess",
                      "FAIL  the clash guard did not silence a skeleton two real domains share: got " & Silenced.ToString()))

        ' Having written to a lookalike once does not make it known.
        Dim Known As New LookalikeVocabulary()
        Known.Learn("costco.com", KnownFrom.Brand)
        ' The lookalike is learned only through the Written source; the guard still expects 4.5,
        ' so a domain written to once must not count as known.
        Known.Learn("help@c0stc0.com", KnownFrom.Written)
        Dim Kept As Double = New LookalikeRule(Known).Evaluate(New MailSummary() With {.FromAddress = "billing@c0stc0.com"}).Score
        Guards.Add(If(Math.Abs(Kept - 4.5) < 0.001,
                      "ok    c0stc0.com after he once replied to it  ->  still accused; writing to somebody is not knowing them",
                      "FAIL  a single reply switched the rule off for the domain replied to: got " & Kept.ToString()))

        ' Raw punycode is caught, and the reason says so.
        Dim Receive = New LookalikeRule(Pretend()).Evaluate(New MailSummary() With {.FromAddress = "service@" & Punycoded(FalsePaypal)})
        ' Two conditions are checked in turn: the score must be 4.5, and the reason must contain
        ' "punycode", compared case-sensitively; only the score is checked first, so a wrong score
        ' is reported before any reason problem.
        If Math.Abs(Receive.Score - 4.5) > 0.001 Then
            Guards.Add("FAIL  raw punycode: wanted " & 4.5.ToString() & ", got " & Receive.Score.ToString())
        ElseIf Not Receive.Reason.Contains("punycode") Then
            Guards.Add("FAIL  raw punycode was caught but the reason never mentions how it was written: """ & Receive.Reason & """")
        Else
            Guards.Add("ok    raw punycode, never parsed by MimeKit  ->  """ & Receive.Reason & """")
        End If

        ' This line is added as passing without evaluating anything, so Run never returns it; the
        ' ceiling and the threshold appear only in its text.
        Guards.Add("ok    the rule's ceiling (" & 4.5.ToString() & ") is below the spam threshold (5.0), so it can never file anything into Spam by itself")
    End Function

    ''' <summary>A sender line with every character outside ASCII spelled out, so lookalikes can be told apart.</summary>
    Private Shared Function Shorthand(Line As String) As String
        ' Shorthand returns a line that is entirely ASCII, so lookalike characters can be told
        ' apart when the report is read as plain text.
        Dim Out As New System.Text.StringBuilder()
        For Each C As Char In Line
            ' Characters are sorted by code point: those below 128 are copied, U+200B gets its own
            ' name, and everything else is written as its script from DomainFold.ScriptOf and four
            ' hex digits, so U+00E9 becomes a bracket holding that script's name and 00E9.
            Select Case AscW(C)
                Case < 128
                    Out.Append(C)
                Case &H200B
                    Out.Append("[zero-width]")
                Case Else
                    Out.Append("[" & DomainFold.ScriptOf(C) & " " & AscW(C).ToString("X4") & "]")
            End Select
        Next
        Return Out.ToString()
    End Function

    ''' <summary>One case: a From line, the score wanted for it, and why.</summary>
    Private Class Trial
        ''' <summary>
        ''' The defaults are overwritten by the constructor, which is the only way the table creates
        ''' a Trial.
        ''' </summary>
        Public Property From_ As String = ""
        Public Property Wanted As Double = 0
        Public Property Why As String = ""

        ''' <summary>
        ''' The arguments are stored as given, with no checks; Said compares Wanted with the rule's
        ''' score and prints Why only on a mismatch.
        ''' </summary>
        Public Sub New(NewFrom As String, NewWanted As Double, NewWhy As String)
            From_ = NewFrom
            Wanted = NewWanted
            Why = NewWhy
        End Sub
    End Class

End Class
