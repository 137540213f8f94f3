Option Strict On

''' <summary>
''' Turns colours into hue, saturation and lightness (or value) and back, writes them as hex, and
''' measures how well one reads against another.
''' </summary>
Public NotInheritable Class SuperColors
    Private Sub New()
    End Sub

    ''' <summary>The hue, saturation and lightness of a colour; alpha is dropped. A gray has hue 0.</summary>
    Public Shared Function ToHSL(Value As Color) As HslColor
        Dim R As Double = Value.R / 255.0, G As Double = Value.G / 255.0, B As Double = Value.B / 255.0
        Dim Most As Double = Math.Max(R, Math.Max(G, B))
        Dim Least As Double = Math.Min(R, Math.Min(G, B))
        Dim Lightness As Double = (Most + Least) / 2.0
        If Most = Least Then Return New HslColor(0.0, 0.0, Lightness)
        Dim Span As Double = Most - Least
        Dim Saturation As Double = If(Lightness > 0.5, Span / (2.0 - Most - Least), Span / (Most + Least))
        Dim Hue As Double
        If Most = R Then
            Hue = (G - B) / Span
        ElseIf Most = G Then
            Hue = (B - R) / Span + 2.0
        Else
            Hue = (R - G) / Span + 4.0
        End If
        Hue *= 60.0
        If Hue < 0.0 Then Hue += 360.0
        Return New HslColor(Hue, Saturation, Lightness)
    End Function

    ''' <summary>The colour of a hue, saturation and lightness; the hue wraps round, the others
    ''' are held to 0 to 1.</summary>
    ''' <param name="Alpha">Nothing gives an opaque colour.</param>
    Public Shared Function FromHSL(Value As HslColor, Optional Alpha As Byte? = Nothing) As Color
        Dim Lightness As Double = Clamp(Value.L)
        Dim Chroma As Double = (1.0 - Math.Abs(2.0 * Lightness - 1.0)) * Clamp(Value.S)
        Return FromChroma(Value.H, Chroma, Lightness - Chroma / 2.0, Alpha)
    End Function

    ''' <summary>The colour of a hue, saturation and value.</summary>
    ''' <param name="Alpha">Nothing gives an opaque colour.</param>
    Public Shared Function FromHSV(Value As HsvColor, Optional Alpha As Byte? = Nothing) As Color
        Dim Chroma As Double = Clamp(Value.V) * Clamp(Value.S)
        Return FromChroma(Value.H, Chroma, Clamp(Value.V) - Chroma, Alpha)
    End Function

    ''' <summary>Lays the chroma on the hue's two strongest channels and lifts all three by Lift.</summary>
    Private Shared Function FromChroma(Hue As Double, Chroma As Double, Lift As Double, Alpha As Byte?) As Color
        Dim Sector As Double = ((Hue Mod 360.0 + 360.0) Mod 360.0) / 60.0
        Dim Second As Double = Chroma * (1.0 - Math.Abs(Sector Mod 2.0 - 1.0))
        Dim R As Double, G As Double, B As Double
        Select Case CInt(Math.Floor(Sector))
            Case 0 : R = Chroma : G = Second
            Case 1 : R = Second : G = Chroma
            Case 2 : G = Chroma : B = Second
            Case 3 : G = Second : B = Chroma
            Case 4 : R = Second : B = Chroma
            Case Else : R = Chroma : B = Second
        End Select
        Return Color.FromArgb(If(Alpha, CByte(255)), Channel(R + Lift), Channel(G + Lift), Channel(B + Lift))
    End Function

    Private Shared Function Channel(Value As Double) As Integer
        Return CInt(Math.Round(Clamp(Value) * 255.0))
    End Function

    Private Shared Function Clamp(Value As Double) As Double
        Return If(Value < 0.0, 0.0, If(Value > 1.0, 1.0, Value))
    End Function

    ''' <summary>The colour as #RRGGBB, upper case; with WithAlpha, as #AARRGGBB.</summary>
    Public Shared Function ToHex(Value As Color, Optional WithAlpha As Boolean = False) As String
        Return "#" & If(WithAlpha, Value.A.ToString("X2"), "") & Value.R.ToString("X2") & Value.G.ToString("X2") & Value.B.ToString("X2")
    End Function

    ''' <summary>The WCAG contrast ratio of two colours, from 1 (the same) to 21 (black on white).</summary>
    Public Shared Function ContrastRatio(One As Color, Other As Color) As Double
        Dim A As Double = Luminance(One), B As Double = Luminance(Other)
        Return (Math.Max(A, B) + 0.05) / (Math.Min(A, B) + 0.05)
    End Function

    Private Shared Function Luminance(Value As Color) As Double
        Return 0.2126 * Linear(Value.R) + 0.7152 * Linear(Value.G) + 0.0722 * Linear(Value.B)
    End Function

    Private Shared Function Linear(Value As Byte) As Double
        Dim Part As Double = Value / 255.0
        Return If(Part <= 0.03928, Part / 12.92, Math.Pow((Part + 0.055) / 1.055, 2.4))
    End Function

    ''' <summary>
    ''' The colour, moved in lightness toward black on a light ground or toward white on a dark
    ''' one, in up to Steps even steps, until it reads against Against with at least Minimum
    ''' contrast; the last step if none does. Hue and saturation stay.
    ''' </summary>
    Public Shared Function MakeReadable(Value As Color, Against As Color, Minimum As Double, Steps As Integer) As Color
        If ContrastRatio(Value, Against) >= Minimum Then Return Value
        Dim Tone As HslColor = ToHSL(Value)
        Dim Goal As Double = If(ContrastRatio(Color.Black, Against) >= ContrastRatio(Color.White, Against), 0.0, 1.0)
        Dim Result As Color = Value
        For Stride As Integer = 1 To Steps
            Result = FromHSL(New HslColor(Tone.H, Tone.S, Tone.L + (Goal - Tone.L) * Stride / Steps), Value.A)
            If ContrastRatio(Result, Against) >= Minimum Then Exit For
        Next
        Return Result
    End Function
End Class
