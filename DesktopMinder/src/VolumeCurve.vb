Imports System.Globalization
Imports System.Text


''' <summary> The volume of a source over its time - as gains, 1 the source as it stands. </summary>
''' <remarks>
''' <para>A curve is laid out as points joined in a straight line, held on into the end.</para>
''' </remarks>
Public NotInheritable Class VolumeCurve


    ''' <summary> The volume a moment to a gain. </summary>
    Public Structure GainPoint
        Public ReadOnly At As Instant
        Public ReadOnly Gain As Double
        Public Sub New(At As Instant, Gain As Double)
            Me.At = At
            Me.Gain = Gain
        End Sub
    End Structure

    ''' <summary> 1 itself - the source as it stands, and so the identity of every curve. </summary>
    Public Shared ReadOnly Flat As New VolumeCurve({})


    ''' <summary>
    ''' The points are held in time order with no moment twice. Before the first point the first
    ''' gain holds, and after the last the last gain holds. No points means 1 throughout.
    ''' </summary>
    Private ReadOnly _Points As GainPoint()


    ''' <summary>
    ''' Nothing reads as no points.
    ''' </summary>
    Public Sub New(Points As IEnumerable(Of GainPoint))

        ' The points are laid out in time, each moment held once
        Dim Ordered = If(Points, {}).OrderBy(Function(One) One.At).ToList
        Dim Laid As New List(Of GainPoint)
        For Each One In Ordered
            ' OrderBy keeps the given order among equal moments, so the last point given for a
            ' moment wins.
            If Laid.Count > 0 AndAlso Laid(Laid.Count - 1).At = One.At Then
                Laid(Laid.Count - 1) = One
            Else
                Laid.Add(One)
            End If
        Next

        _Points = Laid.ToArray

    End Sub

    ''' <summary> A gain held over the whole source. </summary>
    Public Shared Function Constant(Level As Double) As VolumeCurve

        ' A level of 1 gives the shared Flat curve. One point holds its gain at every moment,
        ' before zero too.
        If Level = 1 Then Return Flat
        Return New VolumeCurve({New GainPoint(Instant.Zero, Level)})

    End Function


    ''' <summary> The points of the curve, laid in time. </summary>
    Public ReadOnly Property Points As IReadOnlyList(Of GainPoint)
        Get
            Return _Points
        End Get
    End Property

    ''' <summary> Whether the curve is 1 throughout - the source as it stands. </summary>
    Public ReadOnly Property IsFlat As Boolean
        Get
            ' A curve with no points counts as flat.
            Return _Points.All(Function(One) One.Gain = 1)
        End Get
    End Property

    ''' <summary> Whether the curve holds one gain throughout - that gain in <paramref name="Level"/>. </summary>
    Public Function IsConstant(ByRef Level As Double) As Boolean

        If _Points.Length = 0 Then
            Level = 1
            Return True
        End If

        Dim Held = _Points(0).Gain
        Level = Held
        Return _Points.All(Function(One) One.Gain = Held)

    End Function

    ''' <summary> The gain at a moment of the source. </summary>
    Public Function GainAt(T As Instant) As Double

        If _Points.Length = 0 Then Return 1
        If T <= _Points(0).At Then Return _Points(0).Gain
        If T >= _Points(_Points.Length - 1).At Then Return _Points(_Points.Length - 1).Gain

        For Stop_ = 1 To _Points.Length - 1
            Dim [To] = _Points(Stop_)
            If Not T > [To].At Then
                Dim From = _Points(Stop_ - 1)
                ' This is the fraction of the way between the two points, from 0 to 1. With
                ' points at 1 s gain 0.5 and 3 s gain 1.5, a moment of 2 s gives 1.0.
                Dim Across = ((T - From.At) / ([To].At - From.At)).Seconds
                Return From.Gain + ([To].Gain - From.Gain) * Across
            End If
        Next

        Return _Points(_Points.Length - 1).Gain

    End Function


    ''' <summary> The curve moved late by a duration. </summary>
    Public Function Shifted(By As Instant) As VolumeCurve
        If _Points.Length = 0 OrElse By = Instant.Zero Then Return Me
        Return New VolumeCurve(_Points.Select(Function(One) New GainPoint(One.At + By, One.Gain)))
    End Function

    ''' <summary> The curve with each point moved out in time by the given factor, at the
    ''' given rate. </summary>
    Public Function Stretched(Factor As Double, Rate As Long) As VolumeCurve
        ' Each moment is rounded to a whole step of 1/Rate: at 48000, 1.5 s stretched by 2 is
        ' 144000 steps, or 3 s. A zero or negative rate leaves the curve as it is.
        If _Points.Length = 0 OrElse Factor = 1 OrElse Rate <= 0 Then Return Me
        Return New VolumeCurve(_Points.Select(
            Function(One) New GainPoint(New Instant(CLng(One.At.Seconds * Factor * Rate), Rate),
                                        One.Gain)))
    End Function

    ''' <summary> The curve laid over the source gained by a factor. </summary>
    Public Function Scaled(Factor As Double) As VolumeCurve
        If Factor = 1 Then Return Me
        ' No points means 1 throughout, so the scaled curve is the factor itself.
        If _Points.Length = 0 Then Return Constant(Factor)
        Return New VolumeCurve(_Points.Select(Function(One) New GainPoint(One.At, One.Gain * Factor)))
    End Function

    ''' <summary> The curve gained by a factor that runs in a straight line from one value to
    ''' another over a length, held at the last after it. </summary>
    Public Function Ramped(Length As Instant, FromFactor As Double, ToFactor As Double) As VolumeCurve

        ' With no ramp, the whole curve takes the final factor.
        If Length <= Instant.Zero Then Return Scaled(ToFactor)

        Dim FactorAt = Function(T As Instant) As Double
                           If T <= Instant.Zero Then Return FromFactor
                           If T >= Length Then Return ToFactor
                           Return FromFactor + (ToFactor - FromFactor) * (T / Length).Seconds
                       End Function

        ' The curve and the ramp are each straight between these moments. Their product is
        ' laid straight between them too, exact at the moments themselves. Flat ramped from 0
        ' to 1 over 2 s gives 0 at 0 s and 1 from 2 s on.
        Dim Moments As New SortedSet(Of Instant) From {Instant.Zero, Length}
        For Each One In _Points
            Moments.Add(One.At)
        Next

        Return New VolumeCurve(Moments.Select(Function(T) New GainPoint(T, GainAt(T) * FactorAt(T))))

    End Function

    ''' <summary> The curve laid joined with another, at the joint where the one runs out and
    ''' the other in. </summary>
    Public Shared Function Joined(First As VolumeCurve, Length As Instant, Second As VolumeCurve) As VolumeCurve

        Dim LeftCurve = If(First, VolumeCurve.Flat)
        Dim RightCurve = If(Second, VolumeCurve.Flat)

        If LeftCurve.IsFlat AndAlso RightCurve.IsFlat Then Return Flat

        ' The first curve's gain at zero opens the joined curve. Its points before zero, or
        ' from the joint on, are dropped.
        Dim Laid As New List(Of GainPoint) From {New GainPoint(Instant.Zero, LeftCurve.GainAt(Instant.Zero))}
        Laid.AddRange(LeftCurve._Points.Where(Function(One) One.At > Instant.Zero AndAlso One.At < Length))

        ' A point one 96000th of a second before the joint holds the first curve up to it, so
        ' the change to the second curve is that narrow rather than a slope across the last
        ' span. The point is left out when the joint comes sooner than that.
        Dim Before = Length - New Instant(1, 96000)
        If Before > Instant.Zero Then _
            Laid.Add(New GainPoint(Before, LeftCurve.GainAt(Before)))

        ' The second curve starts at the joint with its gain at zero, and its later points are
        ' moved by Length.
        Laid.Add(New GainPoint(Length, RightCurve.GainAt(Instant.Zero)))
        Laid.AddRange(RightCurve._Points.Where(Function(One) One.At > Instant.Zero).
                           Select(Function(One) New GainPoint(One.At + Length, One.Gain)))

        Return New VolumeCurve(Laid)

    End Function

    ''' <summary> Whether the two curves give the same gain at every point of either, no
    ''' curve counting as a flat one. </summary>
    Public Function SameAs(Other As VolumeCurve) As Boolean

        If Other Is Nothing Then Return IsFlat

        ' Both curves are straight between their points, so agreeing within 1e-7 at the points
        ' of both means agreeing everywhere to that margin.
        For Each One In _Points
            If Math.Abs(One.Gain - Other.GainAt(One.At)) > 0.0000001 Then Return False
        Next

        For Each One In Other._Points
            If Math.Abs(One.Gain - GainAt(One.At)) > 0.0000001 Then Return False
        Next

        Return True

    End Function


    ''' <summary> Laid as an expression over t, seconds from the source's own start - a curve
    ''' over some other horizon is taken Shifted to it first. </summary>
    Public Function Expression(Offset As Instant) As String

        If _Points.Length = 0 Then Return "1"

        ' The curve is read at t plus Offset.
        Dim V = "(t+" & Number(Offset.Seconds) & ")"
        Dim Exp = Number(_Points(_Points.Length - 1).Gain)
        ' The expression is built from the last span back, each if wrapping the later ones.
        ' Points at 1 s gain 0.5 and 3 s gain 1.5, at offset 0, give
        ' if(lt((t+0),1),0.5,if(lt((t+0),3),0.5+(1)*((t+0)-1)/2,1.5)) before escaping.
        For Stop_ = _Points.Length - 1 To 1 Step -1
            Dim From = _Points(Stop_ - 1)
            Dim [To] = _Points(Stop_)
            Dim Across = Number(From.Gain) & "+(" & Number([To].Gain - From.Gain) & ")*(" & V &
                         "-" & Number(From.At.Seconds) & ")/" & Number(([To].At - From.At).Seconds)
            Exp = "if(lt(" & V & "," & Number([To].At.Seconds) & ")," & Across & "," & Exp & ")"
        Next

        Exp = "if(lt(" & V & "," & Number(_Points(0).At.Seconds) & ")," & Number(_Points(0).Gain) & "," & Exp & ")"

        ' The filter takes a comma as the separator of its arguments, so each comma is escaped
        Return Exp.Replace(",", "\,")

    End Function

    Private Shared Function Number(Value As Double) As String
        ' Invariant culture keeps a point as the decimal mark. There are at most ten decimals
        ' and no exponent, so values under 1e-10 come out as 0.
        Return Value.ToString("0.##########", CultureInfo.InvariantCulture)
    End Function

    Public Overrides Function ToString() As String

        Dim buffer As New StringBuilder

        For Each One In _Points
            If buffer.Length > 0 Then buffer.Append(" ")
            ' The R format keeps the gain exact when it is read back.
            buffer.Append(One.At.ToString).Append(":").
                   Append(One.Gain.ToString("R", CultureInfo.InvariantCulture))
        Next

        Return buffer.ToString

    End Function

End Class
