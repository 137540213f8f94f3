Option Strict On
Option Explicit On
Option Infer On
''' <summary>
''' The named HTML entities by code point, and text written out with them.
''' </summary>
Public NotInheritable Class HtmlEntities
  ''' <summary>Name:code, beside each other, is easier to keep straight in a table than a
  ''' dictionary literal would be.</summary>
  Private Const Table As String = "nbsp:160 iexcl:161 cent:162 pound:163 curren:164 yen:165 brvbar:166 sect:167 uml:168 copy:169 ordf:170 laquo:171 not:172 shy:173 reg:174 macr:175 deg:176 plusmn:177 sup2:178 sup3:179 acute:180 micro:181 para:182 middot:183 cedil:184 sup1:185 ordm:186 raquo:187 frac14:188 frac12:189 frac34:190 iquest:191 Agrave:192 Aacute:193 Acirc:194 Atilde:195 Auml:196 Aring:197 AElig:198 Ccedil:199 Egrave:200 Eacute:201 Ecirc:202 Euml:203 Igrave:204 Iacute:205 Icirc:206 Iuml:207 ETH:208 Ntilde:209 Ograve:210 Oacute:211 Ocirc:212 Otilde:213 Ouml:214 times:215 Oslash:216 Ugrave:217 Uacute:218 Ucirc:219 Uuml:220 Yacute:221 THORN:222 szlig:223 agrave:224 aacute:225 acirc:226 atilde:227 auml:228 aring:229 aelig:230 ccedil:231 egrave:232 eacute:233 ecirc:234 euml:235 igrave:236 iacute:237 icirc:238 iuml:239 eth:240 ntilde:241 ograve:242 oacute:243 ocirc:244 otilde:245 ouml:246 divide:247 oslash:248 ugrave:249 uacute:250 ucirc:251 uuml:252 yacute:253 thorn:254 yuml:255 fnof:402 Alpha:913 Beta:914 Gamma:915 Delta:916 Epsilon:917 Zeta:918 Eta:919 Theta:920 Iota:921 Kappa:922 Lambda:923 Mu:924 Nu:925 Xi:926 Omicron:927 Pi:928 Rho:929 Sigma:931 Tau:932 Upsilon:933 Phi:934 Chi:935 Psi:936 Omega:937 alpha:945 beta:946 gamma:947 delta:948 epsilon:949 zeta:950 eta:951 theta:952 iota:953 kappa:954 lambda:955 mu:956 nu:957 xi:958 omicron:959 pi:960 rho:961 sigmaf:962 sigma:963 tau:964 upsilon:965 phi:966 chi:967 psi:968 omega:969 thetasym:977 upsih:978 piv:982 bull:8226 hellip:8230 prime:8242 Prime:8243 oline:8254 frasl:8260 weierp:8472 image:8465 real:8476 trade:8482 alefsym:8501 larr:8592 uarr:8593 rarr:8594 darr:8595 harr:8596 crarr:8629 lArr:8656 uArr:8657 rArr:8658 dArr:8659 hArr:8660 forall:8704 part:8706 exist:8707 empty:8709 nabla:8711 isin:8712 notin:8713 ni:8715 prod:8719 sum:8721 minus:8722 lowast:8727 radic:8730 prop:8733 infin:8734 ang:8736 and:8743 or:8744 cap:8745 cup:8746 int:8747 there4:8756 sim:8764 cong:8773 asymp:8776 ne:8800 equiv:8801 le:8804 ge:8805 sub:8834 sup:8835 nsub:8836 sube:8838 supe:8839 oplus:8853 otimes:8855 perp:8869 sdot:8901 lceil:8968 rceil:8969 lfloor:8970 rfloor:8971 loz:9674 spades:9824 clubs:9827 hearts:9829 diams:9830 OElig:338 oelig:339 Scaron:352 scaron:353 Yuml:376 circ:710 tilde:732 ensp:8194 emsp:8195 thinsp:8201 zwnj:8204 zwj:8205 lrm:8206 rlm:8207 ndash:8211 mdash:8212 lsquo:8216 rsquo:8217 sbquo:8218 ldquo:8220 rdquo:8221 bdquo:8222 dagger:8224 Dagger:8225 permil:8240 lsaquo:8249 rsaquo:8250 euro:8364 "
  Private Shared ReadOnly NameOfCode As Dictionary(Of Integer, String) = Load()
  Private Sub New()
  End Sub
  Private Shared Function Load() As Dictionary(Of Integer, String)
    Dim Got As New Dictionary(Of Integer, String)
    ' The trailing space leaves an empty entry, dropped here. Every entry needs a colon, or
    ' Substring throws and the type cannot load.
    For Each Entry As String In Table.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
      Dim Colon As Integer = Entry.IndexOf(":"c)
      ' Keyed by code, e.g. "euro:8364" stores 8364 to "euro"; a repeated code keeps the last
      ' name.
      Got(Integer.Parse(Entry.Substring(Colon + 1))) = Entry.Substring(0, Colon)
    Next
    Return Got
  End Function
  ''' <summary>How many names there are.</summary>
  Public Shared ReadOnly Property NamedCount As Integer
    Get
      Return NameOfCode.Count
    End Get
  End Property
  ''' <summary>Every one, code to name.</summary>
  Public Shared ReadOnly Property All As IReadOnlyDictionary(Of Integer, String)
    Get
      ' This is the dictionary itself, not a copy.
      Return NameOfCode
    End Get
  End Property
  ''' <summary>The name of that code point, or Nothing if it has none of its own.</summary>
  Public Shared Function NameFor(CodePoint As Integer) As String
    Dim Got As String = Nothing
    ' &, < and > have no entry here, so Text escapes them itself.
    If Not NameOfCode.TryGetValue(CodePoint, Got) Then Return Nothing
    Return Got
  End Function
  ''' <summary>That text made safe to put into HTML: &amp;, &lt; and &gt; escaped, every
  ''' character above 159 that has a name given its name, and any other code point, such as
  ''' an emoji, written as its number. A surrogate on its own is written as U+FFFD (a half of
  ''' a pair mangles the text around it). ASCII and 128 to 159 stay as they are.</summary>
  Public Shared Function Text(Words As String) As String
    If String.IsNullOrEmpty(Words) Then Return ""
    ' The extra 16 leaves room for a few escapes; the builder grows past it.
    Dim Got As New System.Text.StringBuilder(Words.Length + 16)
    For At As Integer = 0 To Words.Length - 1
      Dim Hold As Char = Words(At)
      Select Case Hold
        ' These come before the ASCII branch because all three are below 128.
        Case "&"c : Got.Append("&amp;") : Continue For
        Case "<"c : Got.Append("&lt;") : Continue For
        Case ">"c : Got.Append("&gt;") : Continue For
      End Select
      ' ASCII passes through unchanged, control characters included.
      If Hold < ChrW(128) Then
        Got.Append(Hold)
      ElseIf Char.IsHighSurrogate(Hold) AndAlso At + 1 < Words.Length AndAlso Char.IsLowSurrogate(Words(At + 1)) Then
        Got.Append("&#").Append(Char.ConvertToUtf32(Hold, Words(At + 1))).Append(";"c)
        At += 1
      ElseIf Char.IsSurrogate(Hold) Then
        ' A high half at the very end, or a low half with no high one before it, lands here.
        Got.Append("&#65533;")
      ElseIf Hold >= ChrW(128) AndAlso Hold <= ChrW(159) Then
        Got.Append(Hold)
      Else
        ' Only characters from 160 up, surrogates aside, get here: é (233) gives "&eacute;", and ₹
        ' (8377) has no name and gives "&#8377;".
        Dim Named As String = NameFor(AscW(Hold))
        Got.Append("&"c).Append(If(Named, "#" & AscW(Hold))).Append(";"c)
      End If
    Next
    Return Got.ToString()
  End Function
End Class
