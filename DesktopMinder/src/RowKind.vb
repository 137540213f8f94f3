''' <summary>
''' How a row of a property list is drawn, and whether and how it is edited.
''' </summary>
Public Enum RowKind
    ''' <summary>Plain text that cannot be changed.</summary>
    Text
    EditText
    EditNumber
    EditChoice
    EditColor
    EditDate
    ''' <summary>A tick box.</summary>
    Tick
    ''' <summary>A bar showing how full something is.</summary>
    Gauge
    Picture
    ''' <summary>A button that asks for the value when pressed.</summary>
    Press
End Enum
