''' <summary>
''' How much room a drive or a folder tree offers and uses, measured in bytes. A small shared
''' shape, like <see cref="Volumes"/>, carries sizes without importing the Windows drive
''' machinery wherever a size, a share or a "how much is left" reading is wanted. A space measure
''' is immutable and holds no handle and no disposable.
''' </summary>
Public Structure DiskSpace

    ''' <summary>Creates the measure of a space. Negative inputs are made zero, and the free part
    ''' is kept within the total that was measured. A free part larger than the total is a reading
    ''' that was read while the disk changed and is saved downward onto the measured whole.</summary>
    Public Sub New(Whole As Long, Spare As Long)
        ' Spare is clipped to Total before being floored at zero. For example, New(100, 150)
        ' gives Total 100 and Free 100, and New(-5, 3) gives 0 and 0.
        Total = Math.Max(0L, Whole)
        Free = Math.Max(0L, Math.Min(Spare, Total))
    End Sub

    ''' <summary>How much room the space holds in bytes, or 0 when the size could not be read.</summary>
    Public ReadOnly Total As Long

    ''' <summary>How much room is not yet used in bytes, or 0 when the size could not be read.</summary>
    Public ReadOnly Free As Long

    ''' <summary>Whether the size was read at all. An unplugged drive or an unauthorised folder
    ''' gives no measure, and such a measure is neither crowded nor an empty share.</summary>
    Public ReadOnly Property Known As Boolean
        Get
            ' A measured size of zero counts as unknown too.
            Return Total > 0
        End Get
    End Property

    ''' <summary>How much room is already used up in bytes, or 0 when the size is not known.</summary>
    Public ReadOnly Property Used As Long
        Get
            ' This is never negative, because the constructor keeps Free at or below Total.
            Return Total - Free
        End Get
    End Property

    ''' <summary>The share of the space that is used already, as a fraction from 0 to 1, or 0 when
    ''' the size is not known.</summary>
    Public ReadOnly Property Share As Double
        Get
            ' This check avoids dividing by zero.
            If Total <= 0 Then Return 0
            Return Used / Total
        End Get
    End Property

    ''' <summary>Whether the space is known and tight, meaning that less than a tenth of it is
    ''' free.</summary>
    Public ReadOnly Property Crowded As Boolean
        Get
            ' Free * 10 < Total is the integer form of Free / Total < 0.1. With a 100 GB
            ' total, 9 GB free is crowded and 10 GB free is not.
            Return Known AndAlso Free * 10 < Total
        End Get
    End Property

    ''' <summary>The sentence giving word to the free room against the whole, as
    ''' <c>"12 GB free of 100 GB"</c>, built from <see cref="Volumes.Roomy"/> so that the figures
    ''' give out and in on the suffix the user wants, and nothing, empty, when the size was not
    ''' read.</summary>
    Public ReadOnly Property Words As String
        Get
            If Not Known Then Return ""
            Return Volumes.Roomy(Free) & " free of " & Volumes.Roomy(Total)
        End Get
    End Property

End Structure
