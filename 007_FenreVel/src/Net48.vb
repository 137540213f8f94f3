Option Strict On

''' <summary>
''' The few calls of newer .NET that the code makes, done the .NET Framework 4.8 way.
''' </summary>
Public Module Net48

    ''' <summary>Milliseconds on a steady clock, for measuring spans as Environment.TickCount64
    ''' does on newer .NET.</summary>
    Public ReadOnly Property TickCount64 As Long
        Get
            Return Stopwatch.GetTimestamp() * 1000L \ Stopwatch.Frequency
        End Get
    End Property

End Module
