Imports MimeKit
Imports Text = System.Text

Public Class BrandWatch

    ' A rule that reads whom a mail claims to speak for. A mail that names a known brand,
    ' in its sender name, subject or body, while it is sent from a site that is not the
    ' brand's and its links lead to sites that are not the brand's, draws points; the more
    ' so when it reads like an account notice, was sent as a mailing list, or names a
    ' company the user deals with. A sender domain spelled to look like a brand's is
    ' judged on its own.

    ' A brand a mail may wear, and what marks it
    Private Class Brand
        ' The name the brand is known by
        Public ReadOnly Name As String
        ' The pattern that finds the brand's name in a text
        Public ReadOnly Named As Text.RegularExpressions.Regex
        ' The site names that belong to the brand
        Public ReadOnly Stems As HashSet(Of String)
        ' Whether the brand's name in the body alone counts
        Public ReadOnly BodyCounts As Boolean
        ' An official body, judged by the lures alone rather than by every notice word
        Public ReadOnly Official As Boolean
        ''' <summary>
        ''' Site names are split on single spaces. A name holding a dot, such as "irs.gov", can
        ''' match only a whole registered name.
        ''' </summary>
        Public Sub New(Called As String, Pattern As String, Real As String, Optional InBody As Boolean = True, Optional IsOfficial As Boolean = False)
            BodyCounts = InBody
            Official = IsOfficial
            Name = Called
            Named = New Text.RegularExpressions.Regex(Pattern,
                Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(500))
            Stems = New HashSet(Of String)(Real.Split(" "c), StringComparer.OrdinalIgnoreCase)
        End Sub
        ' A site belongs to the brand by its whole registered name or by its first label
        Public Function Owns(Registered As String) As Boolean
            ' An empty site belongs to no brand, so an unreadable sender never passes as the
            ' brand's own.
            Return Registered <> "" AndAlso
                   (Stems.Contains(Registered) OrElse Stems.Contains(DomainFold.FirstLabel(Registered)))
        End Function
    End Class

    ' The brands watched for
    Private Shared ReadOnly Shipped As Brand() = {
        New Brand("SmarterASP.NET", "smarter\s?asp|smartertools|smartermail|site4now", "smarterasp site4now smartertools smartermail", True),
        New Brand("PayPal", "pay\s?pal", "paypal paypalobjects", True),
        New Brand("Amazon", "\bamazon\b|アマゾン|\bprime\s+(video|membership|member|account|care|subscription|streaming)\b", "amazon amazonpay primevideo", True),
        New Brand("Microsoft", "microsoft|office\s?365|onedrive", "microsoft microsoftonline office office365 live outlook hotmail msn windows xbox onedrive sharepoint skype", False),
        New Brand("Apple", "\bapple\s+(id|pay|support|account|store)\b|icloud", "apple icloud", False),
        New Brand("Google", "google|gmail", "google gmail googlemail youtube", False),
        New Brand("Netflix", "netflix", "netflix", True),
        New Brand("DHL", "\bdhl\b", "dhl", True),
        New Brand("FedEx", "fedex", "fedex", True),
        New Brand("USPS", "\busps\b|postal\s+service", "usps", True),
        New Brand("Costco", "costco", "costco", True),
        New Brand("Walmart", "walmart", "walmart", True),
        New Brand("Intuit", "intuit|quickbooks|turbotax", "intuit quickbooks turbotax", True),
        New Brand("Facebook", "facebook|instagram", "facebook facebookmail instagram fb", False),
        New Brand("LinkedIn", "linkedin", "linkedin licdn", False),
        New Brand("DocuSign", "docusign", "docusign", True),
        New Brand("Dropbox", "dropbox", "dropbox", True),
        New Brand("Adobe", "\badobe\b", "adobe", True),
        New Brand("eBay", "\bebay\b", "ebay", True),
        New Brand("Coinbase", "coinbase", "coinbase", True),
        New Brand("Chase", "\bchase\s+(bank|card|account|online)", "chase", True),
        New Brand("Wells Fargo", "wells\s?fargo", "wellsfargo", True),
        New Brand("Bank of America", "bank\s+of\s+america", "bankofamerica bofa", True),
        New Brand("American Express", "american\s+express|\bamex\b", "americanexpress aexp amex", True),
        New Brand("GoDaddy", "godaddy", "godaddy", True),
        New Brand("Namecheap", "namecheap", "namecheap", True),
        New Brand("Norton", "\bnorton\b|lifelock", "norton nortonlifelock symantec", True),
        New Brand("McAfee", "mcafee", "mcafee", True),
        New Brand("Cloudflare", "cloudflare", "cloudflare", True),
        New Brand("Marriott", "marriott?\b|bonvoy", "marriott marriottbonvoy bonvoy", True),
        New Brand("Hilton", "\bhilton\b", "hilton hiltonhonors", True),
        New Brand("Hyatt", "\bhyatt\b", "hyatt", True),
        New Brand("Expedia", "expedia", "expedia", True),
        New Brand("Booking.com", "booking\.com", "booking", True),
        New Brand("Airbnb", "airbnb", "airbnb", True),
        New Brand("Verizon", "verizon", "verizon verizonwireless", True),
        New Brand("Xfinity", "xfinity|comcast", "xfinity comcast", True),
        New Brand("AT&T", "\bat&t\b|\bat&amp;t\b", "att", True),
        New Brand("BlueCross BlueShield", "blue\s?cross|blue\s?shield|\bbcbs\b", "bcbs bluecross bluecrossblueshield bluecrossma bluecrossnc anthem", True),
        New Brand("Medicare", "\bmedicare\b", "medicare cms", True),
        New Brand("Humana", "\bhumana\b", "humana", True),
        New Brand("UnitedHealthcare", "united\s?health(care)?|\buhc\b", "unitedhealthcare unitedhealthgroup uhc myuhc optum", True),
        New Brand("Aetna", "\baetna\b", "aetna cvshealth", True),
        New Brand("Cigna", "\bcigna\b", "cigna evernorth", True),
        New Brand("State Farm", "state\s?farm", "statefarm", True),
        New Brand("AAA", "\ba\s?a\s?a\b", "aaa", True),
        New Brand("Lowe's", "\blowe'?s\b|\bkobalt\b", "lowes kobalt", True),
        New Brand("Omaha Steaks", "omaha\s*steaks?", "omahasteaks", True),
        New Brand("Ace Hardware", "\bace\s+(hardware|rewards|points)\b", "acehardware", True),
        New Brand("AARP", "\baarp\b", "aarp", True),
        New Brand("Home Depot", "home\s?depot", "homedepot", True),
        New Brand("Best Buy", "best\s?buy", "bestbuy", True),
        New Brand("Geico", "\bgeico\b", "geico", True),
        New Brand("Allstate", "\ballstate\b", "allstate", True),
        New Brand("NinjaTrader", "ninja\s?trader", "ninjatrader", True),
        New Brand("Binance", "binance", "binance", True),
        New Brand("Kraken", "\bkraken\b", "kraken", True),
        New Brand("Robinhood", "robinhood", "robinhood", True),
        New Brand("Charles Schwab", "\bschwab\b", "schwab", True),
        New Brand("Fidelity", "\bfidelity\s+(investments|account|netbenefits)", "fidelity netbenefits", True),
        New Brand("Vanguard", "\bvanguard\s+(account|group|investments)", "vanguard", True),
        New Brand("Interactive Brokers", "interactive\s+brokers", "interactivebrokers ibkr", True),
        New Brand("MetaMask", "metamask", "metamask", True),
        New Brand("Ledger", "\bledger\s+(live|wallet|nano)", "ledger", True),
        New Brand("Venmo", "\bvenmo\b", "venmo", True),
        New Brand("Cash App", "cash\s?app", "cash squareup", True),
        New Brand("Life Line Screening", "life\s?line\s+(screening|network)", "lifelinescreening", True), ' Japanese services and carriers; their Latin names are matched only as whole words
        New Brand("Rakuten", "楽天|(?<![a-z])rakuten(?![a-z])", "rakuten rakuten-card rakuten-sec rakuten-bank rakuten-ichiba rakuten-insurance", True),
        New Brand("PayPay", "ペイペイ|(?<![a-z])paypay(?![a-z])", "paypay paypay-corp paypay-card paypay-bank", True),
        New Brand("Mercari", "メルカリ|(?<![a-z])mercari(?![a-z])", "mercari mercari-shops", True),
        New Brand("SMBC", "三井住友|(?<![a-z])(smbc|vpass)(?![a-z])", "smbc smbc-card vpass", True),
        New Brand("MUFG", "三菱\s?ufj|(?<![a-z])(mufg|ufj)(?![a-z])", "mufg ufj-card", True),
        New Brand("Mizuho", "みずほ|(?<![a-z])mizuho(?![a-z])", "mizuho mizuhobank mizuho-fg", True),
        New Brand("Japan Post", "ゆうちょ|日本郵便|japan\s+post", "japanpost jp-bank", True),
        New Brand("Yamato Transport", "ヤマト運輸|(?<![a-z])yamato(?![a-z])", "kuronekoyamato yamato-hd", True),
        New Brand("Sagawa Express", "佐川急便|(?<![a-z])sagawa(?![a-z])", "sagawa-exp sagawa", True),
        New Brand("JCB", "(?<![a-z])jcb(?![a-z])", "jcb", True),
        New Brand("NTT Docomo", "ドコモ|docomo", "docomo nttdocomo", True),
        New Brand("the National Tax Agency of Japan", "国税庁|national\s+tax\s+agency|(?<![a-z])e-?tax(?![a-z])", "nta.go.jp e-tax.go.jp", True, True),
        New Brand("the IRS", "(?<![a-z])irs(?![a-z])|internal\s+revenue\s+service", "irs.gov treasury.gov", True, True),
        New Brand("HMRC", "(?<![a-z])hmrc(?![a-z])|revenue\s+(and|&)\s+customs", "hmrc.gov.uk www.gov.uk gov.uk", True, True),
        New Brand("the Canada Revenue Agency", "canada\s+revenue\s+agency|agence\s+du\s+revenu|(?<![a-z])cra-arc(?![a-z])", "cra-arc.gc.ca canada.ca", True, True),
        New Brand("the Australian Taxation Office", "australian\s+taxation\s+office|(?<![a-z])ato\.gov\.au", "ato.gov.au my.gov.au", True, True),
        New Brand("the Social Security Administration", "social\s+security\s+administration|(?<![a-z])ssa\.gov", "ssa.gov", True, True)
    }

    ' Words of an account notice or an offer that pushes the reader to act
    Private Shared ReadOnly Notice As New Text.RegularExpressions.Regex(
        "\b(renew(al)?|expir(e|es|ed|y|ation)|suspen(d|ded|sion)|verif(y|ication)|confirm\s+your|update\s+your\s+(payment|billing|account|details)|unusual\s+(sign-?in|activity)|unauthorized\s+(activity|access|transaction)|(new|unrecognized|unknown)\s+device|(login|sign-?in)\s+from\s+a\s+new|change\s+(your\s+)?password|account\s+(has\s+been\s+)?(locked|limited|closed|compromised|disabled)|final\s+notice|avoid\s+(further\s+)?(interruption|suspension|cancell?ation|disruption)|payment\s+(failed|declined|problem)|security\s+alert|action\s+required|at\s+no\s+(charge|cost)|free\s+of\s+charge|brief\s+(questionnaire|survey)|you\s+(have|ve|'ve)\s+been\s+selected|program\s+concludes|(offer|program)\s+ends\s+(today|tomorrow|tonight)|while\s+supplies\s+last|claim\s+your|will\s+be\s+(closing|closed)\s+soon|closing\s+soon|unclaimed|ready\s+to\s+(release|ship)|free\s+(\w+\s+){0,2}(kit|gift|sample|trial|box)|no[\s-]cost|complimentary|(roadside|road|trunk|emergency|safety|wellness|courtesy|home)\s+(\w+\s+)?(kit|bundle)|your\s+\w+\s+points\s+(expire|are\s+gone))\b",
        Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(500))

    ' The narrower set of lures that an official body never sends
    Private Shared ReadOnly Lures As New Text.RegularExpressions.Regex(
        "\b(verif(y|ication)|confirm\s+your|suspen(d|ded|sion)|account\s+(has\s+been\s+)?(locked|limited|closed|compromised|disabled)|final\s+notice|action\s+required|unusual\s+(sign-?in|activity)|unauthorized\s+(activity|access|transaction)|(new|unrecognized|unknown)\s+device|overpay(ment)?|claim\s+your)\b",
        Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(500))

    ' The same notices in Japanese, Chinese and Korean, which need no word boundaries
    Private Shared ReadOnly NoticeAsian As New Text.RegularExpressions.Regex(
        "還付|受取口座|口座の確認|本人確認|未読|認証が必要|アカウント.{0,8}(停止|凍結|制限|ロック)|アカウント保護|導入(が必要|をお願い)|ログイン.{0,6}制限|ご利用.{0,4}制限|不正.{0,6}(利用|アクセス|ログイン)|セキュリティ.{0,6}(通知|警告|確認)|お手続き.{0,6}(お願い|ください)|退税|退稅|账户.{0,6}(冻结|停用|异常)|帳戶.{0,6}(凍結|停用|異常)|验证身份|驗證身份|환급|계정.{0,6}(정지|잠금|동결)",
        Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(500))

    ' The alt and title texts of a mail's HTML, so a mail drawn as pictures still shows its words
    Private Shared ReadOnly Pictured As New Text.RegularExpressions.Regex(
        "\b(?:alt|title)\s*=\s*[""']([^""']{1,200})[""']",
        Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(500))

    ' The first labels of the sites of the user's own accounts
    Private ReadOnly Mine As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ' The edit distance between two names, or 99 when their lengths differ by more than two.
    Private Shared Function Distance(A As String, B As String) As Integer
        ' Names whose lengths differ by more than two are always more than two edits apart, and 99
        ' is above every limit used.
        If Math.Abs(A.Length - B.Length) > 2 Then Return 99
        ' Only one row is kept; Diag carries the previous row's value at J-1. For example,
        ' "paypa1" against "paypal" gives 1.
        Dim Prev(B.Length) As Integer
        For J = 0 To B.Length : Prev(J) = J : Next
        For I = 1 To A.Length
            Dim Diag As Integer = Prev(0) : Prev(0) = I
            For J = 1 To B.Length
                Dim Was As Integer = Prev(J)
                Prev(J) = Math.Min(Prev(J) + 1, Math.Min(Prev(J - 1) + 1, Diag + If(A(I - 1) = B(J - 1), 0, 1)))
                Diag = Was
            Next
        Next
        Return Prev(B.Length)
    End Function

    ''' <summary>
    ''' Each entry may be an address or a site. It is reduced to the first label of its registrable
    ''' part, the form the brands' site names are compared in.
    ''' </summary>
    Public Sub New(Optional Yours As IEnumerable(Of String) = Nothing)
        If Yours Is Nothing Then Return
        For Each S In Yours
            ' A bad entry is skipped without losing the others.
            Try
                If String.IsNullOrWhiteSpace(S) Then Continue For
                Dim F As String = DomainFold.FirstLabel(DomainFold.Registrable(If(S.Contains("@"c), DomainFold.HostOf(S), S)))
                If F <> "" Then Mine.Add(F)
            Catch
            End Try
        Next
    End Sub

    ' Judges whether a mail speaks as a brand it is not from, and whether its sender's
    ' domain is spelled to look like a brand's; the strongest finding gives the verdict.
    Public Function Judge(Message As MimeMessage, Words As String, Html As String, Links As IList(Of String)) As BrandVerdict
        Dim V As New BrandVerdict()
        Try
            If Message Is Nothing Then Return V
            Dim SenderSite As String = ""
            Dim SenderName As String = ""
            Dim Head = Message.From.Mailboxes.FirstOrDefault()
            If Head IsNot Nothing Then
                SenderSite = DomainFold.Registrable(DomainFold.HostOf(Head.Address))
                SenderName = If(Head.Name, "")
            End If
            ' The look-alike check comes before the links, so a forged sender scores 4 even in a
            ' mail with no links.
            Dim Forged = Imitated(SenderSite)
            If Forged IsNot Nothing Then
                V.Points = 4
                V.Reason = "its domain, " & SenderSite & ", is made to look like " & Forged.Name & "'s"
            End If
            ' Without web links nothing leads elsewhere, so only the look-alike finding can stand.
            If Links Is Nothing OrElse Links.Count = 0 Then Return V
            Dim Sites = BrandWatch.Destinations(Links)
            If Sites.Count = 0 Then Return V

            Dim HeadText As String = SenderName & " " & If(Message.Subject, "")
            Dim BodyText As String = Words & " " & BrandWatch.PicturesIn(Html)
            ' The texts read again with look-alike letters folded, so "PayPaI" reads as the brand
            Dim HeadCloaked As String = Folded(HeadText)
            ' Folding also spoils true words ("Info" becomes "lnfo"), so the plain texts are
            ' always matched as well.
            Dim BodyCloaked As String = Folded(BodyText)

            ' A List-Unsubscribe or List-Id header marks the mail as sent to a list.
            Dim Mailed As Boolean = Message.Headers.Contains(HeaderId.ListUnsubscribe) OrElse Message.Headers.Contains(HeaderId.ListId)
            ' The Asian pattern runs on the plain text only, since folding changes no Asian
            ' characters.
            Dim Noticed As Boolean = BrandWatch.Matches(Notice, HeadText & " " & BodyText) > 0 OrElse
                                     BrandWatch.Matches(Notice, HeadCloaked & " " & BodyCloaked) > 0 OrElse
                                     BrandWatch.Matches(NoticeAsian, HeadText & " " & BodyText) > 0
            ' The lures alone, by which an official body is judged
            Dim Called As Boolean = BrandWatch.Matches(Lures, HeadText & " " & BodyText) > 0 OrElse
                                    BrandWatch.Matches(NoticeAsian, HeadText & " " & BodyText) > 0

            For Each B In BrandWatch.Shipped
                ' A mail sent from the brand's own site is never judged as that brand.
                If B.Owns(SenderSite) Then Continue For
                ' If every link stays on the brand's sites, nothing is aimed elsewhere.
                Dim Aimed = Sites.Where(Function(D) Not B.Owns(D)).ToList()
                If Aimed.Count = 0 Then Continue For

                ' A name in the sender or subject counts on a single hit.
                Dim InHead As Boolean = BrandWatch.Matches(B.Named, HeadText) > 0 OrElse BrandWatch.Matches(B.Named, HeadCloaked) > 0
                ' A name only in the body counts when the brand allows it and it is named at least twice
                Dim InBody As Boolean = B.BodyCounts AndAlso
                    Not Math.Max(BrandWatch.Matches(B.Named, BodyText), BrandWatch.Matches(B.Named, BodyCloaked)) < 2
                If Not (InHead OrElse InBody) Then Continue For

                Dim Points As Double = 0
                Dim Why As New List(Of String)()
                ' For example, a name in the subject (2.5), twice in the body (1.5), a notice
                ' (1.5), a list header (1) and a known company (2) give 8.5.
                If InHead Then Points += 2.5
                If InBody Then Points += 1.5
                ' An official body is judged by the lures alone; any other brand by every notice word
                If If(B.Official, Called, Noticed) Then
                    Points += 1.5
                    Why.Add("reads like an account notice")
                    ' Only non-official brands earn the mailing point.
                    If Mailed AndAlso Not B.Official Then Points += 1 : Why.Add("was sent as a mailing")
                End If

                ' Mine holds first labels, so a dotted site name such as "irs.gov" never matches
                ' it.
                Dim Known As Boolean = B.Stems.Any(Function(S) Mine.Contains(S))
                If Known Then Points += 2
                ' A finding must beat the best so far. On a tie the look-alike at 4 or the earlier
                ' brand in Shipped keeps the verdict.
                If Points <= V.Points Then Continue For
                V.Points = Points
                V.Reason = "it speaks as " & B.Name & If(Known, " (a company you deal with)", "") &
                           If(Why.Count > 0, ", " & String.Join(" and ", Why) & ",", "") &
                           " but is not from them: it is sent from " &
                           If(SenderSite = "", "an address that cannot be read", SenderSite) &
                           " and its links go to " & String.Join(", ", Aimed.Take(3)) &
                           If(Aimed.Count > 3, " and others", "")
            Next
        Catch
            ' A failure drops every finding, the look-alike one too.
            Return New BrandVerdict()
        End Try
        Return V
    End Function

    ' The brand whose site name the given site copies within one or two letters, if any.
    ' A site that is itself a brand's name, or that the brand owns, is left alone.
    Private Shared Function Imitated(Registered As String) As Brand
        Try
            If String.IsNullOrEmpty(Registered) Then Return Nothing
            Dim Site As String = DomainFold.FirstLabel(Registered).ToLowerInvariant()
            ' First labels shorter than five letters are never judged.
            If Site.Length < 5 Then Return Nothing
            For Each B In BrandWatch.Shipped
                ' A site that is exactly any brand's name, such as "hilton", is left alone for
                ' every brand, not only its own.
                If B.Stems.Contains(Site) Then Return Nothing
            Next
            For Each B In BrandWatch.Shipped
                If B.Owns(Registered) Then Continue For
                For Each S In B.Stems
                    ' Site names under six letters or holding a dot are too short or too exact to
                    ' measure against.
                    If S.Length < 6 OrElse S.Contains("."c) Then Continue For
                    Dim Gap As Integer = Distance(Site, S.ToLowerInvariant())
                    ' Zero edits is excluded. Names of six to eight letters allow one edit and
                    ' names of nine or more allow two, so "microsofft" hits "microsoft". The first
                    ' brand in Shipped order that hits wins.
                    If Gap >= 1 AndAlso Gap <= If(S.Length >= 9, 2, 1) Then Return B
                Next
            Next
        Catch
        End Try
        Return Nothing
    End Function

    ' Folds look-alike characters back to the letters they imitate
    Private Shared Function Folded(Text As String) As String
        If String.IsNullOrEmpty(Text) Then Return ""
        ' Only the capital "I" is folded; a lower-case "i" stays, so "PayPaI" reads "PayPal" but
        ' "paypai" does not.
        Return Text.Replace("I"c, "l"c).Replace("1"c, "l"c).Replace("0"c, "o"c)
    End Function

    ' The distinct registered sites that a mail's web links lead to
    Private Shared Function Destinations(Links As IList(Of String)) As List(Of String)
        Dim Found As New List(Of String)
        For Each Addr In Links
            Try
                Dim Url As Uri = Nothing
                If Not Uri.TryCreate(Addr, UriKind.Absolute, Url) Then Continue For
                ' mailto and other schemes lead to no web site and are skipped.
                If Url.Scheme <> Uri.UriSchemeHttp AndAlso Url.Scheme <> Uri.UriSchemeHttps Then Continue For
                ' IdnHost gives the ASCII (Punycode) form, so a host written in Unicode is
                ' compared as ASCII.
                Dim Site As String = DomainFold.Registrable(Url.IdnHost).ToLowerInvariant()
                ' Sites keep first-seen order, which decides the three named in the reason.
                If Site <> "" AndAlso Not Found.Contains(Site) Then Found.Add(Site)
            Catch
            End Try
        Next
        Return Found
    End Function

    ' The alt and title texts of the HTML, joined, at most 200 of them
    Private Shared Function PicturesIn(Html As String) As String
        If String.IsNullOrEmpty(Html) Then Return ""
        Try
            Dim Picture As New List(Of String)()
            For Each Hit As Text.RegularExpressions.Match In Pictured.Matches(Html)
                ' HTML entities are decoded so "&amp;" reads as "&" before the patterns run.
                Picture.Add(Net.WebUtility.HtmlDecode(Hit.Groups(1).Value))
                ' At most 200 texts, each of at most 200 characters by the pattern.
                If Picture.Count >= 200 Then Exit For
            Next
            Return String.Join(" ", Picture)
        Catch
            Return ""
        End Try
    End Function

    ' A bounded count of hits - magnitude matters, not every hit
    Private Shared Function Matches(Pattern As Text.RegularExpressions.Regex, Text As String) As Integer
        If String.IsNullOrEmpty(Text) Then Return 0
        Try
            Dim Seen As Integer = 0
            For Each Hit As Text.RegularExpressions.Match In Pattern.Matches(Text)
                Seen += 1
                ' Callers only test for more than zero or at least two, so stopping at five keeps
                ' long texts cheap.
                If Seen >= 5 Then Exit For
            Next
            Return Seen
        Catch
            ' A regex timeout or other failure counts as no hit.
            Return 0
        End Try
    End Function

End Class
