Option Strict On

''' <summary>
''' A colour as hue in degrees (0 to 360), and saturation and lightness from 0 to 1.
''' </summary>
Public Structure HslColor
    Public ReadOnly H As Double
    Public ReadOnly S As Double
    Public ReadOnly L As Double

    Public Sub New(Hue As Double, Saturation As Double, Lightness As Double)
        H = Hue
        S = Saturation
        L = Lightness
    End Sub
End Structure

''' <summary>
''' A colour as hue in degrees (0 to 360), and saturation and value from 0 to 1; value 1 is the
''' brightest the hue gets.
''' </summary>
Public Structure HsvColor
    Public ReadOnly H As Double
    Public ReadOnly S As Double
    Public ReadOnly V As Double

    Public Sub New(Hue As Double, Saturation As Double, Value As Double)
        H = Hue
        S = Saturation
        V = Value
    End Sub
End Structure
