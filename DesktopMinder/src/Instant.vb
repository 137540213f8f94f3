' Keeps a point in time as an exact fraction of seconds, always reduced, with a positive
' denominator. Values come from the constructor, from clock ticks times a time base, from
' milliseconds, or from parsing "3/2" and decimal text. All arithmetic and comparison work in
' BigInteger and go back to Long through Made, so the middle steps cannot overflow. Because every
' value is reduced, equality and hashing can compare the two fields directly.
Imports System.Globalization
Imports System.Numerics

Public Structure Instant
    Implements IComparable(Of Instant), IEquatable(Of Instant)

    'A ratio. The signed top places it on the dial; the unsigned bottom normalises
    'its size
    Private ReadOnly Top As Long
    ''' <summary>
    ''' A default-valued Instant has Bottom 0; Denominator reads that as 1, so the default equals
    ''' Zero.
    ''' </summary>
    Private ReadOnly Bottom As Long

    'The slash is the dial -- numerator over denominator, never decimals -- so that
    'no point is ever rounded.
    Public Sub New(Top As Long, Bottom As Long)
        ' Moves the sign to the top, then divides both parts by their greatest common divisor: New
        ' Instant(4, -6) becomes -4/6 and then -2/3. Because Bottom is not zero, the divisor is at
        ' least 1.
        If Bottom = 0 Then Throw New ArgumentException("An instant cannot be a fraction over zero.", NameOf(Bottom))
        If Bottom < 0 Then Top = -Top : Bottom = -Bottom
        Dim Split As Long = CLng(BigInteger.GreatestCommonDivisor(CType(Top, BigInteger), CType(Bottom, BigInteger)))
        Me.Top = Top \ Split
        Me.Bottom = Bottom \ Split
    End Sub

    'The fraction top. A point on the dial.
    Public ReadOnly Property Numerator As Long
        Get
            Return Top
        End Get
    End Property

    'The fraction bottom. The size of each step.
    Public ReadOnly Property Denominator As Long
        Get
            Return If(Bottom <> 0, Bottom, 1)
        End Get
    End Property

    Public Shared ReadOnly Property Zero As Instant
        Get
            Return New Instant(0L, 1L)
        End Get
    End Property

    'A point read straight off a clock: a count of clock ticks on the stage of the
    'given time base.
    Public Shared Function FromTicks(Ticks As Long, TimeBase As Instant) As Instant
        ' Multiplies ticks by the time base and reduces: 90 ticks with a base of 1/90000 gives
        ' 90/90000, which is 1/1000.
        Return Made(New BigInteger(Ticks) * TimeBase.Numerator, New BigInteger(TimeBase.Denominator))
    End Function

    Public Shared Function FromMilliseconds(Milliseconds As Long) As Instant
        Return New Instant(Milliseconds, 1000L)
    End Function

    Public Shared Function TryParse(Text As String, ByRef Value As Instant) As Boolean
        Value = Zero
        If String.IsNullOrWhiteSpace(Text) Then Return False

        Dim Body As String = Text.Trim()
        Try
            'The dial itself -- `3/2` -- is the point.
            Dim Slash As Integer = Body.IndexOf("/"c)
            ' A slash at position 0 fails this test and then fails the digit check below. Only the
            ' top may have a sign. A zero bottom is refused, so "1/0" returns False instead of
            ' throwing.
            If Slash > 0 Then
                Dim Top As Long, Bottom As Long
                If Not Long.TryParse(Body.Substring(0, Slash),
                                     NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, Top) Then Return False
                If Not Long.TryParse(Body.Substring(Slash + 1),
                                     NumberStyles.None, CultureInfo.InvariantCulture, Bottom) OrElse Bottom = 0 Then Return False
                Value = New Instant(Top, Bottom)
                Return True
            End If

            Dim Minus As Boolean = Body.StartsWith("-")
            If Minus OrElse Body.StartsWith("+") Then Body = Body.Substring(1)
            Dim Dot As Integer = Body.IndexOf("."c)
            Dim Whole As String = If(Dot < 0, Body, Body.Substring(0, Dot))
            Dim Fraction As String = If(Dot < 0, "", Body.Substring(Dot + 1))
            Dim Digits As String = Whole & Fraction
            ' Drops the dot and keeps every digit: "-1.25" gives "125" over 10 to the power 2,
            ' which becomes -125/100 and then -5/4. Text such as ".", "1e3" or "1,5" fails here.
            If Digits = "" OrElse Not Digits.All(Function(C As Char) C >= "0"c AndAlso C <= "9"c) Then Return False
            Dim Over As BigInteger = BigInteger.Parse(Digits, CultureInfo.InvariantCulture)
            Value = Made(If(Minus, BigInteger.Negate(Over), Over), BigInteger.Pow(10, Fraction.Length))
            Return True
        Catch Ex As Exception
            ' Also covers results too large for Long, which make Made's CLng throw.
            Value = Zero : Return False
        End Try
    End Function

    Public ReadOnly Property Seconds As Double
        Get
            Return CDbl(Numerator) / CDbl(Denominator)
        End Get
    End Property

    Public ReadOnly Property Milliseconds As Long
        Get
            ' Rounds down, not toward zero: -1/3 s gives -1000/3, which floors to -334.
            Return CLng(Floored(New BigInteger(Numerator) * 1000, New BigInteger(Denominator)))
        End Get
    End Property

    Public ReadOnly Property MillisecondsUp As Long
        Get
            ' Ceiling found as the negated floor of the negation: -1/3 s gives -333.
            Return -CLng(Floored(BigInteger.Negate(New BigInteger(Numerator) * 1000),
                                 New BigInteger(Denominator)))
        End Get
    End Property

    Public Function ForCommandLine() As String
        ' Goes through Double, so it is exact only as far as Double and six decimals allow.
        Return Seconds.ToString("0.000000", CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Floored(Over As BigInteger, Under As BigInteger) As BigInteger
        Dim Spare As BigInteger
        ' DivRem truncates toward zero. For -7 over 2 it gives -3 with remainder -1; the
        ' remainder's sign differs from the divisor's, so the result becomes -4.
        Dim Whole As BigInteger = BigInteger.DivRem(Over, Under, Spare)
        If Not Spare.IsZero AndAlso (Spare.Sign < 0) <> (Under.Sign < 0) Then Whole -= BigInteger.One
        Return Whole
    End Function

    Private Shared Function Made(Over As BigInteger, Under As BigInteger) As Instant
        If Under.IsZero Then Throw New DivideByZeroException("An instant cannot be a fraction over zero.")
        If Under.Sign < 0 Then Over = BigInteger.Negate(Over) : Under = BigInteger.Negate(Under)
        Dim Split As BigInteger = BigInteger.GreatestCommonDivisor(Over, Under)
        ' The divisor is zero only when both parts are zero, and Under is not zero by this point.
        ' The constructor reduces again, which changes nothing.
        If Not Split.IsZero Then Over = BigInteger.Divide(Over, Split) : Under = BigInteger.Divide(Under, Split)
        Return New Instant(CLng(Over), CLng(Under))
    End Function

#Region "Arithmetic"

    Public Shared Operator +(A As Instant, B As Instant) As Instant
        Return Made(New BigInteger(A.Numerator) * B.Denominator + New BigInteger(B.Numerator) * A.Denominator,
                    New BigInteger(A.Denominator) * B.Denominator)
    End Operator

    Public Shared Operator -(A As Instant, B As Instant) As Instant
        Return Made(New BigInteger(A.Numerator) * B.Denominator - New BigInteger(B.Numerator) * A.Denominator,
                    New BigInteger(A.Denominator) * B.Denominator)
    End Operator

    Public Shared Operator *(A As Instant, B As Instant) As Instant
        Return Made(New BigInteger(A.Numerator) * B.Numerator,
                    New BigInteger(A.Denominator) * B.Denominator)
    End Operator

    Public Shared Operator /(A As Instant, B As Instant) As Instant
        ' Checked first, so dividing by zero throws this message instead of Made's.
        If B.Numerator = 0 Then Throw New DivideByZeroException("An instant cannot be divided by nothing.")
        Return Made(New BigInteger(A.Numerator) * B.Denominator,
                    New BigInteger(A.Denominator) * B.Numerator)
    End Operator

    Public Function Floor() As Long
        Return CLng(Floored(New BigInteger(Numerator), New BigInteger(Denominator)))
    End Function

    Public Function Ceiling() As Long
        Return -CLng(Floored(BigInteger.Negate(New BigInteger(Numerator)),
                             New BigInteger(Denominator)))
    End Function

    'Nearest whole point; halves go away from zero.
    Public Function Rounded() As Long
        Dim Closer As BigInteger = New BigInteger(Numerator) * 2
        Dim Span As BigInteger = New BigInteger(Denominator) * 2
        ' Works out floor((2N + D) / 2D), which is floor(N/D + 1/2): 5/2 gives 12/4, which is 3.
        ' Negative values are mirrored, so -5/2 gives -3.
        If Numerator >= 0 Then
            Return CLng(Floored(Closer + CType(Denominator, BigInteger), Span))
        Else
            Return -CLng(Floored(BigInteger.Negate(Closer) + CType(Denominator, BigInteger), Span))
        End If
    End Function

#End Region

    Public Function CompareTo(Other As Instant) As Integer Implements IComparable(Of Instant).CompareTo
        ' Cross-multiplying is enough because both denominators are positive. BigInteger keeps the
        ' products from overflowing.
        Return (New BigInteger(Numerator) * Other.Denominator).CompareTo(New BigInteger(Other.Numerator) * Denominator)
    End Function

    Public Shared Operator <(A As Instant, B As Instant) As Boolean
        Return A.CompareTo(B) < 0
    End Operator

    Public Shared Operator >(A As Instant, B As Instant) As Boolean
        Return A.CompareTo(B) > 0
    End Operator

    Public Shared Operator <=(A As Instant, B As Instant) As Boolean
        Return A.CompareTo(B) <= 0
    End Operator

    Public Shared Operator >=(A As Instant, B As Instant) As Boolean
        Return A.CompareTo(B) >= 0
    End Operator

    Public Shared Operator =(A As Instant, B As Instant) As Boolean
        Return A.Equals(B)
    End Operator

    Public Shared Operator <>(A As Instant, B As Instant) As Boolean
        Return Not A.Equals(B)
    End Operator

    Public Overloads Function Equals(Other As Instant) As Boolean Implements IEquatable(Of Instant).Equals
        ' Correct only because every Instant is stored reduced: 2/4 is kept as 1/2.
        Return Numerator = Other.Numerator AndAlso Denominator = Other.Denominator
    End Function

    Public Overrides Function Equals(Obj As Object) As Boolean
        Return TypeOf Obj Is Instant AndAlso Equals(CType(Obj, Instant))
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return HashCode.Combine(Numerator, Denominator)
    End Function

    Public Overrides Function ToString() As String
        Return Numerator.ToString(CultureInfo.InvariantCulture) & "/" & Denominator.ToString(CultureInfo.InvariantCulture)
    End Function

End Structure
