' Turns numeric spreadsheet cell values into display text by interpreting number-format codes, and
' converts between serial day numbers and dates in the 1900 and 1904 systems. Show picks the code
' text (explicit code, else a built-in by id, else General) and fetches a compiled FormatCode from
' a shared concurrent cache keyed by that text. The FormatCode chooses a section by sign and zero,
' then hands the magnitude to RenderNumber or the signed value to RenderDate. Compilation runs in
' order: SplitSections, then ParseSection classifies each part and tokenises it with ParseNumber
' or ParseDate, and Analyse annotates number sections. Show turns an unrenderable value or any
' exception into the General rendering, with plain ToString as the last resort.
Imports System.Text

''' <summary>
''' Interprets OOXML number-format codes (ECMA-376-1 §18.8.30) and renders a value through one - without any
''' third-party dependency, so every format-driven document type shares one formatter.
''' </summary>
''' <remarks>
''' Sections are split on ';' honouring quotes, escapes and bracket blocks, and each is classified General / date /
''' number. Numbers fill their integer placeholders right to left, the leftmost one taking any excess digits, and
''' round to their fraction placeholders. Codes outside the supported subset (fractions, unknown bracket blocks,
''' more than four sections) render Nothing, which Show turns into General.
''' </remarks>
Public NotInheritable Class NumberFormats

    ''' <summary>Built-in format ids to their codes (ECMA-376-1 §18.8.30; ids 5-8, 41-44 are the classic
    ''' currency/accounting formats).</summary>
    Private Shared ReadOnly BuiltIn As New Dictionary(Of UInteger, String) From {
        {0UI, "General"},
        {1UI, "0"}, {2UI, "0.00"}, {3UI, "#,##0"}, {4UI, "#,##0.00"},
        {9UI, "0%"}, {10UI, "0.00%"}, {11UI, "0.00E+00"}, {12UI, "# ?/?"}, {13UI, "# ??/??"},
        {14UI, "m/d/yyyy"}, {15UI, "d-mmm-yy"}, {16UI, "d-mmm"}, {17UI, "mmm-yy"},
        {18UI, "h:mm AM/PM"}, {19UI, "h:mm:ss AM/PM"}, {20UI, "h:mm"}, {21UI, "h:mm:ss"}, {22UI, "m/d/yyyy h:mm"},
        {37UI, "#,##0_);(#,##0)"}, {38UI, "#,##0_);[Red](#,##0)"},
        {39UI, "#,##0.00_);(#,##0.00)"}, {40UI, "#,##0.00_);[Red](#,##0.00)"},
        {5UI, """$""#,##0_);\(""$""#,##0\)"}, {6UI, """$""#,##0_);[Red]\(""$""#,##0\)"},
        {7UI, """$""#,##0.00_);\(""$""#,##0.00\)"}, {8UI, """$""#,##0.00_);[Red]\(""$""#,##0.00\)"},
        {41UI, "#,##0_);(#,##0);""-""_)"}, {42UI, "_(""$""* #,##0_);_(""$""* \(#,##0\);_(""$""* ""-""_);_(@_)"},
        {43UI, "#,##0.00_);(#,##0.00);""-""??_)"}, {44UI, "_(""$""* #,##0.00_);_(""$""* \(#,##0.00\);_(""$""* ""-""??_);_(@_)"},
        {45UI, "mm:ss"}, {46UI, "[h]:mm:ss"}, {47UI, "mmss.0"}, {48UI, "##0.0E+0"}, {49UI, "@"}}

    ''' <summary>Compiled code cache, keyed by the code text.</summary>
    Private Shared ReadOnly Compiled As New Concurrent.ConcurrentDictionary(Of String, FormatCode)(StringComparer.Ordinal)

    ''' <summary>
    ''' All members are shared, so the private constructor only stops instances from being created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>True when the format id or code is a date/time format.</summary>
    Public Shared Function IsDate(FormatId As UInteger, FormatCode As String) As Boolean
        Try
            Dim Compiled As FormatCode = Compile(CodeFor(FormatId, FormatCode))
            ' Only the first section decides, so "0;d-m" counts as a number format and "d-m;0"
            ' counts as a date format.
            Return Compiled.Sections.Count > 0 AndAlso Compiled.Sections(0).IsDate
        Catch
            ' Any exception while resolving or compiling the code reports the format as not a
            ' date.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Renders Value through the format (data-format string when present, else the built-in format named by the id,
    ''' else General). Falls back to General when the code cannot render the value.
    ''' </summary>
    Public Shared Function Show(Value As Double, FormatId As UInteger, FormatCode As String, Date1904 As Boolean) As String
        ' The current culture supplies every decimal, group, date and time separator and every
        ' month and day name used below, so the same value and code can render differently per
        ' thread culture.
        Dim Culture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture
        Try
            ' NaN and the infinities skip formatting and use the culture's own text for them.
            If Double.IsNaN(Value) OrElse Double.IsInfinity(Value) Then Return Value.ToString(Culture)
            ' Ids 14 and 22 without their own code switch to culture-dependent output only in the
            ' 1904 system or from serial 61 on. 1900-system serials below 61 fall through to the
            ' built-in m/d/yyyy codes, whose renderer can show day 0 and 29 February 1900, which a
            ' DateTime cannot hold.
            If String.IsNullOrWhiteSpace(FormatCode) _
                    AndAlso (FormatId = 14UI OrElse FormatId = 22UI) AndAlso (Date1904 OrElse Value >= 61) Then
                ' built-in date formats 14 and 22 without a code of their own follow the culture's short date (and time)
                Dim DateTime As Date? = ToDateTime(Value, Date1904)
                ' ToDateTime yields Nothing past its upper serial bound, and the value then shows
                ' as General.
                If Not DateTime.HasValue Then Return General(Value, Culture)
                ' Id 14 gives the culture's short date pattern ("d"). Id 22 appends a space and
                ' the 24-hour time without seconds.
                Return If(FormatId = 14UI, DateTime.Value.ToString("d", Culture),
                    DateTime.Value.ToString("d", Culture) & " " & DateTime.Value.ToString("H:mm", Culture))
            End If
            Dim Code As String = CodeFor(FormatId, FormatCode)
            ' "General" is matched case-sensitively here and rendered without compiling. Other
            ' spellings reach ParseSection, which also recognises them case-insensitively.
            If Code = "General" Then Return General(Value, Culture)
            ' Render returns Nothing for an unusable code, a negative value in a date section, or
            ' a date outside the supported range, and If then falls back to General.
            Return If(Compile(Code).Render(Value, Date1904, Culture), General(Value, Culture))
        Catch
            ' A failure inside the first General call is retried once, and plain ToString is used
            ' if General throws again.
            Try
                Return General(Value, Culture)
            Catch
                Return Value.ToString(Culture)
            End Try
        End Try
    End Function

    ''' <summary>Converts an OOXML serial (days, fraction = time of day) to a DateTime, or Nothing for NaN, negative
    ''' serials and serials from 2958466 on.</summary>
    Public Shared Function ToDateTime(Serial As Double, Date1904 As Boolean) As Date?
        Try
            ' Negative, NaN and too-large serials give Nothing. The infinities fail one of the
            ' same two comparisons.
            If Double.IsNaN(Serial) OrElse Serial < 0 OrElse Serial >= 2958466.0 Then Return Nothing
            Dim Day As Double = Math.Floor(Serial)
            ' The fractional day becomes whole milliseconds, e.g. 0.5 gives 43200000 ms (12:00). A
            ' fraction just under 1 can round to 86400000, which AddMilliseconds carries into the
            ' next day.
            Dim Ms As Double = Math.Round((Serial - Day) * 86400000.0)
            ' In the 1900 system serials 60 and 61 both land on 1 March 1900: 60 is special-cased
            ' here, and 61 counts from 30 December 1899 below.
            If Not Date1904 AndAlso Day = 60 Then Return New Date(1900, 3, 1).AddMilliseconds(Ms)
            ' Serials 0 to 59 count from 31 December 1899 (1 gives 1 January 1900, 59 gives 28
            ' February 1900). From 61 the base moves back one day to 30 December 1899 (61 gives 1
            ' March 1900). The 1904 system counts from 1 January 1904 without a gap.
            Dim [Base] As Date = If(Date1904, New Date(1904, 1, 1),
                If(Day < 60, New Date(1899, 12, 31), New Date(1899, 12, 30)))
            Return [Base].AddDays(Day).AddMilliseconds(Ms)
        Catch
            ' Any exception from the date arithmetic yields Nothing instead of propagating.
            Return Nothing
        End Try
    End Function

    ''' <summary>Inverse of ToDateTime - the serial for a date/time in the given system.</summary>
    Public Shared Function ToSerial(Value As Date, Date1904 As Boolean) As Double
        ' In the 1904 system the serial is the days since 1 January 1904, with the time of day as
        ' the fraction.
        If Date1904 Then Return (Value - New Date(1904, 1, 1)).TotalDays
        ' Dates before 1 March 1900 use the 31 December 1899 base, matching ToDateTime for serials
        ' below 60.
        If Value < New Date(1900, 3, 1) Then Return (Value - New Date(1899, 12, 31)).TotalDays
        ' From 1 March 1900 the 30 December 1899 base applies, so 1 March 1900 gives 61, and no
        ' date maps back to serial 60.
        Return (Value - New Date(1899, 12, 30)).TotalDays
    End Function

    ''' <summary>The code to interpret for a data-format pair: the code when present, else the built-in named by
    ''' the id.</summary>
    Private Shared Function CodeFor(FormatId As UInteger, FormatCode As String) As String
        ' A non-blank code wins over the id, even when the id names a built-in.
        If Not String.IsNullOrWhiteSpace(FormatCode) Then Return FormatCode
        Dim Built As String = Nothing
        ' Ids missing from the table, such as 23 to 36 or anything above 49, fall back to General.
        If BuiltIn.TryGetValue(FormatId, Built) Then Return Built
        Return "General"
    End Function

    ''' <summary>Compiled code for the given data-format code text, cached; a parse failure yields a compiled
    ''' unusable code (renders Nothing) rather than throwing.</summary>
    Private Shared Function Compile(Code As String) As FormatCode
        ' Lookup and insertion are separate steps, so two threads compiling the same new text may
        ' both build a FormatCode. The indexer keeps whichever is stored last, and both were built
        ' from the same text.
        Dim Built As FormatCode = Nothing
        If Compiled.TryGetValue(Code, Built) Then Return Built
        ' Any exception from parsing is replaced by the unusable empty code. That result is cached
        ' too, so failing text is parsed only once.
        Try
            Built = New FormatCode(Code)
        Catch
            Built = New FormatCode()
        End Try
        Compiled(Code) = Built
        Return Built
    End Function

    ''' <summary>Excel's "General" display of a value: up to ten significant digits, scientific E notation for very
    ''' large/small magnitudes, locale decimal separator.</summary>
    Friend Shared Function General(Value As Double, Culture As System.Globalization.CultureInfo) As String
        ' Zero, including negative zero, returns "0" here, before Log10 would see it.
        If Value = 0 Then Return "0"
        If Double.IsNaN(Value) OrElse Double.IsInfinity(Value) Then Return Value.ToString(Culture)
        ' The invariant round-trip text is used as is when it has at most 11 characters and no
        ' exponent, e.g. 0.5 gives "0.5" and -1234.5 gives "-1234.5".
        Dim Plain As String = Value.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
        If Plain.Length <= 11 AndAlso Plain.IndexOf("E"c) < 0 Then Return Local(Plain, Culture)
        Dim Magnitude As Double = Math.Abs(Value)
        Dim Sign As String = If(Value < 0, "-", "")
        ' Counts the digits before the point, with 1 for magnitudes below 1, e.g. 12345.6 gives 5.
        Dim IntegerLength As Integer = If(Magnitude >= 1, CInt(Math.Floor(Math.Log10(Magnitude))) + 1, 1)
        If IntegerLength <= 11 Then
            ' Aims at ten significant digits. For 1/3 the integer length is 1, so Decimals is 9
            ' and the result is "0.333333333".
            Dim Decimals As Integer = Math.Max(0, 10 - IntegerLength)
            ' Rounding happens in Decimal, away from zero. 1.234E-12 rounds to 0 at nine decimals
            ' and so takes the scientific branch, as does 99999999999.6, whose rounding reaches
            ' 100000000000.
            Dim RoundedValue As Decimal = Math.Round(New Decimal(Magnitude), Decimals, MidpointRounding.AwayFromZero)
            ' the fixed form is taken only when the rounded value stays within a relative 1E-5 of the source
            If RoundedValue <> 0 AndAlso RoundedValue < 100000000000D AndAlso
                    (Magnitude >= 1 OrElse Math.Abs(Convert.ToDouble(RoundedValue) - Magnitude) / Magnitude <= 0.00001) Then
                Dim FixedText As String = RoundedValue.ToString("F" & Decimals.ToString(System.Globalization.CultureInfo.InvariantCulture),
                    System.Globalization.CultureInfo.InvariantCulture)
                ' Trailing zeros and a bare point are stripped, e.g. "2.5000000000" becomes "2.5".
                If FixedText.IndexOf("."c) >= 0 Then FixedText = FixedText.TrimEnd("0"c).TrimEnd("."c)
                Return Sign & Local(FixedText, Culture)
            End If
        End If
        ' Scientific form: 123456789012 has exponent 11 and mantissa 1.23456789012, which rounds
        ' to five decimals and gives "1.23457E+11".
        Dim Exponent As Integer = CInt(Math.Floor(Math.Log10(Magnitude)))
        Dim Mantissa As Double = Magnitude / Math.Pow(10, Exponent)
        ' A three-digit exponent leaves one fewer mantissa decimal.
        Dim MantissaDecimals As Integer = If(Math.Abs(Exponent) >= 100, 4, 5)
        Dim Mantissa64 As Decimal = Math.Round(New Decimal(Mantissa), MantissaDecimals, MidpointRounding.AwayFromZero)
        ' Rounding can carry the mantissa to 10 (9.999996 becomes 10.00000), so it is scaled back
        ' to 1 and the exponent is raised.
        If Mantissa64 >= 10 Then
            Mantissa64 = Mantissa64 / 10D
            Exponent += 1
        End If
        Dim MantissaText As String = Mantissa64.ToString("F" & MantissaDecimals.ToString(System.Globalization.CultureInfo.InvariantCulture),
            System.Globalization.CultureInfo.InvariantCulture).TrimEnd("0"c).TrimEnd("."c)
        ' The exponent always carries a sign and at least two digits, e.g. "1.234E-12" or
        ' "1.23457E+11".
        Return Sign & Local(MantissaText, Culture) & "E" & If(Exponent < 0, "-", "+") &
            Math.Abs(Exponent).ToString("00", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Only swaps the invariant "." for the culture's decimal separator. No group separators are
    ''' added.
    ''' </summary>
    Private Shared Function Local(Text As String, Culture As System.Globalization.CultureInfo) As String
        Dim Separator As String = Culture.NumberFormat.NumberDecimalSeparator
        If Separator <> "." Then Return Text.Replace(".", Separator)
        Return Text
    End Function

    ''' <summary>One ';'-delimited section: an ordered run of tokens plus what rendering needs to interpret the
    ''' number placeholders as an Excel fixed-decimal pattern.</summary>
    Private NotInheritable Class Section
        ''' <summary>
        ''' Tokens are kept in code order, and PointAt, ExponentAt and LeftmostInteger are indices
        ''' into this list, so any change to the token list must keep them in step.
        ''' </summary>
        Public Tokens As New List(Of Token)
        ''' <summary>Date/time section</summary>
        Public IsDate As Boolean
        ''' <summary>Usage outside the supported subset (fractions, unknown bracket blocks, ...) - the whole code
        ''' becomes unusable.</summary>
        Public Unsupported As Boolean
        ''' <summary>Date pieces</summary>
        Public HasAmPm, NeedsSubSeconds As Boolean
        ''' <summary>Number pieces analysis</summary>
        Public PercentCount As Integer
        ''' <summary>Count of scaling commas, each dividing by 1000</summary>
        Public ScaleCommas As Integer
        ''' <summary>Thousands comma used</summary>
        Public Grouping As Boolean
        ''' <summary>Token index of the exponent and of the decimal point (-1 = not present)</summary>
        Public ExponentAt As Integer = -1, PointAt As Integer = -1
        ''' <summary>Digit placeholders total, before decimal point, after, index of the leftmost integer one, in
        ''' exponent</summary>
        Public DigitCount, IntegerPlaces, FractionPlaces As Integer
        ''' <summary>
        ''' The leftmost integer placeholder absorbs digits beyond the pattern's integer width, e.g.
        ''' 12345 with "00" prints "12345".
        ''' </summary>
        Public LeftmostInteger As Integer = -1
        ''' <summary>
        ''' Digit placeholders after the exponent give the minimum zero-padded width of the
        ''' exponent.
        ''' </summary>
        Public ExponentPlaces As Integer
    End Class

    ''' <summary>A compiled section code.</summary>
    Private NotInheritable Class FormatCode
        ''' <summary>
        ''' Sections are kept in code order: index 0 is for positive values and the default, 1 for
        ''' negatives and 2 for zero, while a trailing text section is left out of that numbering.
        ''' </summary>
        Public ReadOnly Sections As New List(Of Section)
        ''' <summary>
        ''' Set by the parameterless constructor, by any unsupported section, or by more than four
        ''' sections. Render then returns Nothing.
        ''' </summary>
        Private ReadOnly Unusable As Boolean

        ''' <summary>The unusable code: no sections, renders Nothing.</summary>
        Public Sub New()
            Me.Unusable = True
        End Sub

        Public Sub New(Code As String)
            ' An unsupported section is still added, so the remaining sections keep their
            ' positions and only the Unusable flag stops rendering.
            For Each Part As String In SplitSections(Code)
                Dim One As Section = ParseSection(Part)
                If One.Unsupported Then Me.Unusable = True
                Me.Sections.Add(One)
            Next
            ' A code such as "0;0;0;@;0" has five sections and is unusable as a whole.
            If Me.Sections.Count > 4 Then Me.Unusable = True
        End Sub

        ''' <summary>The rendering of a value, or Nothing when the format code is unusable, a negative value meets a
        ''' date section or the date serial is outside the supported range. A selected section without tokens
        ''' renders empty.</summary>
        Public Function Render(Value As Double, Date1904 As Boolean, Culture As System.Globalization.CultureInfo) As String
            If Unusable OrElse Me.Sections.Count = 0 Then Return Nothing
            Dim Use As Section = Me.Sections(0)
            Dim Negative As Boolean = Value < 0
            Dim Magnitude As Double = Math.Abs(Value)
            Dim NegativeShared As Boolean = False
            Dim NumberCount As Integer = Me.Sections.Count
            ' A final text section does not count as a number section, so with "0.00;@" a negative
            ' value uses section 0 with a leading minus.
            If NumberCount >= 2 AndAlso IsTextSection(Me.Sections(NumberCount - 1)) Then NumberCount -= 1
            If Negative Then
                ' With two or more number sections the negative section renders the magnitude, so
                ' its own literals carry any sign, e.g. -1234 with "#,##0_);(#,##0)" gives
                ' "(1,234)". With only one section a "-" is prefixed instead.
                If NumberCount >= 2 Then Use = Me.Sections(1) Else NegativeShared = True
            ElseIf Value = 0 AndAlso NumberCount >= 3 Then
                Use = Me.Sections(2)
            End If
            ' An empty section renders as empty text, e.g. -5 with "0;;0" gives "".
            If Use.Tokens.Count = 0 Then Return ""
            ' Date sections reject negatives. RenderDate receives the signed value, which here is
            ' non-negative.
            If Use.IsDate Then Return If(Negative, Nothing, RenderDate(Use, Value, Date1904, Culture))
            Dim Body As String = RenderNumber(Use, Magnitude, Culture)
            Return If(Body Is Nothing, Nothing, If(NegativeShared, "-", "") & Body)
        End Function

        ''' <summary>True for a non-date section without digit placeholders that holds the @ text placeholder.</summary>
        Private Shared Function IsTextSection(One As Section) As Boolean
            ' A date section or any digit placeholder rules the section out, so "0 @" is not a
            ' text section.
            If One.IsDate OrElse One.DigitCount > 0 Then Return False
            For Each TokenInfo As Token In One.Tokens
                If TokenInfo.Kind = TokenKind.TextMark Then Return True
            Next
            Return False
        End Function

        ''' <summary>Splits a code on ';' outside quotes, keeping [] and \_* escapes with their following char intact
        ''' within the section text.</summary>
        Private Shared Function SplitSections(Code As String) As List(Of String)
            ' Quoted runs, escapes and bracket blocks are copied whole, so a ';' inside them does
            ' not split, e.g. "0\;0" stays one section.
            Dim Sections As New List(Of String)
            Dim Current As New Text.StringBuilder()
            Dim I As Integer = 0
            Do While I < Code.Length
                Select Case Code(I)
                    Case """"c
                        Dim Close As Integer = Code.IndexOf(""""c, I + 1)
                        ' An unterminated quote takes the rest of the code into the current
                        ' section.
                        If Close < 0 Then Close = Code.Length - 1
                        Current.Append(Code, I, Close - I + 1)
                        I = Close + 1
                    ' The escape character is kept with its follower, so "\;", "_;" and "*;" do
                    ' not split. A lone trailing escape is copied alone.
                    Case "\"c, "_"c, "*"c
                        If I + 1 < Code.Length Then
                            Current.Append(Code(I)).Append(Code(I + 1))
                            I += 2
                        Else
                            Current.Append(Code(I))
                            I += 1
                        End If
                    Case "["c
                        Dim Close As Integer = Code.IndexOf("]"c, I + 1)
                        ' A missing ']' takes the rest of the code. The section parsers then find
                        ' no ']' and mark the section unsupported.
                        If Close < 0 Then Close = Code.Length - 1
                        Current.Append(Code, I, Close - I + 1)
                        I = Close + 1
                    Case ";"c
                        Sections.Add(Current.ToString())
                        Current.Clear()
                        I += 1
                    Case Else
                        Current.Append(Code(I))
                        I += 1
                End Select
            Loop
            ' The last section is added even when empty, so n semicolons outside quotes give n+1
            ' sections, e.g. "0;" gives two.
            Sections.Add(Current.ToString())
            Return Sections
        End Function

        ''' <summary>Excel's named colours plus the Color n forms.</summary>
        Private Shared Function IsColor(Name As String) As Boolean
            ' "Red" and "RED" match the named list. Anything beginning with "color" in any case,
            ' such as "Color12", also counts, whatever follows.
            Select Case Name.ToLowerInvariant()
                Case "black", "blue", "cyan", "green", "magenta", "red", "white", "yellow"
                    Return True
                Case Else
                    Return Name.StartsWith("color", StringComparison.OrdinalIgnoreCase)
            End Select
        End Function

        ''' <summary>Whether a section contains date/time tokens outside quotes and escapes, or an elapsed
        ''' [h]/[m]/[s] block.</summary>
        Private Shared Function LooksLikeDate(Text As String) As Boolean
            ' Only decides the classification. Tokens are produced later by ParseDate or
            ' ParseNumber on the same text.
            Dim I As Integer = 0
            Do While I < Text.Length
                Select Case Text(I)
                    Case """"c
                        Dim Close As Integer = Text.IndexOf(""""c, I + 1)
                        I = If(Close < 0, Text.Length, Close + 1)
                    ' Escapes skip their follower, so "\d" or "_m" does not make a section a date.
                    Case "*"c, "\"c, "_"c
                        I += 2
                    Case "["c
                        Dim Close As Integer = Text.IndexOf("]"c, I + 1)
                        ' An unterminated bracket stops the scan as "not a date", and ParseNumber
                        ' then marks the section unsupported.
                        If Close < 0 Then Return False
                        Select Case Text.Substring(I + 1, Close - I - 1).ToLowerInvariant()
                            ' Only elapsed blocks count. Blocks such as "[Red]" or a currency
                            ' block are skipped.
                            Case "h", "hh", "m", "mm", "s", "ss" : Return True
                        End Select
                        I = Close + 1
                    ' Any of these letters outside quotes makes the whole section a date section,
                    ' so an unquoted word like "days" does too. "E", "e" and "G" are not in the
                    ' set, so scientific and General sections stay numeric.
                    Case "d"c, "D"c, "H"c, "M"c, "S"c, "Y"c, "y"c, "h"c, "m"c, "s"c
                        Return True
                    Case Else
                        I += 1
                End Select
            Loop
            Return False
        End Function

        ''' <summary>Parses one section into tokens, classifying number vs date interpretation.</summary>
        Private Shared Function ParseSection(Text As String) As Section
            ' A blank section gets no tokens, and Render gives "" for it.
            Dim NewSection As New Section()
            If Text.Trim.Length = 0 Then Return NewSection
            ' Exactly "General" in any case, ignoring surrounding spaces, becomes a lone
            ' GeneralMark, which RenderNumber renders through General on the magnitude.
            If Text.Trim.Equals("General", StringComparison.OrdinalIgnoreCase) Then
                NewSection.Tokens.Add(New Token With {.Kind = TokenKind.GeneralMark})
                Return NewSection
            End If
            ' Date sections never pass through Analyse, so their number fields keep their defaults
            ' and DigitCount stays 0.
            If LooksLikeDate(Text) Then
                NewSection.IsDate = True
                ParseDate(Text, NewSection)
            Else
                ParseNumber(Text, NewSection)
            End If
            Return NewSection
        End Function

        ''' <summary>
        ''' Text defaults to "" and Count to 0 for tokens that need neither.
        ''' </summary>
        Private Shared Sub Add(Into As Section, Kind As TokenKind, Optional Text As String = "", Optional Count As Integer = 0)
            Into.Tokens.Add(New Token With {.Kind = Kind, .Text = Text, .Count = Count})
        End Sub

        ''' <summary>Handles a bracket block: the currency block [$symbol-locale] renders its symbol as a literal;
        ''' colour blocks and blocks starting with '-' drop out; anything else is unsupported. Returns False for the
        ''' unsupported case.</summary>
        Private Shared Function Bracket(Inside As String, Into As Section) As Boolean
            ' The symbol is the text between "$" and the first "-", or everything after "$" when
            ' there is no dash. "[$abc-x]" adds the literal "abc", while "[$-x]" adds nothing.
            If Inside.StartsWith("$", StringComparison.Ordinal) Then
                Dim Dash As Integer = Inside.IndexOf("-"c)
                Dim Symbol As String = If(Dash < 0, Inside.Substring(1), Inside.Substring(1, Dash - 1))
                If Symbol.Length > 0 Then Add(Into, TokenKind.Literal, Symbol)
                Return True
            End If
            ' Colour blocks and blocks starting with "-" render nothing. Anything else, such as a
            ' condition like "[>100]", returns False and makes the code unusable.
            If Inside.StartsWith("-", StringComparison.Ordinal) OrElse IsColor(Inside) Then Return True
            Return False
        End Function

        Private Shared Sub ParseNumber(Text As String, Into As Section)
            Dim I As Integer = 0
            ' Records whether a digit placeholder has appeared yet. A slash or an "E" only takes
            ' on fraction or exponent meaning after one.
            Dim HasDigit As Boolean = False
            Do While I < Text.Length
                Select Case Text(I)
                    Case """"c
                        Dim Close As Integer = Text.IndexOf(""""c, I + 1)
                        If Close < 0 Then Close = Text.Length
                        Add(Into, TokenKind.Literal, Text.Substring(I + 1, Close - I - 1))
                        I = Close + 1
                    Case "\"c
                        ' A trailing backslash adds nothing.
                        If I + 1 < Text.Length Then Add(Into, TokenKind.Literal, Text(I + 1).ToString)
                        I += 2
                    Case "_"c
                        ' "_x" reserves the width of x: a single space is rendered and x is
                        ' skipped.
                        Add(Into, TokenKind.Literal, " ")
                        I += 2
                    Case "*"c
                        ' "*x" fill repeats are dropped along with their character.
                        I += 2
                    Case "["c
                        Dim Close As Integer = Text.IndexOf("]"c, I + 1)
                        ' A missing ']' marks the section unsupported and stops parsing. Analyse
                        ' is skipped, which has no effect because the code is unusable.
                        If Close < 0 Then
                            Into.Unsupported = True
                            Return
                        End If
                        If Not Bracket(Text.Substring(I + 1, Close - I - 1), Into) Then Into.Unsupported = True
                        I = Close + 1
                    Case "#"c, "0"c, "?"c
                        ' The placeholder character is kept as Text, and rendering uses it to
                        ' choose padding: "0" pads with a zero, "?" with a space, "#" with
                        ' nothing.
                        Add(Into, TokenKind.Digit, Text(I).ToString)
                        HasDigit = True
                        I += 1
                    Case "."c
                        Add(Into, TokenKind.Point) : I += 1
                    Case ","c
                        Add(Into, TokenKind.Comma) : I += 1
                    Case "%"c
                        Add(Into, TokenKind.Percent) : I += 1
                    Case "@"c
                        Add(Into, TokenKind.TextMark) : I += 1
                    Case "/"c
                        ' A slash after a digit placeholder and before "?", "#" or a digit is a
                        ' fraction, which the parser does not support. Built-in 12 "# ?/?" is
                        ' therefore unusable and shows as General. Any other slash is a literal.
                        If HasDigit AndAlso I + 1 < Text.Length AndAlso (Text(I + 1) = "?"c OrElse Text(I + 1) = "#"c OrElse Char.IsDigit(Text(I + 1))) Then
                            Into.Unsupported = True
                            Return
                        End If
                        Add(Into, TokenKind.Literal, "/") : I += 1
                    Case "e"c, "E"c
                        ' "E+" or "E-" after a digit placeholder is the exponent, and its sign is
                        ' kept as Text because it decides whether positive exponents show "+".
                        ' Other E letters are literal.
                        If HasDigit AndAlso I + 1 < Text.Length AndAlso (Text(I + 1) = "+"c OrElse Text(I + 1) = "-"c) Then
                            Add(Into, TokenKind.Exponent, Text(I + 1).ToString)
                            I += 2
                        Else
                            Add(Into, TokenKind.Literal, Text(I).ToString) : I += 1
                        End If
                    Case "g"c, "G"c
                        ' "General" embedded in a longer section, e.g. "Qty "General, becomes a
                        ' GeneralMark token.
                        If String.Compare(Text, I, "General", 0, 7, StringComparison.OrdinalIgnoreCase) = 0 Then
                            Add(Into, TokenKind.GeneralMark) : I += 7
                        Else
                            Add(Into, TokenKind.Literal, Text(I).ToString) : I += 1
                        End If
                    Case Else
                        Add(Into, TokenKind.Literal, Text(I).ToString) : I += 1
                End Select
            Loop
            ' Must run after the whole section is tokenised, because a comma's role depends on
            ' digits on both sides of it.
            Analyse(Into)
        End Sub

        ''' <summary>Derives the structure rendering needs: the exponent point, digit layout around both points, and
        ''' the comma semantics - a comma with digits on both sides groups thousands, one after the last integer digit
        ''' divides by 1000, and a comma before any digit is a literal.</summary>
        Private Shared Sub Analyse(Into As Section)
            Dim Tokens As List(Of Token) = Into.Tokens
            For I As Integer = 0 To Tokens.Count - 1
                Select Case Tokens(I).Kind
                    Case TokenKind.Point
                        ' only the first decimal point before any exponent counts
                        If Into.PointAt < 0 AndAlso Into.ExponentAt < 0 Then Into.PointAt = I
                    Case TokenKind.Exponent
                        ' Only the first exponent counts. Digits after it go to ExponentPlaces and
                        ' never to the integer or fraction counts.
                        If Into.ExponentAt < 0 Then Into.ExponentAt = I
                    Case TokenKind.Percent
                        Into.PercentCount += 1
                    Case TokenKind.Digit
                        Into.DigitCount += 1
                        If Into.ExponentAt >= 0 Then
                            Into.ExponentPlaces += 1
                        ElseIf Into.PointAt >= 0 Then
                            Into.FractionPlaces += 1
                        Else
                            Into.IntegerPlaces += 1
                            ' LeftmostInteger records the first integer placeholder, the one that
                            ' absorbs excess digits.
                            If Into.LeftmostInteger < 0 Then Into.LeftmostInteger = I
                        End If
                End Select
            Next
            ' The first digit placeholder anywhere, used to tell whether a comma has a digit to
            ' its left.
            Dim LeftmostDigit As Integer = -1
            For I As Integer = 0 To Tokens.Count - 1
                If Tokens(I).Kind = TokenKind.Digit AndAlso LeftmostDigit < 0 Then LeftmostDigit = I
            Next
            ' Only commas before the exponent are classified. Later ones keep the Comma kind and
            ' render as nothing.
            Dim IntegerPartEnd As Integer = If(Into.ExponentAt >= 0, Into.ExponentAt, Tokens.Count)
            For I As Integer = 0 To IntegerPartEnd - 1
                If Tokens(I).Kind = TokenKind.Comma Then
                    ' In "#,##0" the comma has digits on both sides and groups thousands. In "0,"
                    ' or "0.0,," it trails the digits and scales, e.g. 1234567 with "0.0,," gives
                    ' 1.2. A comma before any digit, as in ",0", becomes a literal.
                    Dim BetweenDigits As Boolean = LeftmostDigit >= 0 AndAlso LeftmostDigit < I
                    Dim DigitFollows As Boolean = False
                    For J As Integer = I + 1 To IntegerPartEnd - 1
                        If Tokens(J).Kind = TokenKind.Digit Then DigitFollows = True : Exit For
                    Next
                    If BetweenDigits AndAlso DigitFollows Then
                        Into.Grouping = True
                        ' The new Text only labels the role. RenderNumber emits nothing for both
                        ' kinds of comma, and group separators come from its digit loop.
                        Tokens(I) = New Token With {.Kind = TokenKind.Comma, .Text = "group"}
                    ElseIf BetweenDigits Then
                        Into.ScaleCommas += 1
                        Tokens(I) = New Token With {.Kind = TokenKind.Comma, .Text = "scale"}
                    Else
                        Tokens(I) = New Token With {.Kind = TokenKind.Literal, .Text = ","}
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Handles quotes, escapes and brackets as ParseNumber does, then turns each run of one
        ''' date letter into a single token whose Count is the run length.
        ''' </summary>
        Private Shared Sub ParseDate(Text As String, Into As Section)
            Dim I As Integer = 0
            Do While I < Text.Length
                Select Case Text(I)
                    Case """"c
                        Dim Close As Integer = Text.IndexOf(""""c, I + 1)
                        If Close < 0 Then Close = Text.Length
                        Add(Into, TokenKind.Literal, Text.Substring(I + 1, Close - I - 1))
                        I = Close + 1
                    Case "\"c
                        If I + 1 < Text.Length Then Add(Into, TokenKind.Literal, Text(I + 1).ToString)
                        I += 2
                    Case "_"c
                        Add(Into, TokenKind.Literal, " ")
                        I += 2
                    Case "*"c
                        I += 2
                    Case "["c
                        Dim Close As Integer = Text.IndexOf("]"c, I + 1)
                        If Close < 0 Then
                            Into.Unsupported = True
                            Return
                        End If
                        Dim Inside As String = Text.Substring(I + 1, Close - I - 1)
                        Select Case Inside.ToLowerInvariant()
                            Case "h", "hh"
                                ' Elapsed blocks keep their letter count as Count, which decides
                                ' two-digit padding.
                                Add(Into, TokenKind.ElapsedHours, , Inside.Length)
                            Case "m", "mm"
                                Add(Into, TokenKind.ElapsedMinutes, , Inside.Length)
                            Case "s", "ss"
                                Add(Into, TokenKind.ElapsedSeconds, , Inside.Length)
                            Case Else
                                ' Other brackets go through Bracket (currency, colour, leading
                                ' "-"). Anything else makes the code unusable.
                                If Not Bracket(Inside, Into) Then Into.Unsupported = True
                        End Select
                        I = Close + 1
                    Case "d"c, "D"c, "m"c, "M"c, "y"c, "Y"c, "h"c, "H"c, "s"c, "S"c
                        Dim J As Integer = 1
                        ' Runs are matched case-insensitively, so "yyyy" gives Year with Count 4
                        ' and "mM" gives a single run of 2.
                        Do While I + J < Text.Length AndAlso Char.ToLowerInvariant(Text(I + J)) = Char.ToLowerInvariant(Text(I))
                            J += 1
                        Loop
                        Dim Kind As TokenKind
                        Select Case Char.ToLowerInvariant(Text(I))
                            Case "d"c : Kind = TokenKind.Day
                            Case "m"c : Kind = TokenKind.Month
                            Case "y"c : Kind = TokenKind.Year
                            Case "h"c : Kind = TokenKind.Hour
                            ' Only "s" can reach this branch, so it yields Second.
                            Case Else : Kind = TokenKind.Second
                        End Select
                        Add(Into, Kind, , J)
                        I += J
                    Case "A"c, "a"c
                        ' "AM/PM" is tried before "A/P". The original text is kept so rendering
                        ' can follow its case. Any other "a" is a literal.
                        If String.Compare(Text, I, "AM/PM", 0, 5, StringComparison.OrdinalIgnoreCase) = 0 Then
                            Add(Into, TokenKind.AmPm, Text.Substring(I, 5)) : Into.HasAmPm = True : I += 5
                        ElseIf String.Compare(Text, I, "A/P", 0, 3, StringComparison.OrdinalIgnoreCase) = 0 Then
                            Add(Into, TokenKind.AmPm, Text.Substring(I, 3)) : Into.HasAmPm = True : I += 3
                        Else
                            Add(Into, TokenKind.Literal, Text(I).ToString) : I += 1
                        End If
                    Case "."c
                        Dim J As Integer = 0
                        ' Zeros directly after a seconds token make fraction seconds, e.g. "ss.00"
                        ' gives 2 digits. More than three zeros are consumed, but only three are
                        ' shown. Elsewhere the point is a literal.
                        Do While I + 1 + J < Text.Length AndAlso Text(I + 1 + J) = "0"c
                            J += 1
                        Loop
                        Dim Last As Integer = Into.Tokens.Count - 1
                        If J > 0 AndAlso Last >= 0 AndAlso
                                (Into.Tokens(Last).Kind = TokenKind.Second OrElse Into.Tokens(Last).Kind = TokenKind.ElapsedSeconds) Then
                            Add(Into, TokenKind.FractionSeconds, , Math.Min(J, 3))
                            Into.NeedsSubSeconds = True
                            I += 1 + J
                        Else
                            Add(Into, TokenKind.Literal, ".") : I += 1
                        End If
                    Case "/"c
                        Add(Into, TokenKind.Literal, "/") : I += 1
                    Case Else
                        Add(Into, TokenKind.Literal, Text(I).ToString) : I += 1
                End Select
            Loop
            ' Second pass: a month run becomes minutes when the nearest non-literal token before
            ' it is an hour, or else the nearest one after it is a seconds token. "h:mm" and
            ' "mm:ss" give minutes, while "m/d/yyyy" keeps its month.
            For I = 0 To Into.Tokens.Count - 1
                If Into.Tokens(I).Kind <> TokenKind.Month Then Continue For
                Dim Minute As Boolean = False
                For J As Integer = I - 1 To 0 Step -1
                    If Into.Tokens(J).Kind <> TokenKind.Literal Then
                        Minute = Into.Tokens(J).Kind = TokenKind.Hour OrElse Into.Tokens(J).Kind = TokenKind.ElapsedHours
                        Exit For
                    End If
                Next
                If Not Minute Then
                    For J As Integer = I + 1 To Into.Tokens.Count - 1
                        If Into.Tokens(J).Kind <> TokenKind.Literal Then
                            Minute = Into.Tokens(J).Kind = TokenKind.Second OrElse Into.Tokens(J).Kind = TokenKind.ElapsedSeconds
                            Exit For
                        End If
                    Next
                End If
                ' The replacement keeps Text and Count, so the "m"/"mm" width still applies to
                ' minutes.
                If Minute Then Into.Tokens(I) = New Token With {.Kind = TokenKind.Minute, .Text = Into.Tokens(I).Text, .Count = Into.Tokens(I).Count}
            Next
        End Sub

        ''' <summary>Renders a numeric section over the unsigned magnitude.</summary>
        Private Shared Function RenderNumber(Use As Section, Magnitude As Double, Culture As System.Globalization.CultureInfo) As String
            Dim Tokens As List(Of Token) = Use.Tokens
            ' A section such as "zero" has no placeholders and renders its literal text "zero" for
            ' any value routed to it. Commas and exponent tokens render as nothing here.
            If Use.DigitCount = 0 Then
                ' a section without digit placeholders: the literals render as-is
                Dim Literal As New Text.StringBuilder()
                For Each TokenInfo As Token In Tokens
                    Select Case TokenInfo.Kind
                        Case TokenKind.Literal : Literal.Append(TokenInfo.Text)
                        Case TokenKind.Percent : Literal.Append("%"c)
                        Case TokenKind.Point : Literal.Append(Culture.NumberFormat.NumberDecimalSeparator)
                        Case TokenKind.GeneralMark, TokenKind.TextMark : Literal.Append(General(Magnitude, Culture))
                    End Select
                Next
                Return Literal.ToString()
            End If
            Dim Scale As Double = Magnitude
            ' Each "%" multiplies by 100, e.g. 0.25 with "0%" gives 25 and then "25%".
            For I As Integer = 1 To Use.PercentCount : Scale *= 100 : Next
            For I As Integer = 1 To Use.ScaleCommas : Scale /= 1000 : Next
            Dim Exponent As Integer = 0
            If Use.ExponentAt >= 0 Then
                ' the mantissa keeps as many integer digits as the pattern has integer placeholders; with three
                ' (##0.0E+0) the exponent is a multiple of 3
                Dim PatternInteger As Integer = Math.Max(1, Use.IntegerPlaces)
                If Scale <> 0 Then
                    ' For 12345 the decimal exponent is 4.
                    Dim QuotientExponent As Integer = CInt(Math.Floor(Math.Log10(Scale)))
                    Dim ExponentStep As Integer = If(PatternInteger = 3, 3, 1)
                    ' For 12345, "0.00E+00" gives exponent 4 and mantissa 1.2345, while "##0.0E+0"
                    ' gives exponent 3 and mantissa 12.345, which renders "12.3E+3".
                    Exponent = If(PatternInteger = 3, CInt(Math.Floor(QuotientExponent / 3)) * 3, QuotientExponent - (PatternInteger - 1))
                    Dim Mantissa As Double = Scale / Math.Pow(10, Exponent)
                    Dim MantissaBound As Double = Math.Pow(10, PatternInteger)
                    ' Rounding can push the mantissa past the pattern width. 9.999 with "0.00E+00"
                    ' rounds to "10.00", so the exponent becomes 1 and the output is "1.00E+01".
                    If Double.Parse(RoundTo(Mantissa, Use.FractionPlaces).Item1,
                            System.Globalization.CultureInfo.InvariantCulture) >= MantissaBound Then
                        Exponent += ExponentStep
                    End If
                    Scale /= Math.Pow(10, Exponent)
                End If
            End If
            ' Gives invariant digit strings, e.g. 1234.567 at two places gives "1234" and "57".
            Dim Rounded As Tuple(Of String, String) = RoundTo(Scale, Use.FractionPlaces)
            ' A zero integer part becomes empty so "#" prints nothing and "0" pads, e.g. 0.5 with
            ' "#.00" gives ".50" and with "0.00" gives "0.50".
            Dim IntegerDigits As String = If(Rounded.Item1 = "0", "", Rounded.Item1)
            Dim FractionDigits As String = Rounded.Item2
            Dim Pieces As String() = New String(Tokens.Count - 1) {}
            Dim Separator As String = Culture.NumberFormat.NumberGroupSeparator
            ' integer digits fill the placeholders right to left up to the point (or exponent); the leftmost
            ' placeholder takes any digits left over
            Dim LastIntegerToken As Integer = If(Use.PointAt >= 0, Use.PointAt, If(Use.ExponentAt >= 0, Use.ExponentAt, Tokens.Count)) - 1
            Dim DigitI As Integer = IntegerDigits.Length - 1 ' Start with the physically LAST digit.
            Dim DigitsPrinted As Integer = 0
            ' Walks the integer placeholders and literals from right to left, consuming
            ' IntegerDigits from its end. Non-leftmost placeholders each take at most one digit.
            For I As Integer = LastIntegerToken To 0 Step -1
                Dim Piece As New Text.StringBuilder()
                Select Case Tokens(I).Kind
                    Case TokenKind.Digit
                        Dim IsLeftmost As Boolean = I = Use.LeftmostInteger
                        Dim Appended As Boolean = False
                        Do While DigitI >= 0 AndAlso (IsLeftmost OrElse Not Appended)
                            ' A separator is inserted before every digit whose count from the
                            ' right is a multiple of three plus one. 1234567 with "#,##0" gives
                            ' "1,234,567", with the leftmost "#" taking "1,234,".
                            If Use.Grouping AndAlso DigitsPrinted > 0 AndAlso DigitsPrinted Mod 3 = 0 Then
                                Piece.Insert(0, Separator)
                            End If
                            Piece.Insert(0, IntegerDigits(DigitI))
                            DigitI -= 1
                            DigitsPrinted += 1
                            Appended = True
                        Loop
                        If Not Appended Then ' no digit left: 0 pads with a zero, ? with a space, # with nothing
                            Select Case Tokens(I).Text
                                Case "0"
                                    ' Padding zeros also count toward grouping, so 5 with "0,000"
                                    ' gives "0,005".
                                    If Use.Grouping AndAlso DigitsPrinted > 0 AndAlso DigitsPrinted Mod 3 = 0 Then
                                        Piece.Insert(0, Separator)
                                    End If
                                    Piece.Insert(0, "0"c)
                                    DigitsPrinted += 1
                                Case "?"
                                    ' A "?" pads with a space and never gets a group separator
                                    ' before it.
                                    Piece.Insert(0, " "c)
                                    DigitsPrinted += 1
                            End Select
                        End If
                        Pieces(I) = Piece.ToString()
                    Case TokenKind.Literal : Pieces(I) = Tokens(I).Text
                    Case TokenKind.Percent : Pieces(I) = "%"
                    Case TokenKind.Comma : Pieces(I) = ""
                    ' A GeneralMark or TextMark among placeholders renders the General text of the
                    ' unsigned magnitude.
                    Case TokenKind.GeneralMark, TokenKind.TextMark : Pieces(I) = General(Magnitude, Culture)
                    Case Else : Pieces(I) = ""
                End Select
            Next
            If Use.PointAt >= 0 Then
                Dim Last As Integer = If(Use.ExponentAt >= 0, Use.ExponentAt, Tokens.Count) - 1
                Dim FractionDigitIndices As New List(Of Integer)
                For I As Integer = Use.PointAt + 1 To Last
                    If Tokens(I).Kind = TokenKind.Digit Then FractionDigitIndices.Add(I)
                Next
                Dim Trailing As Boolean = True
                Dim Fraction(FractionDigitIndices.Count - 1) As String
                For K As Integer = FractionDigitIndices.Count - 1 To 0 Step -1
                    ' Positions beyond the rounded digits (more than 20 places) read as "0".
                    Dim Digit As Char = If(K < FractionDigits.Length, FractionDigits(K), "0"c)
                    Dim DigitPattern As String = Tokens(FractionDigitIndices(K)).Text
                    ' Walking from the right, placeholder zeros are dropped until the first
                    ' non-zero digit or "0" placeholder. 1.5 gives "1.5" with "0.0#", "1.5 " with
                    ' "0.0?" and "1.50" with "0.00".
                    If Trailing AndAlso Digit = "0"c AndAlso DigitPattern <> "0" Then
                        ' ? -> an explicit space (a wasted position); # -> trailing zeros suppressed
                        Fraction(K) = If(DigitPattern = "?", " ", "")
                    Else
                        Trailing = False
                        Fraction(K) = Digit.ToString()
                    End If
                Next
                Dim PointDigitI As Integer = 0
                For I As Integer = Use.PointAt To Last
                    Select Case Tokens(I).Kind
                        ' Without integer placeholders the integer digits sit directly before the
                        ' separator, e.g. 12.5 with ".00" gives "12.50".
                        Case TokenKind.Point : Pieces(I) = If(Use.IntegerPlaces = 0, IntegerDigits, "") & Culture.NumberFormat.NumberDecimalSeparator
                        Case TokenKind.Digit : Pieces(I) = Fraction(PointDigitI) : PointDigitI += 1
                        Case TokenKind.Literal : Pieces(I) = Tokens(I).Text
                        Case TokenKind.Percent : Pieces(I) = "%"
                        Case TokenKind.GeneralMark, TokenKind.TextMark : Pieces(I) = General(Magnitude, Culture)
                        Case Else : Pieces(I) = ""
                    End Select
                Next
            End If
            If Use.ExponentAt >= 0 Then
                ' Negative exponents always show "-". Positive ones show "+" only for an "E+"
                ' pattern, so 12345 with "0.0E-0" gives "1.2E4".
                Dim Sign As String = If(Exponent < 0, "-", If(Tokens(Use.ExponentAt).Text = "+", "+", ""))
                Pieces(Use.ExponentAt) = "E" & Sign
                ' The exponent is zero-padded to the count of its placeholders, e.g. exponent 4
                ' with "E+00" gives "04".
                Dim ExponentAbs As String = Math.Abs(Exponent).ToString(System.Globalization.CultureInfo.InvariantCulture).PadLeft(Math.Max(1, Use.ExponentPlaces), "0"c)
                Dim ExponentDigitsWritten As Boolean = False
                For I As Integer = Use.ExponentAt + 1 To Tokens.Count - 1
                    Dim Kind As TokenKind = Tokens(I).Kind
                    If Kind = TokenKind.Digit Then
                        ' The whole exponent goes to the first placeholder, and later ones render
                        ' empty, so the exponent digits are not repeated.
                        Pieces(I) = If(ExponentDigitsWritten, "", ExponentAbs)
                        ExponentDigitsWritten = True
                    ElseIf Kind = TokenKind.Literal Then
                        Pieces(I) = Tokens(I).Text
                    ElseIf Kind = TokenKind.Percent Then
                        Pieces(I) = "%"
                    Else
                        Pieces(I) = ""
                    End If
                Next
            End If
            Return String.Concat(Pieces)
        End Function

        ''' <summary>Rounds a non-negative value to the given decimal places (at most 20), returning its invariant
        ''' integer and fraction digits.</summary>
        Private Shared Function RoundTo(Value As Double, Places As Integer) As Tuple(Of String, String)
            ' Places are clamped to 0..20, so more fraction placeholders than 20 are padded with
            ' zeros by the caller.
            Places = Math.Max(0, Math.Min(Places, 20))
            Dim Fixed As String
            ' Below this bound Decimal rounding applies, away from zero: 2.5 at 0 places gives
            ' "3", and 0.125 at 2 places gives "0.13".
            If Value < 7.9E+27 Then ' the Decimal range (fixed point up to 28-29 digits)
                Dim PlaceCount As Integer = Math.Min(Places, 28)
                Dim RoundedValue As Decimal = Math.Round(New Decimal(Value), PlaceCount, MidpointRounding.AwayFromZero)
                Fixed = RoundedValue.ToString("F" & PlaceCount.ToString(System.Globalization.CultureInfo.InvariantCulture), System.Globalization.CultureInfo.InvariantCulture)
            Else
                ' Larger values use Double "F" formatting, and rounding is then left to that
                ' formatter.
                Fixed = Value.ToString("F" & Places.ToString(System.Globalization.CultureInfo.InvariantCulture), System.Globalization.CultureInfo.InvariantCulture)
            End If
            Dim PointAt As Integer = Fixed.IndexOf("."c)
            ' With zero places the text has no point, and the fraction digits are empty.
            If PointAt < 0 Then Return Tuple.Create(Fixed, "")
            Return Tuple.Create(Fixed.Substring(0, PointAt), Fixed.Substring(PointAt + 1))
        End Function

        Private Shared Function RenderDate(Use As Section, Value As Double, Date1904 As Boolean, Culture As System.Globalization.CultureInfo) As String
            Dim Info As System.Globalization.DateTimeFormatInfo = Culture.DateTimeFormat
            ' The value is converted to whole milliseconds. Without fraction-second tokens it is
            ' rounded to whole seconds first, so the carry reaches the date, e.g. 1.9999999
            ' renders as day 2 at 0:00:00.
            Dim Milliseconds As Double = Math.Round(Value * 86400000.0)
            If Not Use.NeedsSubSeconds Then Milliseconds = Math.Round(Milliseconds / 1000) * 1000
            Dim RoundedDay As Double = Math.Floor(Milliseconds / 86400000.0)
            Dim MillisecInDay As Double = Milliseconds - RoundedDay * 86400000.0
            ' The whole day is converted separately. When it is out of range the fields keep 1
            ' January 1900 and Sunday.
            Dim DateValue As Date? = ToDateTime(RoundedDay, Date1904)
            Dim Year As Integer = 1900, Month As Integer = 1, Day As Integer = 1
            Dim Weekday As DayOfWeek = DayOfWeek.Sunday
            If DateValue.HasValue Then
                Year = DateValue.Value.Year
                Month = DateValue.Value.Month
                Day = DateValue.Value.Day
                Weekday = DateValue.Value.DayOfWeek
            End If
            ' In the 1900 system day 0 shows as 0 January 1900 (Saturday) and day 60 as 29
            ' February 1900 (Wednesday). Days 1 to 59 take the weekday one before the one DateTime
            ' reports.
            If Not Date1904 Then
                If RoundedDay = 0 Then
                    Year = 1900 : Month = 1 : Day = 0 : Weekday = DayOfWeek.Saturday
                ElseIf RoundedDay = 60 Then
                    Year = 1900 : Month = 2 : Day = 29 : Weekday = DayOfWeek.Wednesday
                ElseIf RoundedDay > 0 AndAlso RoundedDay < 60 Then
                    Weekday = CType(((CInt(Weekday) + 6) Mod 7), DayOfWeek)
                End If
            End If
            Dim Elapsed As Boolean = False
            For Each TokenInfo As Token In Use.Tokens
                If TokenInfo.Kind = TokenKind.ElapsedHours OrElse TokenInfo.Kind = TokenKind.ElapsedMinutes _
                    OrElse TokenInfo.Kind = TokenKind.ElapsedSeconds Then Elapsed = True
            Next
            ' Without a date and without elapsed tokens the result is Nothing and Show falls back
            ' to General. Elapsed formats render anyway, using the default date fields.
            If Not DateValue.HasValue AndAlso Not Elapsed Then Return Nothing
            ' Clock fields come from the time within the rounded day, so they are never 24 hours
            ' or more.
            Dim Hour24 As Integer = CInt(Math.Floor(MillisecInDay / 3600000.0))
            Dim Minute As Integer = CInt(Math.Floor(MillisecInDay / 60000.0)) Mod 60
            Dim Second As Integer = CInt(Math.Floor(MillisecInDay / 1000.0)) Mod 60
            Dim Millisec As Integer = CInt(MillisecInDay Mod 1000.0)
            ' Elapsed tokens use whole seconds since serial 0, so 1.5 with "[h]:mm:ss" gives
            ' "36:00:00".
            Dim RoundedSeconds As Double = Math.Floor(Milliseconds / 1000)
            Dim Body As New Text.StringBuilder()
            For Each TokenInfo As Token In Use.Tokens
                Select Case TokenInfo.Kind
                    Case TokenKind.Literal
                        Select Case TokenInfo.Text
                            ' A literal that is exactly "/" or ":" takes the culture's date or
                            ' time separator.
                            Case "/" : Body.Append(Info.DateSeparator)
                            Case ":" : Body.Append(Info.TimeSeparator)
                            Case Else : Body.Append(TokenInfo.Text)
                        End Select
                    Case TokenKind.Year
                        ' "y" and "yy" give two digits, and three or more letters give four
                        ' digits.
                        If TokenInfo.Count <= 2 Then
                            Body.Append((Year Mod 100).ToString("00", System.Globalization.CultureInfo.InvariantCulture))
                        Else
                            Body.Append(Year.ToString("0000", System.Globalization.CultureInfo.InvariantCulture))
                        End If
                    Case TokenKind.Month
                        ' One or two letters give the month number. Three give the abbreviated
                        ' name, four the full name, and five or more the first letter of the full
                        ' name.
                        Select Case TokenInfo.Count
                            Case 1 : Body.Append(Month.ToString(System.Globalization.CultureInfo.InvariantCulture))
                            Case 2 : Body.Append(Month.ToString("00", System.Globalization.CultureInfo.InvariantCulture))
                            Case 3 : Body.Append(Info.GetAbbreviatedMonthName(Month))
                            Case 4 : Body.Append(Info.GetMonthName(Month))
                            Case Else : Body.Append(Info.GetMonthName(Month).Substring(0, 1))
                        End Select
                    Case TokenKind.Day
                        ' One or two letters give the day number. Three give the abbreviated
                        ' weekday name, and four or more the full weekday name.
                        Select Case TokenInfo.Count
                            Case 1 : Body.Append(Day.ToString(System.Globalization.CultureInfo.InvariantCulture))
                            Case 2 : Body.Append(Day.ToString("00", System.Globalization.CultureInfo.InvariantCulture))
                            Case 3 : Body.Append(Info.GetAbbreviatedDayName(Weekday))
                            Case Else : Body.Append(Info.GetDayName(Weekday))
                        End Select
                    Case TokenKind.Hour
                        Dim Display As Integer = Hour24
                        ' With an AM/PM marker hours run from 1 to 12, so midnight and noon both
                        ' show 12.
                        If Use.HasAmPm Then
                            Display = Hour24 Mod 12
                            If Display = 0 Then Display = 12
                        End If
                        Body.Append(Display.ToString(If(TokenInfo.Count >= 2, "00", "0"), System.Globalization.CultureInfo.InvariantCulture))
                    Case TokenKind.Minute
                        Body.Append(Minute.ToString(If(TokenInfo.Count >= 2, "00", "0"), System.Globalization.CultureInfo.InvariantCulture))
                    Case TokenKind.Second
                        Body.Append(Second.ToString(If(TokenInfo.Count >= 2, "00", "0"), System.Globalization.CultureInfo.InvariantCulture))
                    Case TokenKind.FractionSeconds
                        ' Shows the first Count digits of the three-digit milliseconds, e.g. 45 ms
                        ' with ".00" gives "04".
                        Dim Digits As String = Millisec.ToString("000", System.Globalization.CultureInfo.InvariantCulture).Substring(0, TokenInfo.Count)
                        Body.Append(Culture.NumberFormat.NumberDecimalSeparator).Append(Digits)
                    Case TokenKind.AmPm
                        Dim Pm As Boolean = Hour24 >= 12
                        ' The markers are the fixed letters AM/PM or A/P, not the culture's
                        ' designators. They are lowercased when the marker in the code starts with
                        ' "a".
                        Dim Symbol As String = If(TokenInfo.Text.Length = 5, If(Pm, "PM", "AM"), If(Pm, "P", "A"))
                        Body.Append(If(TokenInfo.Text.StartsWith("a", StringComparison.Ordinal), Symbol.ToLowerInvariant(), Symbol))
                    Case TokenKind.ElapsedHours
                        ' Elapsed hours and minutes are totals floored from the whole seconds, not
                        ' limited to one day.
                        Body.Append(CLng(Math.Floor(RoundedSeconds / 3600)).ToString(If(TokenInfo.Count >= 2, "00", "0"), System.Globalization.CultureInfo.InvariantCulture))
                    Case TokenKind.ElapsedMinutes
                        Body.Append(CLng(Math.Floor(RoundedSeconds / 60)).ToString(If(TokenInfo.Count >= 2, "00", "0"), System.Globalization.CultureInfo.InvariantCulture))
                    Case TokenKind.ElapsedSeconds
                        Body.Append(CLng(RoundedSeconds).ToString(If(TokenInfo.Count >= 2, "00", "0"), System.Globalization.CultureInfo.InvariantCulture))
                End Select
            Next
            Return Body.ToString()
        End Function
    End Class
    ''' <summary>A tokenised piece of a section: its kind, its text (literal text, digit placeholder, exponent sign
    ''' or AM/PM marker) and, for date tokens, the run length of the letter.</summary>
    Private Structure Token
        ''' <summary>
        ''' Text is "" and Count is 0 unless set. After Analyse, Comma tokens carry "group" or
        ''' "scale" as Text.
        ''' </summary>
        Public Kind As TokenKind, Text As String, Count As Integer
    End Structure

    ''' <summary>Tokens of interest.</summary>
    Private Enum TokenKind
        ''' <summary>
        ''' Literal is 0, so a default Token is a literal.
        ''' </summary>
        Literal = 0
        Digit
        Point
        Comma
        Percent
        Exponent
        GeneralMark
        TextMark
        Year
        Month
        Day
        Hour
        Minute
        Second
        FractionSeconds
        AmPm
        ElapsedHours
        ElapsedMinutes
        ElapsedSeconds
    End Enum

End Class
