Imports NAudio.Midi

''' <summary>A change of time signature detected in a music score.</summary>
Public NotInheritable Class MidiMeter

    ''' <summary>The time in ticks at which the time signature changed.</summary>
    Public ReadOnly Tick As Long

    ''' <summary>The number of beats.</summary>
    Public ReadOnly Numerator As Integer

    ''' <summary>The unit of beat.</summary>
    Public ReadOnly Denominator As Integer

    ''' <summary>
    ''' Zero or negative numerator and denominator values become 1. Tick is kept as given.
    ''' </summary>
    Public Sub New(NewTick As Long, NewNumerator As Integer, NewDenominator As Integer)
        Tick = NewTick
        Numerator = Math.Max(1, NewNumerator)
        Denominator = Math.Max(1, NewDenominator)
    End Sub

End Class
