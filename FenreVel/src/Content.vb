Imports System.Globalization
Imports System.Net
Imports System.Text.RegularExpressions

Imports MimeKit
Imports MimeKit.Text
Imports MimeKit.Utils

''' <summary>
''' Holds only shared members; the private constructor keeps it from being made.
''' </summary>
Public NotInheritable Class MailCompose
    ''' <summary>
    ''' The longest a whole message may be, attachments and inline works
    ''' together.
    ''' </summary>
    Public Const MostBytes As Long = 20 * 1024 * 1024

    ' One picture the size of MostBytes inside a page is still a page, but a
    ' graphic that big is far more likely the trap in a letter than something a
    ' person really pasted in, so inlining leaves anything over this alone.
    Private Const BiggestInline As Long = 8 * 1024 * 1024

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds the finished message from a draft. The sender, who it is for
    ''' (at least one address), the attachments, then the text and the
    ''' page version as one body. Throws ComposeException with the thing to fix
    ''' instead of sending something silly. <paramref name="Unfinished"/>
    ''' lets that pass for now: an address not mail yet, no address at all.
    '''  </summary>
    Public Shared Function Build(Made As ComposeDraft, Domain As String, Optional Unfinished As Boolean = False) As MimeMessage
        If Made Is Nothing OrElse Made.From Is Nothing _
            Then Throw New ComposeException("There is no mailbox to send this from.")
        Dim Ready As New MimeMessage()
        Ready.From.Add(Made.From)
        ' Counts what To, Cc and Bcc took together, so a draft with only a Bcc address also passes
        ' the check below.
        Dim Typed = 0
        For Each BoxAndName In New (InternetAddressList, String, String)() {
                (Ready.To, Made.To, "To"),
                (Ready.Cc, Made.Cc, "Cc"),
                (Ready.Bcc, Made.Bcc, "Bcc")
        }
            ' With Unfinished, a box that fails keeps any of its addresses read before the bad
            ' one, but none of them is counted in Typed.
            Try
                Typed += Addressed(BoxAndName.Item1, BoxAndName.Item2, BoxAndName.Item3)
            Catch _Miss As ComposeException
                ' Unfinished lets a draft keep addresses that are not mail yet
                If Not Unfinished Then Throw
            End Try
        Next
        If Typed = 0 AndAlso Not Unfinished Then Throw New ComposeException("Put at least one address in To.")
        ' A line break in a subject can turn the rest into a header of its own
        Ready.Subject = Regex.Replace(If(Made.Subject, ""), "[\r\n]+", " ").Trim()
        Ready.Date = DateTimeOffset.Now
        ' The message number names the given domain, or localhost when there
        ' is none.
        Ready.MessageId = MimeUtils.GenerateMessageId(If(String.IsNullOrWhiteSpace(Domain), "localhost", Domain))
        If Not String.IsNullOrWhiteSpace(Made.InReplyTo) _
            Then Ready.InReplyTo = Made.InReplyTo.Trim("<"c, ">"c, " "c)
        ' Split on spaces only, matching how Reply joins them; "<a@x> <b@y>" gives a@x and b@y.
        For Each Step_ In If(Made.References, "").Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Ready.References.Add(Step_.Trim("<"c, ">"c))
        Next
        Dim Pack As New BodyBuilder() With {.TextBody = If(Made.Body, "")}
        ' The size limit counts the bytes, a picture on the page worth the same
        ' as a file put in the mail
        Dim Total As Long = 0
        If Not String.IsNullOrWhiteSpace(Made.Html) _
            Then Pack.HtmlBody = Linked(Pack, Made.Html, Domain, Total)
        For Each Givenfile In If(Made.Attachments, New List(Of String)())
            Dim File_ As New System.IO.FileInfo(Givenfile)
            ' Thrown even when Unfinished, since there is nothing to read.
            If Not File_.Exists Then Throw New ComposeException("The file " &
                         System.IO.Path.GetFileName(Givenfile) & " is not there to attach.")
            ' Checked on the length before the file is read, so an oversized file is never loaded.
            ' The bytes are counted before any transfer encoding. Exactly MostBytes (20,971,520)
            ' still passes.
            Total += File_.Length
            If Total > MostBytes Then Throw New ComposeException(
                    "The attachments and pictures come to more than " &
                    (MostBytes \ (1024 * 1024)).ToString() & " MB, which is more than one message may carry.")
            ' Only the file name goes into the message, never the folder it came from.
            Pack.Attachments.Add(System.IO.Path.GetFileName(Givenfile), System.IO.File.ReadAllBytes(Givenfile))
        Next
        Ready.Body = Pack.ToMessageBody()
        Return Ready
    End Function

    ''' <summary>
    ''' Moves the pictures written into the page as data into the message,
    ''' each as a linked part with its own number, and the page then names
    ''' that part by cid. The same picture twice becomes one part. A picture
    ''' that cannot be read stays as it was.
    ''' </summary>
    Private Shared Function Linked(Pack As BodyBuilder, Html As String,
                Domain As String, ByRef Total As Long) As String
        Dim SeenRef As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Dim Count = 0
        ' Works on a copy; Total is written back only when the whole page was replaced without a
        ' timeout.
        Dim Running As Long = Total
        Try
            ' Only quoted src values of img tags holding base64 image data are taken; an unquoted
            ' src is left as it is.
            Dim Output = Regex.Replace(Html,
                    "(?<head><img\b[^>]*?\bsrc\s*=\s*)(?<q>[""'])(?<url>data:(?<kind>image/[A-Za-z0-9.+-]+);base64,(?<data>[A-Za-z0-9+/=\s]+))\k<q>",
                    Function(Found As Match)
                        Dim Link = Found.Groups("url").Value
                        Dim Number As String = Nothing
                        ' Keyed on the whole data text, ordinal, so the same bytes written with
                        ' other spacing become a second part.
                        If Not SeenRef.TryGetValue(Link, Number) Then
                            Dim Bytes As Byte()
                            Try
                                Bytes = Convert.FromBase64String(Regex.Replace(Found.Groups("data").Value, "\s+", ""))
                            Catch _Bad As FormatException
                                ' Data that is not base64 keeps its place in the page and adds
                                ' nothing to the size.
                                Return Found.Value
                            End Try
                            Running += Bytes.Length
                            ' This exception passes out through Regex.Replace, and only a timeout
                            ' is caught below, so Build fails with it.
                            If Running > MostBytes Then Throw New ComposeException(
                                    "The attachments and pictures come to more than " &
                                    (MostBytes \ (1024 * 1024)).ToString() & " MB, which is more than one message may carry.")
                            ' Counts only new pictures, naming them picture1, picture2 and so on.
                            Count += 1
                            Dim Kind = Found.Groups("kind").Value.ToLowerInvariant()
                            Dim Picture = Pack.LinkedResources.Add("picture" & Count.ToString() & ExtensionOf(Kind),
                                Bytes, ContentType.Parse(Kind))
                            Picture.ContentId = MimeUtils.GenerateMessageId(
                                If(String.IsNullOrWhiteSpace(Domain), "localhost", Domain))
                            Number = Picture.ContentId
                            SeenRef(Link) = Number
                        End If
                        ' Keeps the same quote mark, so src="data:image/png;base64,..." becomes
                        ' src="cid:...".
                        Return Found.Groups("head").Value & Found.Groups("q").Value & "cid:" & Number & Found.Groups("q").Value
                    End Function, RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant,
                    TimeSpan.FromSeconds(15))
            Total = Running
            Return Output
        Catch _MadeTime As RegexMatchTimeoutException
            ' On a timeout the page and Total come back unchanged.
            Return Html
        End Try
    End Function

    Private Shared Function ExtensionOf(Kind As String) As String
        ' Kind is lowercased before this call, so only lowercase names are needed here.
        Select Case Kind
            Case "image/jpeg", "image/jpg" : Return ".jpg"
            Case "image/png" : Return ".png"
            Case "image/gif" : Return ".gif"
            Case "image/webp" : Return ".webp"
            Case "image/svg+xml" : Return ".svg"
            Case Else : Return ".img"
        End Select
    End Function

    ''' <summary>
    ''' Puts the pictures of a letter in place of its links in another
    ''' letter's HTML. When a letter is answered or sent on, the page that
    ''' comes over has them only as place names, to point at a copy kept or
    ''' sent with it; written into the page they sit in, the page goes off
    ''' with the picture itself, same as a new letter.
    ''' </summary>
    Public Shared Function Inlined(Original As MimeMessage, Html As String) As String
        ' A page with no "cid:" anywhere has nothing to replace.
        If Original Is Nothing OrElse String.IsNullOrEmpty(Html) _
            OrElse Html.IndexOf("cid:", StringComparison.OrdinalIgnoreCase) < 0 Then Return Html
        Try
            ' Ids compare ignoring case; a later part with the same id replaces an earlier one.
            Dim Pictures As New Dictionary(Of String, MimePart)(StringComparer.OrdinalIgnoreCase)
            For Each Piece In Original.BodyParts.OfType(Of MimePart)()
                ' Brackets are stripped so the key matches the bare form used after cid: in a
                ' page.
                Dim Number_ = If(Piece.ContentId, "").Trim().Trim("<"c, ">"c)
                If Not Number_ = "" Then Pictures(Number_) = Piece
            Next
            If Pictures.Count = 0 Then Return Html
            ' An unknown part name is simply left as it is, one broken
            ' picture does not spoil the whole page.
            Return Regex.Replace(Html, "cid:([^""'\s>\)]+)", Function(Found As Match)
                                                                 Dim Name_ = Found.Groups(1).Value.Trim().Trim("<"c, ">"c)
                                                                 Dim Piece As MimePart = Nothing
                                                                 If Not Pictures.TryGetValue(Name_, Piece) _
                                                                    Then Return Found.Value
                                                                 Using Memory As New System.IO.MemoryStream()
                                                                     ' Gives the decoded bytes, not the transfer-encoded
                                                                     ' text.
                                                                     Piece.Content.DecodeTo(Memory)
                                                                     ' An empty part, or one over BiggestInline (8 MiB),
                                                                     ' stays a cid link.
                                                                     If Memory.Length = 0 OrElse Memory.Length > BiggestInline _
                                                                         Then Return Found.Value
                                                                     Return "data:" & Piece.ContentType.MimeType &
                                                                         ";base64," & Convert.ToBase64String(Memory.ToArray())
                                                                 End Using
                                                             End Function, RegexOptions.IgnoreCase, TimeSpan.FromSeconds(10))
        Catch
            ' Any failure, a timeout included, gives back the page untouched.
            Return Html
        End Try
    End Function

    ''' <summary>
    ''' Reads one line holding one address or several, semicolons standing in
    ''' for commas, and adds each to the list. Returns how many it took.
    ''' </summary>
    Private Shared Function Addressed(Into As InternetAddressList, Typed As String, Box As String) As Integer
        ' An empty box is allowed here; Build decides whether some address is required.
        If String.IsNullOrWhiteSpace(Typed) Then Return 0
        Dim Parsed As InternetAddressList = Nothing
        ' For example "a@x; b@y" is read as "a@x, b@y". The whole line fails when nothing at all
        ' parses.
        If Not InternetAddressList.TryParse(Typed.Replace(";", ","), Parsed) OrElse Parsed.Count = 0 _
            Then Throw New ComposeException("""" & Typed.Trim() & """ in " & Box & " is not an email address.")
        Dim Taken = 0
        For Each Giventhis In Parsed.Mailboxes
            ' TryParse on its own lets "name.example" or "x@" through and then
            ' the send throws instead, so out here something really near an
            ' address is asked of: an at sign with text on both sides, no blank
            ' anywhere in it.
            Dim At = Giventhis.Address.LastIndexOf("@"c)
            ' LastIndexOf is used, so "x@" (at sign last) and "@x" (At = 0) fail, while "a@b@c"
            ' passes.
            If At > 0 AndAlso At <> Giventhis.Address.Length - 1 AndAlso
                            Not Giventhis.Address.Any(Function(C As Char) Char.IsWhiteSpace(C)) Then
                ' Added as each one passes, so on a later failure the earlier ones are already in
                ' Into.
                Into.Add(Giventhis)
                Taken += 1
            Else
                Throw New ComposeException("""" & Giventhis.Address & """ in " & Box & " is not an email address.")
            End If
        Next
        ' Reached when the line parsed into entries of which none is a mailbox.
        If Taken = 0 Then Throw New ComposeException("""" & Typed.Trim() & """ in " & Box & " is not an email address.")
        Return Taken
    End Function

    ''' <summary>
    ''' A new letter opened to answer the one before. To goes to the reply
    ''' address, or else to whoever sent the letter; All adds the rest who
    ''' were on the letter, never the same address twice, never one's own put
    ''' back in. The subject gains Re: once only, the sent date sits in the
    ''' lead text. The original's message number goes into In-Reply-To and
    ''' References, so the reply joins the thread. A quoted text and the page
    ''' version carrying the old letter stand ready.
    ''' </summary>
    Public Shared Function Reply(Original As MimeMessage, Me_ As MailboxAddress, All As Boolean) As ComposeDraft
        ' Me_ may be Nothing; Build will then refuse the draft until a sender is set.
        Dim Made As New ComposeDraft() With {.From = Me_}
        Dim MainPeople = If(Original.ReplyTo.Mailboxes.Any(), Original.ReplyTo.Mailboxes, Original.From.Mailboxes)
        Dim Mine = If(Me_ Is Nothing, "", Me_.Address)
        ' One set across To and Cc, so an address on both lands only in To.
        Dim Addings As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim ToList As New List(Of String)()
        Dim CcList As New List(Of String)()
        ' The reply address or sender is kept even when it is one's own.
        For Each Person In MainPeople
            If Addings.Add(Person.Address) _
                Then ToList.Add(Person.ToString())
        Next
        If All Then
            For Each Person In Original.To.Mailboxes
                ' With no Me_, Mine is "" and matches nobody, so everyone is kept.
                If Not Person.Address.Equals(Mine, StringComparison.OrdinalIgnoreCase) _
                    AndAlso Addings.Add(Person.Address) Then ToList.Add(Person.ToString())
            Next
            For Each Person In Original.Cc.Mailboxes
                If Not Person.Address.Equals(Mine, StringComparison.OrdinalIgnoreCase) _
                    AndAlso Addings.Add(Person.Address) Then CcList.Add(Person.ToString())
            Next
        End If
        Made.To = String.Join(", ", ToList)
        Made.Cc = String.Join(", ", CcList)
        Dim Word = If(Original.Subject, "").Trim()
        ' "re: hi" and a bare "Re:" are kept as they are; "Re:hi", with no blank, gains a second
        ' Re:.
        Made.Subject = If(Regex.IsMatch(Word, "^re:\s", RegexOptions.IgnoreCase) OrElse
                              Word.Equals("re:", StringComparison.OrdinalIgnoreCase), Word, "Re: " & Word)
        Made.InReplyTo = If(Original.MessageId, "")
        Dim Numbers As New List(Of String)()
        For Each Step_ In Original.References
            Numbers.Add(Step_)
        Next
        ' The old chain comes first and the answered letter's id last, so the list runs oldest to
        ' newest.
        If Not Made.InReplyTo = "" Then Numbers.Add(Made.InReplyTo)
        Made.References = String.Join(" ", Numbers)
        ' Local time in the current culture's long date format, as the reader sees it.
        Dim SentAt = Original.Date.ToLocalTime().ToString("f", CultureInfo.CurrentCulture)
        Dim Whose = If(Original.From.Mailboxes.FirstOrDefault()?.ToString(), "somebody")
        Made.Body = vbCrLf & vbCrLf & "On " & SentAt & ", " & Whose & " wrote:" & vbCrLf & Quoted(TextOf(Original))
        If Not Original.HtmlBody Is Nothing _
            Then Made.Html = "<p><br></p><p>On " & WebUtility.HtmlEncode(SentAt) & ", " &
                WebUtility.HtmlEncode(Whose) & " wrote:</p><blockquote>" & Cleaned(Original.HtmlBody) & "</blockquote>"
        Return Made
    End Function

    ''' <summary>
    ''' Takes away what is around the body of a letter's page, with scripts,
    ''' styles, frames, forms and pictures, event and style attributes and
    ''' script links, so the page can be quoted safely. Should the cleaning
    ''' fail, the page comes back as plain encoded text.
    ''' </summary>
    Public Shared Function Cleaned(Html As String) As String
        Try
            Dim Page = If(Html, "")
            Dim Rule = RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant
            Dim Limit = TimeSpan.FromMilliseconds(1000)
            ' Greedy, so it spans from the first <body to the last </body>. A page without body
            ' tags is filtered whole.
            Dim Inside = Regex.Match(Page, "<body[^>]*>(.*)</body>", Rule, Limit)
            If Inside.Success Then Page = Inside.Groups(1).Value
            Dim Filter As New HtmlToHtml() With {.FilterHtml = True, .HtmlTagCallback = AddressOf Kept}
            Return Filter.Convert(Page).Trim()
        Catch
            ' The whole input comes back encoded, so its tags show as text rather than act.
            Return WebUtility.HtmlEncode(Html)
        End Try
    End Function

    Private Shared ReadOnly Dropped As New HashSet(Of String)({"script", "style", "iframe", "frame", "frameset",
        "object", "embed", "applet", "form", "link", "meta", "base", "head", "title", "img", "input", "button", "svg"},
        StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Only looked at for tags already in Dropped; tags in Dropped but not here lose the tag but
    ''' keep what is inside.
    ''' </summary>
    Private Shared ReadOnly Emptied As New HashSet(Of String)({"script", "style", "iframe", "frameset", "object",
        "applet", "form", "head", "title"}, StringComparer.OrdinalIgnoreCase)

    Private Shared ReadOnly Linking As New HashSet(Of String)({"href", "src", "action", "background", "formaction",
        "poster", "xlink:href"}, StringComparer.OrdinalIgnoreCase)

    Private Shared Sub Kept(Tag As HtmlTagContext, Writer As HtmlWriter)
        If Dropped.Contains(Tag.TagName) Then
            Tag.DeleteTag = True
            Tag.DeleteEndTag = True
            ' Content is suppressed from the opening tag only; an end tag or a self-closed one has
            ' none.
            If Not Tag.IsEndTag AndAlso Not Tag.IsEmptyElementTag AndAlso Emptied.Contains(Tag.TagName) _
                Then Tag.SuppressInnerContent = True
            Return
        End If
        ' End tags carry no attributes, so they are written as they are.
        If Tag.IsEndTag Then
            Tag.WriteTag(Writer, True)
            Return
        End If
        ' Writes only the tag name so the attributes can be chosen one by one below.
        Tag.WriteTag(Writer, False)
        For Each Pair As HtmlAttribute In Tag.Attributes
            ' Every on... handler and every style attribute is left out whole.
            If Pair.Name.StartsWith("on", StringComparison.OrdinalIgnoreCase) OrElse
                Pair.Name.Equals("style", StringComparison.OrdinalIgnoreCase) Then Continue For
            If Linking.Contains(Pair.Name) AndAlso ScriptLink(Pair.Value) Then
                ' The attribute stays but empty; href="javascript:x" becomes href="".
                Writer.WriteAttribute(Pair.Name, "")
            Else
                Writer.WriteAttribute(Pair)
            End If
        Next
    End Sub

    Private Shared Function ScriptLink(Value As String) As Boolean
        ' Blanks and control characters go first, so " java\tscript:" is still caught.
        Dim Squeezed = New String(If(Value, "").Where(Function(C As Char) Not Char.IsWhiteSpace(C) AndAlso
                                                          Not Char.IsControl(C)).ToArray())
        Return Squeezed.StartsWith("javascript:", StringComparison.OrdinalIgnoreCase) OrElse
            Squeezed.StartsWith("vbscript:", StringComparison.OrdinalIgnoreCase) OrElse
            Squeezed.StartsWith("data:", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Opens a new letter ready to carry on a letter. The subject gains Fwd:
    ''' once only, the text brings the first letter with the sender, date and
    ''' headings written into it, its page version cleaned as for a reply.
    ''' </summary>
    Public Shared Function Forward(Original As MimeMessage, Me_ As MailboxAddress) As ComposeDraft
        Dim Made As New ComposeDraft() With {.From = Me_}
        Dim Word = If(Original.Subject, "").Trim()
        ' "Fw: x" and "Fwd: x" are kept; anything else gains "Fwd: ".
        Made.Subject = If(Regex.IsMatch(Word, "^fwd?:\s", RegexOptions.IgnoreCase), Word, "Fwd: " & Word)
        Dim Lead As New System.Text.StringBuilder()
        Lead.Append(vbCrLf & vbCrLf & "---------- Forwarded message ----------" & vbCrLf)
        Lead.Append("From: " & Original.From.ToString() & vbCrLf)
        Lead.Append("Date: " & Original.Date.ToLocalTime().ToString("f", CultureInfo.CurrentCulture) & vbCrLf)
        Lead.Append("Subject: " & Word & vbCrLf)
        Lead.Append("To: " & Original.To.ToString() & vbCrLf & vbCrLf)
        Lead.Append(TextOf(Original))
        Made.Body = Lead.ToString()
        If Not Original.HtmlBody Is Nothing _
            Then Made.Html = "<p><br></p><p>---------- Forwarded message ----------<br>From: " &
                WebUtility.HtmlEncode(Original.From.ToString()) & "<br>Date: " &
                WebUtility.HtmlEncode(Original.Date.ToLocalTime().ToString("f", CultureInfo.CurrentCulture)) &
                "<br>Subject: " & WebUtility.HtmlEncode(Word) & "<br>To: " &
                WebUtility.HtmlEncode(Original.To.ToString()) & "</p>" & Cleaned(Original.HtmlBody)
        Return Made
    End Function

    ''' <summary>
    ''' The letter set down as words. A letter written only as a page gives
    ''' its page with the tags stripped; without this a reply to it would
    ''' carry no text at all.
    ''' </summary>
    Private Shared Function TextOf(Original As MimeMessage) As String
        Dim Worded = ""
        Try
            Worded = If(Original.TextBody, "")
            ' The page is used only when the plain text is missing or blank.
            If Worded.Trim() = "" AndAlso Not Original.HtmlBody Is Nothing Then
                ' Script and style blocks go with their content, and tags become blanks. Decoding
                ' comes after, so an encoded "&lt;b&gt;" stays as text. Line breaks survive; only
                ' runs of blanks and tabs shrink.
                Worded = Regex.Replace(WebUtility.HtmlDecode(Regex.Replace(Original.HtmlBody, "<(script|style)[^>]*>.*?</\1>|<[^>]+>",
                               " ", RegexOptions.IgnoreCase Or RegexOptions.Singleline, TimeSpan.FromMilliseconds(500))),
                    "[ \t]+", " ").Trim()
            End If
        Catch
        End Try
        ' On a failure this is whatever was read before it, at worst the blank text body.
        Return Worded
    End Function

    ''' <summary>
    ''' Each line marked as a reply usually is, marks already there growing
    ''' by one more.
    ''' </summary>
    Private Shared Function Quoted(Text As String) As String
        ' All line ends become LF, and trailing ones are dropped so no empty marked lines follow.
        ' "a\r\nb" gives "> a\r\n> b\r\n", and "> x" becomes "> > x".
        Dim Parts = Text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).TrimEnd(ChrW(10)).Split(ChrW(10))
        Return String.Join(vbCrLf, Parts.Select(Function(L As String) "> " & L)) & vbCrLf
    End Function
End Class

''' <summary>
''' The parts of a letter gathered up as they are typed, the plain text and
''' the page version both kept so either can carry the letter.
''' </summary>
Public Class ComposeDraft
    Public Property From As MailboxAddress
    Public Property [To] As String = ""
    Public Property Cc As String = ""
    Public Property Bcc As String = ""
    Public Property Subject As String = ""
    Public Property Body As String = ""
    Public Property Html As String = ""
    ''' <summary>
    ''' Paths of files on disk; Build reads them when the message is made.
    ''' </summary>
    Public Property Attachments As New List(Of String)()
    Public Property InReplyTo As String = ""
    Public Property References As String = ""
End Class

''' <summary>
''' A problem with a letter being written, its Why fit to be shown
''' straight on the screen.
''' </summary>
Public Class ComposeException
    Inherits Exception

    Public Sub New(Why As String)
        MyBase.New(Why)
    End Sub
End Class

''' <summary>
''' What a run through the content of a letter found about how likely it is
''' a scam: the verdict, the reason, the points, the links and the count of
''' addresses.
''' </summary>
Public Class ContentVerdict
    Public Property Scam As Boolean = False
    Public Property Reason As String = ""
    Public Property Points As Double = 0
    Public Property Links As New List(Of String)()
    Public Property Addresses As Integer = 0
End Class
