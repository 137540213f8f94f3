' Reads the authentication verdicts a message carries and turns them into a compact "digest;
' method=result; ..." string, then answers yes/no questions about such a string. The header
' overload of Digest first walks the Received chain to find where the accepted hops end. Within
' those hops it takes one Authentication-Results, fills gaps from Received-SPF and the spam stamp
' header, and appends align entries. Forged, Aligned, Unvouched and the string Digest all parse
' through Results, which uses Segments and then Started, so a digest built here can be fed
' straight back to them. HostWeight reads a weight header on its own.
Imports MimeKit
Imports Text = System.Text

Public NotInheritable Class MailAuth

    ''' <summary>
    ''' Cap in characters (32768) on how much of a verdict Results parses; anything past it is
    ''' ignored.
    ''' </summary>
    Private Const Longest As Integer = 32 * 1024

    ''' <summary>
    ''' Private so no instance can be made; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    'True if DMARC failed, or, without a DMARC result, SPF failed without a DKIM pass or DKIM failed with neither passing
    Public Shared Function Forged(ByVal Verdict As String) As Boolean
        If String.IsNullOrWhiteSpace(Verdict) Then Return False
        Dim r = Results(Verdict)
        If r.Any(Function(S) S.Key = "dmarc" AndAlso S.Value = "fail") Then Return True
        If r.Any(Function(S) S.Key = "dmarc" AndAlso S.Value = "pass") Then Return False
        Dim spf = r.Any(Function(S) S.Key = "spf" AndAlso S.Value = "pass")
        Dim dkim = r.Any(Function(S) S.Key = "dkim" AndAlso S.Value = "pass")
        Dim spfFail = r.Any(Function(S) S.Key = "spf" AndAlso S.Value = "fail")
        Dim dkimFail = r.Any(Function(S) S.Key = "dkim" AndAlso S.Value = "fail")
        ' Example: "x; spf=fail; dkim=pass" is not forged because DKIM passed, while "x; spf=fail;
        ' dkim=none" is.
        If spfFail AndAlso Not dkim Then Return True
        ' A DKIM failure counts only when no signature passed and SPF did not pass either.
        If dkimFail AndAlso Not dkim AndAlso Not spf Then Return True
        Return False
    End Function

    'The method=result pairs of an Authentication-Results verdict in a short digest form
    Public Shared Function Digest(ByVal Verdict As String) As String
        If String.IsNullOrWhiteSpace(Verdict) Then Return ""
        Dim Kept = Results(Verdict)
        ' An input with no readable method=result piece gives "" rather than a bare "digest; "
        ' prefix.
        If Kept.Count = 0 Then Return ""
        Return "digest; " & String.Join("; ", Kept.Select(Function(S) S.Key & "=" & S.Value))
    End Function

    'True when DMARC passed or the verdict carries an alignment entry.
    Public Shared Function Aligned(ByVal Verdict As String) As Boolean
        If String.IsNullOrWhiteSpace(Verdict) Then Return False
        ' The align key is produced only by the header overload of Digest, so this depends on
        ' being given that overload's output.
        Return Results(Verdict).Any(Function(S) (S.Key = "dmarc" AndAlso S.Value = "pass") OrElse S.Key = "align")
    End Function

    'Derived from Authentication-Results, then Received-SPF, falling back to X-SmarterMail-Spam
    Public Shared Function Digest(ByVal Headers As HeaderList, ByVal TrustedHost As String) As String
        Try
            If Headers Is Nothing Then Return ""
            Dim Kept As New List(Of KeyValuePair(Of String, String))

            'Find the first Received hop that lies outside the trusted hosts.
            Dim Took = ""
            Dim Trusted As New HashSet(Of String)
            Dim I = Headers.Count
            Dim C = 0
            Dim Stamped = False
            Dim Stamp = ""
            If TrustedHost <> "" Then Trusted.Add(DomainFold.Registrable(TrustedHost))
            For Each H In Headers
                ' Only a stamp seen before any cut counts, and only the first one.
                If Not Stamped AndAlso I = Headers.Count AndAlso H.Field.Equals("X-SmarterMail-Spam", StringComparison.OrdinalIgnoreCase) Then
                    Stamped = True
                    Stamp = H.Value
                End If
                If I = Headers.Count AndAlso H.Field.Equals("Received", StringComparison.OrdinalIgnoreCase) Then
                    ' Captures the dotted host after "by", e.g. "from a by mx.a.org with ESMTP"
                    ' gives mx.a.org; a value with no dotted name is skipped.
                    Dim M = Text.RegularExpressions.Regex.Match(H.Value, "\bby\s+([A-Za-z0-9][A-Za-z0-9\-]*(?:\.[A-Za-z0-9\-]+)+)", Text.RegularExpressions.RegexOptions.IgnoreCase)
                    If M.Success Then
                        Dim Folded = DomainFold.Registrable(M.Groups(1).Value)
                        ' The topmost Received hop with a readable host becomes Took, and its
                        ' folded domain seeds the Trusted set.
                        If Took = "" Then
                            Took = M.Groups(1).Value
                            Trusted.Add(Folded)
                        End If
                        ' The first later hop whose folded domain is outside the set and that
                        ' Speaks rejects sets the cut at its own index; the I = Headers.Count test
                        ' then stops further cuts and stamp reads.
                        If Not Trusted.Contains(Folded) AndAlso Not Speaks(M.Groups(1).Value, TrustedHost, Took) Then I = C
                    End If
                End If
                C += 1
            Next
            ' With a stamp present the limit becomes zero, so the Authentication-Results and
            ' Received-SPF scans read nothing and SPF/DKIM can come only from the stamp.
            If Stamped Then I = 0

            'The first Authentication-Results within the trusted hops written by a trusted host
            C = 0
            For Each H In Headers
                If C >= I Then Exit For
                If H.Field.Equals("Authentication-Results", StringComparison.OrdinalIgnoreCase) Then
                    ' The reporting host is the first whitespace-separated token of the first
                    ' segment, e.g. "mx.a.org" in "mx.a.org; spf=pass".
                    Dim reported = If(Segments(H.Value).FirstOrDefault, "").Trim.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault
                    If reported IsNot Nothing AndAlso Speaks(reported, TrustedHost, Took) Then
                        ' Only the first matching header is used; later ones within the hops are
                        ' ignored.
                        Kept.AddRange(Results(H.Value))
                        Exit For
                    End If
                End If
                C += 1
            Next

            'The top Received-SPF within the trusted hops carries SPF when Authentication-Results gave none
            If Not Kept.Any(Function(S) S.Key = "spf") Then
                C = 0
                For Each H In Headers
                    If C >= I Then Exit For
                    If H.Field.Equals("Received-SPF", StringComparison.OrdinalIgnoreCase) Then
                        ' The result is the leading word, e.g. "Pass (sender permitted)" gives
                        ' pass; a value not starting with a letter ends the scan with nothing
                        ' added.
                        Dim Sent = Text.RegularExpressions.Regex.Match(H.Value.Trim, "^[A-Za-z]+")
                        If Not Sent.Success Then
                            Exit For
                        End If
                        Kept.Add(New KeyValuePair(Of String, String)("spf", Sent.Value.ToLowerInvariant))
                        Exit For
                    End If
                    C += 1
                Next
            End If

            'The top X-SmarterMail-Spam header within the trusted hops fills in SPF and DKIM when nothing else gave them.
            If Stamp <> "" Then
                If Not Kept.Any(Function(S) S.Key = "spf") Then
                    ' Takes the letters after SPF_, e.g. SPF_Softfail gives softfail.
                    Dim Spf = Text.RegularExpressions.Regex.Match(Stamp, "\bSPF_([A-Za-z]+)")
                    If Spf.Success Then Kept.Add(New KeyValuePair(Of String, String)("spf", Spf.Groups(1).Value.ToLowerInvariant))
                End If
                If Not Kept.Any(Function(S) S.Key = "dkim") Then
                    ' Only Pass or None are read for DKIM; other DKIM tags in the stamp add
                    ' nothing.
                    Dim Dkim = Text.RegularExpressions.Regex.Match(Stamp, "\bDKIM_(Pass|None)\b")
                    If Dkim.Success Then Kept.Add(New KeyValuePair(Of String, String)("dkim", Dkim.Groups(1).Value.ToLowerInvariant))
                End If
            End If

            'Alignment with the From domain: SPF on the envelope sender, DKIM on the signers.
            Dim FromDomain = RegistrableOf(MailAddresses.OnHeader(Headers, MimeKit.HeaderId.From))
            ' The indexer gives Nothing when there is no Return-Path, so "" is passed on instead.
            Dim ReturnDomain = RegistrableOf(MailAddresses.Only(If(Headers("Return-Path"), "")))
            If FromDomain <> "" Then
                ' SPF aligns when the envelope sender's folded domain equals the From domain's.
                If Kept.Any(Function(S) S.Key = "spf" AndAlso S.Value = "pass") AndAlso ReturnDomain = FromDomain Then Kept.Add(New KeyValuePair(Of String, String)("align", "spf"))
                If Kept.Any(Function(S) S.Key = "dkim" AndAlso S.Value = "pass") Then
                    Dim Sign As New List(Of String)
                    For Each H In Headers
                        ' Every signature contributes, including ones whose d= tag is missing,
                        ' which yield "".
                        If H.Field.Equals("DKIM-Signature", StringComparison.OrdinalIgnoreCase) Then Sign.Add(SignedBy(H.Value))
                    Next
                    ' DKIM aligns only if every signature names the From domain, so one foreign or
                    ' empty signer blocks it.
                    If Sign.Count > 0 AndAlso Sign.All(Function(D) D = FromDomain) Then Kept.Add(New KeyValuePair(Of String, String)("align", "dkim"))
                End If
            End If
            If Kept.Count = 0 Then Return ""
            Return "digest; " & String.Join("; ", Kept.Select(Function(S) S.Key & "=" & S.Value))
        Catch
            Return ""
        End Try
    End Function

    'True when neither SPF nor DKIM vouched for the mail at all.
    Public Shared Function Unvouched(ByVal Verdict As String) As Boolean
        If String.IsNullOrWhiteSpace(Verdict) Then Return False
        Dim r = Results(Verdict)
        Return r.Any(Function(S) S.Key = "spf" AndAlso S.Value = "none") AndAlso r.Any(Function(S) S.Key = "dkim" AndAlso S.Value = "none")
    End Function

    'The total spam weight the receiving SmarterMail server stamped, or Nothing.
    Public Shared Function HostWeight(ByVal Headers As HeaderList) As Integer?
        Try
            If Headers Is Nothing Then Return Nothing
            Dim V = ""
            ' Only the first weight header is read; if it does not parse, later ones are not
            ' tried.
            For Each H In Headers
                If H.Field.Equals("X-SmarterMail-TotalSpamWeight", StringComparison.OrdinalIgnoreCase) Then
                    V = H.Value
                    Exit For
                End If
            Next
            Dim Out As Integer
            ' Accepts an optionally signed integer with surrounding spaces trimmed, e.g. " -12"
            ' gives -12; "12.5" or a missing header gives Nothing.
            If Integer.TryParse(V.Trim, Globalization.NumberStyles.Integer,
                Globalization.CultureInfo.InvariantCulture, Out) Then Return Out
            Return Nothing
        Catch
            Return Nothing
        End Try
    End Function

    'True for the trusted host, the first receiving hop, or Google speaking for a Gmail host.
    Private Shared Function Speaks(ByVal Name As String, ByVal TrustedHost As String, ByVal Took As String) As Boolean
        ' An empty name never speaks, even when TrustedHost or Took is also empty.
        If Name = "" Then Return False
        If TrustedHost <> "" AndAlso Name.Equals(TrustedHost, StringComparison.OrdinalIgnoreCase) Then Return True
        If Took <> "" AndAlso Name.Equals(Took, StringComparison.OrdinalIgnoreCase) Then Return True
        Dim Sent = DomainFold.Registrable(TrustedHost)
        ' Applies only when TrustedHost folds to gmail.com or googlemail.com and the name folds to
        ' google.com.
        Return (Sent = "gmail.com" OrElse Sent = "googlemail.com") AndAlso DomainFold.Registrable(Name) = "google.com"
    End Function

    'The registrable d= domain a DKIM-Signature names.
    Private Shared Function SignedBy(ByVal Signature As String) As String
        ' Splits on every semicolon, so the first tag of the form d=value wins.
        For Each Segment In Signature.Split(";"c)
            Dim M = Text.RegularExpressions.Regex.Match(Segment, "^\s*d\s*=\s*(\S+)\s*$", Text.RegularExpressions.RegexOptions.IgnoreCase)
            If M.Success Then Return DomainFold.Registrable(M.Groups(1).Value.ToLowerInvariant)
        Next
        Return ""
    End Function

    'The registrable domain a lone mailbox address names, lowercase or "" when there is none.
    Private Shared Function RegistrableOf(ByVal One As MailboxAddress) As String
        Try
            ' Mailbox parsing or folding failures give "", which the caller treats as no From
            ' domain and so adds no alignment.
            If One Is Nothing OrElse String.IsNullOrWhiteSpace(One.Address) Then Return ""
            Return DomainFold.Registrable(DomainFold.HostOf(One.Address)).ToLowerInvariant
        Catch
            Return ""
        End Try
    End Function

    'Parse an Authentication-Results verdict into method-result entries.
    Friend Shared Function Results(ByVal Verdict As String) As List(Of KeyValuePair(Of String, String))
        Dim Out As New List(Of KeyValuePair(Of String, String))
        Dim Window As String
        Try
            ' A Nothing verdict throws here, and the catch returns an empty list.
            Window = If(Verdict.Length > Longest, Verdict.Substring(0, Longest), Verdict)
            ' The first segment is the reporting host id, or "digest" for this class's own output,
            ' so it is skipped.
            For Each Item In Segments(Window).Skip(1)
                Dim Got = Started(Item)
                If Got.HasValue Then Out.Add(Got.Value)
            Next
        Catch ex As Exception
        End Try
        Return Out
    End Function

    'Break an Authentication-Results string on its top-level semicolons, ignoring any
    'inside (comments) or "quoted" strings; comments themselves are dropped.
    Private Shared Function Segments(ByVal Text As String) As List(Of String)
        Dim Out As New List(Of String)
        Dim Current As New System.Text.StringBuilder
        ' Deep counts nested parentheses; text inside them is never appended, so comments vanish
        ' from the segments.
        Dim Deep = 0
        Dim Quoted = False
        Dim I = 0
        While I < Text.Length
            Dim C = Text(I)
            ' A backslash inside quotes or a comment escapes the next character; inside quotes
            ' both are kept, inside a comment both are dropped.
            If C = "\"c AndAlso (Quoted OrElse Deep > 0) AndAlso I + 1 < Text.Length Then
                If Deep = 0 Then Current.Append(C).Append(Text(I + 1))
                I += 2
                Continue While
            End If
            If Quoted Then
                Current.Append(C)
                If C = """"c Then Quoted = False
            ElseIf Deep > 0 Then
                If C = "("c Then Deep += 1
                If C = ")"c Then Deep -= 1
            ElseIf C = "("c Then
                Deep = 1
            ElseIf C = """"c Then
                Quoted = True
                Current.Append(C)
            ElseIf C = ";"c Then
                Out.Add(Current.ToString)
                Current.Clear()
            Else
                Current.Append(C)
            End If
            I += 1
        End While
        ' The last segment is always added, so an empty input gives one empty segment.
        Out.Add(Current.ToString)
        Return Out
    End Function

    'One method-result entry given by a segment, beginning with the method=result statement.
    Private Shared Function Started(ByVal Piece As String) As KeyValuePair(Of String, String)?
        Dim S = Piece.Trim
        Dim At = S.IndexOf("="c)
        ' No "=" or one at the start means no entry, e.g. "none" alone.
        If At <= 0 Then Return Nothing
        Dim Method = S.Substring(0, At).Trim
        Dim Slash = Method.IndexOf("/"c)
        ' A version suffix is removed, e.g. "dkim/1" becomes dkim.
        If Slash > 0 Then Method = Method.Substring(0, Slash)
        ' Methods may hold only letters, digits and hyphens; anything else drops the piece.
        If Method = "" OrElse Not Method.All(Function(C) Char.IsLetterOrDigit(C) OrElse C = "-"c) Then Return Nothing
        Dim Rest = S.Substring(At + 1).TrimStart
        Dim Letters = 0
        ' The result is the leading run of letters after "=", e.g. "pass header.d=a.org" gives
        ' pass.
        While Letters < Rest.Length AndAlso Char.IsLetter(Rest(Letters))
            Letters += 1
        End While
        ' A result that does not start with a letter, e.g. "spf=123", gives no entry.
        If Letters = 0 Then Return Nothing
        Return New KeyValuePair(Of String, String)(Method.ToLowerInvariant, Rest.Substring(0, Letters).ToLowerInvariant)
    End Function

End Class
