' Scores a stored mail file for signs of scam and spam and returns a ContentVerdict holding
' points, a reason string, the links and a Bitcoin address count. Scan loads the file with MimeKit
' and builds one readable text with Said and one link list with Found. Two findings end the scan
' at once with Scam set: an extortion pitch that comes with Bitcoin, and a link that the feeds
' list. Every other check adds points and appends its reason after "; ", though Appeal, Habits and
' the brand check replace the reason instead. Each helper catches its own exceptions, including
' regex timeouts, and returns zero or False, so one failing check never stops the rest. TextOf
' reuses Said and Found to hand back the same text and links without scoring them.
Imports System.Net
Imports System.Text.RegularExpressions
Imports MimeKit
Imports IO = System.IO

Public NotInheritable Class MailContent
    ''' <summary>
    ''' The private constructor keeps the class from being instantiated, so every member is reached
    ''' through the class itself.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Runs once, before any shared member of the class is first used, so MailCharsets.Ready has
    ''' been called before Scan or TextOf loads a message.
    ''' </summary>
    Shared Sub New()
        MailCharsets.Ready()
    End Sub

    ''' <summary>
    ''' The most characters of extracted text that Said keeps; anything longer is cut at this length
    ''' before any pattern runs on it.
    ''' </summary>
    Private Const Many = 200000
    ''' <summary>
    ''' The cap on collected links: Added reports False once the list holds this many, and Found
    ''' then stops gathering.
    ''' </summary>
    Private Const MostLinks = 150

    ''' <summary>
    ''' Builds a case-sensitive pattern with a 500 ms match timeout. A timeout throws, and the
    ''' callers turn that into "no match" through SafeMatch or their own Try blocks.
    ''' </summary>
    Private Shared Function Exact(Pattern As String) As Regex
        Return New Regex(Pattern, RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(500))
    End Function

    ''' <summary>The textbook pitch of an extortion mail.</summary>
    Private Shared ReadOnly Extortion As Regex() = {
        Wording("\b(i|we)\s+(have\s+)?recorded\b|recorded\s+you|(video|footage|recording)\s+of\s+you"),
        Wording("\bwebcam\b|\byour\s+(web)?cam(era)?\b"),
        Wording("\btrojan\b|\bR\.?A\.?T\b|remote\s+(administration|access)\s+(tool|trojan)"),
        Wording("masturbat|pornograph|\bporn\b|adult\s+(web)?sites?\b|explicit\s+(video|content|site)"),
        Wording("(share|send|publish|release|forward|distribute)\s+(the|this|that|your|a|my)\s+(video|footage|recording)"),
        Wording("\ball\s+(of\s+)?your\s+(e-?mail\s+)?contacts\b|\byour\s+contacts\s+(list|including)|friends,?\s+(and\s+)?(relatives|family|colleagues)"),
        Wording("(from|using)\s+your\s+(own\s+)?(e-?mail\s+)?account|check\s+the\s+sender|(sent|send)\s+(this|it)\s+from\s+your"),
        Wording("\b(hacked|infected)\s+(your|the)\s+(device|computer|account|system)|your\s+device\s+was\s+infected"),
        Wording("\byou\s+have\s+\d+\s+(hours?|days?)\b|\b(within|in)\s+\d+\s+hours?\b.{0,40}\b(pay|send|transfer|bitcoin|btc)\b")}

    ''' <summary>
    ''' The broadest donation wording. Appeal looks for it only in the body, and only when neither
    ''' DONATE form below was found.
    ''' </summary>
    Private Shared ReadOnly Donate As Regex = Wording("\b(donat(e|ion|ions|ing)|contribut(e|ion)|chip\s+in|give\s+now)\b")
    ''' <summary>
    ''' Case-sensitive, so only the all-capitals word counts here. A capitalised "DONATE" scores 5
    ''' in Appeal, while any other casing falls through to AskedDonate for 3.
    ''' </summary>
    Private Shared ReadOnly ShoutedDonate As Regex = Exact("\bDONATE\b")
    Private Shared ReadOnly AskedDonate As Regex = Wording("\bdonate\b")
    ''' <summary>
    ''' Match-offer and deadline wording. The bare "\bdeadline\b" branch alone is enough for a hit,
    ''' so any mention of a deadline adds Appeal's 1.5.
    ''' </summary>
    Private Shared ReadOnly Matching As Regex = Wording("\b\d+%[\s-]*match|match(ing|ed)?\s+(every|each|your|all)\s+(donation|gift|dollar|contribution)|before\s+(the\s+)?(midnight|deadline)|before\s+\d{1,2}:\d\d\s*[ap]\.?m|\b(midnight|tonight)\b.{0,30}\b(deadline|respond|donate)|\bdeadline\b")
    ''' <summary>
    ''' Political vocabulary, tested against the body together with the sender names, sender
    ''' addresses and subject. A hit adds 2.5 in Appeal and unlocks the extra point for unsubscribe
    ''' wording.
    ''' </summary>
    Private Shared ReadOnly Political As Regex = Wording("\bvoter\b|\bvoting\b|\bvote\b|\bballot\b|\belection\b|\bsenat(e|or)\b|\bcongress\b|\bdemocrat(s|ic)?\b|\brepublican(s)?\b|\bgop\b|flip\s+the\s+(house|senate)|\bcampaign\b")
    Private Shared ReadOnly Amounts As Regex = Wording("\brush\s+\$\d+|\$\d+\s+(now|today)\b|\b(give|donate|chip\s+in)\s+\$\d+")
    Private Shared ReadOnly Committee As Regex = Wording("paid\s+for\s+by|\bpolitical\s+action\s+committee\b|\b(campaign|victory)\s+(committee|fund)\b|\bpac\b|\b(dccc|dscc|nrcc|nrsc|rnc|dnc|gop)\b")

    ''' <summary>
    ''' Appeal counts a link to one of these hosts, either exactly or as a subdomain of one, and
    ''' adds 3 points once however many such links there are.
    ''' </summary>
    Private Shared ReadOnly GivingPages() As String = {"actblue.com", "winred.com", "anedot.com",
                                                     "secure.actblue.com", "donorbox.org"}

    ''' <summary>A plain web address written into running text as such.</summary>
    Private Shared ReadOnly Links_ As New Regex("https?://\S+", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(500))

    ''' <summary>
    ''' Cuts text into runs of 4 to 12 letters, digits or apostrophes. A 15-letter word yields one
    ''' 12-character token, and its 3-letter remainder is too short to match, so it is dropped.
    ''' </summary>
    Private Shared ReadOnly Tokens As New Regex("[A-Za-z0-9']{4,12}", RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(500))

    Private Shared ReadOnly Homoglyphs As Regex() = {
        Wording("[A-Z]l[A-Z]"), Wording("[a-z]I+[a-z]"), Wording("^[01][a-z]{3,}$"), Wording("[a-z]{2,}[01][a-z]{2,}")}

    ''' <summary>
    ''' A capital, a lowercase l, then a capital, as in "FRlDAY". The four patterns here are
    ''' case-sensitive on purpose, so ordinary mixed case does not trip the ones that need a
    ''' specific case.
    ''' </summary>
    Private Shared ReadOnly CapsL As Regex = Exact("[A-Z]l[A-Z]")
    ''' <summary>
    ''' A lowercase letter, one or more capital I's, then a lowercase letter, as in "paId".
    ''' </summary>
    Private Shared ReadOnly LowI As Regex = Exact("[a-z]I+[a-z]")
    ''' <summary>
    ''' A whole token made of a 0 or 1 followed by three or more lowercase letters, as in "0ffer".
    ''' </summary>
    Private Shared ReadOnly ZeroLead As Regex = Exact("^[01][a-z]{3,}$")
    ''' <summary>
    ''' A digit 0 or 1 between two runs of at least two lowercase letters, as in "go0gle", where
    ''' "go", "0" and "gle" fill the three parts.
    ''' </summary>
    Private Shared ReadOnly ZeroMid As Regex = Exact("[a-z]{2,}[01][a-z]{2,}")

    ''' <summary>The random-character opening.</summary>
    Private Shared ReadOnly RandomOpener As Regex = Exact("^\s*(?=[a-z0-9]*\d)(?=[a-z0-9]*[a-z])[a-z0-9]{8,16}\s+[A-Z]")

    ''' <summary>
    ''' Five independent miracle-cure patterns. Habits counts how many of them hit and scores only
    ''' when two or more do, so a single health phrase alone adds nothing.
    ''' </summary>
    Private Shared ReadOnly SnakeOil As Regex() = {
        Wording("\bdr\.?\s?oz\b|\bbig\s?pharma\b|doctors?\s+(hate|don'?t\s+want|are\s+(shocked|stunned))"),
        Wording("\b(reverse[sd]?|eliminat(e|es|ed)|flush(es)?|melt(s)?|kill(s)?)\b.{0,40}\b(blood\s+pressure|arter(y|ies|ial)|nerve\s+pain|neuropathy|belly\s+fat|diabetes|dementia|cholesterol|bacteria|parasites?)\b|\b(blood\s+pressure|arter(y|ies|ial)|nerve\s+pain|neuropathy|belly\s+fat|diabetes|dementia|cholesterol|parasites?)\b.{0,40}\b(reverse[sd]?|eliminat(e|es|ed)|flush(es)?|melt(s)?)\b"),
        Wording("\bwithout\s+(meds|medication|drugs|surgery|prescriptions?)\b|\bnatural\s+(trick|ritual|remedy)\b|\bsimple\s+(trick|ritual)\b|\bone\s+weird\b"),
        Wording("\bover\s+[\d,]+\s+(americans|people|men|women|seniors)\b.{0,60}\b(restored|reversed|lost|cured|fixed)\b"),
        Wording("\b(investigative|bombshell|shocking|exposed|banned)\b.{0,40}\b(video|truth|report|secret)\b|they\s+don'?t\s+want\s+you\s+to\s+know")}

    ''' <summary>"Will be closed soon": the shut-off hurry, so that nothing must be
    ''' checked.</summary>
    Private Shared ReadOnly Pressure As Regex = Wording("\b(will\s+be|is|are|being)\s+(closing|closed|deleted|deactivated|suspended|terminated|cancell?ed)\s+(soon|today|tomorrow|shortly|tonight)\b|\bclosing\s+soon\b")

    ''' <summary>The word for the money named in the letter and not just the link.</summary>
    Private Shared ReadOnly Money As Regex = Wording("\bbitcoin\b|\bBTC\b")

    ''' <summary>A web address written into the running words as such.</summary>
    Private Shared ReadOnly Plain As New Regex("https?://[^\s<>""')\]]+", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(500))

    ''' <summary>The pages a mail actually sends the reader to: the address each anchor
    ''' really hides.</summary>
    Private Shared ReadOnly Anchors As New Regex("href\s*=\s*[""']?(https?://[^\s""'>]+)", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(500))
    ''' <summary>
    ''' Removes script and style blocks together with their contents, then every remaining tag.
    ''' Singleline lets ".*?" run across line breaks inside those blocks.
    ''' </summary>
    Private Shared ReadOnly Tags As New Regex("<(script|style)[^>]*>.*?</\1>|<[^>]+>", RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(500))
    ''' <summary>
    ''' Any img tag at all counts as a picture in the HTML. OnlyPictures uses this to decide whether
    ''' a mail is picture-led.
    ''' </summary>
    Private Shared ReadOnly Pictures As New Regex("<img\b", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(500))

    ''' <summary>
    ''' Removes the head, comments, and script and style blocks before tags are stripped in
    ''' OnlyPictures. Text that is never displayed then does not count as something to read.
    ''' </summary>
    Private Shared ReadOnly Unseen As New Regex("<head\b.*?</head>|<!--.*?-->|<(script|style)[^>]*>.*?</\1>", RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(500))

    ''' <summary>
    ''' Boilerplate words of "view this in your browser" and unsubscribe footers. OnlyPictures
    ''' erases them before counting letters, so that such lines read as empty.
    ''' </summary>
    Private Shared ReadOnly Plumbing As Regex = Wording("\b(click|tap|here|to|view|this|email|e-?mail|message|newsletter|online|in|your|a|an|web|browser|version|the|it|login|log|sign|unsubscribe|if|you|are|having|trouble|viewing|can'?t|cannot|see|not|displaying|correctly|properly|or|read|open|on|of|and|preferences|privacy|policy|manage|images?|pictures?)\b")

    ''' <summary>
    ''' The most letters a mail with an img tag may still carry and yet be judged pictures only.
    ''' </summary>
    Private Const LeftOver = 15
    ''' <summary>
    ''' The tighter letter limit used when the picture is an attached image rather than an img tag.
    ''' </summary>
    Private Const LeftOverBesideAttached = 3

    ''' <summary>
    ''' The decoded size in bytes at or above which an attached image counts in CarriesPicture.
    ''' </summary>
    Private Const BigPicture = 10000L

    ''' <summary>The mail merge that went off, leaving a hole in the middle of it.</summary>
    Private Shared ReadOnly Unfilled As Regex = Exact("\b(for|regarding|about|at|with|to|of|from|on)\s+(None|null|NULL|undefined|NaN)\b(?!\s*(of|and|,)\s)|\b(None|null|undefined)'s\s+(vertical|industry|business|company|team|site|website)|\b(None|null|undefined)-?['’]s\b|^\s*None\b\s*[-–—:]|\{\{[^{}\r\n]{1,40}\}\}|\{(first_?name|last_?name|full_?name|name|company|email|fname|lname)\}|\[(first_?name|last_?name|company|name|fname)\]|%(first|last)?name%|\{[\w.+-]+@[\w.-]+\}")

    ''' <summary>
    ''' Catches an unsubscribe link left as a bracketed token, and an address whose host is a short
    ''' bracketed placeholder.
    ''' </summary>
    Private Shared ReadOnly Bracketed As Regex = Wording("\[unsubscribe\]+|https?://\[[^\]\r\n]{2,30}\]")

    ''' <summary>
    ''' Health topics, tested only against the subject and the sender's display name. A hit is worth
    ''' 3, plus 2 more when Teaser or Shouted also hits the same text.
    ''' </summary>
    Private Shared ReadOnly Miracle As Regex = Wording("\b(prostate|rock[- ]hard|erectile|male\s+enhancement|(knee|joint|back|nerve|arthritis)\s+(pain|comfort|relief)|stiff\s+joints|wrinkles?|ozempic|wegovy|botox|viagra|lecanemab|belly\s+fat|blood\s+sugar|neuropathy|tinnitus|ringing\s+(in\s+)?(your\s+|the\s+)?ears|wheezing|symptoms|brain\s+(fog|cleansing)|memory\s+(loss|warning)|dementia|joint|morning\s+wood|libido|testosterone|erections?|toxins?|detox|arteries|clogged|cholesterol|fatty\s+liver|parasites?|hair\s+loss|gut\s+health)\b")
    Private Shared ReadOnly Teaser As Regex = Wording("\b\d+\s*x?s?\s+stronger\s+than\b|\bstronger\s+than\s+(ozempic|botox|viagra)|\bovernight\b|\bin\s+\d+[\s-]*days?\b|\btonight\b|\bhack\b|\b(ritual|trick|secret|loophole)\b|\bwhat\s+if\b|\bmust\s+check\s+out\b|\breversing\b|\b(thousands|millions)\s+of\s+(seniors|men|women|people|americans)\b|\bwhy\s+your\s+[\w\s]{1,25}?\s+(stopped|stops|won'?t|isn'?t|keeps|is\s+failing)\b|\bdoctors?\s+(hate|don'?t\s+want)\b|\bthe\s+real\s+(reason|cause)\b")
    ''' <summary>
    ''' Case-sensitive, so only an all-capitals THIS in these phrases counts.
    ''' </summary>
    Private Shared ReadOnly Shouted As New Regex("\b(drink|do|try|eat|swap|with|use|take|check|watch|read)\s+THIS\b|\[TRY THIS|\bTHIS\s+(TONIGHT|MORNING|NOW)\b", RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(500))

    ''' <summary>The cold pitch to a business you are in.</summary>
    Private Shared ReadOnly Cold As Regex = Wording("\b(is\s+there\s+(someone|anyone|somebody)\s+(else\s+)?(you\s+work\s+with|at\s+(your|the)\s+(company|team|firm))|right\s+person\s+to\s+(talk|speak|contact|reach)|circling\s+back|following\s+up\s+on\s+my\s+(last|previous|earlier)|hi\s+again|did\s+you\s+get\s+a\s+chance\s+to|(came|stumbled)\s+across\s+(your|www)|(a\s+)?(quick|brief)\s+look\s+at\s+your\s+(website|site|online\s+presence)|seo\s+(report|review|audit|services?|expert)|(rank|ranking)\s+(higher|#?1)\s+on\s+google|first\s+page\s+of\s+google|place\s+your\s+website\s+on\s+google|(increase|boost|grow)\s+your\s+(traffic|leads|sales|rankings)|link[\s-]building|guest\s+post|web\s+design\s+(services|company)|send\s+you\s+(a|an|the)\s+(\w+\s+)?(report|proposal|quote|quotation)|with\s+your\s+permission,?\s+i\s+would\s+like|(no|any)\s+obligation|reply\s+(with\s+)?(yes|stop)\s+(and|to)|(my|our)\s+(team|company)\s+(specializes|offers|provides)|just\s+following\s+up|point\s+me\s+in\s+the\s+right\s+direction|wanted\s+to\s+(reach|follow)\s+up|i\s+am\s+reaching\s+out\s+(because|to)|looking\s+to\s+get\s+in\s+touch\s+with\s+you|family\s+office|private\s+equity\s+firm|acquiring\s+compan(y|ies)|investment\s+opportunit(y|ies)|dear\s+sir\s*(/|or)\s*madam|general\s+trading\s+company|request\s+for\s+(quotation|quote|product\s+specifications|proposal))\b")

    ''' <summary>
    ''' The "something is waiting for you" lure: voicemail, fax, shared-file and document-to-sign
    ''' notices. It is tested on the subject, the sender name and the first 1500 characters of the
    ''' body.
    ''' </summary>
    Private Shared ReadOnly Waiting As Regex = Wording("\b(voice\s?mail|voice\s+message|missed\s+call|new\s+fax|fax\s+(message|document)|e-?fax|secure\s+message|shared\s+(a|with\s+you)\s+(file|document|folder)|document\s+(is\s+)?(ready|waiting)\s+(to|for)\s+(sign|review|view))\b")

    ''' <summary>
    ''' Hosts are compared whole and ignoring case, so a subdomain of a listed shortener does not
    ''' match.
    ''' </summary>
    Private Shared ReadOnly Shorteners As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "t.co", "bit.ly", "tinyurl.com", "goo.gl", "ow.ly", "is.gd", "buff.ly", "rebrand.ly",
        "cutt.ly", "shorturl.at", "t.ly", "rb.gy", "tiny.cc", "lnkd.in", "s.id"}

    ''' <summary>The words for what spam sells: fake copies and prescription pills and easy
    ''' loans and gambling.</summary>
    Private Shared ReadOnly Goods As Regex = Wording("\b(replica|luxury|designer)\s+(watch(es)?|handbags?|bags?)|\brolex\b|\bcartier\b|\bcialis\b|\bkamagra\b|\bpayday\s+loans?\b|\bcasino\b|\bbitcoin\s+(trading|doubler)\b")

    ''' <summary>
    ''' Sale markers in the subject. When one appears beside a Goods hit, that check scores 5
    ''' instead of 3.
    ''' </summary>
    Private Shared ReadOnly SaleTags As Regex = Wording("\[(limited\s+time\s+offer|sale|ad|advert|promo|special\s+offer|urgent|exclusive|final\s+hours?)\]|\bstarting\s+(at|from)\s+(just\s+)?[$£€]\s?\d+|\b\d+%\s+off\b")

    ''' <summary>
    ''' A zero-width space, word joiner or byte-order mark wedged between letters, digits or dots.
    ''' Scan needs two such spots, and only in mail without list headers.
    ''' </summary>
    Private Shared ReadOnly Invisible As New Regex("[\p{L}\p{N}.][\u200B\u2060\uFEFF]+[\p{L}\p{N}.]", RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(500))

    ''' <summary>
    ''' Matches three or more slashes right after the scheme, or five or more slashes in a row later
    ''' in an address. The text tested is the raw HTML plus the words, so addresses inside
    ''' attributes are covered too.
    ''' </summary>
    Private Shared ReadOnly Piled As New Regex("https?:/{3,}|https?://[^\s""'<>]*/{5,}", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(500))

    ''' <summary>
    ''' Compared against the registrable domain of each link. The crowdfunding check scores only
    ''' when the sender's own domain is not one of these.
    ''' </summary>
    Private Shared ReadOnly Crowd As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"kickstarter.com", "indiegogo.com", "gofundme.com", "gamefound.com"}

    ''' <summary>
    ''' An absolute path that is a single segment of 28 or more URL-safe characters, as in
    ''' "/aB3_x…". Any deeper path or any shorter segment fails the match.
    ''' </summary>
    Private Shared ReadOnly Coded As New Regex("^/[A-Za-z0-9_-]{28,}$", RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(200))

    ''' <summary>
    ''' Account-security and verification wording. It is tested against the subject only, and a hit
    ''' is worth 3.
    ''' </summary>
    Private Shared ReadOnly Phishing As Regex = Wording("identity\s+verification|verify\s+(your\s+)?(identity|account|e-?mail|information|details)|security\s+(upgrade|alert|notice|update|check)|account\s+(suspended|locked|limited|on\s+hold|restricted)|suspicious\s+(activity|sign-?in|login)|confirm\s+your\s+(identity|account)|(detected|noticed)\s+a\s+(new\s+)?(login|sign-?in)|(login|sign-?in)\s+from\s+a\s+new\s+device")

    Private Shared ReadOnly HtmlStub As Regex = Wording("\bhtml\b.{0,40}\b(viewer|required|requires|support|supported|enabled|capable|compatible)\b|\b(viewer|required|requires|support|enable|capable|compatible)\b.{0,40}\bhtml\b")
    ''' <summary>
    ''' The longest trimmed plain-text part, in characters, that can still count as a "needs an HTML
    ''' viewer" stub.
    ''' </summary>
    Private Const StubLongest = 160

    ''' <summary>
    ''' Hosts of bulk-mail and tracking services. SellsOneThing skips links to these hosts or their
    ''' subdomains, so redirects through a sending service never count as a destination.
    ''' </summary>
    Private Shared ReadOnly CarrierHosts As String() = {"list-manage.com", "mailchi.mp",
                                                      "mcusercontent.com", "mcsv.net",
                                                      "campaign-archive.com", "sendgrid.net",
                                                      "sendgrid.com",
                                                      "constantcontact.com", "ctctcdn.com", "rs6.net",
                                                      "createsend.com",
                                                      "mandrillapp.com", "mailgun.org", "mailgun.net",
                                                      "sparkpostmail.com", "googlegroups.com",
                                                      "klclick.com", "klaviyomail.com",
                                                      "hubspotlinks.com", "mlsend.com", "mailerlite.com"}

    ''' <summary>
    ''' Links that lead nowhere a reader would go: image files, unsubscribe and preference pages,
    ''' and open-tracking paths. SellsOneThing leaves them out of its count.
    ''' </summary>
    Private Shared ReadOnly NotADestination As Regex = Wording("\.(png|jpe?g|gif|webp|svg|ico)(\?|$)|unsubscri|opt-?out|email-?preferences|manage[-_]?(your[-_]?)?(preferences|subscription)|/open(\?|$)|/track/open")

    ''' <summary>
    ''' Query parameter names that Destination drops. The match is anchored to the whole name, so
    ''' "e" or "ref" is dropped but "email" or "referer" is kept.
    ''' </summary>
    Private Shared ReadOnly Tracking As New Regex("^(utm_.*|fbclid|gclid|msclkid|mc_.*|mkt_tok|e|ref|source|cid)$", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(200))

    ''' <summary>
    ''' The case-insensitive counterpart of Exact, with the same 500 ms timeout.
    ''' </summary>
    Private Shared Function Wording(Pattern As String) As Regex
        Return New Regex(Pattern, RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant, TimeSpan.FromMilliseconds(500))
    End Function

    ''' <summary>
    ''' Returns how many distinct tokens look respelled with look-alike letters or digits, counting
    ''' at most 8. It returns 0 for empty text or on any failure.
    ''' </summary>
    Private Shared Function Disguised(Text As String) As Integer
        Try
            If String.IsNullOrEmpty(Text) Then Return 0
            ' Ordinal comparison, so a token repeated in the same form counts only once, while
            ' case variants of it count separately.
            Dim Faked As New HashSet(Of String)(StringComparer.Ordinal)
            ' Links are blanked first so that random characters in web addresses are not taken for
            ' respelled words, and only the first 6000 characters are scanned.
            Dim Words_ = Links_.Replace(If(Text.Length > 6000, Text.Substring(0, 6000), Text), " ")
            For Each F As Match In Tokens.Matches(Words_)
                If CapsL.IsMatch(F.Value) OrElse LowI.IsMatch(F.Value) OrElse
                   ZeroLead.IsMatch(F.Value) OrElse ZeroMid.IsMatch(F.Value) Then Faked.Add(F.Value)
                ' Habits reaches its 6-point cap at four tokens, so stopping at eight saves work
                ' without changing the score.
                If Faked.Count >= 8 Then Exit For
            Next
            Return Faked.Count
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Adds points for four writing habits and puts their reasons, joined by "; ", into Why. Why is
    ''' left as the caller set it when nothing is found.
    ''' </summary>
    Private Shared Function Habits(Message As MimeMessage, Words As String, ByRef Why As String) As Double
        Try
            Dim Points As Double = 0
            Dim Heard As New List(Of String)

            ' Three respelled tokens give 1.5 × 3 = 4.5 points, and four or more give the cap of
            ' 6. Fewer than three give nothing.
            Dim Shifts = Disguised(Message.Subject & " " & Words)
            If Shifts >= 3 Then
                Points += Math.Min(6, 1.5 * Shifts)
                Heard.Add("words spelled with the wrong letters to get past a filter")
            End If

            ' Tested on the words only, not the subject. Words starts with the text part, or with
            ' a space and the HTML text when there is no text part, and the pattern's leading
            ' "\s*" absorbs that space.
            If RandomOpener.IsMatch(If(Words, "")) Then
                Points += 5
                Heard.Add("it opens with a string of random characters")
            End If

            Dim OilMarks As Integer = 0
            For Each Oil In SnakeOil
                If SafeMatch(Oil, Message.Subject & " " & Words) Then OilMarks += 1
            Next
            ' Two pattern hits give 4 points, and three or more give the cap of 6.
            If OilMarks >= 2 Then
                Points += Math.Min(6, 2 * OilMarks)
                Heard.Add("the wording of a miracle-cure advertisement")
            End If

            If SafeMatch(Pressure, Message.Subject & " " & Words) Then
                Points += 2.5
                Heard.Add("it hurries you (""closing soon"")")
            End If

            If Heard.Count > 0 Then Why = String.Join("; ", Heard)
            Return Points
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Scores a fundraising appeal from donation wording, deadlines, amounts, committee and
    ''' political language, and links to giving pages. The highest possible total is 5 + 1.5 + 1.5 +
    ''' 1.5 + 2.5 + 1 + 3 = 16.
    ''' </summary>
    Private Shared Function Appeal(Message As MimeMessage, Words As String, Links As List(Of String)) As Double
        Try
            ' The sender display names and addresses plus the subject, so that committee and
            ' political names can be found outside the body too.
            Dim Works = String.Join(" ", Message.From.Mailboxes.Select(Function(M) M.Name & " " & M.Address)) & " " & Message.Subject
            Dim Points As Double = 0

            Dim Sifting = Words & " " & Message.Subject
            ' Only one of the three donation tiers can score. The capitalised word wins over any
            ' casing, which wins over the broader wording, and the broader wording is sought in
            ' the body alone.
            If SafeMatch(ShoutedDonate, Sifting) Then
                Points += 5
            ElseIf SafeMatch(AskedDonate, Sifting) Then
                Points += 3
            ElseIf SafeMatch(Donate, Words) Then
                Points += 2
            End If

            If SafeMatch(Matching, Words) Then Points += 1.5
            If SafeMatch(Amounts, Words) Then Points += 1.5
            If SafeMatch(Committee, Words & " " & Works) Then Points += 1.5

            If SafeMatch(Political, Words & " " & Works) Then
                Points += 2.5
                ' An extra point for political mail that carries a List-Unsubscribe header or
                ' mentions unsubscribing.
                If Message.Headers.Contains(HeaderId.ListUnsubscribe) OrElse
                   Words.IndexOf("unsubscribe", StringComparison.OrdinalIgnoreCase) >= 0 Then Points += 1
            End If

            ' Counts the first link that parses and lands on a giving page, then stops, so ten
            ' such links still add only 3.
            For Each L In Links
                Dim At As Uri = Nothing
                If Uri.TryCreate(L, UriKind.Absolute, At) AndAlso
                   GivingPages.Any(Function(P) At.Host.Equals(P, StringComparison.OrdinalIgnoreCase) OrElse
                                               At.Host.EndsWith("." & P, StringComparison.OrdinalIgnoreCase)) Then
                    Points += 3
                    Exit For
                End If
            Next

            Return Points
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' True only when there are at least two links, and every one of them parses, shares the
    ''' sender's registrable domain and has a lone coded path. A single failing link makes the whole
    ''' result False.
    ''' </summary>
    Private Shared Function AllCodedOnItsOwn(Links As IList(Of String), Sender As String) As Boolean
        Try
            If Links Is Nothing OrElse Links.Count < 2 OrElse String.IsNullOrEmpty(Sender) Then Return False
            Dim Company = DomainFold.Registrable(DomainFold.HostOf(Sender))
            ' Without a registrable domain for the sender there is nothing to compare the links
            ' against, so the check gives up.
            If Company = "" Then Return False

            For Each L In Links
                Dim At As Uri = Nothing
                If Not Uri.TryCreate(L, UriKind.Absolute, At) Then Return False
                ' The punycode form of each host is folded to its registrable domain, so
                ' subdomains of the sender's domain pass if DomainFold.Registrable maps them to
                ' the same value.
                If Not String.Equals(DomainFold.Registrable(At.IdnHost), Company, StringComparison.OrdinalIgnoreCase) Then Return False
                If Not Coded.IsMatch(At.AbsolutePath) Then Return False
            Next

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when both parts have text and the trimmed plain part is at most 160 characters and
    ''' talks about needing HTML.
    ''' </summary>
    Private Shared Function PlainIsAStub(Plain As String, Html As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(Html) OrElse String.IsNullOrWhiteSpace(Plain) Then Return False

            Dim Words_ = Plain.Trim()
            Return Words_.Length <= StubLongest AndAlso HtmlStub.IsMatch(Words_)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Normalises a query string so that links differing only in tracking parameters or parameter
    ''' order compare equal. For example, "?utm_source=x&amp;b=2&amp;a=1" becomes "?a=1&amp;b=2". It
    ''' returns "" when nothing is left, and the query unchanged on failure.
    ''' </summary>
    Private Shared Function Destination(Query As String) As String
        Try
            If String.IsNullOrEmpty(Query) OrElse Query = "?" Then Return ""

            Dim Names As New List(Of String)
            For Each F In Query.TrimStart("?"c).Split("&"c)
                Dim Name = F.Split("="c)(0)
                ' Pairs with an empty name, as from "&&" or "=x", are dropped along with the
                ' tracking names.
                If Name <> "" AndAlso Not Tracking.IsMatch(Name) Then Names.Add(F)
            Next

            Names.Sort(StringComparer.Ordinal)
            Return If(Names.Count = 0, "", "?" & String.Join("&", Names))
        Catch ex As Exception
            Return Query
        End Try
    End Function

    ''' <summary>
    ''' True when at least two counted links all lead to one page. For example, three links to
    ''' "shop.example/item/?utm_source=a", "shop.example/item?utm_medium=b" and "shop.example/item"
    ''' all reduce to "shop.example/item", giving 3 links and 1 page.
    ''' </summary>
    Public Shared Function SellsOneThing(Html As String, Words As String) As Boolean
        Try
            Dim Pages As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim Doors = 0
            Dim All As New List(Of String)
            ' Links come from the HTML anchors when there is HTML, and otherwise from addresses
            ' written in the plain text. The two sources are never mixed.
            If Not String.IsNullOrWhiteSpace(Html) Then
                For Each I As Match In Anchors.Matches(Html)
                    ' Decodes entities such as "&amp;" in the href before the address is parsed,
                    ' so the query splits on real "&" characters.
                    All.Add(WebUtility.HtmlDecode(I.Groups(1).Value).Trim())
                Next
            ElseIf Not String.IsNullOrWhiteSpace(Words) Then
                For Each I As Match In Plain.Matches(Words)
                    All.Add(I.Value.TrimEnd("."c, ","c, ";"c, ":"c, ")"c))
                Next
            End If

            For Each Address In All
                Dim At As Uri = Nothing
                If Not Uri.TryCreate(Address, UriKind.Absolute, At) OrElse
                   (At.Scheme <> Uri.UriSchemeHttp AndAlso At.Scheme <> Uri.UriSchemeHttps) OrElse
                   NotADestination.IsMatch(Address) Then Continue For

                Dim Host = At.Host.ToLowerInvariant()
                If CarrierHosts.Any(Function(C) Host = C OrElse Host.EndsWith("." & C, StringComparison.Ordinal)) Then Continue For

                ' Every qualifying link counts, duplicates included, while Pages keeps only the
                ' distinct host, path and query combinations.
                Doors += 1
                ' The path loses its trailing slash and the query is normalised, so "/item/" and
                ' "/item" reach the same page.
                Pages.Add(Host & At.AbsolutePath.TrimEnd("/"c) & Destination(At.Query))
            Next

            Return Doors >= 2 AndAlso Pages.Count = 1
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Treats a mail as a mailing when it has either a List-Unsubscribe or a List-Id header.
    ''' </summary>
    Private Shared Function SendsMailing(Message As MimeMessage) As Boolean
        Try
            Return Message.Headers.Contains(HeaderId.ListUnsubscribe) OrElse
                   Message.Headers.Contains(HeaderId.ListId)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Decides whether a mail is a picture with nothing to read. After boilerplate words are
    ''' removed, it counts the letters of the words that contain no digits.
    ''' </summary>
    Private Shared Function OnlyPictures(Message As MimeMessage, Html As String, Words As String) As Boolean
        Try
            Dim OnPicture = Not String.IsNullOrWhiteSpace(Html) AndAlso Pictures.IsMatch(Html)
            ' An attached image is looked for only when the HTML has no img tag, and it then
            ' brings the tighter limit of 3 letters.
            Dim Attached = Not OnPicture AndAlso CarriesPicture(Message)
            If Not OnPicture AndAlso Not Attached Then Return False

            ' Uses the visible HTML text with hidden parts and tags removed and entities decoded.
            ' Only when there is no HTML does it fall back to the combined words.
            Dim Body = If(String.IsNullOrWhiteSpace(Html), Words, WebUtility.HtmlDecode(Tags.Replace(Unseen.Replace(Html, " "), " ")))
            Dim Tale = Plumbing.Replace(Body, " ")
            Dim Letters = 0
            ' The split includes the no-break space, since decoding "&nbsp;" produces that
            ' character rather than a normal space.
            For Each W As String In Tale.Split({" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf, ChrW(160)},
                                                  StringSplitOptions.RemoveEmptyEntries)
                ' Words holding "_" or "~" are skipped, as are words holding digits, so codes and
                ' identifiers add no letters.
                If W.IndexOfAny({"_"c, "~"c}) >= 0 Then Continue For
                If Not W.Any(Function(C) Char.IsDigit(C)) Then Letters += W.Count(Function(C) Char.IsLetter(C))
            Next

            ' For example, an img tag with only "View this email in your browser" leaves 0
            ' letters, and "Hello Sam" leaves 8; both are within the limit of 15, so both mails
            ' count as pictures only.
            Return Letters <= If(Attached, LeftOverBesideAttached, LeftOver)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when some image part is at least BigPicture bytes once decoded. Any failure ends the
    ''' search with False.
    ''' </summary>
    Private Shared Function CarriesPicture(Message As MimeMessage) As Boolean
        Try
            For Each Entity As MimeEntity In Message.BodyParts
                Dim Part = TryCast(Entity, MimePart)
                If Part IsNot Nothing AndAlso Part.Content IsNot Nothing AndAlso
                   Part.ContentType.IsMimeType("image", "*") Then
                    ' The stream length is that of the stored content. For base64 it is scaled by
                    ' 3/4 to estimate the decoded size, so 20,000 encoded bytes count as 15,000,
                    ' which is over the limit.
                    Dim Size As Long = Part.Content.Stream.Length
                    If Part.Content.Encoding = ContentEncoding.Base64 Then Size = Size * 3 \ 4

                    If Size >= BigPicture Then Return True
                End If
            Next
        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Returns an empty verdict when the file is missing or cannot be loaded. Otherwise the
    ''' optional watchers and feeds are consulted only when they are supplied.
    ''' </summary>
    Public Shared Function Scan(FullPath As String, CountBitcoin As Boolean, Feeds As ScamFeeds, Optional Brands As BrandWatch = Nothing, Optional Scripts As ScriptWatch = Nothing, Optional Marks As SpamMarks = Nothing, Optional Languages As LanguageWatch = Nothing) As ContentVerdict
        Dim Verdict As New ContentVerdict()

        Try
            If String.IsNullOrWhiteSpace(FullPath) OrElse Not System.IO.File.Exists(FullPath) Then Return Verdict

            Dim Message As MimeMessage

            ' Opening with ReadWrite sharing lets the file be read while another process still
            ' holds it open for writing.
            Using Stream As New IO.FileStream(FullPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                Message = MimeMessage.Load(Stream)
            End Using

            Dim Words = Said(Message)
            Dim Html = If(Message.HtmlBody, "")

            Verdict.Links = Found(Words, Html)
            ' The extortion rule below accepts either an address from BitcoinAddress.Found, or a
            ' mention of Bitcoin together with at least one result from BitcoinAddress.Looking.
            Dim Addresses = BitcoinAddress.Found(Words)
            Dim Wallets = BitcoinAddress.Looking(Words).Count
            Verdict.Addresses = Addresses.Count

            Dim Extorting = 0
            For Each E In Extortion
                If SafeMatch(E, Words) Then Extorting += 1
            Next

            Dim Talk_Bitcoin = SafeMatch(Money, Words)

            ' Three or more of the nine extortion patterns must hit. The early return sets Scam
            ' without adding points and skips every later check.
            If Extorting >= 3 Then
                If Addresses.Count >= 1 OrElse (Talk_Bitcoin AndAlso Wallets >= 1) Then
                    Verdict.Scam = True
                    Verdict.Reason = "it is the extortion message: it claims to have recorded you and asks for Bitcoin"
                    Return Verdict
                End If
            End If

            ' The first link that the feeds list ends the scan as a scam, again with no points
            ' added.
            If Feeds IsNot Nothing Then
                For Each L In Verdict.Links
                    If Feeds.Listed(L) Then
                        Verdict.Scam = True
                        Verdict.Reason = "a link in it goes to a page on the daily list of phishing pages"
                        Return Verdict
                    End If
                Next
            End If

            ' The fundraising reason is set outright here, and Habits below may replace it while
            ' their points still add up.
            Dim AppealPoints = Appeal(Message, Words, Verdict.Links)
            If AppealPoints > 0 Then
                Verdict.Points += AppealPoints
                Verdict.Reason = "it is a fundraising appeal"
            End If

            Dim Why = ""
            Dim Look = Habits(Message, Words, Why)
            If Look > 0 Then
                Verdict.Points += Look
                Verdict.Reason = Why
            End If

            ' A body phrase from the supplied marks, searched in the words and the links together,
            ' adds 5 and appends the reason the marks give.
            If Marks IsNot Nothing AndAlso Marks.HasBodyPhrases Then
                Dim Hit = Marks.InText(Words & " " & String.Join(" ", Verdict.Links))
                If Hit IsNot Nothing Then
                    Verdict.Points += 5
                    Verdict.Reason &= If(Verdict.Reason = "", "", "; ") & Hit.Because
                End If
            End If

            ' Each check below has its own Try block, so a regex timeout loses only that one check
            ' and not the points already gathered.
            Try
                If Unfilled.IsMatch(Message.Subject & " " & Words) OrElse Bracketed.IsMatch(Words) Then
                    Verdict.Points += 5
                    Verdict.Reason &= If(Verdict.Reason = "", "", "; ") & "it has a blank mail-merge left in it (""None"" or a {placeholder} where a name should be)"
                End If
            Catch
            End Try

            Try
                Dim First = Message.From.Mailboxes.FirstOrDefault()
                ' Health promises are judged from the subject and the first sender's display name,
                ' not from the body.
                Dim Hook = Message.Subject & " " & If(First IsNot Nothing, First.Name, "")
                If Miracle.IsMatch(Hook) Then
                    Dim Promise As Double = 3
                    If Teaser.IsMatch(Hook) OrElse Shouted.IsMatch(Hook) Then Promise += 2
                    Verdict.Points += Promise
                    Verdict.Reason &= If(Verdict.Reason = "", "", "; ") & "its subject promises a cure the way a health scam does"
                End If
            Catch
            End Try

            Try
                Dim Sold = If(Message.Subject, "")
                If Goods.IsMatch(Sold) Then
                    Verdict.Points += If(SaleTags.IsMatch(Sold), 5, 3)
                    Verdict.Reason &= If(Verdict.Reason = "", "", "; ") & "its subject is an advertisement for what spam sells"
                End If
            Catch
            End Try

            Try
                ' Counts distinct matched phrases after lowering their case. One phrase, however
                ' often it is repeated, scores 3, and two different phrases score 5.
                Dim Pitches = Cold.Matches(Message.Subject & " " & If(Words.Length > 3000, Words.Substring(0, 3000), Words)).
                    Cast(Of Match)().Select(Function(M) M.Value.ToLowerInvariant()).Distinct().Count()
                If Pitches >= 1 Then
                    Verdict.Points += If(Pitches >= 2, 5, 3)
                    Verdict.Reason &= If(Verdict.Reason = "", "", "; ") & "it is a stranger's cold pitch for your business"
                End If
            Catch
            End Try

            Try
                ' The null-conditional operator yields an empty name when the mail has no sender
                ' mailbox.
                Dim Wrapped = Message.Subject & " " & Message.From.Mailboxes.FirstOrDefault()?.Name & " " &
                              If(Words.Length > 1500, Words.Substring(0, 1500), Words)
                Dim ShortLink = False
                For Each L In Verdict.Links
                    Dim At As Uri = Nothing
                    If Uri.TryCreate(L, UriKind.Absolute, At) AndAlso Shorteners.Contains(At.Host) Then
                        ShortLink = True
                        Exit For
                    End If
                Next
                If ShortLink Then
                    Verdict.Points += 2
                    Verdict.Reason &= If(Verdict.Reason = "", "", "; ") & "a link in it is a shortened address, which hides where it goes"
                End If
                If Waiting.IsMatch(Wrapped) Then
                    Verdict.Points += 3
                    Verdict.Reason &= If(Verdict.Reason = "", "", "; ") & "it says something is waiting for you, as a lure does"
                End If
            Catch
            End Try

            Try
                ' Mail with list headers is exempt from the invisible-character check, so the
                ' header test comes before the match count.
                If Not Message.Headers.Contains(HeaderId.ListUnsubscribe) AndAlso Not Message.Headers.Contains(HeaderId.ListId) AndAlso
                   Invisible.Matches(Message.Subject & " " & Words).Count >= 2 Then
                    Verdict.Points += 3
                    Verdict.Reason &= If(Verdict.Reason = "", "", "; ") & "it has invisible characters hidden inside its words"
                End If
                If Piled.IsMatch(Html & " " & Words) Then
                    Verdict.Points += 3
                    Verdict.Reason &= If(Verdict.Reason = "", "", "; ") & "a link in it is written with extra slashes to get past a filter"
                End If
            Catch
            End Try

            Try
                Dim Direct = Message.From.Mailboxes.FirstOrDefault()
                ' The sender's own registrable domain. A link to a crowdfunding site counts only
                ' when the sender is not on one of those sites.
                Dim Own = If(Direct Is Nothing, "", DomainFold.Registrable(DomainFold.HostOf(Direct.Address)))

                Dim PartsDressed = False
                For Each L In Verdict.Links
                    Dim At As Uri = Nothing
                    If Uri.TryCreate(L, UriKind.Absolute, At) AndAlso Crowd.Contains(DomainFold.Registrable(At.IdnHost)) Then
                        PartsDressed = True
                        Exit For
                    End If
                Next
                If PartsDressed AndAlso Not Crowd.Contains(Own) Then
                    Verdict.Points += 5
                    Verdict.Reason &= If(Verdict.Reason = "", "", "; ") & "it is a stranger's crowdfunding pitch"
                End If

                If Direct IsNot Nothing AndAlso AllCodedOnItsOwn(Verdict.Links, Direct.Address) Then
                    Verdict.Points += 2
                    Verdict.Reason &= If(Verdict.Reason = "", "", "; ") & "every link in it is a tracking code on its own site"
                End If
            Catch
            End Try

            Try
                If Phishing.IsMatch(If(Message.Subject, "")) Then
                    Verdict.Points += 3
                    Verdict.Reason &= If(Verdict.Reason = "", "", "; ") & "its subject asks you to verify an identity or secure an account"
                End If
            Catch
            End Try

            ' The text part is passed separately from the combined words, since the stub test
            ' needs the plain part alone.
            If PlainIsAStub(Message.TextBody, Html) Then
                Verdict.Points += 3
                Verdict.Reason &= If(Verdict.Reason = "", "", "; ") & "its plain-text part only says an HTML viewer is required, and the message is in the HTML"
            End If

            ' The text part is used only when the HTML is empty. Mail for which
            ' MailKind.Transactional returns True for its subject is exempt from this check.
            If SendsMailing(Message) AndAlso Not MailKind.Transactional(Message.Subject) AndAlso SellsOneThing(Html, Message.TextBody) Then
                Verdict.Points += 5
                Verdict.Reason &= If(Verdict.Reason = "", "", "; ") & "it is a mailing whose every link goes to the same one page: an advertisement for one thing, not a newsletter"
            End If

            If OnlyPictures(Message, Html, Words) Then
                Verdict.Points += 5
                Verdict.Reason &= If(Verdict.Reason = "", "", "; ") & "it is a picture and nothing to read: all the text it has is a code, or a link to view it online"
            End If

            ' A brand finding replaces the reason instead of appending to it, while its points
            ' still add to the total.
            If Brands IsNot Nothing Then
                Dim Turning = Brands.Judge(Message, Words, Html, Verdict.Links)
                If Turning.Points > 0 Then
                    Verdict.Points += Turning.Points
                    Verdict.Reason = Turning.Reason
                End If
            End If

            If Scripts IsNot Nothing Then
                Dim Scammer = Message.From.Mailboxes.FirstOrDefault()
                Dim Screening = Scripts.Judge(Message.Subject, If(Scammer Is Nothing, "", Scammer.Name), Words)
                If Screening.Item1 > 0 Then
                    Verdict.Points += Screening.Item1
                    Verdict.Reason &= If(Verdict.Reason = "", "", "; ") & Screening.Item2
                End If
            End If

            If Languages IsNot Nothing Then
                Dim LanguageReport = Languages.Judge(Message.Subject, Words)
                If LanguageReport.Item1 > 0 Then
                    Verdict.Points += LanguageReport.Item1
                    Verdict.Reason &= If(Verdict.Reason = "", "", "; ") & LanguageReport.Item2
                End If
            End If

            ' The Bitcoin address adds 2 points only when the caller asks for it through
            ' CountBitcoin.
            If CountBitcoin AndAlso Addresses.Count >= 1 Then
                Verdict.Points += 2
                Verdict.Reason &= If(Verdict.Reason = "", "", "; ") & "it has a Bitcoin address in it"
            End If
        Catch
        End Try
        ' If an unexpected failure occurs partway through, the verdict is returned as it stood at
        ' that point.
        Return Verdict
    End Function
    ''' <summary>
    ''' Returns the same combined text that Scan reads, followed by its links, all joined with
    ''' spaces, or "" when the file is missing or cannot be read.
    ''' </summary>
    Public Shared Function TextOf(FullPath As String) As String
        Try
            If String.IsNullOrWhiteSpace(FullPath) OrElse Not System.IO.File.Exists(FullPath) Then Return ""

            Dim Message As MimeMessage

            Using Stream As New IO.FileStream(FullPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                Message = MimeMessage.Load(Stream)
            End Using

            Dim Words = Said(Message)
            Return Words & " " & String.Join(" ", Found(Words, If(Message.HtmlBody, "")))
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Joins the text part with the tag-stripped and decoded HTML. A mail that has both gets its
    ''' text twice, and the result is capped at Many characters.
    ''' </summary>
    Private Shared Function Said(Message As MimeMessage) As String
        Dim Words As String = ""

        Try
            Words = If(Message.TextBody, "")
            Dim Html As String = If(Message.HtmlBody, "")
            ' Tags are replaced with a space rather than removed, so words in adjacent elements do
            ' not run together.
            If Html <> "" Then Words &= " " & WebUtility.HtmlDecode(Tags.Replace(Html, " "))
        Catch
        End Try

        If Words.Length > Many Then Words = Words.Substring(0, Many)
        Return Words
    End Function

    ''' <summary>
    ''' Collects anchor targets first and then addresses written in the text, dropping duplicates
    ''' and stopping at MostLinks. Whatever was gathered before a failure is kept.
    ''' </summary>
    Private Shared Function Found(Words As String, Html As String) As List(Of String)
        Dim Links As New List(Of String)

        Try
            If Not String.IsNullOrEmpty(Html) Then
                For Each M As Match In Anchors.Matches(Html)
                    If Not Added(Links, M.Groups(1).Value) Then Return Links
                Next
            End If

            If Not String.IsNullOrEmpty(Words) Then
                ' The words include the visible HTML text, so an address shown as link text
                ' matches here too, and Added drops it when it equals an anchor already taken.
                For Each M As Match In Plain.Matches(Words)
                    If Not Added(Links, M.Value) Then Return Links
                Next
            End If
        Catch
        End Try

        Return Links
    End Function

    Private Shared Function Added(Links As List(Of String), Url As String) As Boolean

        ' Decodes entities such as "&amp;" in anchor values and trims trailing sentence
        ' punctuation.
        Dim Address = WebUtility.HtmlDecode(Url).TrimEnd("."c, ","c, ";"c, ":"c)
        ' Duplicates are detected by exact, case-sensitive string equality.
        If Address <> "" AndAlso Not Links.Contains(Address) Then Links.Add(Address)

        ' Reports False as soon as the list reaches the cap: adding the 150th link leaves Count at
        ' 150, and Found stops there.
        Return Links.Count < MostLinks
    End Function

    ''' <summary>
    ''' Turns any failure into no match, whether a match timeout or the null-text argument error
    ''' that Regex.IsMatch throws.
    ''' </summary>
    Private Shared Function SafeMatch(Pattern As Regex, Text As String) As Boolean
        Try
            Return Pattern.IsMatch(Text)
        Catch
            Return False
        End Try
    End Function
End Class
