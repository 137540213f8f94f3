''' <summary>
''' One line of a Name / Value property list - a label and its current value,
''' which may be editable, with checking of what the user types.
''' </summary>
Public Class PropertyRow
    ''' <summary>
    ''' Display strings for callers to put in Value. Nothing in this class sets Value to them
    ''' itself.
    ''' </summary>
    Public Const Working = "Calculating..."
    Public Const Various = "(various)"
    Public Const Unset = "(none)"

    ''' <summary>
    ''' Raised by the Value and Pending setters and by every call to Commit and UseDefault. Setting
    ''' the other properties, such as Kind or Ticked, raises nothing.
    ''' </summary>
    Public Event Changed()

    Public Sub New(ByVal NewLabel As String, Optional ByVal NewValue As String = "")
        Me.Label = NewLabel
        ' The constructor writes the backing field directly, so it raises no Changed event and
        ' leaves Kind and Pending as they are. A Nothing value is stored as "".
        _Value = If(NewValue, "")
    End Sub

    Public Property Label As String = ""

    Public Property Kind As RowKind = RowKind.Text

    Public Property Value As String
        Get
            Return _Value
        End Get
        Set(ByVal NewValue As String)
            _Value = If(NewValue, "")

            ' The figure has come back, so there is nothing pending about it
            _Pending = False

            ' A row that is not editable falls back to Text whenever it gets a value. For example,
            ' a Tick row becomes Text. Editable kinds and Picture keep their kind.
            If Not IsEditable AndAlso Kind <> RowKind.Picture Then Kind = RowKind.Text

            RaiseEvent Changed()
        End Set
    End Property
    Private _Value As String = ""

    ''' <summary>
    ''' True for a row still waiting for its first reading to come back.
    ''' Setting <see cref="Value"/> clears it.
    ''' </summary>
    Public Property Pending As Boolean
        Get
            Return _Pending
        End Get
        Set(ByVal NewPending As Boolean)
            _Pending = NewPending

            RaiseEvent Changed()
        End Set
    End Property
    Private _Pending As Boolean = False

    Public Property PressLabel As String = ""

    Public Property Press As System.Action = Nothing

    Public Property Ticked As Boolean? = Nothing

    Public Property OnTick As System.Action(Of Boolean) = Nothing

    Public Property Enabled As Boolean = True

    Public Property Secret As Boolean = False

    Public Property OnDrop As System.Func(Of IReadOnlyList(Of String), String) = Nothing

    Public Property Hint As String = ""

    Public ReadOnly Property IsEditable As Boolean
        Get
            ' The five Edit kinds are the only ones Commit will accept typed text for.
            Return (Kind = RowKind.EditText) OrElse (Kind = RowKind.EditNumber) _
                OrElse (Kind = RowKind.EditChoice) OrElse (Kind = RowKind.EditColor) _
                OrElse (Kind = RowKind.EditDate)
        End Get
    End Property

    ''' <summary>
    ''' Commit calls this with the checked, normalised text before storing it. A non-empty result,
    ''' or a thrown exception, refuses the change. Returning Nothing counts as acceptance.
    ''' </summary>
    Public Property OnEdit As System.Func(Of String, String) = Nothing

    Public Property MayBeEmpty As Boolean = False

    ''' <summary>
    ''' Applied only after a change has been accepted, and its result is what gets stored. If it
    ''' returns Nothing or throws, the checked text is kept.
    ''' </summary>
    Public Property Normalized As System.Func(Of String, String) = Nothing

    ''' <summary>
    ''' When True, number rows parse as Long, so "3.5" is refused as not a number instead of being
    ''' rounded.
    ''' </summary>
    Public Property Whole As Boolean = True

    ''' <summary>
    ''' Matched case-insensitively in the current culture. The listed spelling, not the typed one,
    ''' is what gets stored.
    ''' </summary>
    Public ReadOnly Property Choices As List(Of String) = New List(Of String)

    ''' <summary>
    ''' Holds the last result of Commit or UseDefault, written through its backing field.
    ''' </summary>
    Public ReadOnly Property Refusal As String = ""

    ''' <summary>
    ''' Inclusive bounds on the year of a date row.
    ''' </summary>
    Public Const FirstYear = 1753
    Public Const LastYear = 9998

    ''' <summary>
    ''' Checks the typed value and takes it when it passes. Returns "" when the
    ''' change took, else the reason it was refused.
    ''' </summary>
    Public Function Commit(ByVal Typed As String) As String
        Dim Taken = ""
        Dim Refusal As String
        ' Blanking a row that already shows its default is accepted without any checks. For
        ' example, with Default "10" and an empty value, clearing the box does not give "cannot be
        ' empty". Taken stays "".
        If IsDefault AndAlso Enabled AndAlso (If(Typed, "").Trim = "") Then
            Refusal = ""
        Else
            Refusal = Checked(If(Typed, ""), Taken)
        End If

        ' Same compares by kind, so "5" against "5.0" on a number row, or two spellings of one
        ' day, count as no change. In that case OnEdit is not called.
        If Refusal = "" AndAlso Not Same(Taken, _Value) Then
            If OnEdit IsNot Nothing Then
                Try
                    Refusal = If(OnEdit.Invoke(Taken), "")
                Catch Ex As Exception
                    ' The exception's own message becomes the refusal, and an empty message is
                    ' replaced by a general one.
                    Refusal = If(Ex.Message <> "", Ex.Message, "That could not be changed.")
                End Try
            End If

            If Refusal = "" Then
                ' Stored only after OnEdit has accepted it, so a refused edit leaves the old value
                ' in place.
                _Value = Taken
                If Normalized IsNot Nothing Then
                    Try
                        _Value = If(Normalized.Invoke(Taken), Taken)
                    Catch Ex As Exception
                    End Try
                End If
            End If
        End If

        ' Recorded and announced even when nothing changed, so a listener can show or clear the
        ' reason.
        _Refusal = Refusal
        RaiseEvent Changed()

        Return Refusal
    End Function

    Private Function Checked(ByVal Typed As String, ByRef Taken As String) As String
        Dim Refusal As String

        ' Disabled or read-only rows return straight from here. The other branches return through
        ' the check below.
        If (Not IsEditable) OrElse (Not Enabled) Then
            Refusal = Label & " cannot be changed."
        Else
            Select Case Kind
                Case RowKind.EditNumber
                    ' The text is trimmed first, because the parse styles used here do not allow
                    ' surrounding spaces.
                    Dim Word = Typed.Trim
                    If Word = "" Then
                        Refusal = If(MayBeEmpty, "", Label & " cannot be empty. It takes " & NumberWords() & ".")
                    Else
                        Dim Value As Double
                        Dim Parses As Boolean
                        If Whole Then
                            Dim GotWhole As Long
                            ' Only a leading sign is allowed, so group separators such as "1,000"
                            ' fail to parse.
                            Parses = Long.TryParse(Word, Globalization.NumberStyles.AllowLeadingSign, Globalization.CultureInfo.CurrentCulture, GotWhole)
                            Value = GotWhole
                        Else
                            ' Float accepts a decimal point and an exponent but not group
                            ' separators. NaN and infinity parse, so they are refused separately.
                            Parses = Double.TryParse(Word, Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, Value) AndAlso
                                     Not Double.IsNaN(Value) AndAlso Not Double.IsInfinity(Value)
                        End If

                        If Not Parses Then
                            Refusal = """" & Word & """ is not a number. " & Label & " takes " & NumberWords() & "."
                        ElseIf (Value < Least) OrElse (Value > Most) Then
                            Refusal = Word & " is out of range. " & Label & " takes " & NumberWords() & "."
                        Else
                            ' Stored in the invariant culture, so Same and later readers parse it
                            ' the same way whatever the user's culture. For example, "2,5" typed
                            ' under a comma-decimal culture is stored as "2.5".
                            Taken = Value.ToString(Globalization.CultureInfo.InvariantCulture)
                        End If
                    End If

                Case RowKind.EditChoice
                    Dim Word = Typed.Trim
                    ' Blank is accepted only with MayBeEmpty. Otherwise a blank word goes on to
                    ' the lookup, where it fails unless one of the choices is itself blank.
                    If (Word = "") AndAlso MayBeEmpty Then
                        Refusal = ""
                    Else
                        Dim Chosen = Choices.FirstOrDefault(Function(C) String.Equals(C, Word, StringComparison.CurrentCultureIgnoreCase))
                        If Chosen Is Nothing Then
                            Refusal = """" & Word & """ is not one of the choices for " & Label & "."
                        Else
                            Taken = Chosen
                        End If
                    End If

                Case RowKind.EditColor
                    Dim Shade As Color
                    ' MayBeEmpty is not consulted here, so a blank colour is always refused.
                    If Not TryColor(Typed, Shade) Then
                        Refusal = """" & Typed.Trim & """ is not a color. Use a name such as Gray, or a code such as #808080."
                    Else
                        ' The colour is normalised to "#RRGGBB", so "gray", "#808080" and "808080"
                        ' all store "#808080".
                        Taken = ColorText(Shade)
                    End If

                Case RowKind.EditDate
                    Dim Word = Typed.Trim
                    If Word = "" Then
                        Refusal = If(MayBeEmpty, "", Label & " cannot be empty. It takes a date such as " & DayText(Date.Today) & ".")
                    Else
                        Dim Day As Date
                        If Not TryDay(Word, Day) Then
                            Refusal = """" & Word & """ is not a date. " & Label & " takes a date such as " & DayText(Date.Today) & ", or today."
                        ElseIf (Day.Year < FirstYear) OrElse (Day.Year > LastYear) Then
                            Refusal = Word & " is out of range. " & Label & " takes a date from the year " & CStr(FirstYear) & " to " & CStr(LastYear) & "."
                        Else
                            ' Stored as the short date of the current culture, so the stored text
                            ' depends on the culture in force at commit time.
                            Taken = DayText(Day)
                        End If
                    End If

                Case Else
                    ' Other kinds take the trimmed text as it is.
                    Taken = Typed.Trim
                    If Taken = "" AndAlso (Not MayBeEmpty) Then Refusal = Label & " cannot be empty."
            End Select

            ' Successful branches leave Refusal unassigned, that is Nothing, and this turns it
            ' into "".
            Return If(Refusal, "")
        End If

        Return Refusal
    End Function

    Private Function Same(ByVal Left As String, ByVal Right As String) As Boolean
        Dim NumberA, NumberB As Double
        ' Two dates that both parse are compared by day. Two that neither parse are compared as
        ' exact text, and a mix of one parsed and one not counts as different.
        If Kind = RowKind.EditDate Then
            Dim A, B As Date
            Dim ParsedA = TryDay(Left, A), ParsedB = TryDay(Right, B)
            Return If((Not ParsedA) AndAlso (Not ParsedB), String.Equals(Left, Right), ParsedA AndAlso ParsedB AndAlso (A = B))
        ElseIf (Kind = RowKind.EditNumber) AndAlso Double.TryParse(Left, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, NumberA) _
          AndAlso Double.TryParse(Right, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, NumberB) Then
            Return NumberA = NumberB
        Else
            ' Colour text is compared ignoring case, so "#ff0000" matches "#FF0000".
            Return String.Equals(Left, Right, If(Kind = RowKind.EditColor, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal))
        End If
    End Function

    Private Function NumberWords() As String
        ' Example: with Whole True and the default bounds, this gives "a whole number from 0 to
        ' 100".
        Return If(Whole, "a whole number", "a number") & " from " & Least.ToString(Globalization.CultureInfo.InvariantCulture) & " " &
                      "to " & Most.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The colour as "#RRGGBB".
    ''' </summary>
    Public Shared Function ColorText(ByVal Shade As Color) As String
        ' Upper-case hex of the red, green and blue channels. Alpha is dropped.
        Return "#" & Shade.R.ToString("X2") & Shade.G.ToString("X2") & Shade.B.ToString("X2")
    End Function

    ''' <summary>
    ''' Reads a colour name or a hexadecimal code of three or six digits, with
    ''' or without "#". False when the word is no opaque colour.
    ''' </summary>
    Public Shared Function TryColor(ByVal Typed As String, ByRef Shade As Color) As Boolean
        Dim Word = If(Typed, "").Trim
        If Word = "" Then Return False

        Try
            ' Bare three- or six-digit hex gets a "#" so that FromHtml reads it as a code, not as
            ' a colour name.
            If ((Word.Length = 3) OrElse (Word.Length = 6)) AndAlso Word.All(Function(C) Uri.IsHexDigit(C)) Then Word = "#" & Word

            Dim Taken = Drawing.ColorTranslator.FromHtml(Word)
            ' Colours that are not fully opaque, such as Transparent, are refused. Any exception
            ' from the conversion counts as not a colour.
            If Taken.IsEmpty OrElse (Taken.A < 255) Then Return False
            ' Rebuilding the colour from its channels gives a plain colour value, whatever name it
            ' was typed with.
            Shade = Color.FromArgb(255, Taken.R, Taken.G, Taken.B)
            Return True
        Catch Ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The colour the value names, else <see cref="Color.Empty"/>.
    ''' </summary>
    Public ReadOnly Property Shade As Color
        Get
            Dim Taken As Color
            ' Parsed afresh from the value on every read. A blank or unreadable value gives
            ' Color.Empty.
            Return If(TryColor(_Value, Taken), Taken, Color.Empty)
        End Get
    End Property

    ''' <summary>
    ''' The short date in the current culture.
    ''' </summary>
    Public Shared Function DayText(ByVal Found As Date) As String
        ' Any time of day is dropped before formatting.
        Return Found.Date.ToString("d", Globalization.CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Reads "today" or a date in the current or the invariant culture.
    ''' </summary>
    Public Shared Function TryDay(ByVal Typed As String, ByRef Found As Date) As Boolean
        Dim Word = If(Typed, "").Trim
        If Word = "" Then Return False

        ' "today" matches in any letter case.
        If String.Equals(Word, "today", StringComparison.CurrentCultureIgnoreCase) Then
            Found = Date.Today
            Return True
        End If

        Dim Parsed As Date
        ' The current culture is tried first, so an ambiguous day-and-month order is read its way.
        ' The invariant culture only catches text the current culture cannot read.
        If Date.TryParse(Word, Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, Parsed) OrElse
           Date.TryParse(Word, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, Parsed) Then
            Found = Parsed.Date
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' The date of a date row's value, Nothing when there is none.
    ''' </summary>
    Public ReadOnly Property Day As Date?
        Get
            Dim Found As Date
            ' Always Nothing for rows that are not date rows, whatever their value.
            Return If((Kind = RowKind.EditDate) AndAlso TryDay(_Value, Found), New Date?(Found), New Date?)
        End Get
    End Property

    Public Property [Default] As String = ""

    Public ReadOnly Property DefaultTicked As Boolean?
        Get
            ' Trimmed and lower-cased, so "Yes " reads as True. Any other word leaves no default
            ' tick.
            Select Case [Default].Trim.ToLowerInvariant
                Case "yes", "true", "on", "checked" : Return True
                Case "no", "false", "off", "unchecked" : Return False
                Case Else : Return Nothing
            End Select
        End Get
    End Property

    Public ReadOnly Property IsDefault As Boolean
        Get
            ' A row with no default, or one still waiting for its reading, never counts as at its
            ' default.
            If [Default] = "" OrElse Pending Then
                Return False
            ElseIf Kind = RowKind.Tick Then
                ' A tick row is at its default when it has no tick of its own and its default word
                ' is readable.
                Return (Ticked Is Nothing) AndAlso DefaultTicked IsNot Nothing
            Else
                ' For other rows a blank value stands for the default.
                Return IsEditable AndAlso (_Value = "")
            End If
        End Get
    End Property

    Public Property OnReset As System.Func(Of String) = Nothing

    Public ReadOnly Property CanUseDefault As Boolean
        Get
            ' Resetting needs a handler, an enabled row and a reading that is not pending.
            If OnReset Is Nothing OrElse (Not Enabled) OrElse Pending Then
                Return False
            ElseIf Kind = RowKind.Tick Then
                ' Tick rows can reset only when they hold an explicit tick and the default word is
                ' readable.
                Return (DefaultTicked IsNot Nothing) AndAlso (Ticked IsNot Nothing)
            Else
                Return IsEditable AndAlso (_Value <> "")
            End If
        End Get
    End Property

    Public Function UseDefault() As String
        If Not CanUseDefault Then Return ""

        Dim Refusal = ""
        ' Snapshots taken so the code can tell whether OnReset changed the row itself.
        Dim Before = _Value
        Dim BeforeTick = Ticked

        Try
            Refusal = If(OnReset.Invoke(), "")
        Catch Ex As Exception
            Refusal = If(Ex.Message <> "", Ex.Message, "That could not be changed.")
        End Try

        ' When OnReset succeeds but leaves the value and the tick as they were, the row clears
        ' itself. IsDefault then reports it as at its default. The field is written directly, so
        ' Kind is not touched.
        If (Refusal = "") AndAlso (_Value = Before) AndAlso Ticked.Equals(BeforeTick) Then
            If Kind = RowKind.Tick Then
                Ticked = Nothing
            Else
                _Value = ""
            End If
        End If

        ' As in Commit, the result is recorded and Changed is raised whether or not the reset was
        ' refused.
        _Refusal = Refusal
        RaiseEvent Changed()

        Return Refusal
    End Function

    ''' <summary>
    ''' Inclusive bounds for number rows. They are also what NumberWords prints in refusals.
    ''' </summary>
    Public Property Least As Double = 0.0
    Public Property Most As Double = 100.0

    Public Property Reading As Double = 0.0

    Public Property Middle As String = ""

    Public Property Under As String = ""

    Public Property Footnote As String = ""

End Class
